/*
 * Two plain id/name pairs: CaptureReaders describes a video device and resolutions a frame size,
 * each with Id set to the item's position in the list CalrilixCamCapture builds and Nombre holding
 * the display text.
 */
using System.Drawing.Imaging;
using AForge.Video;
using AForge.Video.DirectShow;
using AForge.Controls;

namespace Calrilix.FaceReader
{
    public class CaptureReaders
    {
        private int _id;
        private string _nombre;

        public int Id
        {
            get { return _id; }
            set { _id = value; }
        }
        public string Nombre
        {
            get { return _nombre; }
            set { _nombre = value; }
        }

    }

    public class resolutions
    {
        private int _id;
        private string _nombre;

        public int Id
        {
            get { return _id; }
            set { _id = value; }
        }
        public string Nombre
        {
            get { return _nombre; }
            set { _nombre = value; }
        }

    }
}

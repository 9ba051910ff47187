using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Text;
using Secugen.Sdk;

namespace Calrilix.FingerReader.Secugen
{
    /// <summary>
    /// A Secugen reader as its SDK reports it. SN is the SDK's serial field as it comes, so it may
    /// carry NUL padding.
    /// </summary>
    public class Device
    {
        public int Id { get; set; }
        public string SN { get; set; }
    }

    /// <summary>
    /// Wraps the Secugen reader: finds the first reader, captures a finger image with its template
    /// and merges the templates of two fingers into one.
    /// </summary>
    public class SecugenReader
    {
        private FingerSensor _Sensor;
        private int _TimeOut = 10000;

        public int TimeOut
        {
            get { return _TimeOut; }
            set { _TimeOut = value * 1000; }
        }

        /// <summary>
        /// The first connected reader, or null when there is none.
        /// </summary>
        public Device getfirstScaner()
        {
            string[] devices = FingerSensor.Devices();
            if (devices.Length == 0) return null;
            return new Device { Id = 0, SN = Encoding.ASCII.GetString(new FingerSensor(devices[0]).SerialNumber) };
        }

        public void init()
        {
            string[] devices = FingerSensor.Devices();
            _Sensor = devices.Length > 0 ? new FingerSensor(devices[0]) : null;
            if (_Sensor != null && !_Sensor.Open()) _Sensor = null;
        }

        public void uinit()
        {
            if (_Sensor != null) _Sensor.Close();
            _Sensor = null;
        }

        /// <summary>
        /// One template that holds both fingers, so that either can be verified against it.
        /// </summary>
        public byte[] getTemplatefortwofingers(byte[] first, byte[] second)
        {
            return FingerSensor.Merge(first, second);
        }

        /// <summary>
        /// Captures one finger: returns its template and gives the image as BMP. init must come
        /// first; the errors say why nothing was captured.
        /// </summary>
        public byte[] GetImageEnroll(out List<string> Exceptions, out byte[] image, out int quality)
        {
            Exceptions = new List<string>();
            image = null;
            quality = -1;
            if (_Sensor == null)
            {
                Exceptions.Add("No se encontró ningun dispositivo de captura de huella Conectado");
                return null;
            }
            using (Bitmap finger = _Sensor.Capture(_TimeOut))
            {
                if (finger == null)
                {
                    Exceptions.Add("Tiempo de espera agotado para capturar la Huella.");
                    return null;
                }
                using (var ms = new MemoryStream())
                {
                    finger.Save(ms, ImageFormat.Bmp);
                    image = ms.ToArray();
                }
                quality = FingerSensor.Quality(finger);
                return _Sensor.CreateTemplate(finger);
            }
        }
    }
}

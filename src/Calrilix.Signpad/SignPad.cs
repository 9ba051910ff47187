
/*
 * Holds what is known about one connected signature pad (its index, numeric pad type, connection
 * type and serial) and derives the model family and whether output may be buffered from those
 * numbers. Instances are created with a device index and filled through the setters; the pad
 * driver class looks them up by Id, then reads PadModel and FastConnection to choose the screen
 * layout and the drawing target.
 */
namespace Calrilix.Signpad
{
    public class SignPad
    {
        public enum padModel
        {
            Sigma,
            Omega,
            Gamma,
            Delta,
            Alpha
        }        

        private int _id= -1;
        private int _padType = 0;
        private int _connectionType = 0;
        private string _SerialNumber = "";
        private int _fwMajor = 0;
        private int _fwMinor = 0;
        private bool _open = false;

        public SignPad(int index)
        {
            _id = index;
        }
        public padModel PadModel
        {
            get
            {
                // Several type codes share one family, so 21, 22 and 23 all give Delta. Any
                // unlisted code, including the default 0, throws, so reading this property fails
                // for an unknown pad.
                switch (_padType)
                {
                    case 1:
                    case 2:
                        return padModel.Sigma;
                    case 11:
                    case 12:
                        return padModel.Omega;
                    case 15:
                    case 16:
                        return padModel.Gamma;
                    case 21:
                    case 22:
                    case 23:
                        return padModel.Delta;
                    case 31:
                    case 32:                    
                    case 33:
                        return padModel.Alpha;
                    default:
                        throw new System.Exception("This pad type is not supported by this demo application!");
                }
            }
        }
        public bool USB
        {
            get
            {
                return _connectionType == 1;
            }
        }

        public bool IP
        {
            get
            {
                return _connectionType == 3;
            }
        }

        public string Serial
        {
            get
            {
                return _SerialNumber;
            }
        }

        public bool FastConnection
        {
            get
            {
                // USB (type 1) alone is enough, and its short-circuit skips PadModel. Otherwise
                // Sigma always counts, and Delta or Alpha count only over IP (type 3). For
                // example, type 3 with pad type 31 gives true, and type 3 with pad type 11 gives
                // false.
                return ((USB || PadModel == padModel.Sigma) || ((PadModel == padModel.Delta || PadModel == padModel.Alpha) && IP));
            }
        }

        public int Id
        {
            get { return _id; }
            set { _id = value; }
        }

        public string SerialNumber
        {
            get { return _SerialNumber; }
            set { _SerialNumber = value; }
        }

        public int ConnectionType
        {
            get { return _connectionType; }
            set { _connectionType = value; }
        }

        public int PadType
        {
            get { return _padType; }
            set { _padType = value; }
        }
    }
}

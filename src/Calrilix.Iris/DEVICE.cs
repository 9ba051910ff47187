/*
 * Holds one scanned device name; ObtenerDispositivos creates one per entry found.
 */
namespace Calrilix.Iris
{
    public class DEVICE
    {
        public string Name { get { return _Name; } set { _Name = value; } }
        /// <summary>
        /// init passes this name to OpenDevice to open the scanner.
        /// </summary>
        string _Name = "";        
        public DEVICE(string name)
        {
            _Name = name;
        }
    }
}

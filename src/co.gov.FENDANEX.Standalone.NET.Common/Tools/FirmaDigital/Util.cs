/*
 * Returns the first command-line argument after the program name, and throws
 * IndexOutOfRangeException when there is none.
 */
namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.FirmaDigital
{
    public class Util
    {
        

        public static string GetFirmaLineArgs()
        {
            return Environment.GetCommandLineArgs()[1].ToString();
        }

    }

}

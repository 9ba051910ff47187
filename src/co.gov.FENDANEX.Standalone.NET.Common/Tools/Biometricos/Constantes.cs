/*
 * Shared separators, a pipe string and a number format.
 */
namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos
{
    public static class Constantes
    {
        public const char Sep1 = '<';
        public const char Sep2 = '>';
        public const char Sep3 = ',';
        /// <summary>
        /// Zero-pads to seven digits; for example 42.ToString(FORMATO_NUMEROS) gives "0000042".
        /// </summary>
        public const string FORMATO_NUMEROS = "0000000";
        public const string PIPE = "|";

        public static readonly char[] Sep = new char[] { '<', '>' };

    }
}

/*
 * Response carrying an AES key, its cipher mode and result fields. The default mode of 0 is the
 * value CifradoAes turns into CBC.
 */
using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos
{
   public class LlaveFendanexResponse : IResponse
    {
        public string id { get; set; } = string.Empty;
        public string llaveAes { get; set; } = string.Empty;
        public int cipherMode { get; set; } = 0;
        public string codigoResultado { get; set; } = string.Empty;
        public string severidad { get; set; } = string.Empty;
    }
}

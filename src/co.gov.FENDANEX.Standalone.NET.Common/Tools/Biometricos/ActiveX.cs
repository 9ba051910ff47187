/*
 * Request payload that carries an ActiveX identifier together with a SHA-256 value.
 */
using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos
{
    public struct ActiveX : IRequest
    {
        public string idActivex { get; set; }
        public string sha256 { get; set; }
    }
}

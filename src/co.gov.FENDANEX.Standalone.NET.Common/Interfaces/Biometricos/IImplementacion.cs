/*
 * Entry points for enrolment, citizen authentication, device checks and MostrarATDP. The two
 * initial calls take a proxy type that the implementation can create with new().
 */
using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces.Biometricos
{
    public interface IImplementacion
    {
        string EnrolamientoInicial<TProxy>(string trama) where TProxy : IProxy<LlaveFendanexResponse, ActiveX>, new();
        string AutenticarCiudadanoInicial<TProxy>(string tokenFendanex) where TProxy : IProxy<LlaveFendanexResponse, ActiveX>, new();
        string ValidarDispositivos();
        string MostrarATDP(string mensaje);
    }
}

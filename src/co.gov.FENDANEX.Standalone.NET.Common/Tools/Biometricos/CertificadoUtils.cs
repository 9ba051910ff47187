using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos.Excepciones;
using System;
using System.Runtime.Versioning;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos
{
    public static class CertificadoUtils
    {
        /// <summary>
        /// Obtiene el id de proveedor configurado en el registro.
        /// </summary>
        /// <returns>String con el id a enviar al gdigital.</returns>
        [SupportedOSPlatform("windows")]
        public static string obtnerIdProveedor()
        {
            try
            {
                return RegistryTools.GetCompanyValue(RegistryTools.CompanyValue.Provider);
            }
            catch (Exception ex)
            {
                throw new CetificadoDigitalException(
                   string.Concat(MensajesError.ERROR_OBTENCION_IDPROVEEDOR_CONFIG, " : ", ex.Message), ex);
            }
        }
    }
}

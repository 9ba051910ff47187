/*
 * Holds Spanish error texts as shared static fields. Proveedor passes ERROR_VALIDANDO_DISPOSITIVO
 * or ERROR_VALIDANDO_CONECTIVIDAD_DISPOSITIVOS as the ActiveFendanexException message, with the
 * caught exception's message as the second argument.
 */
namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos
{
    /// <summary>
    /// Almacena todos los mensajes de manera de consulta para los errores de la aplicacion.
    /// </summary>
    public static class MensajesError
    {
        /// <summary>
        /// These are static readonly rather than const, so they are read at run time and cannot
        /// appear in attribute arguments or switch case labels.
        /// </summary>
        public static readonly string TRAMA_NO_VALIDA = "La trama enviada no es válida para realizar la operación solicitada";
        public static readonly string ERROR_OBTENCION_CERTIFICADO = "Ocurrió un error al obtener el certificado digital con la llave pública";
        public static readonly string ERROR_OBTENCION_HTTPS_CONFIG = "Ocurrió un error al obtener la parametrización del archivo https-config";
        public static readonly string ERROR_VALIDACION_FIRMA = "Ocurrió un error al hacer la validación de la firma del HMAC";
        public static readonly string ERROR_CIFRANDO_MENSAJE = "Ocurrió un error al cifrar el mensaje de respuesta";
        public static readonly string ERROR_OBTENIENDO_DATOS_TRAMA = "Ocurrió un error al obtener los datos de la trama para ejecutar la función";
        public static readonly string ERROR_CONSTRYUENTO_TRAMA_AUTENTICACION = "Ocurrió un error al construir la trama de respuesta de autenticación";
        public static readonly string ERROR_CONSTRYUENTO_TRAMA_ENROLAMIENTO = "Ocurrió un error al construir la trama de respuesta de enrolamiento";
        public static readonly string ERROR_OBTENCION_IDPROVEEDOR_CONFIG = "Ocurrió un error al obtener la parametrización del id el proveedor desde el archivo https-config";
        public static readonly string ERROR_OPERACION_CANCELADA = "La operación de captura fue cancelada";
        /// <summary>
        /// Raised by Proveedor.ValidarDispositivo when reflection or the provider call fails.
        /// </summary>
        public static readonly string ERROR_VALIDANDO_DISPOSITIVO = "Ocurrió un error al validar la conexión del dispositivo";

        /// <summary>
        /// Differs from ERROR_VALIDANDO_DISPOSITIVO: it states that the device is not connected,
        /// not that checking it failed.
        /// </summary>
        public static readonly string ERROR_DISPOSITIVO_DESCONECTADO = "El dispositivo huellero no se encuentra conectado";
        /// <summary>
        /// Used by both Proveedor.ValidarConectividadDispositivos and Proveedor.MostrarATDP.
        /// </summary>
        public static readonly string ERROR_VALIDANDO_CONECTIVIDAD_DISPOSITIVOS = "Ocurrió un error al intentar validar la conexión de los dispositivos";
        /// <summary>
        /// This text and the next one speak to the person at the screen, asking them to retry or to
        /// check the application, unlike the technical texts above.
        /// </summary>
        public static readonly string ERROR_CONEXION_SERVICIO_AES = "En este momento, no podemos procesar la solicitud. Vuelve a intentarlo en unos minutos.";
        public static readonly string ERROR_APLICACION_BIOMETRICOS = "Por favor verifique que el aplicativo de Biométricos esté ejecutandose. Si el problema persiste, contacte al área de soporte técnico.";
        public static readonly string DISPOSITIVO_INCOMPATIBLE = "Dispositivo incompatible";
        public static readonly string ERROR_PAD_DESCONECTADO = "El dispositivo pad de firmas no se encuentra conectado";
    }
}

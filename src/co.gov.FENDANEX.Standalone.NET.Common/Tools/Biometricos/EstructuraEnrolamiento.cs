/*
 * Value types that carry biometric capture data and join it into request strings.
 * EstructuraEnrolamiento wraps four parts in angle brackets, and the two DatosTrama structs join
 * their fields with '|'. Fields such as hashDLLProveedor and nombreHost are carried but are not
 * written into any generated string.
 */
namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos
{
    public struct EstructuraAutenticacion
    {
        public bool TramaValida { get; set; }
    }

    public struct EstructuraEnrolamiento
    {
        public string biograficos { get; set; }
        public string foto { get; set; }
        public string firma { get; set; }
        public string huellas { get; set; }
        public bool tramaValida { get; set; }
        public string MAC { get; set; }
        public string IP { get; set; }
        public string nombreHost { get; set; }

        public string tokenFendanex { get; set; }

        internal string generarTramaEnrolamiento()
        {
            // Example: biograficos "A", firma "B", foto "C" and huellas "D" give "<A><B><C><D>",
            // the same text TramaFuncion returns. A null part leaves empty brackets.
            return "<" + biograficos + "><" + firma + "><" + foto + "><" + huellas + ">";
        }

        public string TramaFuncion { get => $"<{biograficos}><{firma}><{foto}><{huellas}>"; }
    }

    public struct DatosTramaAutenticacion
    {
        public string respuestaProveedor { get; set; }
        public string templateHuella { get; set; }

        public string hashDLLProveedor { get; set; }
        public string MAC { get; set; }

        public string IP { get; set; }
        public string nombreHost { get; set; }

        public string generarTramaAutenticacion()
        {
            // The order is response, template, MAC, IP, for example "R|T|M|I". Values are not
            // escaped, so a '|' inside one shifts the later fields for a reader that splits on it.
            return respuestaProveedor + "|" + templateHuella + "|" + MAC + "|" + IP;
        }
    }

    public struct DatosTramaEnrolamiento
    {
        public string respuestaProveedor { get; set; }
        public string templateHuella { get; set; }
        public string huella1 { get; set; }
        public string huella2 { get; set; }
        public string firma { get; set; }
        public string bc2d { get; set; }
        public string foto { get; set; }
        public string hashDLLProveedor { get; set; }
        public string MAC { get; set; }
        public string IP { get; set; }
        public string nombreHost { get; set; }

        public string generarTramaEnrolamiento()
        {
            // Nine fields with photo before signature and IP before MAC, the reverse of the
            // authentication string's MAC|IP order.
            return respuestaProveedor + "|" + templateHuella + "|" + huella1 + "|" + huella2 + "|" + bc2d + "|" + foto + "|" + firma + "|" + IP + "|" + MAC;
        }
    }
}

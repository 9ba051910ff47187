/*
 * Sends document bytes to a named printer, optionally in landscape and under a document name, and
 * exposes a System.Configuration Configuration.
 */
using System.Configuration;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces.Impresiones
{
    public interface IPrintTool
    {
        Configuration Configuration { get; }

        void Print(byte[] file, string impresora);

        void Print(byte[] file, string impresora, bool landscape);

        void Print(byte[] file, string impresora, bool landscape, string documentName);
    }
}

/*
 * Massive print host: IForm services plus a print tool and a ColaEntity proxy returning strings.
 */
using co.gov.FENDANEX.Standalone.NET.Common.DTO.Impresiones;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces.Impresiones
{
    public interface IMassivePrintComponent: IForm
    {
        IPrintTool PrintTool { get; }

        IProxy<string,ColaEntity> Proxy { get; }
    }
}

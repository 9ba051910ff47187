/*
 * Individual print host: the static IForm services plus a print tool, two typed proxies, and a
 * static writer for a PreviewResponseEntity.
 */
using co.gov.FENDANEX.Standalone.NET.Common.DTO.Impresiones.WPF;
using co.gov.FENDANEX.Standalone.NET.Common.DTO.Impresion;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces.Impresiones
{
    public interface IIndividualPrintComponent: IForm
    {
        IPrintTool PrintTool { get; }

        IProxy<VenalResponseEntity, ImpresoraEntityIn> Proxy1 { get; }

        IProxy<string,ImpresoraEntity> Proxy2 { get; }

        public static abstract void WriteAppResponse(PreviewResponseEntity launchAppResponseEntity);


    }
}

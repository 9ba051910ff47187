namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces
{
    /// <summary>Marks an entity sent to the web API.</summary>
    public interface IRequest { }

    /// <summary>Marks an entity the web API answers with.</summary>
    public interface IResponse { }
}

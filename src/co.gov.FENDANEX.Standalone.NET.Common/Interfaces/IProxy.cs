/*
 * Generic proxies: one reads a response from a route; the other posts or queries with a request
 * entity. The token defaults to empty.
 */
namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces
{

    public interface IProxy<out TResponse>
    {
        TResponse Get(string ruta, string token = "");
    }

    public interface IProxy<out TResponse, in TRequest>
    {
        TResponse Post(string ruta, TRequest entidad, string token = "");
        TResponse GetByParam(string ruta, TRequest param, string token = "");
    }
}

/*
 * Stores and returns a token string and reports whether one is held.
 */
namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities
{
    public interface IAuthTokenService
    {
        string GetToken();
        void SetToken(string token);
        bool HasToken
        {
            get;
        }
    }
}

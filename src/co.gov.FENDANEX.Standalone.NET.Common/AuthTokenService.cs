/*
 * Keeps one token in memory and mirrors it, encrypted, in a company registry value. GetToken
 * returns the cached value; on a miss it reads and decrypts the registry value and caches it.
 * SetToken updates the cache and then writes the encrypted value. Both hold the same per-instance
 * lock, so calls on one instance do not interleave.
 */
using co.gov.FENDANEX.Standalone.NET.Common.Business;
using System.Runtime.Versioning;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities
{
    public class AuthTokenService : IAuthTokenService
    {
        /// <summary>
        /// Set by every constructor call, so it holds the most recently created instance, and it is
        /// null before the first one is created.
        /// </summary>
        private static AuthTokenService _instance;
        public static AuthTokenService Instance => _instance;
        private string _currentToken;
        private readonly object _lock = new object();

        public AuthTokenService()
        {
            _instance = this;
        }

        [SupportedOSPlatform("windows")]
        public string GetToken()
        {
            lock (_lock)
            {
                if (!string.IsNullOrEmpty(_currentToken))
                    return _currentToken;

                try
                {
                    // Leer desde Registry
                    var contextoRegistry = RegistryTools.GetCompanyValue(RegistryTools.CompanyValue.RuntimeCtx);
                    if (!string.IsNullOrEmpty(contextoRegistry))
                    {
                        // Cached so later calls skip the registry. A read or decrypt failure is
                        // only logged, and the method then returns null.
                        _currentToken = Seguridad.DesEncriptarSimple(contextoRegistry);
                        return _currentToken;
                    }
                }
                catch (Exception ex)
                {
                    LogControl.RegisterLogFile($"(AuthToken) => Error al leer token del Registry: {ex.Message}", LogControl.LogTypeMessages.Warning);
                }

                return null;
            }
        }

        [SupportedOSPlatform("windows")]
        public void SetToken(string token)
        {
            lock (_lock)
            {
                // Cached before the registry write, so the new value stays in memory even if that
                // write fails.
                _currentToken = token;
                // Guardar cifrado en Registry
                try
                {
                    if (!string.IsNullOrEmpty(token))
                    {
                        var tokenCifrado = Seguridad.Encriptar(token);
                        RegistryTools.SetCompanyValue(RegistryTools.CompanyValue.RuntimeCtx, tokenCifrado);
                    }
                    else
                    {
                        // A null or empty token clears the stored value, so a later GetToken with
                        // an empty cache returns null.
                        RegistryTools.SetCompanyValue(RegistryTools.CompanyValue.RuntimeCtx, string.Empty);
                    }
                }
                catch (Exception ex)
                {
                    LogControl.RegisterLogFile($"(AuthToken) => Error al guardar token en Registry: {ex.Message}", LogControl.LogTypeMessages.Warning);
                }
            }
        }

        [SupportedOSPlatform("windows")]
        public bool HasToken => !string.IsNullOrEmpty(GetToken());
    }
}

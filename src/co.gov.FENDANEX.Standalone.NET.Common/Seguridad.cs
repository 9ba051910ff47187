using System.Runtime.Versioning;
using System.Text;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities;
public static class Seguridad
{
    // Metodos de extencion para encriptar y desencriptar cadenas.
    // Primero codificamos pada pasar a cada uno de los caracteres a relacion UNICODE
    // posteriormente la variable se pasa a base64
    #region encriptar y desencriptar

    /// <summary>
    /// Encripta una cadena - Destino Archivo Regsitro
    /// </summary>
    /// <param name="_cadenaAencriptar">Cadena a encriptar</param>
    /// <returns>Cadena encritada</returns>
    public static string Encriptar(this string _cadenaAencriptar)
    {
        byte[] bytes = Encoding.Unicode.GetBytes(_cadenaAencriptar);
        return Convert.ToBase64String(bytes);
    }

    /// <summary>
    /// Desencripta una cadena
    /// </summary>
    /// <param name="_cadenaAdesencriptar">Cadena a desencriptar</param>
    /// <returns>cadena desencriptada</returns>
    public static string DesEncriptarSimple(this string _cadenaAdesencriptar)
    {
        var base64EncodedBytes = Convert.FromBase64String(_cadenaAdesencriptar);
        return Encoding.Unicode.GetString(base64EncodedBytes);
    }

    /// <summary>
    /// Desencriptar llamado desde backEnd (Algunas llamadas desde backEnd tienen un caracter diferente "\"" -> "�"
    /// </summary>
    public static string DesEncriptar(this string _cadenaAdesencriptar)
    {
        string cadenaDecoDabase64 = string.Empty;
        var base64EncodedBytes = Convert.FromBase64String(_cadenaAdesencriptar);
        cadenaDecoDabase64 = Encoding.Unicode.GetString(base64EncodedBytes);

        int tieneCaracter = cadenaDecoDabase64.IndexOf('\uFFFD');
        char ultimoCaracter = cadenaDecoDabase64[cadenaDecoDabase64.Length - 1];

        if (tieneCaracter != -1)
        {
            if (cadenaDecoDabase64[cadenaDecoDabase64.Length - 2] != '\"')
            {
                return $"{cadenaDecoDabase64.Replace('\uFFFD', '\"')}}}";
            }
            else
            {
                return $"{cadenaDecoDabase64.Replace('\uFFFD', '}')}";
            }
        }

        if (ultimoCaracter != '}')
        {
            return $"{cadenaDecoDabase64}}}";
        }
        else
        {
            return $"{cadenaDecoDabase64}";
        }
    }

    /// <summary>
    /// Obtiene el RuntimeCtx desde el registro de Windows,
    /// lo decodifica de Base64 a su formato original y devuelve el valor decodificado.
    /// </summary>
    /// <returns>Clave decodificada del RuntimeCtx o una cadena vacía si el registro está vacío.</returns>
    [SupportedOSPlatform("windows")]
    public static string GetBearerToken()
    {
        try
        {
            string keyFromRegistry = RegistryTools.GetCompanyValue(RegistryTools.CompanyValue.RuntimeCtx);

            if (!string.IsNullOrEmpty(keyFromRegistry))
            {
                return keyFromRegistry.DesEncriptarSimple();
            }
        }
        catch (Exception ex)
        {
            LogControl.RegisterLogFile($"(Seguridad) => Error al leer el bearer token: {ex.Message}", LogControl.LogTypeMessages.Warning);
        }

        return string.Empty;
    }

    #endregion
}

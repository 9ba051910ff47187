using System.Runtime.Versioning;
using Microsoft.Win32;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities;

public static class RegistryTools
{
    public enum BiometricProviders
    {
        Identica = 1,
        Homini = 2,
        Indeevo = 3,
        Keystone = 4,
        Calrilix = 5,
        Biomini = 6,
    }

    public enum CompanyValue
    {
        TmpLocation,
        RootDirectory,
        UpdatedFlag,
        BiometricSelected,
        CurrentActiveWindow,
        Provider,
        TechMode,
        SysRef,
        ModCfg,
        LocalInventory,
        BaseEndPoint,
        RuntimeCtx,
        BiometricosPort
    }

    /// <summary>
    /// Ruta del registro de windows de los programas que se ejecutan al iniciar sesion
    /// </summary>
    public const string ROOTREGISTRYKEY = "SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run";

    /// <summary>
    /// Ruta del registro de windows en donde se guarda la configuracion del aplicativo
    /// </summary>
    public const string COMPANYREGISTRYKEY = "SOFTWARE\\WOW6432Node\\Runt 2.0";

    /// <summary>
    /// Metodo para obtener un valor del registro de windows
    /// </summary>
    /// <param name="key">Parametro de entrada key es la subrama del registro donde se va a seleccionar el KeyName que corresponde al valor a retornar</param>
    [SupportedOSPlatform("windows")]
    public static string GetCompanyValue(CompanyValue key)
    {
        try
        {
            if (!Environment.Is64BitOperatingSystem)
            {
                RegistryKey? keyExists = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64).OpenSubKey(COMPANYREGISTRYKEY);

                if (keyExists != null)
                {
                    return (string?)keyExists!.GetValue($"{key}") ?? string.Empty;
                }
            }
            else
            {
                RegistryKey? keyExists = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(COMPANYREGISTRYKEY);

                if (keyExists != null)
                {
                    return (string?)keyExists!.GetValue($"{key}") ?? string.Empty;
                }
            }

            // Si no se encuentra la clave, retornar cadena vacía
            return string.Empty;
        }
        catch (Exception ex)
        {
            LogControl.RegisterLogFile($"(Error Registry Tools Get Value)=> {ex.Message} (Stack Trace): {ex.StackTrace}", LogControl.LogTypeMessages.Error);
            throw;
        }
    }

    /// <summary>
    /// Metodo para actualizar un valor del registro de windows
    /// </summary>
    /// <param name="subKey">Parametro de entrada subKey es la subrama del registro donde se va a seleccionar el valueName y darle un nuevo valor</param>
    /// <param name="valueName">Parametro de entrada para estipular el valor a buscar en la subrama</param>
    /// <param name="value">Nuevo valor por el cual será reemplazado</param>
    [SupportedOSPlatform("windows")]
    public static void SetValue(string subKey, string valueName, string value)
    {
        try
        {
            if (Environment.Is64BitOperatingSystem)
            {
                // Open the registry key for write access
                RegistryKey? key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(subKey, true);
                key?.SetValue(valueName, value);
            }
            else
            {
                // Open the registry key for write access
                RegistryKey? key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(subKey, true);
                key?.SetValue(valueName, value, RegistryValueKind.Unknown);
            }
        }
        catch (System.Exception ex)
        {
            LogControl.RegisterLogFile($"(Error Registry Tools Set Value)=>  {ex.Message} (Stack Trace): {ex.StackTrace}", LogControl.LogTypeMessages.Error);
            throw;
        }
    }

    /// <summary>
    /// Metodo para actualizar un valor del registro de windows
    /// </summary>
    /// <param name="companyValueEnum">Parametro de entrada que indica el KeyName al que se le va a dar un nuevo valor</param>
    /// <param name="value">Nuevo valor por el cual será reemplazado</param>
    [SupportedOSPlatform("windows")]
    public static void SetCompanyValue(CompanyValue companyValueEnum, string value)
    {
        SetValue(COMPANYREGISTRYKEY, companyValueEnum.ToString(), value);
    }

    /// <summary>
    /// Metodo para crear una subrama de resgitro
    /// </summary>
    /// <param name="subKey">Parametro de entrada subKey para darle el valor de la nueva subrama</param>
    [SupportedOSPlatform("windows")]
    public static void CreateSubKey(string subKey)
    {
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey(subKey);
    }

    /// <summary>
    /// Eliminar una subkey
    /// </summary>
    [SupportedOSPlatform("windows")]
    public static void DeleteSubKey(string subKey)
    {
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKey(subKey, false);
    }

    /// <summary>
    /// Eliminar un valueName
    /// </summary>
    [SupportedOSPlatform("windows")]
    public static void DeleteValue(string subKey, string valueName)
    {
        RegistryKey? regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(subKey, true);
        regKey?.DeleteValue(valueName, false);        
    }

    /// <summary>
    /// Eliminar el valor seleccionado por el usuario del registro de windows
    /// </summary>
    /// <param name="valueName">Nombre del KeyName que se va a eliminar el valor</param>
    [SupportedOSPlatform("windows")]
    public static void DeleteCompanyValue(string valueName)
    {
        DeleteValue(COMPANYREGISTRYKEY, valueName);
    }
}

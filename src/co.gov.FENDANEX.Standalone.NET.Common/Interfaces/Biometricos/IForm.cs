/*
 * Host services for a biometric provider: writing typed log entries and reading or writing values
 * keyed by RegistryTools.CompanyValue. Proveedor creates one per call with new() to log.
 */
namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces.Biometricos
{
    public interface IForm
    {
        void RegisterLogFile(string messageLog, LogControl.LogTypeMessages logType);

        void SetCompanyValue(RegistryTools.CompanyValue companyValueEnum, string value);
        string GetCompanyValue(RegistryTools.CompanyValue key);

        string obtnerIdProveedor();

    }
}

/*
 * Static host services: showing a titled message, writing typed log entries and reading values
 * keyed by RegistryTools.CompanyValue. No instance is needed.
 */
namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces
{

    public interface IForm
    {
        static abstract void ShowMessage(string message, string tittle);


        static abstract void RegisterLogFile(string messageLog, LogControl.LogTypeMessages logType);
        static abstract string GetCompanyValue(RegistryTools.CompanyValue key);        

    }
}

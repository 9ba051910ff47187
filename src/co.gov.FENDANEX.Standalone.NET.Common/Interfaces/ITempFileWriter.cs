/*
 * Disposable writer that takes whole lines or raw strings.
 */
namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces
{
    public interface ITempFileWriter: System.IDisposable
    {
        void WriteLine(string line);
        void Write(string str);
    }
}

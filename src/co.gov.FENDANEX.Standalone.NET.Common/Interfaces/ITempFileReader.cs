/*
 * Disposable line reader over FileFullPath, with a static Delete that removes a file by path.
 */
namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces
{
    public interface ITempFileReader: System.IDisposable
    {
        static abstract void Delete(string fileFullPath);

        string FileFullPath { get; }

        string ReadLine();

        bool EndOfStream { get; }
    }
}

/*
 * Reads a file in the temp directory line by line. The file is opened read-only with
 * FileShare.ReadWrite, so other handles can keep writing to it meanwhile. ReadLine returns an
 * empty string at the end of the file, so callers must check EndOfStream to tell the end apart
 * from a blank line. Delete removes any path it is given.
 */
using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces;
using System;
using System.IO;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools
{
    public sealed class TempFileReader : ITempFileReader
    {
        string _fileName
            , _fileFullPath;

        readonly StreamReader _reader;
        readonly FileStream _stream;

        public TempFileReader(string fileName)
        {
            _fileName = fileName;
            _fileFullPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), fileName);
            // Throws FileNotFoundException if the file does not exist yet; FileMode.Open never
            // creates it.
            _stream = File.Open(_fileFullPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            _reader = new StreamReader(_stream);
        }

        public string FileName => _fileName;
        public bool EndOfStream => _reader.EndOfStream;

        public string FileFullPath => _fileFullPath;

        public void Dispose()
        {
            _stream.Dispose();
            _reader.Dispose();
            GC.SuppressFinalize(this);
        }

        public string ReadLine()
        {
            var linea = _reader.ReadLine();
            return linea ?? string.Empty;
        }

        public static void Delete(string fileFullPath)
        {
            File.Delete(fileFullPath);
        }
    }
}

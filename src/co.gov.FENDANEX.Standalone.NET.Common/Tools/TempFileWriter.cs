/*
 * Appends text to a file in the temp directory, creating the file if needed. Each write is flushed
 * at once, so the content is on disk for other readers before Dispose closes the file.
 */
using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces;
using System;
using System.IO;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools
{
    public sealed class TempFileWriter : ITempFileWriter
    {
        readonly StreamWriter _writer;

        public TempFileWriter(string fileName)
        {
            string filePath = System.IO.Path.GetTempPath() + fileName;

            // AppendText keeps any existing content, so reusing a file name adds to the old text.
            _writer = File.AppendText(filePath);
        }

        public void WriteLine(string line)
        {
            _writer.WriteLine(line);
            _writer.Flush();
        }

        public void Dispose()
        {
            _writer.Close();
            _writer.Dispose();
            GC.SuppressFinalize(this);
        }

        public void Write(string str)
        {
            _writer.Write(str);
            _writer.Flush();
        }
    }
}

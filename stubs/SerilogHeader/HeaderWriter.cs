// Stand-in for Serilog.Sinks.File.Header.HeaderWriter: file sink hooks that write a header text at
// the top of each new (empty) log file, or of every file opened when alwaysWriteHeader is set.
using System;
using System.IO;
using System.Text;

namespace Serilog.Sinks.File.Header
{
    public class HeaderWriter : FileLifecycleHooks
    {
        private readonly Func<string> headerFactory;

        private readonly bool alwaysWriteHeader;

        public HeaderWriter(string header, bool alwaysWriteHeader = false)
            : this(() => header, alwaysWriteHeader)
        {
        }

        public HeaderWriter(Func<string> headerFactory, bool alwaysWriteHeader = false)
        {
            this.headerFactory = headerFactory;
            this.alwaysWriteHeader = alwaysWriteHeader;
        }

        public override Stream OnFileOpened(Stream underlyingStream, Encoding encoding)
        {
            if (this.alwaysWriteHeader || underlyingStream.Length == 0)
            {
                // The sink owns the stream: write through a writer that leaves it open.
                using (var writer = new StreamWriter(underlyingStream, encoding ?? new UTF8Encoding(false), 1024, leaveOpen: true))
                {
                    writer.WriteLine(this.headerFactory());
                }

                underlyingStream.Flush();
            }

            return underlyingStream;
        }
    }
}

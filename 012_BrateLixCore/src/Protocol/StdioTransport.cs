/*
 * Reads and writes MCP messages as UTF-8 lines on the process's standard input and output.
 */
using System;
using System.IO;
using System.Text;

namespace BrateLix.Core.Protocol
{
    /// <summary>
    /// MCP stdio transport: newline-delimited UTF-8 JSON, one message per line.
    /// UTF-8 without a preamble.
    /// </summary>
    public sealed class StdioTransport : ILineTransport
    {
        private readonly StreamReader _reader;
        private readonly StreamWriter _writer;

        public StdioTransport()
        {
            // No byte-order mark, so output starts directly with JSON; AutoFlush sends each reply
            // at once, and "\n" avoids "\r\n" line ends.
            UTF8Encoding utf8 = new UTF8Encoding(false);
            _reader = new StreamReader(Console.OpenStandardInput(), utf8);
            _writer = new StreamWriter(Console.OpenStandardOutput(), utf8);
            _writer.AutoFlush = true;
            _writer.NewLine = "\n";
        }

        public String ReadLine()
        {
            return _reader.ReadLine();
        }

        public void WriteLine(String line)
        {
            _writer.WriteLine(line);
        }
    }
}

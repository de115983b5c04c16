using System.IO;
using System.Text;

namespace BrateLix.Core.Protocol
{
    /// <summary>
    /// Production stdio transport that reads/writes UTF-8 lines from standard input and output,
    /// the transport MCP mandates for local servers; stdout carries only protocol messages and
    /// stderr is left untouched for diagnostics.
    /// </summary>
    public sealed class StdioTransport : ILineTransport
    {
        private readonly StreamReader _reader;
        private readonly StreamWriter _writer;

        /// <summary>Creates a UTF-8 (no BOM) transport bound to the process's console streams.</summary>
        public StdioTransport()
        {
            // No BOM: a leading byte-order mark on stdout would corrupt the first JSON line for
            // the client.
            UTF8Encoding utf8NoBom = new UTF8Encoding(encoderShouldEmitUTF8Identifier: false);
            _reader = new StreamReader(System.Console.OpenStandardInput(), utf8NoBom);
            _writer = new StreamWriter(System.Console.OpenStandardOutput(), utf8NoBom);
            // AutoFlush matters: MCP clients expect each line to be on the wire immediately, and
            // our process may be killed without disposal (client goes away).
            _writer.AutoFlush = true;
            // Always "\n" even on Windows, where the default Console.Out writes "\r\n".
            _writer.NewLine = "\n";
        }

        /// <inheritdoc/>
        public string ReadLine()
        {
            // Returns null at end of input, which ends the server's read loop.
            return _reader.ReadLine();
        }

        /// <inheritdoc/>
        public void WriteLine(string line)
        {
            _writer.WriteLine(line);
        }
    }
}

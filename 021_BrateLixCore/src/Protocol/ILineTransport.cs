using Newtonsoft.Json.Linq;
using BrateLix.Core.Abstractions;

namespace BrateLix.Core.Protocol
{
    /// <summary>
    /// The small surface the stdio transport needs off its IO: reading one line, writing one line.
    /// <c>ReadLine()</c> returns null at end of input, the server's signal to stop.
    /// </summary>
    public interface ILineTransport
    {
        /// <summary>
        /// Null means end of input and stops the server, so an empty line is not the same signal.
        /// </summary>
        string ReadLine();
        void WriteLine(string line);
    }
}

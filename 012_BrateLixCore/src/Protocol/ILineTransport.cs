/*
 * Abstracts a line-based channel that reads or writes one text line per call.
 */
namespace BrateLix.Core.Protocol
{
    public interface ILineTransport
    {
        string ReadLine();
        void WriteLine(string line);
    }
}

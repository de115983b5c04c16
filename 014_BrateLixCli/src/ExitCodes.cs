/*
 * Process exit codes: success, a tool-reported error, and a usage error.
 */
namespace BrateLix.Cli
{
    internal static class ExitCodes
    {
        internal const int Ok = 0;
        internal const int ToolError = 1;
        internal const int UsageError = 2;
    }
}

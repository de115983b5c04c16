/*
 * Entry point: with arguments the process runs one CLI command and exits with its code; with none
 * it serves JSON-RPC over stdio until the server's Run returns. Both paths get their tools from
 * BuildRegistry.
 */
using System;
using System.Text;
using BrateLix.Core.Config;
using BrateLix.Core.Protocol;
using BrateLix.Core.Tools;

namespace BrateLix.Cli
{
    internal static class Program
    {
        internal static int Main(string[] args)
        {
            try
            {
                // UTF-8 without a byte order mark keeps a BOM from preceding the first JSON
                // output.
                Console.OutputEncoding = new UTF8Encoding(false);
            }
            catch (System.IO.IOException)
            {
                // No console attached.
            }

            if (args != null && args.Length > 0)
            {
                return CliRunner.Run(args);
            }

            var registry = BuildRegistry();
            var server = new JsonRpcServer(registry);
            server.Run(new StdioTransport());
            return ExitCodes.Ok;
        }

        internal static ToolRegistry BuildRegistry()
        {
            // The engine comes first because the toolset is built on it; with no real engine this
            // throws unless the mock is selected.
            var engine = EngineFactory.Create();
            var config = ServerConfig.FromEnvironment();
            return OpenboxToolset.Build(engine, config, LiveSessionBridgeFactory.Create());
        }
    }
}

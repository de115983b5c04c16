/*
 * Runs one CLI command and turns its outcome into output and an exit code. Registration verbs are
 * handled before the tool registry is built, because BuildRegistry creates the engine and that can
 * throw in a build without the real engine. A help request prints usage; any other command is
 * parsed and executed, and its JSON is written to stdout. Usage problems go to stderr together
 * with the full usage text.
 */
using System;
using System.IO;
using Newtonsoft.Json.Linq;
using BrateLix.Core.Tools;

namespace BrateLix.Cli
{
    internal static class CliRunner
    {
        internal static int Run(string[] args)
        {
            if (McpClientRegistrar.IsRegistrationVerb(args))
            {
                return McpClientRegistrar.Run(args);
            }

            var registry = Program.BuildRegistry();

            // Help is checked before parsing, so "help" is never looked up as a tool name.
            if (IsHelpInvocation(args))
            {
                PrintUsage(Console.Out, registry);
                return ExitCodes.Ok;
            }

            try
            {
                Tool tool;
                var arguments = CliArgumentParser.Parse(registry, args, out tool);
                var result = tool.Execute(arguments);

                // Stdout carries only the tool's JSON, whether or not the tool reports an error,
                // so callers can parse it directly. The outcome is signalled through the exit
                // code.
                Console.Out.WriteLine(result.Json);

                return result.IsError ? ExitCodes.ToolError : ExitCodes.Ok;
            }
            catch (CliUsageException ex)
            {
                WriteUsageError(registry, ex.Message);
                return ExitCodes.UsageError;
            }
            catch (ToolArgumentException ex)
            {
                // Argument errors of this type are reported exactly like parser usage errors, with
                // exit code 2.
                WriteUsageError(registry, ex.Message);
                return ExitCodes.UsageError;
            }
        }

        private static void WriteUsageError(ToolRegistry registry, string message)
        {
            Console.Error.WriteLine(message);
            PrintUsage(Console.Error, registry);
        }

        private static bool IsHelpInvocation(string[] args)
        {
            // Null or empty args count as help. Otherwise only the first token is checked, so
            // "run_checks --help" goes on to the parser.
            if (args == null || args.Length == 0)
            {
                return true;
            }

            var first = args[0];
            return string.Equals(first, "help", StringComparison.OrdinalIgnoreCase)
                || string.Equals(first, "--help", StringComparison.OrdinalIgnoreCase)
                || string.Equals(first, "-h", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Lists every registered tool in registry order, then the registration verbs. It writes to
        /// stdout for help and to stderr after a usage error.
        /// </summary>
        internal static void PrintUsage(TextWriter writer, ToolRegistry registry)
        {
            writer.WriteLine("Usage: bratelix <verb> [--option value ...]");
            writer.WriteLine("       bratelix                   (no args: run as an MCP stdio server)");
            writer.WriteLine();
            writer.WriteLine("Verbs (snake_case or kebab-case, e.g. run_checks / run-checks):");
            foreach (var tool in registry.All)
            {
                writer.WriteLine("  " + tool.Name + " - " + tool.Description);
            }
            writer.WriteLine();
            writer.WriteLine("Setup verbs:");
            writer.WriteLine(McpClientRegistrar.UsageText());
        }
    }

    internal sealed class CliUsageException : Exception
    {
        internal CliUsageException(string message)
            : base(message)
        {
        }
    }
}

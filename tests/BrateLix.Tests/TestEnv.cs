using System;
using System.IO;
using Newtonsoft.Json.Linq;
using BrateLix.Core.Tools;
using Xunit;

// The tests change process-wide state (environment, console, HOME), so they run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace BrateLix.Tests
{
    /// <summary>
    /// The settings every test runs under: the real engine (016), library writes on in a
    /// temporary library, and a pipe name of the tests' own.
    /// </summary>
    internal static class TestEnv
    {
        internal static readonly string Root = Path.Combine(Path.GetTempPath(), "bratelix-tests-" + Guid.NewGuid().ToString("N"));
        internal static readonly string PipeName = "BrateLixTest" + Guid.NewGuid().ToString("N").Substring(0, 8);

        static TestEnv()
        {
            Directory.CreateDirectory(Root);
            Environment.SetEnvironmentVariable("OPENBOX_ENGINE", null);
            Environment.SetEnvironmentVariable("OPENBOX_ALLOW_LIBRARY_WRITE", "true");
            Environment.SetEnvironmentVariable("OPENBOX_LIBRARY_ROOT", Path.Combine(Root, "library"));
            Environment.SetEnvironmentVariable("OPENBOX_LIVE_PIPE", PipeName);
        }

        /// <summary>A model file under the test folder.</summary>
        internal static string Model(string name, string text = "<s>Solar PV</s><f>[Capacity] = 100 {MW}</f>")
        {
            string path = Path.Combine(Root, name);
            File.WriteAllText(path, text);
            return path;
        }

        internal static ToolRegistry Registry()
        {
            return BrateLix.Cli.Program.BuildRegistry();
        }

        /// <summary>Runs a tool as the MCP server would and parses its JSON.</summary>
        internal static JObject Call(string tool, JObject args, bool isError = false)
        {
            ToolResult result = Registry().GetByName(tool).Execute(args);
            Assert.True(isError == result.IsError, result.Json);
            return JObject.Parse(result.Json);
        }

        /// <summary>Runs the CLI with console output captured.</summary>
        internal static int Cli(out string stdout, out string stderr, params string[] args)
        {
            TextWriter oldOut = Console.Out, oldErr = Console.Error;
            var o = new StringWriter();
            var e = new StringWriter();
            Console.SetOut(o);
            Console.SetError(e);
            try
            {
                return BrateLix.Cli.CliRunner.Run(args);
            }
            finally
            {
                Console.SetOut(oldOut);
                Console.SetError(oldErr);
                stdout = o.ToString();
                stderr = e.ToString();
            }
        }
    }
}

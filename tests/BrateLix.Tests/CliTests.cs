/*
 * Runs the bratelix command-line program and checks its exit codes and JSON output: 0 on success,
 * 1 for a tool error whose JSON goes to stdout, and 2 for bad usage. Most tests go through
 * TestEnv.Cli. The register test uses its own launcher, which points the program's home folders at
 * a temporary directory, so it can check the client config files the program writes and removes.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Newtonsoft.Json.Linq;
using Xunit;

namespace BrateLix.Tests
{
    public class CliTests
    {
        [Fact]
        public void KebabCaseVerbRunsTheTool()
        {
            string stdout, stderr;
            // The verb is typed in kebab case, as run-checks, and still runs the tool.
            Assert.Equal(0, TestEnv.Cli(out stdout, out stderr, "run-checks", TestEnv.Model("cli.obx"), "--tolerance", "0.001"));
            Assert.True((bool)JObject.Parse(stdout)["all_passed"]);
        }

        [Fact]
        public void BadUsageExitsTwo()
        {
            string stdout, stderr;
            Assert.Equal(2, TestEnv.Cli(out stdout, out stderr, "outline", TestEnv.Model("cli.obx"), "--no-such-option", "x"));
            Assert.Contains("Unknown option --no-such-option", stderr);
            // A known verb given only a model path also counts as bad usage, as does an unknown
            // verb, which writes nothing to stdout.
            Assert.Equal(2, TestEnv.Cli(out stdout, out stderr, "get-items", TestEnv.Model("cli.obx")));
            Assert.Equal(2, TestEnv.Cli(out stdout, out stderr, "frobnicate"));
            Assert.Equal("", stdout);
        }

        [Fact]
        public void ToolErrorExitsOneAndPrintsItsJson()
        {
            string stdout, stderr;
            // A missing model file is a tool error, not bad usage, and the printed JSON carries
            // its error code.
            Assert.Equal(1, TestEnv.Cli(out stdout, out stderr, "validate", Path.Combine(TestEnv.Root, "missing.obx")));
            Assert.Equal("file_not_found", (string)JObject.Parse(stdout)["error"]["code"]);
        }

        [Fact]
        public void HelpListsVerbsAndSetup()
        {
            string stdout, stderr;
            Assert.Equal(0, TestEnv.Cli(out stdout, out stderr, "--help"));
            Assert.Contains("Usage: bratelix <verb>", stdout);
            Assert.Contains("  library_search - ", stdout);
            Assert.Contains("unregister [--client", stdout);
        }

        [Fact]
        public void RegisterThenUnregisterInATemporaryHome()
        {
            // The program is started with HOME pointed at a temporary folder (Mono reads HOME once,
            // at start), so the user's own client configs are never touched.
            string home = Path.Combine(TestEnv.Root, "home");
            string claude = Path.Combine(home, ".claude.json");
            string desktop = Path.Combine(home, ".config", "Claude", "claude_desktop_config.json");
            string codex = Path.Combine(home, ".codex", "config.toml");
            Directory.CreateDirectory(home);
            // The first config file already lists another server, so register has to add its own
            // entry beside that one. The other two files do not exist yet, so register creates
            // them.
            File.WriteAllText(claude, "{\"mcpServers\":{\"other\":{\"command\":\"x\"}}}");

            string stdout;
            Assert.Equal(0, Bratelix(home, out stdout, "register"));
            JArray clients = (JArray)JObject.Parse(stdout)["clients"];
            Assert.Equal(new[] { claude, desktop, codex }, clients.Select(c => (string)c["config_path"]));
            // Statuses follow the client order: added for the existing file and created for the
            // two missing ones.
            Assert.Equal(new[] { "added", "created", "created" }, clients.Select(c => (string)c["status"]));
            JObject config = JObject.Parse(File.ReadAllText(claude));
            Assert.EndsWith("bratelix.exe", (string)config["mcpServers"]["openbox"]["command"]);
            Assert.NotNull(config["mcpServers"]["other"]);
            Assert.Contains("[mcp_servers.openbox]", File.ReadAllText(codex));

            Assert.Equal(0, Bratelix(home, out stdout, "register", "--client", "claude-code"));
            // Registering again for one client leaves its file as it is and reports only that
            // client.
            Assert.Equal("unchanged", (string)JObject.Parse(stdout)["clients"][0]["status"]);

            Assert.Equal(0, Bratelix(home, out stdout, "unregister"));
            Assert.Null(JObject.Parse(File.ReadAllText(claude))["mcpServers"]["openbox"]);
            Assert.Null(JObject.Parse(File.ReadAllText(desktop))["mcpServers"]["openbox"]);
            Assert.DoesNotContain("mcp_servers.openbox", File.ReadAllText(codex));
            Assert.Equal(2, Bratelix(home, out stdout, "register", "--client", "vim"));
        }

        private static int Bratelix(string home, out string stdout, params string[] args)
        {
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bratelix.exe");
            bool mono = Type.GetType("Mono.Runtime") != null;
            // Under Mono the exe is run through the mono command. The arguments are joined with
            // spaces and not quoted, so none of them may contain a space.
            var start = new ProcessStartInfo(mono ? "mono" : exe,
                (mono ? "\"" + exe + "\" " : "") + string.Join(" ", args))
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };
            // The home and config variables all point into the temporary folder, and
            // XDG_CONFIG_HOME and the OPENBOX_*_CONFIG overrides are removed, so the program looks
            // for every client config under that folder.
            start.EnvironmentVariables["HOME"] = home;
            start.EnvironmentVariables["USERPROFILE"] = home;
            start.EnvironmentVariables["APPDATA"] = Path.Combine(home, ".config");
            start.EnvironmentVariables.Remove("XDG_CONFIG_HOME");
            foreach (string name in new[] { "OPENBOX_CLAUDE_CONFIG", "OPENBOX_CLAUDE_DESKTOP_CONFIG", "OPENBOX_CODEX_CONFIG" })
                start.EnvironmentVariables.Remove(name);
            using (Process process = Process.Start(start))
            {
                stdout = process.StandardOutput.ReadToEnd();
                // Standard error is read to its end and discarded; only stdout and the exit code
                // are returned.
                process.StandardError.ReadToEnd();
                process.WaitForExit();
                return process.ExitCode;
            }
        }
    }
}

/*
 * Adds or removes this executable's server entry in the configuration files of up to three MCP
 * clients and prints a JSON report. Run parses the flags, then applies the change to the client
 * chosen by --client, or to all three in the order claude, desktop, codex. The two JSON configs
 * are loaded, edited under mcpServers and rewritten whole; the TOML config is edited as text
 * around one table header. With --dry-run the statuses are computed but nothing is written, and
 * before a real write an existing file is copied to a .bak sibling.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BrateLix.Cli
{
    /// <summary>
    /// Registers (and removes) the server with the MCP clients it can reach (Claude Code, Claude
    /// Desktop, Codex) by merging an "openbox" entry into each one's config file with its
    /// command pointing at this executable. "bratelix register" adds the entry;
    /// "bratelix unregister" reverses it.
    /// </summary>
    internal static class McpClientRegistrar
    {
        /// <summary>
        /// Used both as the key under mcpServers and as the name in the TOML table header, so both
        /// formats find the same entry.
        /// </summary>
        internal const string ServerName = "openbox";

        /// <summary>
        /// A non-empty value in any of these variables replaces that client's default config path.
        /// </summary>
        private const string ClaudeConfigVar = "OPENBOX_CLAUDE_CONFIG";
        private const string DesktopConfigVar = "OPENBOX_CLAUDE_DESKTOP_CONFIG";
        private const string CodexConfigVar = "OPENBOX_CODEX_CONFIG";

        /// <summary>
        /// Canonical client keys; NormalizeClient maps aliases onto them, and they appear as
        /// "client" in each outcome.
        /// </summary>
        private const string ClaudeClient = "claude";
        private const string DesktopClient = "desktop";
        private const string CodexClient = "codex";

        /// <summary>True when the first token is one of the registration verbs.</summary>
        internal static bool IsRegistrationVerb(string[] args)
        {
            if (args == null || args.Length == 0)
            {
                return false;
            }
            // Dashes become underscores before comparing, so "register" and "unregister" in any
            // letter case match. Any later tokens are left for ParseOptions.
            var verb = args[0].Replace('-', '_');
            return string.Equals(verb, "register", StringComparison.OrdinalIgnoreCase)
                || string.Equals(verb, "unregister", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Returns a usage error only for bad flags. A client whose config could not be parsed is
        /// reported as "failed" inside the JSON, and the exit code is still Ok.
        /// </summary>
        internal static int Run(string[] args)
        {
            var removing = string.Equals(
                args[0].Replace('-', '_'), "unregister", StringComparison.OrdinalIgnoreCase);

            string client;
            bool dryRun;
            try
            {
                ParseOptions(args, out client, out dryRun);
            }
            catch (CliUsageException ex)
            {
                Console.Error.WriteLine(ex.Message);
                Console.Error.WriteLine(UsageText());
                return ExitCodes.UsageError;
            }

            var exePath = ExecutablePath();
            var results = new JArray();

            if (client == ClaudeClient || client == "all")
            {
                results.Add(ApplyJsonClient(ClaudeClient, ClaudeConfigPath(), exePath, dryRun, removing));
            }
            if (client == DesktopClient || client == "all")
            {
                results.Add(ApplyJsonClient(DesktopClient, DesktopConfigPath(), exePath, dryRun, removing));
            }
            if (client == CodexClient || client == "all")
            {
                results.Add(ApplyCodex(CodexConfigPath(), exePath, dryRun, removing));
            }

            // The envelope is printed as a single line so it can be read as one JSON document.
            var envelope = new JObject
            {
                ["action"] = removing ? "unregister" : "register",
                ["server_name"] = ServerName,
                ["command"] = exePath,
                ["dry_run"] = dryRun,
                ["clients"] = results
            };
            Console.Out.WriteLine(envelope.ToString(Formatting.None));
            return ExitCodes.Ok;
        }

        // ======================================================================
        // Arguments
        // ======================================================================

        private static void ParseOptions(string[] args, out string client, out bool dryRun)
        {
            client = "all";
            dryRun = false;
            // Starts at 1 to skip the verb. Each token has its dashes turned into underscores, so
            // "--dry-run" and "--dry_run" both become "__dry_run". A repeated --client keeps its
            // last value.
            for (var i = 1; i < args.Length; i++)
            {
                var token = args[i].Replace('-', '_');
                if (string.Equals(token, "__dry_run", StringComparison.OrdinalIgnoreCase))
                {
                    dryRun = true;
                }
                else if (string.Equals(token, "__client", StringComparison.OrdinalIgnoreCase))
                {
                    if (i + 1 >= args.Length)
                    {
                        throw new CliUsageException("Option '--client' needs a value (all, claude, desktop or codex).");
                    }
                    // The pre-increment consumes the value token, so the loop resumes after it.
                    client = NormalizeClient(args[++i]);
                    if (client != "all" && client != ClaudeClient && client != DesktopClient && client != CodexClient)
                    {
                        throw new CliUsageException(
                            "Unknown client '" + args[i] + "'. Expected all, claude (Claude Code), desktop (Claude Desktop) or codex.");
                    }
                }
                else
                {
                    throw new CliUsageException("Unknown option '" + args[i] + "' for this verb.");
                }
            }
        }

        private static string NormalizeClient(string value)
        {
            // Lowercases and turns underscores into dashes. "claude_code" and "code" map to
            // claude, and "Claude_Desktop" maps to desktop. Other values pass through lowercased,
            // so "ALL" and "Codex" are then accepted. Null becomes an empty string, which the
            // caller rejects.
            var normalized = (value ?? string.Empty).ToLowerInvariant().Replace('_', '-');
            switch (normalized)
            {
                case "claude-code":
                case "code":
                    return ClaudeClient;
                case "claude-desktop":
                    return DesktopClient;
                default:
                    return normalized;
            }
        }

        // ======================================================================
        // Paths & executable
        // ======================================================================

        private static string ExecutablePath()
        {
            // Assembly.Location is empty when the assembly was not loaded from a file on disk, as
            // in a single-file publish. In that case the path of the running process's main module
            // is used.
            var location = typeof(McpClientRegistrar).Assembly.Location;
            if (!string.IsNullOrEmpty(location))
            {
                return location;
            }
            using (var process = Process.GetCurrentProcess())
            {
                return process.MainModule.FileName;
            }
        }

        private static string ClaudeConfigPath()
        {
            var overridePath = Environment.GetEnvironmentVariable(ClaudeConfigVar);
            if (!string.IsNullOrEmpty(overridePath))
            {
                return overridePath;
            }
            return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".claude.json");
        }

        private static string DesktopConfigPath()
        {
            var overridePath = Environment.GetEnvironmentVariable(DesktopConfigVar);
            if (!string.IsNullOrEmpty(overridePath))
            {
                return overridePath;
            }
            return Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                "Claude",
                "claude_desktop_config.json");
        }

        private static string CodexConfigPath()
        {
            var overridePath = Environment.GetEnvironmentVariable(CodexConfigVar);
            if (!string.IsNullOrEmpty(overridePath))
            {
                return overridePath;
            }
            return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".codex", "config.toml");
        }

        // ======================================================================
        // Claude Code & Claude Desktop (shared JSON shape, different file)
        // ======================================================================

        private static JObject ApplyJsonClient(string client, string path, string exePath, bool dryRun, bool remove)
        {
            // A config that fails to parse returns "failed" and the file is not touched. A file
            // that does not exist starts from an empty object.
            JObject root;
            try
            {
                root = File.Exists(path) ? JObject.Parse(File.ReadAllText(path)) : new JObject();
            }
            catch (JsonException ex)
            {
                return Outcome(client, path, "failed", "could not parse the existing config (" + ex.Message + "); left untouched");
            }

            var existed = File.Exists(path);
            // A mcpServers value that is not a JSON object is treated as absent. When adding, it
            // is replaced by a new object.
            var servers = root["mcpServers"] as JObject;

            string status;
            if (remove)
            {
                if (servers == null || servers[ServerName] == null)
                {
                    return Outcome(client, path, "not_present", "no 'openbox' entry to remove");
                }
                // The mcpServers object is kept even when the removal leaves it empty.
                servers.Remove(ServerName);
                status = "removed";
            }
            else
            {
                if (servers == null)
                {
                    servers = new JObject();
                    root["mcpServers"] = servers;
                }

                var existing = servers[ServerName];
                var existingObject = existing as JObject;
                // The entry counts as unchanged only when command equals this path exactly and
                // args is an empty array. The env object is not compared, so a matching entry is
                // left exactly as it is.
                if (existingObject != null
                    && existingObject["command"] != null
                    && existingObject["command"].Type == JTokenType.String
                    && string.Equals((string)existingObject["command"], exePath, StringComparison.Ordinal)
                    && JToken.DeepEquals(existingObject["args"], new JArray()))
                {
                    return Outcome(client, path, "unchanged", "already points at this executable");
                }

                // Any env object already on the entry is deep-cloned into the new one, so
                // environment settings survive a re-register.
                var existingEnv = existingObject != null ? existingObject["env"] as JObject : null;
                var entry = new JObject
                {
                    ["command"] = exePath,
                    ["args"] = new JArray(),
                    ["env"] = existingEnv != null ? existingEnv.DeepClone() : new JObject()
                };
                // "created" means the config file did not exist, "added" means the file existed
                // without an entry, and "updated" means an entry was replaced.
                status = existing == null ? (existed ? "added" : "created") : "updated";
                servers[ServerName] = entry;
            }

            if (!dryRun)
            {
                if (existed)
                {
                    // The backup overwrites any earlier .bak, so it holds only the state just
                    // before this write.
                    File.Copy(path, path + ".bak", overwrite: true);
                }
                EnsureDirectory(path);
                File.WriteAllText(path, root.ToString(Formatting.Indented));
            }

            return Outcome(client, path, status, null);
        }

        // ======================================================================
        // Codex (TOML). Minimal, targeted edit: append/remove a single
        // [mcp_servers.openbox] table — we deliberately do not parse TOML.
        // ======================================================================

        private static JObject ApplyCodex(string path, string exePath, bool dryRun, bool remove)
        {
            // A missing file is treated as empty text, and adding to it produces a file containing
            // only the new table.
            var existed = File.Exists(path);
            var text = existed ? File.ReadAllText(path) : string.Empty;
            const string header = "[mcp_servers.openbox]";
            var hasSection = SectionHeaderRegex().IsMatch(text);

            string updated;
            string status;
            if (remove)
            {
                if (!hasSection)
                {
                    return Outcome(CodexClient, path, "not_present", "no " + header + " section to remove");
                }
                updated = RemoveSection(text);
                status = "removed";
            }
            else
            {
                // Unlike the JSON clients, an existing table is never rewritten; its command is
                // left as it is even when it points elsewhere.
                if (hasSection)
                {
                    return Outcome(CodexClient, path, "skipped", "a " + header + " section already exists; edit it by hand if the path is wrong");
                }

                var builder = new StringBuilder(text);
                // Ensures the new table starts on its own line after a blank line. For "a = 1"
                // without a trailing newline, a newline and then a blank line are added before the
                // header; empty text gets the header directly. AppendLine uses the platform
                // newline.
                if (builder.Length > 0 && !text.EndsWith("\n", StringComparison.Ordinal))
                {
                    builder.AppendLine();
                }
                if (builder.Length > 0)
                {
                    builder.AppendLine();
                }
                builder.AppendLine(header);
                builder.AppendLine("command = " + TomlString(exePath));
                builder.AppendLine("args = []");
                updated = builder.ToString();
                status = existed ? "added" : "created";
            }

            if (!dryRun)
            {
                if (existed)
                {
                    File.Copy(path, path + ".bak", overwrite: true);
                }
                EnsureDirectory(path);
                File.WriteAllText(path, updated);
            }
            return Outcome(CodexClient, path, status, null);
        }

        private static Regex SectionHeaderRegex()
        {
            // Multiline mode anchors ^ at every line start. The optional whitespace accepts forms
            // such as "[ mcp_servers . openbox ]", while "[mcp_servers.openbox.env]" does not
            // match because "]" must follow the name.
            return new Regex(
                @"^\s*\[\s*mcp_servers\s*\.\s*" + Regex.Escape(ServerName) + @"\s*\]",
                RegexOptions.Multiline);
        }

        // Drops the [mcp_servers.openbox] table header AND the body that follows it (everything
        // up to the next section header or end of file).
        private static string RemoveSection(string text)
        {
            // Splitting on '\n' leaves any '\r' on each line, and rejoining with '\n' keeps the
            // original line endings.
            var lines = text.Split('\n');
            var output = new System.Collections.Generic.List<string>();
            var skipping = false;
            foreach (var line in lines)
            {
                var trimmed = line.TrimStart();
                if (skipping)
                {
                    // Example: "[a]", "x=1", "[mcp_servers.openbox]", "command='p'", "args = []",
                    // "", "[b]" gives "[a]", "x=1", "[b]". The body lines, including the blank
                    // one, are dropped, and the next header is kept.
                    if (trimmed.StartsWith("[", StringComparison.Ordinal))
                    {
                        skipping = false;
                    }
                    else
                    {
                        continue;
                    }
                }
                else if (SectionHeaderRegex().IsMatch(line))
                {
                    skipping = true;
                    continue;
                }
                output.Add(line);
            }
            return string.Join("\n", output.ToArray());
        }

        private static string TomlString(string value)
        {
            // Prefer a literal string (no escape processing needed on the TOML side). Fall back to a
            // basic string with backslashes doubled for paths containing a single quote.
            if (value.IndexOf('\'') < 0)
            {
                // C:\bin\bratelix.exe becomes 'C:\bin\bratelix.exe' unchanged.
                return "'" + value + "'";
            }
            // A path containing a quote such as C:\it's\x becomes "C:\\it's\\x". Double quotes are
            // escaped as well.
            return "\"" + value.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"";
        }

        private static void EnsureDirectory(string path)
        {
            // A bare file name has no directory part, so nothing is created for it.
            var directory = Path.GetDirectoryName(path);
            if (!string.IsNullOrEmpty(directory) && !Directory.Exists(directory))
            {
                Directory.CreateDirectory(directory);
            }
        }

        private static JObject Outcome(string client, string path, string status, string message)
        {
            var item = new JObject
            {
                ["client"] = client,
                ["config_path"] = path,
                ["status"] = status
            };
            // The message key is left out when no message is given, so successful outcomes carry
            // only client, config_path and status.
            if (!string.IsNullOrEmpty(message))
            {
                item["message"] = message;
            }
            return item;
        }

        internal static string UsageText()
        {
            return "  register [--client all|claude|desktop|codex] [--dry-run]   - point an MCP client's config at this exe" + Environment.NewLine
                 + "  unregister [--client all|claude|desktop|codex] [--dry-run] - remove that entry again" + Environment.NewLine
                 + "      claude = Claude Code, desktop = Claude Desktop, codex = Codex";
        }
    }
}

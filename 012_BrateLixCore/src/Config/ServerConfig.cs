using System;
using System.IO;

namespace BrateLix.Core.Config
{
    /// <summary>
    /// Server configuration, resolved once at startup from environment variables.
    /// Resources and tools treat this as read-only.
    /// </summary>
    public sealed class ServerConfig
    {
        /// <summary>
        /// Whether the write tools may touch library files. Default false.
        /// Env: OPENBOX_ALLOW_LIBRARY_WRITE (true/1 enables).
        /// </summary>
        public bool AllowLibraryWrite { get; set; }

        /// <summary>
        /// The root directory of the model library.
        /// Env: OPENBOX_LIBRARY_ROOT (default: %APPDATA%\bratelix\library).
        /// </summary>
        public string LibraryRoot { get; set; }

        /// <summary>
        /// Defaults apply when the environment leaves a setting unset or empty.
        /// </summary>
        public ServerConfig()
        {
            AllowLibraryWrite = false;
            // Resolves under the current user's application-data folder.
            LibraryRoot = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                "bratelix", "library");
        }

        public static ServerConfig FromEnvironment()
        {
            ServerConfig config = new ServerConfig();

            string allow = Environment.GetEnvironmentVariable("OPENBOX_ALLOW_LIBRARY_WRITE");
            // An unset or empty variable keeps the default of false.
            if (!string.IsNullOrEmpty(allow))
            {
                // Only "true" in any case or "1" enables writes; any other non-empty value, such
                // as "yes", disables them.
                config.AllowLibraryWrite = string.Equals(allow, "true", StringComparison.OrdinalIgnoreCase)
                                           || string.Equals(allow, "1", StringComparison.OrdinalIgnoreCase);
            }

            string root = Environment.GetEnvironmentVariable("OPENBOX_LIBRARY_ROOT");
            // An empty value keeps the default root; the given path is used as is, without
            // checking it exists.
            if (!string.IsNullOrEmpty(root))
            {
                config.LibraryRoot = root;
            }

            return config;
        }
    }
}

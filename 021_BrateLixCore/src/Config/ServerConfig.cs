using System;
using System.IO;

namespace BrateLix.Core.Config
{
    /// <summary>
    /// Server-side switches.
    /// <para>
    /// Sources, later overriding earlier: built-in defaults, then OPENBOX_* environment variables. Booleans are
    /// on only when set to 'true' or '1', case-insensitive.
    /// </para>
    /// </summary>
    public sealed class ServerConfig
    {
        /// <summary>
        /// Whether the library tools may write into the library. Built-in: false.
        /// </summary>
        public bool AllowLibraryWrite { get; set; }

        /// <summary>
        /// The absolute path the library tools treat as the library root. Built-in default:
        /// %APPDATA%\bratelix\library. Override via env var OPENBOX_LIBRARY_ROOT.
        /// </summary>
        public string LibraryRoot { get; set; }

        public ServerConfig()
        {
            // Library writes start off and must be switched on explicitly.
            AllowLibraryWrite = false;
            LibraryRoot = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "bratelix", "library");
        }

        public static ServerConfig FromEnvironment()
        {
            var config = new ServerConfig();

            var allowLibraryWriteValue = Environment.GetEnvironmentVariable("OPENBOX_ALLOW_LIBRARY_WRITE");
            if (!string.IsNullOrEmpty(allowLibraryWriteValue))
            {
                // Any other non-empty value, such as 'yes', turns writes off, overriding the
                // default.
                config.AllowLibraryWrite = string.Equals(allowLibraryWriteValue, "true", StringComparison.OrdinalIgnoreCase)
                    || string.Equals(allowLibraryWriteValue, "1", StringComparison.OrdinalIgnoreCase);
            }

            var libraryRootValue = Environment.GetEnvironmentVariable("OPENBOX_LIBRARY_ROOT");
            // An empty or unset variable keeps the default root; a set value is used as given,
            // with no check that it exists or is absolute.
            if (!string.IsNullOrEmpty(libraryRootValue))
            {
                config.LibraryRoot = libraryRootValue;
            }

            return config;
        }
    }
}

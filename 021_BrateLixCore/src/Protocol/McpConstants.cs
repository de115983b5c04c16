using System;
using System.Reflection;

namespace BrateLix.Core.Protocol
{
    /// <summary>
    /// Constants that define the server's identity and protocol constraints.
    /// </summary>
    public static class McpConstants
    {
        /// <summary>Name emitted in initialize() responses.</summary>
        public const string ServerName = "bratelix";

        /// <summary>
        /// Server version, read from the built assembly's AssemblyVersion metadata.
        /// </summary>
        public static readonly string ServerVersion =
            typeof(McpConstants).Assembly.GetName().Version.ToString();

        /// <summary>
        /// Protocol revision advertised in every initialize() response. Echoed forward unchanged
        /// when the client requests this same revision (see
        /// <see cref="McpConstants.SupportedProtocolVersions"/>).
        /// </summary>
        public const string DefaultProtocolVersion = "2025-11-25";

        /// <summary>
        /// Protocol revisions this server is willing to operate against, most-preferred first. A
        /// client's requested version is honored only when it appears here; anything else (a
        /// genuinely newer or older revision) falls back to <see cref="DefaultProtocolVersion"/>.
        /// </summary>
        public static readonly string[] SupportedProtocolVersions =
        {
            DefaultProtocolVersion,
            "2025-06-18",
            "2025-03-26",
            "2024-11-05"
        };
    }
}

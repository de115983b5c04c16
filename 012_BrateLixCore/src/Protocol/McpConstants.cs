using System;

namespace BrateLix.Core.Protocol
{
    /// <summary>MCP protocol constants.</summary>
    public static class McpConstants
    {
        /// <summary>
        /// Sent as serverInfo.name in the initialize result.
        /// </summary>
        public const String ServerName = "bratelix";

        /// <summary>The version reported when the client asks for none or for one this server does not speak (the latest it speaks).</summary>
        public const String DefaultProtocolVersion = "2025-11-25";

        /// <summary>The served revision: the assembly version.</summary>
        public static readonly String ServerVersion = typeof(McpConstants).Assembly.GetName().Version.ToString();

        /// <summary>Protocol revisions this server can speak, newest first. Used to negotiate with the client.</summary>
        public static readonly String[] SupportedProtocolVersions =
        {
            "2025-11-25",
            "2025-06-18",
            "2025-03-26",
            "2024-11-05"
        };
    }
}

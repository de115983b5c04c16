using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BrateLix.Core.Tools
{
    /// <summary>
    /// The object-level JSON Schema for a tool's input, serialized to the advertised <c>inputSchema</c> wire property.
    /// </summary>
    public sealed class ToolInputSchema
    {
        /// <summary>The JSON Schema type of the whole input; always <c>"object"</c>.</summary>
        [JsonProperty("type")]
        public string Type { get; set; }

        /// <summary>The schema for each named input parameter, keyed by parameter name.</summary>
        [JsonProperty("properties")]
        public Dictionary<string, ToolProperty> Properties { get; set; }

        /// <summary>The names of parameters that must be supplied by the caller.</summary>
        [JsonProperty("required")]
        public List<string> Required { get; set; }

        /// <summary>Initializes a schema with type <c>"object"</c> and empty properties and required lists.</summary>
        public ToolInputSchema()
        {
            // MCP tool schemas describe arguments as a JSON object, so every schema starts as type
            // "object".
            Type = "object";
            Properties = new Dictionary<string, ToolProperty>();
            // An empty required list is serialized as [] rather than omitted when the metadata is
            // produced.
            Required = new List<string>();
        }
    }
}

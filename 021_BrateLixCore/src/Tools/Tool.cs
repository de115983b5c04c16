using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BrateLix.Core.Tools
{
    /// <summary>
    /// A named, described MCP tool: its input schema plus the handler that runs it. Serializes to the
    /// MCP tool metadata shape (name, description, inputSchema); the handler is not serialized.
    /// </summary>
    public sealed class Tool
    {
        /// <summary>The tool's unique name, as advertised over the wire.</summary>
        [JsonProperty("name")]
        public string Name { get; set; }

        /// <summary>The tool's description, as advertised over the wire.</summary>
        [JsonProperty("description")]
        public string Description { get; set; }

        /// <summary>The JSON Schema describing the tool's arguments; maps to the wire's <c>inputSchema</c> property.</summary>
        [JsonProperty("inputSchema")]
        public ToolInputSchema InputSchema { get; set; }

        /// <summary>The function invoked with the call's arguments; never serialized.</summary>
        [JsonIgnore]
        public Func<JObject, ToolResult> Handler { get; set; }

        /// <summary>Invokes <see cref="Handler"/> with the given arguments, or an empty JSON object when none are provided.</summary>
        public ToolResult Execute(JObject args)
        {
            // Handlers always receive a non-null object, so a call sent with no arguments reaches
            // them as {}.
            return Handler(args ?? new JObject());
        }

        /// <summary>Serializes this tool's metadata view (dropping null values) into a JObject.</summary>
        public JObject ToMetadataJObject()
        {
            JsonSerializerSettings settings = new JsonSerializerSettings
            {
                NullValueHandling = NullValueHandling.Ignore
            };
            // Null-dropping applies to the whole tool tree, so properties with no default or
            // bounds are left out of the advertised schema.
            return JObject.FromObject(this, JsonSerializer.Create(settings));
        }
    }
}

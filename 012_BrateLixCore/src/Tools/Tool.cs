using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BrateLix.Core.Tools
{
    /// <summary>
    /// A single transport-neutral tool: its metadata plus an in-process handler that takes the
    /// raw JSON arguments and returns a <see cref="ToolResult"/>.
    /// </summary>
    public sealed class Tool
    {
        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("description")]
        public string Description { get; set; }

        [JsonProperty("inputSchema")]
        public ToolInputSchema InputSchema { get; set; }

        /// <summary>
        /// The handler is left out of the serialised metadata; only name, description and
        /// inputSchema are sent.
        /// </summary>
        [JsonIgnore]
        public System.Func<JObject, ToolResult> Handler { get; set; }

        /// <summary>Run the handler, substituting an empty object for null arguments.</summary>
        public ToolResult Execute(JObject args)
        {
            // Handlers can assume a non-null JObject. The Args helpers still check for null as
            // well.
            return Handler(args ?? new JObject());
        }

        /// <summary>This tool's metadata as a JObject: inputSchema is included, handler is ignored.</summary>
        public JObject ToMetadataJObject()
        {
            // Null properties are dropped, so absent optional schema fields do not appear as
            // explicit nulls.
            var settings = new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore };
            return JObject.FromObject(this, JsonSerializer.Create(settings));
        }
    }
}

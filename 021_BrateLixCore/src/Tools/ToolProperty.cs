using System.Collections.Generic;
using Newtonsoft.Json;

namespace BrateLix.Core.Tools
{
    /// <summary>
    /// The JSON Schema for a single input parameter; null-valued constraint fields are omitted when serialized.
    /// </summary>
    public sealed class ToolProperty
    {
        /// <summary>The JSON Schema type of the parameter, e.g. "string", "integer", or "array".</summary>
        [JsonProperty("type")]
        public string Type { get; set; }

        /// <summary>The human-readable description shown for this parameter.</summary>
        [JsonProperty("description", NullValueHandling = NullValueHandling.Ignore)]
        public string Description { get; set; }

        /// <summary>The allowed values when this parameter is an enum.</summary>
        [JsonProperty("enum", NullValueHandling = NullValueHandling.Ignore)]
        public IList<string> Enum { get; set; }

        /// <summary>The default value if the caller omits this parameter.</summary>
        [JsonProperty("default", NullValueHandling = NullValueHandling.Ignore)]
        public object Default { get; set; }

        /// <summary>The smallest allowed numeric value.</summary>
        [JsonProperty("minimum", NullValueHandling = NullValueHandling.Ignore)]
        public double? Minimum { get; set; }

        /// <summary>The largest allowed numeric value.</summary>
        [JsonProperty("maximum", NullValueHandling = NullValueHandling.Ignore)]
        public double? Maximum { get; set; }

        /// <summary>The schema of each element when this parameter is an array.</summary>
        [JsonProperty("items", NullValueHandling = NullValueHandling.Ignore)]
        public ToolProperty Items { get; set; }
    }
}

/*
 * Holds one shared Newtonsoft.Json configuration, and Serialize and Deserialize both go through
 * it, so reads and writes use the same shape: snake_case property names, nulls dropped, compact
 * output, and enums written as snake_case strings.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;

namespace BrateLix.Core.Json
{
    public static class OpenboxJson
    {
        /// <summary>
        /// Built once, the first time the class is used, and reused by every call; changing it
        /// changes every caller's output.
        /// </summary>
        public static JsonSerializerSettings Settings { get; } = CreateSettings();

        private static JsonSerializerSettings CreateSettings()
        {
            var resolver = new DefaultContractResolver
            {
                NamingStrategy = new SnakeCaseNamingStrategy()
            };

            // FloatFormatHandling.String writes NaN and Infinity as quoted strings instead of
            // failing. allowIntegerValues lets numeric enum values be read back.
            // NullValueHandling.Ignore makes null optional fields such as Order vanish from the
            // output rather than appear as null.
            return new JsonSerializerSettings
            {
                ContractResolver = resolver,
                NullValueHandling = NullValueHandling.Ignore,
                Formatting = Formatting.None,
                FloatFormatHandling = FloatFormatHandling.String,
                Converters =
                {
                    new StringEnumConverter(new SnakeCaseNamingStrategy(), allowIntegerValues: true)
                }
            };
        }

        public static string Serialize(object value)
        {
            return JsonConvert.SerializeObject(value, Settings);
        }

        public static T Deserialize<T>(string json)
        {
            return JsonConvert.DeserializeObject<T>(json, Settings);
        }
    }
}

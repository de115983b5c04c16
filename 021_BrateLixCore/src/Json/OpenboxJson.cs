using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;

namespace BrateLix.Core.Json
{
    // Shared snake_case + null-omission serializer: property names and
    // enum values are written in snake_case, and nulls are omitted rather
    // than emitted as explicit JSON null fields.
    public static class OpenboxJson
    {
        public static JsonSerializerSettings Settings { get; } = CreateSettings();

        private static JsonSerializerSettings CreateSettings()
        {
            var resolver = new DefaultContractResolver
            {
                NamingStrategy = new SnakeCaseNamingStrategy(),
            };
            // Nulls are dropped on the wire, so clients must treat a missing key as null.
            return new JsonSerializerSettings
            {
                ContractResolver = resolver,
                NullValueHandling = NullValueHandling.Ignore,
                Formatting = Formatting.None,
                Converters = { new StringEnumConverter(new SnakeCaseNamingStrategy(), allowIntegerValues: true) },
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

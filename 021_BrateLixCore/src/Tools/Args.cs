using System;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;

namespace BrateLix.Core.Tools
{
    /// <summary>
    /// Extraction helpers that walk an arguments <see cref="JObject"/>, throw <see cref="ToolArgumentException"/>
    /// on a required-but-missing or wrongly-typed value, and return <c>defaultValue</c> when an optional one is absent.
    /// </summary>
    public static class Args
    {
        /// <summary>
        /// Returns a required string parameter, throwing <see cref="ToolArgumentException"/> if it is missing or empty.
        /// </summary>
        public static string RequiredString(JObject args, string name)
        {
            // Null args, an absent key and an explicit JSON null all count as missing, so a caller
            // sending "model_path": null gets the same message as one that left it out.
            if (args == null || !args.TryGetValue(name, out JToken token) || token.Type == JTokenType.Null)
            {
                throw new ToolArgumentException("Missing required parameter: " + name);
            }

            // Non-string tokens are accepted and rendered with ToString, so a number like 42
            // becomes "42" rather than being rejected as the wrong type.
            string value = token.Type == JTokenType.String ? token.Value<string>() : token.ToString();
            // An empty string is rejected after conversion, so "" is treated exactly like an
            // absent value.
            if (string.IsNullOrEmpty(value))
            {
                throw new ToolArgumentException("Missing required parameter: " + name);
            }

            return value;
        }

        /// <summary>
        /// Returns an optional string parameter, or <paramref name="defaultValue"/> when absent or null.
        /// </summary>
        public static string OptionalString(JObject args, string name, string defaultValue = null)
        {
            if (args == null || !args.TryGetValue(name, out JToken token) || token.Type == JTokenType.Null)
            {
                return defaultValue;
            }

            // Unlike RequiredString, an empty string is returned as is here and does not fall back
            // to the default.
            return token.Type == JTokenType.String ? token.Value<string>() : token.ToString();
        }

        /// <summary>
        /// Returns an optional array-of-strings parameter, or <c>null</c> when absent or null, throwing
        /// <see cref="ToolArgumentException"/> if the value is present but is not a JSON array.
        /// </summary>
        public static List<string> OptionalStringList(JObject args, string name)
        {
            if (args == null || !args.TryGetValue(name, out JToken token) || token.Type == JTokenType.Null)
            {
                return null;
            }

            // A single string is not wrapped into a one-element list; anything other than a JSON
            // array is refused.
            if (!(token is JArray array))
            {
                throw new ToolArgumentException("Parameter '" + name + "' must be an array of strings.");
            }

            var list = new List<string>();
            foreach (JToken element in array)
            {
                // Non-string elements are stringified rather than rejected, and null elements
                // become Newtonsoft's rendering of a null token, not a C# null.
                list.Add(element.Type == JTokenType.String ? element.Value<string>() : element.ToString());
            }

            return list;
        }

        /// <summary>
        /// Returns an optional integer parameter, or <paramref name="defaultValue"/> when absent or null.
        /// </summary>
        public static int OptionalInt(JObject args, string name, int defaultValue)
        {
            if (args == null || !args.TryGetValue(name, out JToken token) || token.Type == JTokenType.Null)
            {
                return defaultValue;
            }

            try
            {
                // Conversion failures of any kind, including a string that is not a number or a
                // value outside the int range, are reported as the same argument error.
                return token.Value<int>();
            }
            catch (Exception)
            {
                throw new ToolArgumentException("Parameter '" + name + "' must be an integer.");
            }
        }

        /// <summary>
        /// Returns an optional boolean parameter, or <paramref name="defaultValue"/> when absent or null.
        /// </summary>
        public static bool OptionalBool(JObject args, string name, bool defaultValue)
        {
            if (args == null || !args.TryGetValue(name, out JToken token) || token.Type == JTokenType.Null)
            {
                return defaultValue;
            }

            try
            {
                // Any token that cannot convert to bool is rejected with a typed message instead
                // of surfacing the conversion exception.
                return token.Value<bool>();
            }
            catch (Exception)
            {
                throw new ToolArgumentException("Parameter '" + name + "' must be a boolean.");
            }
        }

        /// <summary>
        /// Returns an optional double parameter, or <paramref name="defaultValue"/> when absent or null.
        /// </summary>
        public static double OptionalDouble(JObject args, string name, double defaultValue)
        {
            if (args == null || !args.TryGetValue(name, out JToken token) || token.Type == JTokenType.Null)
            {
                return defaultValue;
            }

            try
            {
                // A numeric string or an integer token is accepted by the conversion; only
                // unconvertible tokens fail.
                return token.Value<double>();
            }
            catch (Exception)
            {
                throw new ToolArgumentException("Parameter '" + name + "' must be a number.");
            }
        }
    }
}

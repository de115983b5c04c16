/*
 * Reads named parameters from a tool's JSON argument object. Each reader treats a null object, a
 * missing key and a JSON null alike as absent. An absent parameter gives the default or null, or a
 * throw when it is required. A wrong shape or a failed conversion becomes a ToolArgumentException.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;

namespace BrateLix.Core.Tools
{
    public static class Args
    {
        public static string RequiredString(JObject args, string name)
        {
            JToken t;
            if (args == null || !args.TryGetValue(name, out t) || t.Type == JTokenType.Null)
                throw new ToolArgumentException("Missing required parameter: " + name);
            // A non-string token is kept as its JSON text, so a number 5 yields "5" rather than an
            // error.
            var s = t.Type == JTokenType.String ? t.Value<string>() : t.ToString();
            // An empty string counts as missing; a string of only whitespace still passes.
            if (string.IsNullOrEmpty(s))
                throw new ToolArgumentException("Missing required parameter: " + name);
            return s;
        }

        public static string OptionalString(JObject args, string name, string defaultValue = null)
        {
            JToken t;
            if (args == null || !args.TryGetValue(name, out t) || t.Type == JTokenType.Null)
                return defaultValue;
            // Unlike the required reader, an empty string is returned as it is, not replaced by
            // the default.
            return t.Type == JTokenType.String ? t.Value<string>() : t.ToString();
        }

        public static List<string> OptionalStringList(JObject args, string name)
        {
            JToken t;
            if (args == null || !args.TryGetValue(name, out t) || t.Type == JTokenType.Null)
                return null;
            var arr = t as JArray;
            // Only a JSON array is accepted, so a single string is refused rather than wrapped; an
            // empty array gives an empty list, not null.
            if (arr == null)
                throw new ToolArgumentException("Parameter '" + name + "' must be an array of strings.");
            var list = new List<string>();
            foreach (var el in arr)
                list.Add(el.Type == JTokenType.String ? el.Value<string>() : el.ToString());
            return list;
        }

        public static int OptionalInt(JObject args, string name, int defaultValue)
        {
            JToken t;
            if (args == null || !args.TryGetValue(name, out t) || t.Type == JTokenType.Null)
                return defaultValue;
            // Any conversion failure, such as a non-numeric string or a value beyond int range, is
            // reported as an argument error instead of escaping.
            try { return t.Value<int>(); }
            catch (Exception) { throw new ToolArgumentException("Parameter '" + name + "' must be an integer."); }
        }

        public static bool OptionalBool(JObject args, string name, bool defaultValue = false)
        {
            JToken t;
            if (args == null || !args.TryGetValue(name, out t) || t.Type == JTokenType.Null)
                return defaultValue;
            try { return t.Value<bool>(); }
            catch (Exception) { throw new ToolArgumentException("Parameter '" + name + "' must be a boolean."); }
        }

        public static double OptionalDouble(JObject args, string name, double defaultValue)
        {
            JToken t;
            if (args == null || !args.TryGetValue(name, out t) || t.Type == JTokenType.Null)
                return defaultValue;
            try { return t.Value<double>(); }
            catch (Exception) { throw new ToolArgumentException("Parameter '" + name + "' must be a number."); }
        }
    }
}

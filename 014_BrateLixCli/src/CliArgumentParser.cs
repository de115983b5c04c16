/*
 * Turns a command line into the verb's tool and a JSON arguments object. Parse takes the first
 * token as the verb and resolves it against the registry, reading dashes as underscores;
 * ParseRemaining then walks the rest. Tokens starting with "--" become schema properties through
 * ConsumeOption, and other tokens fill the verb's positional property names in order. CoerceValue
 * converts every value according to the property's schema type. Every input problem surfaces as a
 * CliUsageException whose message lists the valid verbs or options.
 */
using System;
using System.Globalization;
using Newtonsoft.Json.Linq;
using BrateLix.Core.Tools;

namespace BrateLix.Cli
{
    internal static class CliArgumentParser
    {
        /// <summary>
        /// The tool out parameter is assigned before the unknown-verb check, so when that check
        /// throws, tool holds null. Only the tokens after the verb are parsed against the tool:
        /// ["diff","a","b"] parses ["a","b"] against the diff tool.
        /// </summary>
        internal static JObject Parse(ToolRegistry registry, string[] args, out Tool tool)
        {
            if (args == null || args.Length == 0)
            {
                throw new CliUsageException("Missing verb. " + FormatVerbList(registry));
            }

            var verbToken = args[0];
            tool = ResolveVerb(registry, verbToken);
            if (tool == null)
            {
                throw new CliUsageException("Unknown verb '" + verbToken + "'. " + FormatVerbList(registry));
            }

            // Copying from index 1 drops the verb. For a one-token command, rest is empty and the
            // result is an empty JSON object.
            var rest = new string[args.Length - 1];
            Array.Copy(args, 1, rest, 0, rest.Length);
            return ParseRemaining(tool, rest);
        }

        private static Tool ResolveVerb(ToolRegistry registry, string verbToken)
        {
            // A null or empty token resolves to no tool, so Parse reports it as an unknown verb.
            if (string.IsNullOrEmpty(verbToken))
            {
                return null;
            }

            // run-with-json-tree -> run_with_json_tree.
            var normalized = verbToken.Replace('-', '_');
            return registry.GetByName(normalized);
        }

        private static string FormatVerbList(ToolRegistry registry)
        {
            // Joins every registered tool name with ", " in the order registry.All yields them, so
            // the list can be appended to a verb error.
            var builder = new System.Text.StringBuilder("Available verbs: ");
            var first = true;
            foreach (var tool in registry.All)
            {
                if (!first)
                {
                    builder.Append(", ");
                }
                builder.Append(tool.Name);
                first = false;
            }
            return builder.ToString();
        }

        /// <summary>
        /// Walks the tokens with a manual index because an option may use one or two tokens;
        /// ConsumeOption returns the index where the loop resumes. Positional slots are filled left
        /// to right. A repeated option overwrites its earlier value in result.
        /// </summary>
        private static JObject ParseRemaining(Tool tool, string[] args)
        {
            var result = new JObject();

            // Verbs whose leading positional(s) target named schema properties are listed in
            // GetPositionalNames so the schema doesn't have to learn about positional syntax.
            // Anything not listed treats the first positional as `model_path`.
            var positionalNames = GetPositionalNames(tool.Name);
            var positionalIndex = 0;

            var i = 0;
            while (i < args.Length)
            {
                var arg = args[i];

                // The shared `--json` switch is a no-op in a CLI context (the CLI always prints JSON);
                // accept it silently so callers can pass the same flags they pass to the MCP server.
                if (string.Equals(arg, "--json", StringComparison.OrdinalIgnoreCase))
                {
                    i++;
                    continue;
                }

                // Options are tested before positionals, so a token such as "-x", or a bare "--",
                // is taken as a positional value.
                if (IsOptionToken(arg))
                {
                    i = ConsumeOption(tool, args, i, result);
                    continue;
                }

                // positional
                if (positionalIndex >= positionalNames.Length)
                {
                    // A verb with no positionals, such as library_add, rejects its first
                    // non-option token here; diff rejects its third.
                    throw new CliUsageException(
                        "Unexpected extra argument '" + arg + "' for verb '" + tool.Name + "'.");
                }

                var propertyName = positionalNames[positionalIndex];
                positionalIndex++;

                ToolProperty propertyDef;
                // A positional name missing from the schema is still accepted, and its value is
                // stored as a plain string.
                if (!tool.InputSchema.Properties.TryGetValue(propertyName, out propertyDef))
                {
                    propertyDef = new ToolProperty { Type = "string" };
                }

                result[propertyName] = CoerceValue(propertyName, propertyDef, arg);
                i++;
            }

            return result;
        }

        /// <summary>
        /// Returns the index of the next unread token. That is index + 1 when the option stands
        /// alone as a boolean true, and index + 2 when it took the following token as its value.
        /// The option name is lowercased and its dashes become underscores, so --Model-Path looks
        /// up model_path; the schema lookup itself is exact.
        /// </summary>
        private static int ConsumeOption(Tool tool, string[] args, int index, JObject result)
        {
            var rawName = args[index];
            var dashed = rawName.Substring(2);
            if (string.IsNullOrEmpty(dashed))
            {
                throw new CliUsageException("Invalid option '" + rawName + "' for verb '" + tool.Name + "'.");
            }

            var propertyName = KebabToSnake(dashed);
            ToolProperty propertyDef;
            if (!tool.InputSchema.Properties.TryGetValue(propertyName, out propertyDef))
            {
                throw new CliUsageException(
                    "Unknown option --" + dashed + " for verb " + tool.Name
                        + "; valid options: " + FormatOptionList(tool));
            }

            // Boolean properties: allow the bare `--strict` switch (meaning true), or `--strict false`
            // when the next token isn't another option and parses as a bool. Otherwise the switch
            // counts as true and the next token is left for the loop (e.g. `--strict --exit-code`
            // consumes `--strict` as `true` and lets `--exit-code` re-enter the loop as an option).
            var isBool = string.Equals(propertyDef.Type, "boolean", StringComparison.OrdinalIgnoreCase);
            var hasNext = index + 1 < args.Length;
            var nextIsOption = hasNext && IsOptionToken(args[index + 1]);

            string rawValue;
            int nextIndex;

            // Examples: ["--strict"] gives true and returns 1. ["--strict","false"] gives false
            // and returns 2. ["--strict","a.obx"] gives true and returns 1, leaving a.obx to fill
            // a positional.
            if (isBool && (!hasNext || nextIsOption || !TryParseBool(args[index + 1], out var _)))
            {
                rawValue = "true";
                nextIndex = index + 1;
            }
            else
            {
                // A non-boolean option always takes the next token, even one that starts with
                // "--". So "--name --strict" stores the text "--strict" as the name.
                if (!hasNext)
                {
                    throw new CliUsageException(
                        "Option --" + dashed + " for verb " + tool.Name + " requires a value.");
                }

                rawValue = args[index + 1];
                nextIndex = index + 2;
            }

            result[propertyName] = CoerceValue(propertyName, propertyDef, rawValue);
            return nextIndex;
        }

        /// <summary>
        /// Maps a verb to the schema properties its positionals fill, in order, comparing the name
        /// without regard to case. Any verb not named here gets a single model_path slot.
        /// </summary>
        private static string[] GetPositionalNames(string verbName)
        {
            // diff takes two model paths as positionals (`diff a b`); library_add / library_search
            // take no positionals.
            if (string.Equals(verbName, "diff", StringComparison.OrdinalIgnoreCase))
            {
                return new[] { "model_path_a", "model_path_b" };
            }
            if (string.Equals(verbName, "library_add", StringComparison.OrdinalIgnoreCase)
                || string.Equals(verbName, "library_search", StringComparison.OrdinalIgnoreCase))
            {
                return new string[0];
            }
            return new[] { "model_path" };
        }

        /// <summary>
        /// Builds the option list for unknown-option errors from the schema's property keys in
        /// their stored order; model_path is shown as --model-path.
        /// </summary>
        private static string FormatOptionList(Tool tool)
        {
            var builder = new System.Text.StringBuilder();
            var first = true;
            foreach (var name in tool.InputSchema.Properties.Keys)
            {
                if (!first)
                {
                    builder.Append(", ");
                }
                builder.Append("--").Append(SnakeToKebab(name));
                first = false;
            }
            return builder.ToString();
        }

        /// <summary>
        /// Dispatches on the schema type name, lowercased so "Integer" also matches. A null type,
        /// "string" and any unlisted type keep the raw text as a JSON string.
        /// </summary>
        private static JToken CoerceValue(string propertyName, ToolProperty property, string rawValue)
        {
            var type = (property.Type ?? "string").ToLowerInvariant();

            switch (type)
            {
                case "array":
                    return CoerceArray(rawValue);
                case "integer":
                    return CoerceInteger(propertyName, rawValue);
                case "number":
                    return CoerceNumber(propertyName, rawValue);
                case "boolean":
                    return CoerceBoolean(propertyName, rawValue);
                case "object":
                    return CoerceObject(propertyName, rawValue);
                default:
                    return new JValue(rawValue);
            }
        }

        /// <summary>
        /// Splits on commas without trimming and keeps empty parts. "a,b" gives ["a","b"], "a,,b"
        /// gives ["a","","b"], and an empty value gives an empty array. Every element stays a
        /// string.
        /// </summary>
        private static JArray CoerceArray(string rawValue)
        {
            var array = new JArray();
            if (string.IsNullOrEmpty(rawValue))
            {
                return array;
            }

            foreach (var part in rawValue.Split(','))
            {
                array.Add(new JValue(part));
            }
            return array;
        }

        /// <summary>
        /// Parses into a long under the invariant culture, allowing surrounding whitespace and a
        /// leading sign. "1.5", "1,000" and values outside the long range all fail with a usage
        /// error.
        /// </summary>
        private static JToken CoerceInteger(string propertyName, string rawValue)
        {
            long parsed;
            if (!long.TryParse(rawValue, NumberStyles.Integer, CultureInfo.InvariantCulture, out parsed))
            {
                throw new CliUsageException(
                    "Value '" + rawValue + "' for --" + SnakeToKebab(propertyName) + " must be an integer.");
            }
            return new JValue(parsed);
        }

        /// <summary>
        /// Accepts a decimal point and an exponent under the invariant culture, so "1e3" gives 1000
        /// and "0.5" gives 0.5 whatever the machine's locale. Thousands separators are rejected.
        /// </summary>
        private static JToken CoerceNumber(string propertyName, string rawValue)
        {
            double parsed;
            if (!double.TryParse(rawValue, NumberStyles.Float, CultureInfo.InvariantCulture, out parsed))
            {
                throw new CliUsageException(
                    "Value '" + rawValue + "' for --" + SnakeToKebab(propertyName) + " must be a number.");
            }
            return new JValue(parsed);
        }

        private static JToken CoerceBoolean(string propertyName, string rawValue)
        {
            bool parsed;
            if (!TryParseBool(rawValue, out parsed))
            {
                throw new CliUsageException(
                    "Value '" + rawValue + "' for --" + SnakeToKebab(propertyName)
                    + " must be a boolean.");
            }
            return new JValue(parsed);
        }

        /// <summary>
        /// Parses the raw text as inline JSON, for example {"a":1}. Any parse exception becomes a
        /// usage error whose message leaves out the parser's detail.
        /// </summary>
        private static JToken CoerceObject(string propertyName, string rawValue)
        {
            try
            {
                return JToken.Parse(rawValue);
            }
            catch (Exception)
            {
                throw new CliUsageException(
                    "Value for --" + SnakeToKebab(propertyName) + " must be valid inline JSON.");
            }
        }

        /// <summary>
        /// Accepts true or false in any letter case, and exactly "1" or "0". Anything else,
        /// including "yes" or null, returns false with value set to false. ConsumeOption relies on
        /// this to decide whether a boolean option takes the next token.
        /// </summary>
        private static bool TryParseBool(string rawValue, out bool value)
        {
            if (string.Equals(rawValue, "true", StringComparison.OrdinalIgnoreCase) || rawValue == "1")
            {
                value = true;
                return true;
            }
            if (string.Equals(rawValue, "false", StringComparison.OrdinalIgnoreCase) || rawValue == "0")
            {
                value = false;
                return true;
            }
            value = false;
            return false;
        }

        private static bool IsOptionToken(string arg)
        {
            // An option is "--" followed by at least one character; a bare "--" is not an option.
            return arg != null && arg.Length > 2 && arg.StartsWith("--", StringComparison.Ordinal);
        }

        /// <summary>
        /// Lowercases as well as converting dashes, so option matching ignores case while schema
        /// keys must be lowercase snake_case.
        /// </summary>
        private static string KebabToSnake(string value)
        {
            return value.Replace('-', '_').ToLowerInvariant();
        }

        /// <summary>
        /// Used only to render property names in messages: "model_path" is shown as "model-path".
        /// </summary>
        private static string SnakeToKebab(string value)
        {
            return value.Replace('_', '-');
        }
    }
}

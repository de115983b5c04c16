using System;
using Newtonsoft.Json.Linq;

namespace BrateLix.Core.Tools
{
    /// <summary>
    /// Fluent builder that assembles a <see cref="Tool"/> — its JSON Schema input schema and handler — for Openbox.
    /// </summary>
    public sealed class ToolBuilder
    {
        /// <summary>
        /// The builder holds one Tool instance, and Build returns that same instance, so a builder
        /// should not be reused after Build.
        /// </summary>
        private readonly Tool _tool;

        /// <summary>Starts a tool with the given name, description, and handler, with an empty input schema.</summary>
        public ToolBuilder(string name, string description, Func<JObject, ToolResult> handler)
        {
            _tool = new Tool
            {
                Name = name,
                Description = description,
                InputSchema = new ToolInputSchema(),
                Handler = handler
            };
        }

        /// <summary>Adds a property of the given JSON-Schema type; marks it required when <paramref name="required"/>.</summary>
        public ToolBuilder AddParameter(string name, string type, string description, bool required = false)
        {
            // Adding a property under an existing name replaces its schema, but a required flag
            // added earlier stays in the list.
            _tool.InputSchema.Properties[name] = new ToolProperty { Type = type, Description = description };
            if (required)
            {
                // Required names are appended without a duplicate check, so marking the same
                // parameter required twice lists it twice.
                _tool.InputSchema.Required.Add(name);
            }

            return this;
        }

        /// <summary>Adds a string property restricted to the given enum values, with an optional default.</summary>
        public ToolBuilder AddEnumParameter(string name, string[] values, string description, bool required = false, string defaultValue = null)
        {
            _tool.InputSchema.Properties[name] = new ToolProperty
            {
                Type = "string",
                Description = description,
                Enum = values,
                Default = defaultValue
            };
            if (required)
            {
                _tool.InputSchema.Required.Add(name);
            }

            return this;
        }

        /// <summary>Adds an integer property with optional minimum, maximum, and default bounds.</summary>
        public ToolBuilder AddIntegerParameter(string name, string description, bool required = false, int? minimum = null, int? maximum = null, int? defaultValue = null)
        {
            _tool.InputSchema.Properties[name] = new ToolProperty
            {
                Type = "integer",
                Description = description,
                Minimum = minimum,
                Maximum = maximum,
                Default = defaultValue
            };
            if (required)
            {
                _tool.InputSchema.Required.Add(name);
            }

            return this;
        }

        /// <summary>Adds a numeric property with optional minimum, maximum, and default bounds.</summary>
        public ToolBuilder AddNumberParameter(string name, string description, bool required = false, double? minimum = null, double? maximum = null, double? defaultValue = null)
        {
            _tool.InputSchema.Properties[name] = new ToolProperty
            {
                Type = "number",
                Description = description,
                Minimum = minimum,
                Maximum = maximum,
                Default = defaultValue
            };
            if (required)
            {
                _tool.InputSchema.Required.Add(name);
            }

            return this;
        }

        /// <summary>Adds a boolean property, with an optional default value.</summary>
        public ToolBuilder AddBooleanParameter(string name, string description, bool required = false, bool? defaultValue = null)
        {
            _tool.InputSchema.Properties[name] = new ToolProperty
            {
                Type = "boolean",
                Description = description,
                Default = defaultValue
            };
            if (required)
            {
                _tool.InputSchema.Required.Add(name);
            }

            return this;
        }

        /// <summary>Adds an array property whose items are of the given JSON-Schema type.</summary>
        public ToolBuilder AddArrayParameter(string name, string itemType, string description, bool required = false)
        {
            _tool.InputSchema.Properties[name] = new ToolProperty
            {
                Type = "array",
                Description = description,
                Items = new ToolProperty { Type = itemType }
            };
            if (required)
            {
                _tool.InputSchema.Required.Add(name);
            }

            return this;
        }

        /// <summary>Returns the assembled <see cref="Tool"/> for registration.</summary>
        public Tool Build()
        {
            return _tool;
        }
    }
}

using System;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;

namespace BrateLix.Core.Tools
{
    /// <summary>
    /// The catalog of tools the MCP server advertises: list them and look one up by name (case-insensitively).
    /// </summary>
    public sealed class ToolRegistry
    {
        private readonly List<Tool> _tools = new List<Tool>();

        /// <summary>Adds a tool to the registry, preserving registration order.</summary>
        public void Register(Tool tool)
        {
            _tools.Add(tool);
        }

        /// <summary>All registered tools, in registration order.</summary>
        public IReadOnlyList<Tool> All => _tools;

        /// <summary>Returns the tool with the given name (case-insensitive), or null if no tool matches.</summary>
        public Tool GetByName(string name)
        {
            foreach (Tool tool in _tools)
            {
                // Lookup ignores case, so two tools whose names differ only in case would shadow
                // each other and the first registered would win.
                if (string.Equals(tool.Name, name, StringComparison.OrdinalIgnoreCase))
                {
                    return tool;
                }
            }

            return null;
        }

        /// <summary>Returns all tools' metadata views as a JArray.</summary>
        public JArray ToMetadataArray()
        {
            // A new array is built on every call, so changes made to it never reach the registry.
            JArray array = new JArray();
            foreach (Tool tool in _tools)
            {
                array.Add(tool.ToMetadataJObject());
            }

            return array;
        }
    }
}

// Stand-in for AvalonEdit's syntax highlighting: a definition read from an .xshd file (its named colours and
// keyword lists) and the sections of a highlighted line. Compile-only as far as drawing goes: Mono has no WPF.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Linq;

namespace ICSharpCode.AvalonEdit.Highlighting
{
    public interface IHighlightingDefinition
    {
        string Name { get; }
        IEnumerable<HighlightingColor> NamedHighlightingColors { get; }
        HighlightingColor GetNamedColor(string name);
    }

    public interface IHighlightingDefinitionReferenceResolver
    {
        IHighlightingDefinition GetDefinition(string name);
    }

    public interface IHighlighter
    {
        HighlightedLine HighlightLine(int lineNumber);
    }

    public class HighlightingColor
    {
        public string Name { get; set; }
        public override string ToString() => Name;
    }

    public class HighlightedSection
    {
        public int Offset { get; set; }
        public int Length { get; set; }
        public HighlightingColor Color { get; set; }
    }

    public class HighlightedLine
    {
        public IList<HighlightedSection> Sections { get; } = new List<HighlightedSection>();
    }

    public sealed class HighlightingManager : IHighlightingDefinitionReferenceResolver
    {
        public static HighlightingManager Instance { get; } = new HighlightingManager();

        private readonly Dictionary<string, IHighlightingDefinition> _definitions = new Dictionary<string, IHighlightingDefinition>();

        /// <summary>
        /// The extensions are ignored in this stub, whereas AvalonEdit also maps each extension to
        /// the definition.
        /// </summary>
        public void RegisterHighlighting(string name, string[] extensions, IHighlightingDefinition definition) => _definitions[name] = definition;

        public IHighlightingDefinition GetDefinition(string name) => _definitions.TryGetValue(name, out var d) ? d : null;
    }
}

namespace ICSharpCode.AvalonEdit.Highlighting.Xshd
{
    /// <summary>Reads an .xshd (XML syntax highlighting definition): its name, named colours and keyword lists.</summary>
    public static class HighlightingLoader
    {
        public static IHighlightingDefinition Load(XmlReader reader, IHighlightingDefinitionReferenceResolver resolver)
        {
            // The resolver is ignored in this stub, whereas AvalonEdit uses it to resolve
            // references to other definitions. Only the name, the named colours and the keyword
            // lists are read here, whereas AvalonEdit builds the full rule sets and spans.
            var root = XDocument.Load(reader).Root ?? throw new XmlException("The highlighting definition is empty.");
            return new XshdDefinition(root);
        }

        private sealed class XshdDefinition : IHighlightingDefinition
        {
            private readonly Dictionary<string, HighlightingColor> _colors;

            public XshdDefinition(XElement root)
            {
                Name = (string)root.Attribute("name");
                _colors = root.Elements().Where(e => e.Name.LocalName == "Color")
                    .Select(e => new HighlightingColor { Name = (string)e.Attribute("name") })
                    .Where(c => c.Name != null)
                    .ToDictionary(c => c.Name);
                Keywords = root.Descendants().Where(e => e.Name.LocalName == "Keywords")
                    .ToDictionary(e => (string)e.Attribute("color") ?? string.Empty,
                                  e => e.Elements().Where(w => w.Name.LocalName == "Word").Select(w => w.Value).ToList(),
                                  StringComparer.Ordinal);
            }

            public string Name { get; }

            public Dictionary<string, List<string>> Keywords { get; }

            public IEnumerable<HighlightingColor> NamedHighlightingColors => _colors.Values;

            public HighlightingColor GetNamedColor(string name) => _colors.TryGetValue(name, out var c) ? c : null;
        }
    }
}

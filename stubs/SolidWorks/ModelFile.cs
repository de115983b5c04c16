// Part of the SolidWorks stand-in: the local file format of its models (plain XML in place of
// SolidWorks' own .sldprt/.sldasm/.slddrw format). PDM's stand-in reads custom properties and
// references from it, as PDM's data card and reference tree do.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using SolidWorks.Interop.swconst;

namespace SolidWorks.Interop.sldworks
{
    internal static class ModelFile
    {
        public static void Save(ModelDoc2 doc, string path)
        {
            var root = new XElement("Model",
                new XAttribute("type", (int)doc.DocType),
                new XAttribute("activeConfig", doc.ActiveConfig),
                doc.Configurations.Select(c => new XElement("Configuration", new XAttribute("name", c))),
                doc.Properties.SelectMany(p => p.Value.Select(v => new XElement("Property",
                    new XAttribute("config", p.Key), new XAttribute("name", v.Key), new XAttribute("value", v.Value)))),
                doc.Features.Select(f => new XElement("Feature",
                    new XAttribute("name", f.Name), new XAttribute("type", f.TypeName),
                    f.SuppressedIn.Select(c => new XElement("Suppressed", new XAttribute("config", c))),
                    f.Dimensions.Select(d => new XElement("Dimension",
                        new XAttribute("name", d.Name), new XAttribute("angular", d.Angular),
                        d.Values.Select(v => new XElement("Value", new XAttribute("config", v.Key), new XAttribute("value", v.Value))))))),
                doc.ComponentDefs.Select(c => new XElement("Component",
                    new XAttribute("path", c.Path), new XAttribute("instance", c.Instance),
                    new XAttribute("suppressed", c.Suppressed), new XAttribute("visible", c.Visible),
                    new XAttribute("excludeFromBOM", c.ExcludeFromBOM), new XAttribute("config", c.ReferencedConfiguration))),
                doc.References.Select(r => new XElement("Reference", new XAttribute("path", r))),
                doc.Storage.Select(s => new XElement("Storage", new XAttribute("name", s.Key), Convert.ToBase64String(s.Value))));
            new XDocument(root).Save(path);
        }

        public static ModelDoc2 Load(SldWorks app, string path)
        {
            var root = XDocument.Load(path).Root;
            var doc = ModelDoc2.Create(app, (swDocumentTypes_e)(int)root.Attribute("type"), path);
            app.Register(doc);
            doc.Configurations.Clear();
            doc.Configurations.AddRange(root.Elements("Configuration").Select(c => (string)c.Attribute("name")));
            doc.ActiveConfig = (string)root.Attribute("activeConfig");
            foreach (var p in root.Elements("Property"))
                doc.Extension.CustomPropertyManager((string)p.Attribute("config")).Add2((string)p.Attribute("name"), (int)swCustomInfoType_e.swCustomInfoText, (string)p.Attribute("value"));
            foreach (var f in root.Elements("Feature"))
            {
                var feature = doc.AddFeature((string)f.Attribute("name"), (string)f.Attribute("type"));
                foreach (var s in f.Elements("Suppressed")) feature.SuppressedIn.Add((string)s.Attribute("config"));
                foreach (var d in f.Elements("Dimension"))
                {
                    var dimension = feature.AddDimension((string)d.Attribute("name"), 0, (bool)d.Attribute("angular"));
                    foreach (var v in d.Elements("Value")) dimension.Values[(string)v.Attribute("config")] = (double)v.Attribute("value");
                }
            }
            foreach (var c in root.Elements("Component"))
            {
                var compPath = (string)c.Attribute("path");
                doc.ComponentDefs.Add(new ComponentDef
                {
                    Path = compPath, Model = app.LoadModel(compPath), Instance = (int)c.Attribute("instance"),
                    Suppressed = (bool)c.Attribute("suppressed"), Visible = (bool)c.Attribute("visible"),
                    ExcludeFromBOM = (bool)c.Attribute("excludeFromBOM"), ReferencedConfiguration = (string)c.Attribute("config")
                });
            }
            doc.References.AddRange(root.Elements("Reference").Select(r => (string)r.Attribute("path")));
            foreach (var s in root.Elements("Storage")) doc.Storage[(string)s.Attribute("name")] = Convert.FromBase64String(s.Value);
            return doc;
        }

        public static bool ReplaceReference(string path, string oldPath, string newPath)
        {
            var xdoc = XDocument.Load(path);
            var found = false;
            foreach (var e in xdoc.Root.Elements().Where(e => e.Name == "Component" || e.Name == "Reference"))
            {
                if (string.Equals((string)e.Attribute("path"), oldPath, StringComparison.OrdinalIgnoreCase))
                {
                    e.SetAttributeValue("path", newPath);
                    found = true;
                }
            }
            if (found) xdoc.Save(path);
            return found;
        }

        /// <summary>Custom properties (general and per configuration) of a model file, or none if it is no model.</summary>
        public static Dictionary<string, string> ReadProperties(string path)
        {
            // Values are merged into one set per file here: a general property (config "") always
            // wins, otherwise the first configuration that names it gives the value, so Mass=1 in
            // "A" and Mass=2 in "B" give 1, whereas PDM keeps variable values per configuration.
            var result = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (var p in TryRoot(path)?.Elements("Property") ?? Enumerable.Empty<XElement>())
                if ((string)p.Attribute("config") == "" || !result.ContainsKey((string)p.Attribute("name")))
                    result[(string)p.Attribute("name")] = (string)p.Attribute("value");
            return result;
        }

        /// <summary>Paths of the files a model file references (components, drawing views).</summary>
        public static List<string> ReadReferences(string path)
        {
            var root = TryRoot(path);
            if (root == null) return new List<string>();
            return root.Elements().Where(e => e.Name == "Component" || e.Name == "Reference").Select(e => (string)e.Attribute("path")).ToList();
        }

        /// <summary>
        /// A file that fails to load as XML, or whose root is not Model, counts as no model, so a
        /// real SolidWorks file yields no properties and no references here.
        /// </summary>
        private static XElement TryRoot(string path)
        {
            try
            {
                var root = XDocument.Load(path).Root;
                return root?.Name == "Model" ? root : null;
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}

// Stand-in for SolidWorks.Interop.sldworks (the SolidWorks API). SolidWorks itself is not
// rebuilt: models live in memory (dimensions, features, components, configurations, custom
// properties, third-party storage) and are saved to / opened from local files (ModelFile.cs).
// Only the members the add-in (005_TalteVan) calls, plus a few plainly marked set-up helpers
// (NewDocument, AddFeature, AddDimension, AddConfiguration, AddComponent5) for hosts and tests, and
// the add-ins' menu items (MenuItems), which a host picks and clicks.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices.ComTypes;
using SolidWorks.Interop.swconst;

namespace SolidWorks.Interop.sldworks
{
    public class SldWorks
    {
        private readonly List<ModelDoc2> _openDocs = new List<ModelDoc2>();
        private ModelDoc2 _activeDoc;

        public object ActiveDoc => _activeDoc;

        private Frame _frame;

        /// <summary>The main window: a hidden window of its own, so add-in forms can be parented to it.</summary>
        public object Frame() => _frame ?? (_frame = new Frame());

        /// <summary>Set-up helper as in SolidWorks: the template's extension gives the document type.</summary>
        public object NewDocument(string templateName, int paperSize, double width, double height)
        {
            var ext = Path.GetExtension(templateName ?? "").ToLowerInvariant();
            var type = ext.StartsWith(".asm") ? swDocumentTypes_e.swDocASSEMBLY
                : ext.StartsWith(".drw") ? swDocumentTypes_e.swDocDRAWING : swDocumentTypes_e.swDocPART;
            var doc = ModelDoc2.Create(this, type, "");
            _openDocs.Add(doc);
            _activeDoc = doc;
            return doc;
        }

        /// <summary>
        /// In this stub the configuration argument has no effect: the document opens in whatever
        /// configuration it was saved with. The type and options arguments are also ignored.
        /// SolidWorks, by contrast, opens the named configuration when one is given.
        /// </summary>
        public object OpenDoc6(string fileName, int type, int options, string configuration, ref int errors, ref int warnings)
        {
            errors = 0;
            warnings = 0;
            var doc = LoadModel(fileName);
            if (doc == null)
            {
                errors = 2; // swFileNotFoundError
                return null;
            }
            if (!_openDocs.Contains(doc)) _openDocs.Add(doc);
            _activeDoc = doc;
            return doc;
        }

        public void CloseDoc(string name)
        {
            var doc = FindOpen(name);
            if (doc == null) return;
            _openDocs.Remove(doc);
            if (_activeDoc == doc) _activeDoc = _openDocs.LastOrDefault();
        }

        /// <summary>Rewrites, in the closed file referencingDocument, every reference to oldFileName.</summary>
        public bool ReplaceReferencedDocument(string referencingDocument, string oldFileName, string newFileName)
        {
            if (!File.Exists(referencingDocument) || FindOpen(referencingDocument) != null) return false;
            return ModelFile.ReplaceReference(referencingDocument, oldFileName, newFileName);
        }

        internal ModelDoc2 FindOpen(string path)
        {
            return _openDocs.FirstOrDefault(d => string.Equals(d.GetPathName(), path, StringComparison.OrdinalIgnoreCase));
        }

        private readonly Dictionary<string, ModelDoc2> _loaded = new Dictionary<string, ModelDoc2>(StringComparer.OrdinalIgnoreCase);

        /// <summary>Open or referenced document of that path; loaded from its file the first time.</summary>
        internal ModelDoc2 LoadModel(string path)
        {
            if (string.IsNullOrEmpty(path)) return null;
            var open = FindOpen(path);
            if (open != null) return open;
            if (_loaded.TryGetValue(path, out var doc) && doc.GetPathName().Equals(path, StringComparison.OrdinalIgnoreCase)) return doc;
            if (!File.Exists(path)) return null;
            doc = ModelFile.Load(this, path);
            _loaded[path] = doc;
            return doc;
        }

        internal void Register(ModelDoc2 doc) => _loaded[doc.GetPathName()] = doc;

        private readonly Dictionary<int, object> _addins = new Dictionary<int, object>();

        /// <summary>The menu items the add-ins added, kept so a host can pick one and click it.</summary>
        public readonly List<AddinMenuItem> MenuItems = new List<AddinMenuItem>();

        /// <summary>The object whose methods the callbacks of the add-in with that cookie name.</summary>
        public bool SetAddinCallbackInfo2(long moduleHandle, object addinInstance, int cookie)
        {
            _addins[cookie] = addinInstance;
            return true;
        }

        /// <summary>Adds "item@menu" to the menus of that document type; its callback is a method of the add-in, called by name.</summary>
        public int AddMenuItem5(int documentType, int cookie, string menuItem, int position, string callbackFunction, string enableMethod, string hintString, string bitmapFileName)
        {
            if (!_addins.TryGetValue(cookie, out var addin)) return -1;
            MenuItems.Add(new AddinMenuItem(documentType, menuItem, hintString, addin, callbackFunction));
            return MenuItems.Count;
        }

        public bool RemoveMenu(int documentType, string menuItemString, string callbackFunction)
        {
            return MenuItems.RemoveAll(m => m.DocumentType == documentType && m.Text == menuItemString && m.Callback == callbackFunction) > 0;
        }
    }

    /// <summary>A menu item of an add-in (no SolidWorks API: the stand-in's view for hosts).</summary>
    public class AddinMenuItem
    {
        private readonly object _addin;

        internal AddinMenuItem(int documentType, string text, string hint, object addin, string callback)
        {
            DocumentType = documentType;
            Text = text;
            Hint = hint;
            _addin = addin;
            Callback = callback;
        }

        public int DocumentType { get; }
        public string Text { get; }
        public string Hint { get; }
        public string Callback { get; }

        /// <summary>As SolidWorks on a click: calls the callback method by its name on the add-in object.</summary>
        public void Click() => _addin.GetType().GetMethod(Callback).Invoke(_addin, null);
    }

    public class Frame
    {
        private readonly System.Windows.Forms.Form _window = new System.Windows.Forms.Form { Text = "SOLIDWORKS", ShowInTaskbar = false };

        public int GetHWnd() => _window.Handle.ToInt32();
    }

    public interface IModelDoc2
    {
        bool ForceRebuild3(bool topOnly);
    }

    public class ModelDoc2 : IModelDoc2
    {
        internal readonly SldWorks App;
        internal readonly swDocumentTypes_e DocType;
        internal string PathName;
        internal readonly List<Feature> Features = new List<Feature>();
        internal readonly List<string> Configurations = new List<string> { "Default" };
        internal string ActiveConfig = "Default";
        internal readonly Dictionary<string, Dictionary<string, string>> Properties = new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);
        internal readonly Dictionary<string, byte[]> Storage = new Dictionary<string, byte[]>();
        internal readonly List<ComponentDef> ComponentDefs = new List<ComponentDef>();
        internal readonly List<string> References = new List<string>();
        internal readonly SelectionMgr Selection;
        private readonly Dictionary<string, StorageStream> _openStorage = new Dictionary<string, StorageStream>();

        internal ModelDoc2(SldWorks app, swDocumentTypes_e type, string path)
        {
            App = app;
            DocType = type;
            PathName = path;
            Selection = new SelectionMgr(this);
        }

        internal static ModelDoc2 Create(SldWorks app, swDocumentTypes_e type, string path)
        {
            return type == swDocumentTypes_e.swDocASSEMBLY ? new AssemblyDoc(app, path)
                : type == swDocumentTypes_e.swDocPART ? new PartDoc(app, path) : new ModelDoc2(app, type, path);
        }

        /// <summary>File name without extension, as SolidWorks shows it in selection strings.</summary>
        internal string Title => Path.GetFileNameWithoutExtension(PathName);

        /// <summary>How many times the model was rebuilt.</summary>
        public int RebuildCount { get; private set; }

        public new int GetType() => (int)DocType;
        public string GetPathName() => PathName ?? "";
        public ModelDocExtension Extension => new ModelDocExtension(this);
        public object SelectionManager => Selection;
        public ConfigurationManager ConfigurationManager => new ConfigurationManager(this);
        public FeatureManager FeatureManager => new FeatureManager(this);

        public void ClearSelection2(bool all) => Selection.Items.Clear();

        /// <summary>
        /// In this stub, rebuilding only increments RebuildCount and always returns true; no
        /// feature or dimension is recomputed. SolidWorks regenerates the model and can report a
        /// failed rebuild.
        /// </summary>
        public bool ForceRebuild3(bool topOnly)
        {
            RebuildCount++;
            return true;
        }

        /// <summary>A dimension by its name, "D1@Boss-Extrude1" (also with "@Part1.Part" or "@Part1").</summary>
        public object Parameter(string name)
        {
            if (string.IsNullOrEmpty(name)) return null;
            var parts = name.Split('@');
            if (parts.Length < 2) return null;
            if (parts.Length > 2)
            {
                var owner = parts[2];
                var dot = owner.LastIndexOf('.');
                if (dot > 0) owner = owner.Substring(0, dot);
                if (parts.Length > 3 || !string.Equals(owner, Title, StringComparison.OrdinalIgnoreCase)) return null;
            }
            return FindDimension(parts[0], parts[1]);
        }

        internal Dimension FindDimension(string dimName, string featureName)
        {
            var feature = FindFeature(featureName);
            return feature?.Dimensions.FirstOrDefault(d => string.Equals(d.Name, dimName, StringComparison.OrdinalIgnoreCase));
        }

        internal Feature FindFeature(string name)
        {
            return Features.FirstOrDefault(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        public bool EditSuppress2() => SetSelectedSuppression(true);
        public bool EditUnsuppress2() => SetSelectedSuppression(false);

        private bool SetSelectedSuppression(bool suppress)
        {
            var done = false;
            foreach (var item in Selection.Items)
            {
                if (item.Object is Component2 comp && comp.Def != null)
                {
                    comp.Def.Suppressed = suppress;
                    done = true;
                }
                else if (item.Object is Feature feature)
                {
                    feature.SetSuppressed(suppress, feature.Owner.ActiveConfig);
                    done = true;
                }
            }
            return done;
        }

        public void HideComponent2() => SetSelectedVisibility(false);
        public void ShowComponent2() => SetSelectedVisibility(true);

        private void SetSelectedVisibility(bool visible)
        {
            foreach (var item in Selection.Items)
                if (item.Object is Component2 comp && comp.Def != null) comp.Def.Visible = visible;
        }

        public bool ShowConfiguration2(string configurationName)
        {
            var config = Configurations.FirstOrDefault(c => string.Equals(c, configurationName, StringComparison.OrdinalIgnoreCase));
            if (config == null) return false;
            ActiveConfig = config;
            return true;
        }

        public bool Save3(int options, ref int errors, ref int warnings)
        {
            errors = 0;
            warnings = 0;
            if (string.IsNullOrEmpty(PathName))
            {
                errors = (int)swFileSaveError_e.swFileNameEmpty;
                return false;
            }
            ModelFile.Save(this, PathName);
            foreach (var def in ComponentDefs)
                if (def.Model != null && !string.IsNullOrEmpty(def.Model.PathName)) def.Model.Save3(options, ref errors, ref warnings);
            return true;
        }

        public object IGet3rdPartyStorage(string streamName, bool isStoring)
        {
            if (_openStorage.ContainsKey(streamName)) return null;
            byte[] data = null;
            if (!isStoring && !Storage.TryGetValue(streamName, out data)) return null;
            var stream = new StorageStream(data, isStoring);
            _openStorage[streamName] = stream;
            return stream;
        }

        public bool IRelease3rdPartyStorage(string streamName)
        {
            if (!_openStorage.TryGetValue(streamName, out var stream)) return false;
            _openStorage.Remove(streamName);
            if (stream.IsStoring) Storage[streamName] = stream.ToArray();
            return true;
        }

        /// <summary>First feature of the FeatureManager tree, as in SolidWorks.</summary>
        public object FirstFeature() => Features.FirstOrDefault();

        // ---- set-up helpers of the stand-in (no SolidWorks API) ----

        public Feature AddFeature(string name, string typeName)
        {
            var feature = new Feature(this, name, typeName);
            Features.Add(feature);
            return feature;
        }

        /// <summary>Set-up helper with the name of SolidWorks' drawing call: a view of the model makes the drawing reference it.</summary>
        public object CreateDrawViewFromModelView3(string modelName, string viewName, double x, double y, double z)
        {
            if (!References.Contains(modelName)) References.Add(modelName);
            return modelName;
        }

        public void AddConfiguration(string name)
        {
            if (!Configurations.Contains(name)) Configurations.Add(name);
        }
    }

    public class PartDoc : ModelDoc2
    {
        internal PartDoc(SldWorks app, string path) : base(app, swDocumentTypes_e.swDocPART, path) { }

        public object FeatureByName(string name) => FindFeature(name);

        /// <summary>Inserts a library feature file: a feature of the file's name with the library's dimensions.</summary>
        public bool InsertLibraryFeature(string libFeatPartNameIn)
        {
            var library = App.LoadModel(libFeatPartNameIn);
            if (library == null) return false;
            var feature = AddFeature(library.Title, "LibraryFeature");
            foreach (var dimension in library.Features.SelectMany(f => f.Dimensions))
                feature.AddDimension(dimension.Name, dimension.ValueIn(library.ActiveConfig), dimension.Angular);
            return true;
        }
    }

    internal class ComponentDef
    {
        public string Path;
        public ModelDoc2 Model;
        public int Instance;
        public bool Suppressed;
        public bool Visible = true;
        public bool ExcludeFromBOM;
        public string ReferencedConfiguration = "Default";
    }

    public class AssemblyDoc : ModelDoc2
    {
        internal AssemblyDoc(SldWorks app, string path) : base(app, swDocumentTypes_e.swDocASSEMBLY, path) { }

        internal Component2 Root => new Component2(this, null, null);

        /// <summary>Set-up helper with the signature of SolidWorks' AddComponent5: adds the saved model as a top-level component.</summary>
        public Component2 AddComponent5(string compName, int configOption, string excludedComponents, bool useConfigForPartReferences, string configName, double x, double y, double z)
        {
            var model = App.LoadModel(compName);
            if (model == null) return null;
            var def = new ComponentDef { Path = compName, Model = model, Instance = NextInstance(compName) };
            if (!string.IsNullOrEmpty(configName)) def.ReferencedConfiguration = configName;
            ComponentDefs.Add(def);
            return new Component2(this, def, null);
        }

        internal int NextInstance(string path)
        {
            var name = System.IO.Path.GetFileNameWithoutExtension(path);
            var used = ComponentDefs.Where(d => string.Equals(System.IO.Path.GetFileNameWithoutExtension(d.Path), name, StringComparison.OrdinalIgnoreCase)).Select(d => d.Instance);
            return used.DefaultIfEmpty(0).Max() + 1;
        }

        internal IEnumerable<Component2> AllComponents(bool topLevelOnly)
        {
            var stack = new Stack<Component2>(Root.Children().Reverse());
            while (stack.Count > 0)
            {
                var comp = stack.Pop();
                yield return comp;
                if (!topLevelOnly)
                    foreach (var child in comp.Children().Reverse()) stack.Push(child);
            }
        }

        public object GetComponents(bool topLevelOnly) => AllComponents(topLevelOnly).Cast<object>().ToArray();

        public bool ReplaceComponents(string fileName, string configName, bool useConfigChoice, bool reattachMates)
        {
            var selected = Selection.Items.Select(i => i.Object).OfType<Component2>().Where(c => c.Def != null).ToList();
            if (selected.Count == 0) return false;
            var model = App.LoadModel(fileName);
            if (model == null) return false;
            foreach (var comp in selected)
            {
                var owner = comp.OwnerAssembly;
                comp.Def.Path = fileName;
                comp.Def.Instance = 0;
                comp.Def.Instance = owner.NextInstance(fileName);
                comp.Def.Model = model;
                comp.Def.ReferencedConfiguration = useConfigChoice && !string.IsNullOrEmpty(configName) ? configName : model.ActiveConfig;
            }
            return true;
        }

        /// <summary>
        /// In this stub the solving and featureDetails arguments are ignored. A suppression value
        /// of 0 marks the selected components suppressed, and any other value unsuppresses them.
        /// The new state applies to the component in every configuration of the assembly, whereas
        /// SolidWorks applies component settings per configuration.
        /// </summary>
        public bool CompConfigProperties4(int suppression, int solving, bool visibility, bool featureDetails, string useConfigName, bool excludeFromBOM)
        {
            var selected = Selection.Items.Select(i => i.Object).OfType<Component2>().Where(c => c.Def != null).ToList();
            if (selected.Count == 0) return false;
            foreach (var comp in selected)
            {
                var model = comp.Def.Model;
                if (!string.IsNullOrEmpty(useConfigName))
                {
                    if (model == null || !model.Configurations.Contains(useConfigName)) return false;
                    comp.Def.ReferencedConfiguration = useConfigName;
                }
                comp.Def.Suppressed = suppression == 0;
                comp.Def.Visible = visibility;
                comp.Def.ExcludeFromBOM = excludeFromBOM;
            }
            return true;
        }

        internal Component2 EditTarget;

        public void EditAssembly() => EditTarget = null;

        public int EditPart2(bool silent, bool allowReadOnly, ref int info)
        {
            var comp = Selection.Items.Select(i => i.Object).OfType<Component2>().FirstOrDefault();
            if (comp == null || comp.Def?.Model?.DocType != swDocumentTypes_e.swDocPART)
            {
                info = (int)swEditPartCommandStatus_e.swEditPartFailure;
                return info;
            }
            EditTarget = comp;
            info = (int)swEditPartCommandStatus_e.swEditPartSuccessful;
            return info;
        }
    }

    public class Component2
    {
        internal readonly ComponentDef Def;
        internal readonly ModelDoc2 Root;
        private readonly Component2 _parent;

        internal Component2(ModelDoc2 root, ComponentDef def, Component2 parent)
        {
            Root = root;
            Def = def;
            _parent = parent;
        }

        internal AssemblyDoc OwnerAssembly => _parent?.Def?.Model as AssemblyDoc ?? Root as AssemblyDoc;
        internal ModelDoc2 Model => Def == null ? Root : Def.Model;
        private string OwnName => Def == null ? Root.Title : $"{Path.GetFileNameWithoutExtension(Def.Path)}-{Def.Instance}";

        public string Name2 => _parent == null || _parent.Def == null ? OwnName : _parent.Name2 + "/" + OwnName;
        public string Name => Name2;
        public bool ExcludeFromBOM { get => Def != null && Def.ExcludeFromBOM; set { if (Def != null) Def.ExcludeFromBOM = value; } }
        public string ReferencedConfiguration => Def == null ? Root.ActiveConfig : Def.ReferencedConfiguration;
        public bool Visible => Def == null || Def.Visible;

        internal IEnumerable<Component2> Children()
        {
            if (Def != null && Def.Suppressed) return Enumerable.Empty<Component2>();
            if (!(Model is AssemblyDoc asm)) return Enumerable.Empty<Component2>();
            return asm.ComponentDefs.Select(d => new Component2(Root, d, this)).ToList();
        }

        public object GetChildren() => Children().Cast<object>().ToArray();
        public object GetModelDoc2() => Def != null && Def.Suppressed ? null : Model;
        public bool IsSuppressed() => Def != null && Def.Suppressed;
        public string GetPathName() => Def == null ? Root.GetPathName() : Def.Path;

        /// <summary>"Part1-1@Asm1"; below a subassembly "Sub-1@Asm1/Part1-1@Sub".</summary>
        public string GetSelectByIDString()
        {
            if (Def == null) return Root.Title;
            if (_parent == null || _parent.Def == null) return OwnName + "@" + Root.Title;
            return _parent.GetSelectByIDString() + "/" + OwnName + "@" + Path.GetFileNameWithoutExtension(_parent.Def.Path);
        }

        internal bool Matches(string selectString)
        {
            return string.Equals(selectString, GetSelectByIDString(), StringComparison.OrdinalIgnoreCase)
                || string.Equals(selectString, Name2, StringComparison.OrdinalIgnoreCase);
        }
    }

    public class ModelDocExtension
    {
        private readonly ModelDoc2 _doc;
        internal ModelDocExtension(ModelDoc2 doc) { _doc = doc; }

        public CustomPropertyManager CustomPropertyManager(string configName) => new CustomPropertyManager(_doc, configName ?? "");

        /// <summary>
        /// In this stub every target name gets the stub's own model file format, whatever the
        /// extension, and the version and exportData arguments are ignored. SolidWorks picks the
        /// export format, such as STEP or PDF, from the extension of the name. Apart from the Copy
        /// option the options are unused, so the document takes the new path unless that flag is
        /// set.
        /// </summary>
        public bool SaveAs(string name, int version, int options, object exportData, ref int errors, ref int warnings)
        {
            errors = 0;
            warnings = 0;
            if (string.IsNullOrEmpty(name))
            {
                errors = (int)swFileSaveError_e.swFileNameEmpty;
                return false;
            }
            var dir = Path.GetDirectoryName(Path.GetFullPath(name));
            if (!Directory.Exists(dir))
            {
                errors = (int)swFileSaveError_e.swGenericSaveError;
                return false;
            }
            ModelFile.Save(_doc, name);
            if ((options & (int)swSaveAsOptions_e.swSaveAsOptions_Copy) == 0)
            {
                _doc.PathName = name;
                _doc.App.Register(_doc);
            }
            return true;
        }

        /// <summary>Selects by SolidWorks' select-by-id name and type ("DIMENSION", "COMPONENT", "SKETCH", ...).</summary>
        public bool SelectByID2(string name, string type, double x, double y, double z, bool append, int mark, object callout, int selectOption)
        {
            if (!append) _doc.Selection.Items.Clear();
            if (string.IsNullOrEmpty(name)) return false;
            var item = Find(name, (type ?? "").ToUpperInvariant());
            if (item == null) return false;
            item.Mark = mark;
            _doc.Selection.Items.Add(item);
            return true;
        }

        private SelectionMgr.Item Find(string name, string type)
        {
            var asm = _doc as AssemblyDoc;
            if (type == "COMPONENT")
            {
                var comp = asm?.AllComponents(false).FirstOrDefault(c => c.Matches(name));
                return comp == null ? null : new SelectionMgr.Item(comp, swSelectType_e.swSelCOMPONENTS, comp);
            }
            var parts = name.Split('@');
            Component2 owner = null;
            ModelDoc2 model = _doc;
            int nameParts = type == "DIMENSION" ? 2 : 1;
            if (parts.Length < nameParts) return null;
            var rest = parts.Skip(nameParts).ToList();
            // A trailing segment naming this document ("@Asm1", "@Part1.Part") is dropped.
            if (rest.Count > 0 && IsThisDocument(rest[rest.Count - 1])) rest.RemoveAt(rest.Count - 1);
            if (rest.Count == 1 && asm != null)
            {
                owner = asm.AllComponents(false).FirstOrDefault(c => string.Equals(c.Name2, rest[0], StringComparison.OrdinalIgnoreCase));
                if (owner == null || owner.IsSuppressed()) return null;
                model = owner.Model;
            }
            else if (rest.Count > 0) return null;

            if (type == "DIMENSION")
            {
                var dimension = model.FindDimension(parts[0], parts[1]);
                return dimension == null ? null : new SelectionMgr.Item(new DisplayDimension(dimension), swSelectType_e.swSelDIMENSIONS, owner);
            }
            var feature = model.FindFeature(parts[0]);
            if (feature == null || !feature.FitsSelectionType(type)) return null;
            return new SelectionMgr.Item(feature, feature.SelectType, owner);
        }

        private bool IsThisDocument(string segment)
        {
            var dot = segment.LastIndexOf('.');
            if (dot > 0) segment = segment.Substring(0, dot);
            return string.Equals(segment, _doc.Title, StringComparison.OrdinalIgnoreCase);
        }
    }

    public class SelectionMgr
    {
        internal class Item
        {
            public readonly object Object;
            public readonly swSelectType_e Type;
            public readonly Component2 Component;
            public int Mark;
            public Item(object obj, swSelectType_e type, Component2 component) { Object = obj; Type = type; Component = component; }
        }

        internal readonly List<Item> Items = new List<Item>();
        private readonly ModelDoc2 _doc;
        internal SelectionMgr(ModelDoc2 doc) { _doc = doc; }

        private List<Item> Marked(int mark) => mark == -1 ? Items : Items.Where(i => i.Mark == mark).ToList();
        private Item At(int index, int mark)
        {
            var list = Marked(mark);
            return index >= 1 && index <= list.Count ? list[index - 1] : null;
        }

        public int GetSelectedObjectCount2(int mark) => Marked(mark).Count;
        public object GetSelectedObject6(int index, int mark) => At(index, mark)?.Object;
        public object GetSelectedObject5(int index) => At(index, -1)?.Object;
        public int GetSelectedObjectType3(int index, int mark) => (int)(At(index, mark)?.Type ?? swSelectType_e.swSelNOTHING);
        public Component2 GetSelectedObjectsComponent3(int index, int mark) => At(index, mark)?.Component;
    }

    public class CustomPropertyManager
    {
        private readonly ModelDoc2 _doc;
        private readonly string _config;
        internal CustomPropertyManager(ModelDoc2 doc, string config) { _doc = doc; _config = config; }

        private Dictionary<string, string> Props
        {
            get
            {
                if (!_doc.Properties.TryGetValue(_config, out var props))
                {
                    props = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                    _doc.Properties[_config] = props;
                }
                return props;
            }
        }

        public int Count => Props.Count;

        /// <summary>0 when added, 1 when the name exists already (its value is kept).</summary>
        public int Add2(string fieldName, int fieldType, string fieldValue)
        {
            if (string.IsNullOrEmpty(fieldName) || Props.ContainsKey(fieldName)) return 1;
            Props[fieldName] = fieldValue ?? "";
            return 0;
        }

        /// <summary>0 when set, 1 when the property does not exist.</summary>
        public int Set(string fieldName, string fieldValue)
        {
            if (fieldName == null || !Props.ContainsKey(fieldName)) return 1;
            Props[fieldName] = fieldValue ?? "";
            return 0;
        }

        /// <summary>
        /// In this stub the resolved value is always the same raw text as valOut, and useCached is
        /// ignored. SolidWorks evaluates links and expressions in the property text to produce the
        /// resolved value.
        /// </summary>
        public bool Get4(string fieldName, bool useCached, ref string valOut, ref string resolvedValOut)
        {
            if (fieldName != null && Props.TryGetValue(fieldName, out var value))
            {
                valOut = value;
                resolvedValOut = value;
                return true;
            }
            valOut = "";
            resolvedValOut = "";
            return false;
        }

        public int Delete(string fieldName) => fieldName != null && Props.Remove(fieldName) ? 0 : 1;

        public object GetNames() => Props.Count == 0 ? null : Props.Keys.ToArray();
    }

    public class ConfigurationManager
    {
        private readonly ModelDoc2 _doc;
        internal ConfigurationManager(ModelDoc2 doc) { _doc = doc; }
        public Configuration ActiveConfiguration => new Configuration(_doc, _doc.ActiveConfig);
    }

    public class Configuration
    {
        private readonly ModelDoc2 _doc;
        internal Configuration(ModelDoc2 doc, string name) { _doc = doc; Name = name; }
        public string Name { get; }

        /// <summary>The root component of the configuration (for a part, the part itself).</summary>
        public object GetRootComponent3(bool resolve)
        {
            return new Component2(_doc, null, null);
        }
    }

    public class FeatureManager
    {
        private readonly ModelDoc2 _doc;
        internal FeatureManager(ModelDoc2 doc) { _doc = doc; }

        public TreeControlItem GetFeatureTreeRootItem()
        {
            var children = new List<TreeControlItem>();
            foreach (var f in _doc.Features) children.Add(new TreeControlItem(swTreeControlItemType_e.swFeatureManagerItem_Feature, f, null));
            if (_doc is AssemblyDoc asm)
                foreach (var c in asm.Root.Children()) children.Add(new TreeControlItem(swTreeControlItemType_e.swFeatureManagerItem_Component, c, null));
            for (var i = 0; i < children.Count - 1; i++) children[i].Next = children[i + 1];
            return new TreeControlItem(0, _doc, children.FirstOrDefault());
        }
    }

    public class TreeControlItem
    {
        internal TreeControlItem Next;
        private readonly TreeControlItem _firstChild;

        internal TreeControlItem(swTreeControlItemType_e type, object obj, TreeControlItem firstChild)
        {
            ObjectType = (int)type;
            Object = obj;
            _firstChild = firstChild;
        }

        public int ObjectType { get; }
        public object Object { get; }
        public TreeControlItem GetFirstChild() => _firstChild;
        public TreeControlItem GetNext() => Next;
    }

    public class Feature
    {
        internal readonly ModelDoc2 Owner;
        internal readonly List<Dimension> Dimensions = new List<Dimension>();
        internal readonly HashSet<string> SuppressedIn = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        internal Feature(ModelDoc2 owner, string name, string typeName)
        {
            Owner = owner;
            Name = name;
            TypeName = typeName ?? "";
        }

        public string Name { get; set; }
        internal string TypeName { get; }

        public string GetTypeName2() => TypeName;
        public bool IsSuppressed() => SuppressedIn.Contains(Owner.ActiveConfig);

        internal void SetSuppressed(bool suppress, string config)
        {
            if (suppress) SuppressedIn.Add(config); else SuppressedIn.Remove(config);
        }

        /// <summary>
        /// In this stub any suppressionState other than swSuppressFeature unsuppresses only this
        /// feature. SolidWorks' unsuppress-dependent action also unsuppresses the features that
        /// depend on it.
        /// </summary>
        public bool SetSuppression2(int suppressionState, int configurationOption, object configurationNames)
        {
            var suppress = suppressionState == (int)swFeatureSuppressionAction_e.swSuppressFeature;
            IEnumerable<string> configs;
            if (configurationOption == (int)swInConfigurationOpts_e.swAllConfiguration) configs = Owner.Configurations;
            else if (configurationOption == (int)swInConfigurationOpts_e.swSpecifyConfiguration) configs = (configurationNames as IEnumerable<object> ?? Enumerable.Empty<object>()).Select(o => o.ToString());
            else configs = new[] { Owner.ActiveConfig };
            foreach (var c in configs) SetSuppressed(suppress, c);
            return true;
        }

        public object GetNextFeature()
        {
            var i = Owner.Features.IndexOf(this);
            return i >= 0 && i + 1 < Owner.Features.Count ? Owner.Features[i + 1] : null;
        }

        public object GetFirstDisplayDimension() => Dimensions.Count == 0 ? null : new DisplayDimension(Dimensions[0]);

        public object GetNextDisplayDimension(object displayDimension)
        {
            var i = Dimensions.IndexOf((displayDimension as DisplayDimension)?.Dim);
            return i >= 0 && i + 1 < Dimensions.Count ? new DisplayDimension(Dimensions[i + 1]) : null;
        }

        internal swSelectType_e SelectType
        {
            get
            {
                switch (TypeName)
                {
                    case "FtrFolder": return swSelectType_e.swSelFTRFOLDER;
                    case "ProfileFeature": return swSelectType_e.swSelSKETCHES;
                    case "MateGroup":
                    case "Mate": return swSelectType_e.swSelMATES;
                    case "LocalLPattern":
                    case "LocalCircularPattern": return swSelectType_e.swSelCOMPPATTERN;
                    default: return swSelectType_e.swSelBODYFEATURES;
                }
            }
        }

        internal bool FitsSelectionType(string type)
        {
            switch (type)
            {
                case "FTRFOLDER": return SelectType == swSelectType_e.swSelFTRFOLDER;
                case "SKETCH": return SelectType == swSelectType_e.swSelSKETCHES;
                case "MATE": return SelectType == swSelectType_e.swSelMATES;
                case "COMPPATTERN": return SelectType == swSelectType_e.swSelCOMPPATTERN;
                default: return SelectType == swSelectType_e.swSelBODYFEATURES;
            }
        }

        /// <summary>Set-up helper of the stand-in: a driving dimension in system units (metres, radians).</summary>
        public Dimension AddDimension(string name, double systemValue, bool angular = false)
        {
            var dimension = new Dimension(this, name, angular);
            dimension.Values[""] = systemValue;
            Dimensions.Add(dimension);
            return dimension;
        }
    }

    public interface IDimension
    {
        object GetSystemValue3(int whichConfigurations, object configNames);
        int SetSystemValue3(double newValue, int whichConfigurations, object configNames);
    }

    public class Dimension : IDimension
    {
        internal readonly Feature Feature;
        internal readonly bool Angular;
        /// <summary>Value per configuration; "" holds the value of configurations without their own.</summary>
        internal readonly Dictionary<string, double> Values = new Dictionary<string, double>(StringComparer.OrdinalIgnoreCase);

        internal Dimension(Feature feature, string name, bool angular)
        {
            Feature = feature;
            Name = name;
            Angular = angular;
        }

        public string Name { get; }
        public string FullName
        {
            get
            {
                var owner = Feature.Owner;
                var suffix = owner.DocType == swDocumentTypes_e.swDocASSEMBLY ? ".Assembly" : ".Part";
                return $"{Name}@{Feature.Name}@{owner.Title}{suffix}";
            }
        }

        public new int GetType() => (int)(Angular ? swDimensionParamType_e.swDimensionParamTypeDoubleAngular : swDimensionParamType_e.swDimensionParamTypeDoubleLinear);

        internal double ValueIn(string config) => Values.TryGetValue(config, out var v) ? v : Values[""];

        /// <summary>
        /// For any option except all configurations, this stub returns a one-element array holding
        /// the active configuration's value, and configNames is ignored. SolidWorks returns one
        /// value for each configuration named in configNames when the specific-configurations
        /// option is used.
        /// </summary>
        public object GetSystemValue3(int whichConfigurations, object configNames)
        {
            if (whichConfigurations == (int)swInConfigurationOpts_e.swAllConfiguration)
                return Feature.Owner.Configurations.Select(ValueIn).ToArray();
            return new[] { ValueIn(Feature.Owner.ActiveConfig) };
        }

        /// <summary>
        /// For any option except all configurations, this stub writes only the active
        /// configuration's value and ignores configNames. SolidWorks sets every configuration named
        /// in configNames when the specific-configurations option is used. Here the
        /// all-configurations option also drops every per-configuration value, so "" alone then
        /// holds the value. The method always returns 0.
        /// </summary>
        public int SetSystemValue3(double newValue, int whichConfigurations, object configNames)
        {
            if (whichConfigurations == (int)swSetValueInConfiguration_e.swSetValue_InAllConfigurations)
            {
                Values.Clear();
                Values[""] = newValue;
            }
            else Values[Feature.Owner.ActiveConfig] = newValue;
            return 0;
        }
    }

    public interface IDisplayDimension
    {
        Dimension GetDimension2(int index);
    }

    public class DisplayDimension : IDisplayDimension
    {
        internal readonly Dimension Dim;
        internal DisplayDimension(Dimension dimension) { Dim = dimension; }
        public Dimension GetDimension2(int index) => Dim;
    }

    /// <summary>The COM stream of a model's third-party storage.</summary>
    internal class StorageStream : IStream
    {
        private readonly MemoryStream _stream;
        public readonly bool IsStoring;

        public StorageStream(byte[] data, bool isStoring)
        {
            _stream = isStoring || data == null ? new MemoryStream() : new MemoryStream(data);
            IsStoring = isStoring;
        }

        public byte[] ToArray() => _stream.ToArray();

        public void Read(byte[] pv, int cb, IntPtr pcbRead)
        {
            var n = _stream.Read(pv, 0, Math.Min(cb, pv.Length));
            if (pcbRead != IntPtr.Zero) System.Runtime.InteropServices.Marshal.WriteInt32(pcbRead, n);
        }

        public void Write(byte[] pv, int cb, IntPtr pcbWritten)
        {
            if (!IsStoring) throw new IOException("The storage was opened for reading.");
            _stream.Write(pv, 0, cb);
            if (pcbWritten != IntPtr.Zero) System.Runtime.InteropServices.Marshal.WriteInt32(pcbWritten, cb);
        }

        public void Seek(long dlibMove, int dwOrigin, IntPtr plibNewPosition)
        {
            var pos = _stream.Seek(dlibMove, (SeekOrigin)dwOrigin);
            if (plibNewPosition != IntPtr.Zero) System.Runtime.InteropServices.Marshal.WriteInt64(plibNewPosition, pos);
        }

        public void SetSize(long libNewSize) => _stream.SetLength(libNewSize);

        public void Stat(out STATSTG pstatstg, int grfStatFlag)
        {
            pstatstg = new STATSTG { cbSize = _stream.Length, type = 2 };
        }

        public void CopyTo(IStream pstm, long cb, IntPtr pcbRead, IntPtr pcbWritten) => throw new NotSupportedException();
        public void Commit(int grfCommitFlags) { }
        public void Revert() => throw new NotSupportedException();
        public void LockRegion(long libOffset, long cb, int dwLockType) => throw new NotSupportedException();
        public void UnlockRegion(long libOffset, long cb, int dwLockType) => throw new NotSupportedException();
        public void Clone(out IStream ppstm) => throw new NotSupportedException();
    }
}

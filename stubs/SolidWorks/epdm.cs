// Stand-in for EPDM.Interop.epdm (the SolidWorks PDM client API). PDM's server is not rebuilt: a
// vault is a local folder, <EPDM_VAULTS>/<vault name> (EPDM_VAULTS: environment variable, else
// the user's local application data folder + "\EPDM"). Its database is <vault>\.pdm\index.xml
// (files, versions, variables, references, serial numbers); each checked-in version is kept
// under <vault>\.pdm\versions. Variables are taken from the SolidWorks custom properties of a file
// when it is added (the data card's mapping, name for name). Only members the add-in calls.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;
using SolidWorks.Interop.sldworks;

namespace EPDM.Interop.epdm
{
    public enum EdmSearchToken
    {
        Edmstk_FindFiles = 1,
        Edmstk_FindFolders = 2,
        Edmstk_Recursive = 3,
        Edmstk_AllVersions = 44
    }

    public struct EdmGetVarData
    {
        public int mlFileID;
        public int mlFolderID;
    }

    public interface IEdmPos5 { bool IsNull { get; } }

    public interface IEdmFolder5
    {
        int ID { get; }
        string LocalPath { get; }
        int AddFile(int hParentWnd, string bsSrcPath, string bsNewFileName, int lEdmAddFlags);
    }

    public interface IEdmSearchResult5
    {
        string Path { get; }
        int ID { get; }
        int ParentFolderID { get; }
    }

    public interface IEdmEnumeratorVersion5 { int VersionCount { get; } }

    public interface IEdmVariableValue6
    {
        string VariableName { get; }
        object GetValue(string bsCfgName);
    }

    public interface IEdmEnumeratorVariable5 { }

    public interface IEdmEnumeratorVariable7 : IEdmEnumeratorVariable5
    {
        void GetVersionVars(int lVersion, int lFolderID, out object[] ppoRetVars, out string[] ppoRetConfs, ref EdmGetVarData poRetDat);
    }

    public interface IEdmReference5
    {
        string FoundPath { get; }
        IEdmFile5 File { get; }
        int VersionRef { get; }
    }

    public interface IEdmReference7 : IEdmReference5
    {
        IEdmPos5 GetFirstParentPosition2(int lProjectID, bool bAllParents, int lFlags);
        IEdmReference5 GetNextParent(IEdmPos5 poPos);
    }

    public interface IEdmFile5
    {
        int ID { get; }
        string Name { get; }
        int CurrentVersion { get; }
        string LockedOnComputer { get; }
        int GetLocalVersionNo(int lFolderID);
        void GetFileCopy(int hParentWnd, object poVersionNoOrRevisionName, object poPathOrFolderID, int lEdmGetFlags, string bsNewName);
        IEdmEnumeratorVariable5 GetEnumeratorVariable(string bsCfgName);
        IEdmPos5 GetFirstFolderPosition();
        IEdmFolder5 GetNextFolder(IEdmPos5 poPos);
        IEdmReference5 GetReferenceTree(int lParentFolderID, int lProjectID = 0);
    }

    public interface IEdmSearch5
    {
        bool FindFiles { get; set; }
        bool FindFolders { get; set; }
        string FileName { get; set; }
        bool Recursive { get; set; }
        int StartFolderID { get; set; }
        IEdmSearchResult5 GetFirstResult();
        IEdmSearchResult5 GetNextResult();
    }

    public interface IEdmSearch6 : IEdmSearch5
    {
        void SetToken(EdmSearchToken eToken, object oValue);
        void AddVariable(object oVariableNameOrID, object oValue);
    }

    public interface IEdmVault7
    {
        IEdmFile5 GetFileFromPath(string bsPath, out IEdmFolder5 ppoRetParentFolder);
    }

    public interface IEdmSerNoGen6
    {
        string GenerateSerNo(string bsSerNoName, int lFolderID, string bsPath, int lFileID, int lProjectID, int lVariableID, int lConfigs);
    }

    public class EdmVault5 : IEdmVault7, IEdmSerNoGen6
    {
        private XDocument _index;
        private string _indexPath;

        public bool IsLoggedIn => _index != null;
        public string Name { get; private set; }
        public string RootFolderPath { get; private set; }

        public static string VaultsFolder
        {
            get
            {
                var folder = Environment.GetEnvironmentVariable("EPDM_VAULTS");
                return string.IsNullOrEmpty(folder)
                    ? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "EPDM") : folder;
            }
        }

        /// <summary>Logs in to the vault folder of that name; fails (COMException) if there is none.</summary>
        public void LoginAuto(string bsVaultName, int hParentWnd)
        {
            var root = Path.Combine(VaultsFolder, bsVaultName ?? "");
            if (string.IsNullOrEmpty(bsVaultName) || !Directory.Exists(root))
                throw new COMException("The vault '" + bsVaultName + "' was not found.", unchecked((int)0x80040234));
            Name = bsVaultName;
            RootFolderPath = Path.GetFullPath(root).TrimEnd(Path.DirectorySeparatorChar);
            _indexPath = Path.Combine(RootFolderPath, ".pdm", "index.xml");
            _index = File.Exists(_indexPath) ? XDocument.Load(_indexPath) : new XDocument(new XElement("Vault"));
        }

        internal XElement Index => _index.Root;
        internal void SaveIndex()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(_indexPath));
            _index.Save(_indexPath);
        }

        internal string Relative(string path)
        {
            var full = Path.GetFullPath(path).TrimEnd(Path.DirectorySeparatorChar);
            if (string.Equals(full, RootFolderPath, StringComparison.OrdinalIgnoreCase)) return "";
            var prefix = RootFolderPath + Path.DirectorySeparatorChar;
            return full.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) ? full.Substring(prefix.Length) : null;
        }

        internal string Local(string relative) => relative.Length == 0 ? RootFolderPath : Path.Combine(RootFolderPath, relative);

        private int NextId()
        {
            var id = (int?)Index.Attribute("nextId") ?? 1;
            Index.SetAttributeValue("nextId", id + 1);
            return id;
        }

        /// <summary>
        /// Unlike PDM, where folders already have database IDs, a folder that exists on disk under
        /// the vault gets an ID and an index entry the first time it is looked up here; a path
        /// outside the vault root gives null.
        /// </summary>
        public IEdmFolder5 GetFolderFromPath(string bsFolderPath)
        {
            CheckLogin();
            var rel = Relative(bsFolderPath);
            if (rel == null || !Directory.Exists(Local(rel))) return null;
            var e = Index.Elements("Folder").FirstOrDefault(f => string.Equals((string)f.Attribute("path"), rel, StringComparison.OrdinalIgnoreCase));
            if (e == null)
            {
                e = new XElement("Folder", new XAttribute("id", NextId()), new XAttribute("path", rel));
                Index.Add(e);
                SaveIndex();
            }
            return new VaultFolder(this, e);
        }

        internal VaultFolder FolderById(int id)
        {
            var e = Index.Elements("Folder").FirstOrDefault(f => (int)f.Attribute("id") == id);
            return e == null ? null : new VaultFolder(this, e);
        }

        internal IEnumerable<VaultFile> Files => Index.Elements("File").Select(e => new VaultFile(this, e)).ToList();

        internal VaultFile FileByPath(string path)
        {
            var rel = Relative(path);
            return rel == null ? null : Files.FirstOrDefault(f => string.Equals(f.Relative, rel, StringComparison.OrdinalIgnoreCase));
        }

        public IEdmFile5 GetFileFromPath(string bsPath, out IEdmFolder5 ppoRetParentFolder)
        {
            CheckLogin();
            var file = FileByPath(bsPath);
            ppoRetParentFolder = file == null ? null : GetFolderFromPath(Path.GetDirectoryName(file.LocalPath));
            return file;
        }

        public IEdmSearch5 CreateSearch()
        {
            CheckLogin();
            return new VaultSearch(this);
        }

        /// <summary>Next number of a serial number generator defined in the index: &lt;SerialNumber name="" format="{0:000000}" counter="0"/&gt;.</summary>
        public string GenerateSerNo(string bsSerNoName, int lFolderID, string bsPath, int lFileID, int lProjectID, int lVariableID, int lConfigs)
        {
            CheckLogin();
            var e = Index.Elements("SerialNumber").FirstOrDefault(s => string.Equals((string)s.Attribute("name"), bsSerNoName, StringComparison.OrdinalIgnoreCase));
            if (e == null) throw new COMException("The serial number '" + bsSerNoName + "' is not defined.", unchecked((int)0x8004020B));
            var counter = ((int?)e.Attribute("counter") ?? 0) + 1;
            e.SetAttributeValue("counter", counter);
            SaveIndex();
            return string.Format((string)e.Attribute("format") ?? "{0}", counter);
        }

        /// <summary>Adds (checks in) a file of the vault folder as a new file or a new version of it.</summary>
        internal int CheckIn(VaultFolder folder, string path)
        {
            var rel = Relative(path);
            if (rel == null || !File.Exists(path)) throw new COMException("The file is not in the vault: " + path);
            var file = FileByPath(path);
            XElement e;
            if (file == null)
            {
                e = new XElement("File", new XAttribute("id", NextId()), new XAttribute("path", rel), new XAttribute("folder", folder.ID));
                Index.Add(e);
            }
            else e = file.Element;
            var version = e.Elements("Version").Count() + 1;
            var v = new XElement("Version", new XAttribute("no", version));
            foreach (var p in ModelFile.ReadProperties(path)) v.Add(new XElement("Var", new XAttribute("name", p.Key), new XAttribute("value", p.Value)));
            foreach (var r in ModelFile.ReadReferences(path))
            {
                var child = FileByPath(r);
                v.Add(new XElement("Ref", new XAttribute("path", Relative(r) ?? r), new XAttribute("version", child?.CurrentVersion ?? 0)));
            }
            e.Add(v);
            e.SetAttributeValue("local", version);
            var store = Path.Combine(RootFolderPath, ".pdm", "versions", (string)e.Attribute("id"));
            Directory.CreateDirectory(store);
            File.Copy(path, Path.Combine(store, version.ToString()), true);
            SaveIndex();
            return (int)e.Attribute("id");
        }

        private void CheckLogin()
        {
            if (!IsLoggedIn) throw new COMException("Not logged in to a vault.");
        }
    }

    internal class VaultFolder : IEdmFolder5
    {
        private readonly EdmVault5 _vault;
        private readonly XElement _e;
        public VaultFolder(EdmVault5 vault, XElement e) { _vault = vault; _e = e; }
        public int ID => (int)_e.Attribute("id");
        public string LocalPath => _vault.Local((string)_e.Attribute("path"));
        /// <summary>
        /// hParentWnd and lEdmAddFlags are ignored here; a target that is already present is
        /// overwritten, and the file is checked in at once as a new version through CheckIn.
        /// </summary>
        public int AddFile(int hParentWnd, string bsSrcPath, string bsNewFileName, int lEdmAddFlags)
        {
            var target = Path.Combine(LocalPath, string.IsNullOrEmpty(bsNewFileName) ? Path.GetFileName(bsSrcPath) : bsNewFileName);
            if (!string.Equals(Path.GetFullPath(bsSrcPath), Path.GetFullPath(target), StringComparison.OrdinalIgnoreCase)) File.Copy(bsSrcPath, target, true);
            return _vault.CheckIn(this, target);
        }
    }

    internal class Pos : IEdmPos5
    {
        public List<object> Items = new List<object>();
        public int Index;
        public bool IsNull => Index >= Items.Count;
    }

    internal class VariableValue : IEdmVariableValue6
    {
        private readonly string _value;
        public VariableValue(string name, string value) { VariableName = name; _value = value; }
        public string VariableName { get; }
        public object GetValue(string bsCfgName) => _value;
    }

    internal class VaultFile : IEdmFile5, IEdmSearchResult5, IEdmEnumeratorVersion5, IEdmEnumeratorVariable7
    {
        private readonly EdmVault5 _vault;
        internal readonly XElement Element;
        public VaultFile(EdmVault5 vault, XElement e) { _vault = vault; Element = e; }

        internal string Relative => (string)Element.Attribute("path");
        internal string LocalPath => _vault.Local(Relative);
        public int ID => (int)Element.Attribute("id");
        public string Name => System.IO.Path.GetFileName(Relative);
        public string Path => LocalPath;
        public int ParentFolderID => (int)Element.Attribute("folder");
        public int CurrentVersion => Element.Elements("Version").Count();
        public int VersionCount => CurrentVersion;
        /// <summary>
        /// Always empty here, so no file ever reads as checked out, whereas PDM gives the name of
        /// the computer a file is checked out on.
        /// </summary>
        public string LockedOnComputer => "";

        internal XElement Version(int no) => Element.Elements("Version").FirstOrDefault(v => (int)v.Attribute("no") == no);
        internal string Variable(XElement version, string name) =>
            (string)version?.Elements("Var").FirstOrDefault(v => string.Equals((string)v.Attribute("name"), name, StringComparison.OrdinalIgnoreCase))?.Attribute("value");

        public int GetLocalVersionNo(int lFolderID) => File.Exists(LocalPath) ? (int?)Element.Attribute("local") ?? -1 : -1;

        /// <summary>
        /// Only version numbers work here: a revision name fails in Convert.ToInt32, and
        /// poPathOrFolderID and bsNewName are ignored, so the copy always goes to the file's own
        /// vault path, unlike PDM, which also accepts a revision name and a target path or folder
        /// ID; 0 still means the latest version.
        /// </summary>
        public void GetFileCopy(int hParentWnd, object poVersionNoOrRevisionName, object poPathOrFolderID, int lEdmGetFlags, string bsNewName)
        {
            var no = Convert.ToInt32(poVersionNoOrRevisionName);
            if (no == 0) no = CurrentVersion;
            if (Version(no) == null) throw new COMException("No such version: " + no);
            var stored = System.IO.Path.Combine(_vault.RootFolderPath, ".pdm", "versions", ID.ToString(), no.ToString());
            Directory.CreateDirectory(System.IO.Path.GetDirectoryName(LocalPath));
            File.Copy(stored, LocalPath, true);
            Element.SetAttributeValue("local", no);
            _vault.SaveIndex();
        }

        /// <summary>
        /// The configuration name is ignored, and the file is its own variable enumerator.
        /// </summary>
        public IEdmEnumeratorVariable5 GetEnumeratorVariable(string bsCfgName) => this;

        /// <summary>
        /// lFolderID is ignored here, "@" is the only configuration returned, and each value's
        /// GetValue gives the same text whatever configuration is asked, whereas PDM keeps values
        /// per configuration.
        /// </summary>
        public void GetVersionVars(int lVersion, int lFolderID, out object[] ppoRetVars, out string[] ppoRetConfs, ref EdmGetVarData poRetDat)
        {
            var v = Version(lVersion);
            ppoRetVars = v == null ? new object[0]
                : v.Elements("Var").Select(e => (object)new VariableValue((string)e.Attribute("name"), (string)e.Attribute("value"))).ToArray();
            ppoRetConfs = new[] { "@" };
            poRetDat.mlFileID = ID;
            poRetDat.mlFolderID = ParentFolderID;
        }

        /// <summary>
        /// Only the folder recorded at check-in is listed, while a PDM file shared into several
        /// folders lists each of them.
        /// </summary>
        public IEdmPos5 GetFirstFolderPosition()
        {
            var pos = new Pos();
            pos.Items.Add(_vault.FolderById(ParentFolderID));
            return pos;
        }

        public IEdmFolder5 GetNextFolder(IEdmPos5 poPos)
        {
            var pos = (Pos)poPos;
            return pos.IsNull ? null : (IEdmFolder5)pos.Items[pos.Index++];
        }

        public IEdmReference5 GetReferenceTree(int lParentFolderID, int lProjectID = 0) => new VaultReference(_vault, this, this, CurrentVersion);
    }

    /// <summary>A node of a file's reference tree; its parents are the files whose versions reference it.</summary>
    internal class VaultReference : IEdmReference7
    {
        private readonly EdmVault5 _vault;
        private readonly VaultFile _file;
        public VaultReference(EdmVault5 vault, VaultFile file, IEdmFile5 shown, int versionRef) { _vault = vault; _file = file; VersionRef = versionRef; }

        public string FoundPath => _file.LocalPath;
        public IEdmFile5 File => _file;
        public int VersionRef { get; }

        /// <summary>
        /// lProjectID, bAllParents and lFlags are ignored here: every file with any version that
        /// references this one is a parent, and its VersionRef is the highest such version, so
        /// references from versions 2 and 4 give 4.
        /// </summary>
        public IEdmPos5 GetFirstParentPosition2(int lProjectID, bool bAllParents, int lFlags)
        {
            var pos = new Pos();
            foreach (var parent in _vault.Files)
            {
                var referencing = parent.Element.Elements("Version")
                    .Where(v => v.Elements("Ref").Any(r => string.Equals((string)r.Attribute("path"), _file.Relative, StringComparison.OrdinalIgnoreCase)))
                    .Select(v => (int)v.Attribute("no")).ToList();
                if (referencing.Count > 0) pos.Items.Add(new VaultReference(_vault, parent, parent, referencing.Max()));
            }
            return pos;
        }

        public IEdmReference5 GetNextParent(IEdmPos5 poPos)
        {
            var pos = (Pos)poPos;
            return pos.IsNull ? null : (IEdmReference5)pos.Items[pos.Index++];
        }
    }

    internal class VaultSearch : IEdmSearch6
    {
        private readonly EdmVault5 _vault;
        private readonly List<KeyValuePair<string, string>> _variables = new List<KeyValuePair<string, string>>();
        private List<VaultFile> _results;
        private int _next;
        private bool _allVersions;

        public VaultSearch(EdmVault5 vault) { _vault = vault; }

        public bool FindFiles { get; set; } = true;
        public bool FindFolders { get; set; }
        public string FileName { get; set; } = "";
        public bool Recursive { get; set; } = true;
        public int StartFolderID { get; set; }

        public void SetToken(EdmSearchToken eToken, object oValue)
        {
            var on = Convert.ToBoolean(oValue);
            switch (eToken)
            {
                case EdmSearchToken.Edmstk_FindFiles: FindFiles = on; break;
                case EdmSearchToken.Edmstk_FindFolders: FindFolders = on; break;
                case EdmSearchToken.Edmstk_Recursive: Recursive = on; break;
                case EdmSearchToken.Edmstk_AllVersions: _allVersions = on; break;
            }
        }

        public void AddVariable(object oVariableNameOrID, object oValue) =>
            _variables.Add(new KeyValuePair<string, string>(Convert.ToString(oVariableNameOrID), Convert.ToString(oValue)));

        public IEdmSearchResult5 GetFirstResult()
        {
            // FindFolders is stored but never searched, so no folder is ever returned, unlike PDM,
            // which returns folders when that option is set.
            _results = FindFiles ? _vault.Files.Where(Matches).ToList() : new List<VaultFile>();
            _next = 0;
            return GetNextResult();
        }

        public IEdmSearchResult5 GetNextResult() => _results != null && _next < _results.Count ? _results[_next++] : null;

        private bool Matches(VaultFile file)
        {
            if (!string.IsNullOrEmpty(FileName) && !WildcardMatch(file.Name, FileName)) return false;
            if (StartFolderID != 0)
            {
                var start = _vault.FolderById(StartFolderID);
                if (start == null) return false;
                var dir = Path.GetDirectoryName(file.LocalPath);
                var inFolder = string.Equals(dir, start.LocalPath, StringComparison.OrdinalIgnoreCase);
                if (!inFolder && !(Recursive && dir.StartsWith(start.LocalPath + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase))) return false;
            }
            var versions = _allVersions ? file.Element.Elements("Version").ToList() : new List<XElement> { file.Version(file.CurrentVersion) };
            return _variables.All(v => versions.Any(ver => (file.Variable(ver, v.Key) ?? "").IndexOf(v.Value, StringComparison.OrdinalIgnoreCase) >= 0));
        }

        private static bool WildcardMatch(string name, string pattern)
        {
            var regex = "^" + System.Text.RegularExpressions.Regex.Escape(pattern).Replace(@"\*", ".*").Replace("%", ".*").Replace(@"\?", ".") + "$";
            return System.Text.RegularExpressions.Regex.IsMatch(name, regex, System.Text.RegularExpressions.RegexOptions.IgnoreCase);
        }
    }
}

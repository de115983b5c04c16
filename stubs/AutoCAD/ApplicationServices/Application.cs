// Stand-in for Autodesk.AutoCAD.ApplicationServices (AutoCAD .NET API): the host application, its open documents,
// system variables and dialogs. AutoCAD itself is not rebuilt: a run (a test or the example host) opens the drawings
// it needs with DocumentManager.Add and gives the editor's answers through Editor.Answers.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;

namespace Autodesk.AutoCAD.ApplicationServices
{
    using Autodesk.AutoCAD.ApplicationServices.Core;

    public enum DocumentLockMode { NotLocked = 0, AutoWrite = 1, Write = 2, ProtectedAutoWrite = 4, Read = 8, ExclusiveWrite = 16 }

    public class Document : IDisposable
    {
        internal Document(Database db, string name) { Database = db; Name = name; Editor = new Editor(this); }
        public Database Database { get; }
        public Editor Editor { get; }
        public string Name { get; set; }
        public bool IsActive => Application.DocumentManager.MdiActiveDocument == this;
        public bool IsReadOnly => false;
        public Hashtable UserData { get; } = new Hashtable();
        public DatabaseServices.TransactionManager TransactionManager => Database.TransactionManager;
        /// <summary>
        /// The lock returned holds nothing, and its Dispose does nothing. In AutoCAD the lock keeps
        /// the drawing from being changed from elsewhere until it is disposed, and failing to lock
        /// raises an error.
        /// </summary>
        public DocumentLock LockDocument() => new DocumentLock();
        public DocumentLock LockDocument(DocumentLockMode mode, string globalCommandName, string localCommandName, bool promptIfFails) => new DocumentLock();
        public DocumentLockMode LockMode() => DocumentLockMode.Write;
        /// <summary>The COM document object: this stand-in has no COM, so the document itself is handed on.</summary>
        public object GetAcadDocument() => this;
        /// <summary>
        /// The command is only written out as a message and is never run. AutoCAD queues the string
        /// on the document's command line.
        /// </summary>
        public void SendStringToExecute(string command, bool activate, bool wrapUpInactiveDoc, bool echoCommand) => Editor.WriteMessage(command);
        public void Dispose() { }
    }

    public delegate void DocumentCollectionEventHandler(object sender, DocumentCollectionEventArgs e);
    public class DocumentCollectionEventArgs : EventArgs { public DocumentCollectionEventArgs(Document d) { Document = d; } public Document Document { get; } }

    public class DocumentCollection : IEnumerable
    {
        private readonly List<Document> _docs = new List<Document>();
        private Document _active;
        public Document MdiActiveDocument
        {
            get => _active;
            set { _active = value; HostApplicationServices.WorkingDatabase = value?.Database; }
        }
        public Document CurrentDocument => _active;
        public int Count => _docs.Count;
        public bool DocumentActivationEnabled { get; set; } = true;
        /// <summary>Opens a drawing that is already in memory and makes it the active one.</summary>
        public Document Add(Database database, string name)
        {
            var d = new Document(database, name); _docs.Add(d); MdiActiveDocument = d; DocumentCreated?.Invoke(this, new DocumentCollectionEventArgs(d)); return d;
        }
        public event DocumentCollectionEventHandler DocumentCreated;
        /// <summary>
        /// The template name is ignored and a blank drawing is made. AutoCAD starts the new drawing
        /// from that template file.
        /// </summary>
        public Document Add(string template) => Add(new Database(true, false), "Drawing" + (_docs.Count + 1) + ".dwg");
        public void Close(Document doc) { _docs.Remove(doc); if (_active == doc) MdiActiveDocument = _docs.Count > 0 ? _docs[_docs.Count - 1] : null; }
        public Document GetDocument(Database db) => _docs.Find(d => d.Database == db);
        public IEnumerator GetEnumerator() => _docs.GetEnumerator();
    }

    public static class DocumentCollectionExtension
    {
        /// <summary>Opens a drawing file as a document (the stand-in reads no DWG: the drawing is empty) and makes it active.</summary>
        public static Document Open(this DocumentCollection documents, string fileName, bool forReadOnly)
        {
            // The forReadOnly argument is ignored, so the document opens writable and IsReadOnly
            // stays false. AutoCAD opens the drawing read-only when asked.
            var db = new Database(false, true);
            db.ReadDwgFile(fileName, FileOpenMode.OpenForReadAndAllShare, true, "");
            return documents.Add(db, fileName);
        }
    }

    /// <summary>The host application: documents, system variables and dialogs.</summary>
    public static class Application
    {
        private static readonly Dictionary<string, object> _sysVars = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
        {
            ["OSMODE"] = (short)4133, ["PICKFIRST"] = (short)1, ["CMDECHO"] = (short)1, ["DIMZIN"] = (short)8, ["LUPREC"] = (short)4,
            ["TEXTSIZE"] = 2.5, ["FILEDIA"] = (short)1, ["DYNMODE"] = 3, ["SELECTIONPREVIEW"] = (short)3, ["LOCALE"] = "ENU",
            ["PROJECTNAME"] = "", ["DWGPREFIX"] = "", ["PDMODE"] = 0, ["PDSIZE"] = 0.0, ["WIPEOUTFRAME"] = (short)1, ["ACADVER"] = "25.0s (stand-in)"
        };

        public static DocumentCollection DocumentManager { get; } = new DocumentCollection();

        /// <summary>Shows a dialog modally. A run without a person at the screen sets DialogHandler to answer it instead.</summary>
        public static Func<Form, DialogResult> DialogHandler { get; set; }

        public static DialogResult ShowModalDialog(Form formToShow) => DialogHandler != null ? DialogHandler(formToShow) : formToShow.ShowDialog();
        public static DialogResult ShowModalDialog(IWin32Window owner, Form formToShow) => ShowModalDialog(formToShow);
        public static DialogResult ShowModalDialog(IWin32Window owner, Form formToShow, bool persist) => ShowModalDialog(formToShow);
        public static void ShowModelessDialog(Form formToShow) { if (DialogHandler != null) DialogHandler(formToShow); else formToShow.Show(); }
        public static void ShowModelessDialog(IWin32Window owner, Form formToShow) => ShowModelessDialog(formToShow);
        public static void ShowModelessDialog(IWin32Window owner, Form formToShow, bool persist) => ShowModelessDialog(formToShow);
        /// <summary>
        /// The alert goes to the active editor as text, and is dropped when no document is open.
        /// AutoCAD shows a message box.
        /// </summary>
        public static void ShowAlertDialog(string message) => DocumentManager.MdiActiveDocument?.Editor.WriteMessage("\n[alert] " + message);

        /// <summary>CLAYER and CTAB follow the active drawing; the other variables are kept here.</summary>
        public static object GetSystemVariable(string name)
        {
            var db = DocumentManager.MdiActiveDocument?.Database;
            if (db != null && name.Equals("CLAYER", StringComparison.OrdinalIgnoreCase)) return ((LayerTableRecord)db.Clayer.GetObject(OpenMode.ForRead)).Name;
            if (db != null && name.Equals("CTAB", StringComparison.OrdinalIgnoreCase)) return LayoutManager.Current.CurrentLayout;
            if (db != null && name.Equals("DWGNAME", StringComparison.OrdinalIgnoreCase)) return System.IO.Path.GetFileName(DocumentManager.MdiActiveDocument.Name);
            if (db != null && name.Equals("TILEMODE", StringComparison.OrdinalIgnoreCase)) return (short)(db.TileMode ? 1 : 0);
            if (_sysVars.TryGetValue(name, out var v)) return v;
            throw new ArgumentException("Unknown system variable " + name);
        }

        public static void SetSystemVariable(string name, object value)
        {
            var db = DocumentManager.MdiActiveDocument?.Database;
            if (db != null && name.Equals("CLAYER", StringComparison.OrdinalIgnoreCase)) { db.Clayer = ((LayerTable)db.LayerTableId.GetObject(OpenMode.ForRead))[(string)value]; return; }
            if (db != null && name.Equals("CTAB", StringComparison.OrdinalIgnoreCase)) { LayoutManager.Current.CurrentLayout = (string)value; return; }
            if (_sysVars.TryGetValue(name, out var old) && old != null && value != null && old.GetType() != value.GetType() && value is IConvertible)
                value = Convert.ChangeType(value, old.GetType());
            _sysVars[name] = value;
        }

        public static object MainWindow => null;
        public static Version Version => new Version(25, 0);
        public static void UpdateScreen() { }
        /// <summary>
        /// Quit does nothing here. AutoCAD would close the application.
        /// </summary>
        public static void Quit() { }
        public static void AcquireFocus() { }
        public static event EventHandler Idle;
        internal static void RaiseIdle() => Idle?.Invoke(null, EventArgs.Empty);
    }
}

namespace Autodesk.AutoCAD.ApplicationServices.Core
{
    using System.Windows.Forms;

    /// <summary>Keeps the document locked for the command until disposed (one command runs at a time here).</summary>
    public class DocumentLock : IDisposable
    {
        public void Dispose() { }
    }

    /// <summary>The core (console) view of the same host application.</summary>
    public static class Application
    {
        public static DocumentCollection DocumentManager => ApplicationServices.Application.DocumentManager;
        public static object GetSystemVariable(string name) => ApplicationServices.Application.GetSystemVariable(name);
        public static void SetSystemVariable(string name, object value) => ApplicationServices.Application.SetSystemVariable(name, value);
        public static void ShowAlertDialog(string message) => ApplicationServices.Application.ShowAlertDialog(message);
        public static DialogResult ShowModalDialog(Form formToShow) => ApplicationServices.Application.ShowModalDialog(formToShow);
        public static void UpdateScreen() { }
    }
}

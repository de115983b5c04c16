using System.IO;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;

namespace MiteroTestEngine
{
    /// <summary>
    /// One in-drawing regression test: it runs in the drawing named DWGfileName (open and active
    /// when the test runs), and its result is compared with the reference drawing of the same name
    /// ending in "_done" (e.g. TextSum.dwg and TextSum_done.dwg), in Utilities.pathDWG.
    /// </summary>
    public abstract class TestTemplateClass
    {
        public string _TestName;
        public string _DWGfileName;
        public string _CompFileName;
        protected Document _doc;
        protected Database _db;
        protected Editor _ed;

        protected TestTemplateClass(string testName, string DWGfileName)
        {
            _TestName = testName;
            _DWGfileName = DWGfileName;
            _CompFileName = Path.GetFileNameWithoutExtension(DWGfileName) + "_done" + Path.GetExtension(DWGfileName);
            _doc = Application.DocumentManager.MdiActiveDocument;
            _db = _doc.Database;
            _ed = _doc.Editor;
        }

        public abstract void RunTest(out bool TestPassed, out string TestException);
    }
}

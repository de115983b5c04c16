using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace BrimeRix.Acad.Tools.Tools.CentralEventHandler
{
    /// <summary>
    /// The plug-in's reactors, added once at start (MyPlugin.Initialize) to every open drawing and
    /// to each drawing opened later: elevation labels are written again when they are moved.
    /// </summary>
    public static class CentralEventHandler
    {
        private static bool _initialized;

        public static void Init()
        {
            if (_initialized) return;
            _initialized = true;
            foreach (Document doc in Application.DocumentManager)
                AddReactors(doc.Database);
            Application.DocumentManager.DocumentCreated += (s, e) => AddReactors(e.Document.Database);
        }

        private static void AddReactors(Database db)
        {
            db.ObjectModified += Database_ObjectModified;
        }

        private static void Database_ObjectModified(object sender, ObjectEventArgs e)
        {
            if (GeneralSettings.GeneralSettings.DisableDynamicUpdates) return;
            if (e.DBObject is BlockReference br && !br.IsErased)
                LabelElevation.LabelElevation.UpdateLabel(br);
        }
    }
}

using System;
using System.IO;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using BrimeRix.ACADLib;

namespace MiteroTestEngine
{
    public static class Utilities
    {
        /// <summary>The test drawings and reference files (Tests/DWG under the install folder), with a closing separator.</summary>
        public static string pathDWG => Path.Combine(MiteroSetupUtils.InstallFolder, "Tests", "DWG") + Path.DirectorySeparatorChar;

        /// <summary>Where tests write their reports and files (Tests/Report under the install folder), with a closing separator.</summary>
        public static string pathReport => Path.Combine(MiteroSetupUtils.InstallFolder, "Tests", "Report") + Path.DirectorySeparatorChar;

        /// <summary>The object with the hexadecimal handle, in the given drawing or (null) the active one.</summary>
        public static ObjectId HandleToObjectId(string handle, Database db)
        {
            db = db ?? Application.DocumentManager.MdiActiveDocument.Database;
            return db.GetObjectId(false, new Handle(Convert.ToInt64(handle, 16)), 0);
        }
    }
}

using Autodesk.AutoCAD.ApplicationServices;

namespace Mitero.AutoCAD.Library
{
    public static class MiteroPrompts
    {
        /// <summary>Writes to the command line of the active drawing (nothing when no drawing is open).</summary>
        public static void WriteMessage(string message)
        {
            Application.DocumentManager.MdiActiveDocument?.Editor.WriteMessage(message);
        }
    }
}

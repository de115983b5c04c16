using System;
using System.Diagnostics;
using System.Linq;
using System.Windows.Forms;
using Mitero.Translations;

namespace BrimeRix.ACADLib
{
    public static class MiteroNetUtils
    {
        /// <summary>True when the form's title bar lies on one of the screens.</summary>
        public static bool IsOnScreen(this Form form)
        {
            var title = new System.Drawing.Rectangle(form.Left, form.Top, Math.Max(1, form.Width), 20);
            return Screen.AllScreens.Any(s => s.WorkingArea.IntersectsWith(title));
        }

        /// <summary>True when more than one AutoCAD (acad) process runs on this machine.</summary>
        public static bool IsSameAutoCADRunning()
        {
            return Process.GetProcessesByName("acad").Length > 1;
        }

        /// <summary>
        /// Opens a file, folder or link with the program the system gives for it. A failure is logged
        /// and reported on the command line instead of thrown.
        /// </summary>
        public static Process ProcessStartEx(string fileName, string arguments = "")
        {
            try
            {
                return Process.Start(new ProcessStartInfo(fileName, arguments) { UseShellExecute = true });
            }
            catch (Exception ex)
            {
                MiteroLogFile.WriteToLog("Cannot open " + fileName + ". " + ex.Message);
                Mitero.AutoCAD.Library.MiteroPrompts.WriteMessage("\n" + "Cannot open".Translate() + " " + fileName + ": " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Translates the texts of the menu group's ribbon tabs (whose Id holds the tab prefix) through
        /// the current language.
        /// </summary>
        public static void TranslateCUI(string menuGroup, string tabPrefix)
        {
            var ribbon = Autodesk.Windows.ComponentManager.Ribbon;
            if (ribbon == null) return;
            foreach (var tab in ribbon.Tabs)
            {
                if (tab.Id.Contains(tabPrefix)) tab.Title = tab.Title.Translate();
            }
        }
    }
}

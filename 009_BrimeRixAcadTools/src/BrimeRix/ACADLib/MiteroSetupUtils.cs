using System;
using System.IO;

namespace BrimeRix.ACADLib
{
    /// <summary>
    /// The folders of the installed tools: the install folder is the one that MITERO_HOME names, or
    /// else the folder of this assembly; languages and resources (drawings, templates) lie under it.
    /// </summary>
    public static class MiteroSetupUtils
    {
        public static string InstallFolder
        {
            get
            {
                var home = Environment.GetEnvironmentVariable("MITERO_HOME");
                return string.IsNullOrEmpty(home) ? Path.GetDirectoryName(typeof(MiteroSetupUtils).Assembly.Location) : home;
            }
        }

        public static string LanguageFolder => Path.Combine(InstallFolder, "Languages");

        public static string ResourcesFolder => Path.Combine(InstallFolder, "Resources");
    }
}

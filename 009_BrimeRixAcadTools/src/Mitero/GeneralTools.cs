using System;
using System.IO;

namespace Mitero
{
    /// <summary>
    /// Where the maker's tools keep the user's data (settings, logs): the Mitero folder in the
    /// user's application data, or the folder that the MITERO_DATA environment variable names.
    /// </summary>
    public static class GeneralTools
    {
        public static string dataPath()
        {
            var path = Environment.GetEnvironmentVariable("MITERO_DATA");
            if (string.IsNullOrEmpty(path))
            {
                path = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Mitero");
            }
            Directory.CreateDirectory(path);
            return path;
        }
    }
}

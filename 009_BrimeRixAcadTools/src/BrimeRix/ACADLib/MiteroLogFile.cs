using System;
using System.IO;

namespace BrimeRix.ACADLib
{
    /// <summary>The tools' log: lines with a time stamp in MiteroLog.txt in the user's data folder, written only while WriteLog is on.</summary>
    public static class MiteroLogFile
    {
        public static bool WriteLog { get; set; }

        public static string LogFileName => Path.Combine(Mitero.GeneralTools.dataPath(), "MiteroLog.txt");

        public static void WriteToLog(string message)
        {
            if (!WriteLog) return;
            try
            {
                File.AppendAllText(LogFileName, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + message + Environment.NewLine);
            }
            catch (IOException)
            {
            }
        }
    }
}

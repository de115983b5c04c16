using System;
using System.IO;
using System.Windows.Forms;
using Mitero.Library.XMLLib;
using Mitero.Translations;

namespace BrimeRix.ACADLib
{
    /// <summary>
    /// Settings of type T kept in an XML file. A plain name is a file in the user's data folder
    /// (Mitero.GeneralTools.dataPath); a name with a folder is used as it is. A missing or unreadable
    /// file gives the defaults of T. Settings for one user and key (the third constructor) go to a file
    /// of their own, named after the key.
    /// </summary>
    public class DefaultSettings<T> where T : new()
    {
        private readonly bool _showMessages;

        public string FileName { get; }

        public T Settings { get; set; }

        public DefaultSettings(string FileName) : this(FileName, true)
        {
        }

        public DefaultSettings(string FileName, bool showMessages)
        {
            _showMessages = showMessages;
            this.FileName = FullName(FileName);
            LoadSettings();
        }

        public DefaultSettings(string FileName, string DctKey, bool userSettings)
            : this(FileName + "_" + DctKey, true)
        {
        }

        private static string FullName(string name)
        {
            name = name.Replace('\\', Path.DirectorySeparatorChar);
            if (!Path.IsPathRooted(name)) name = Path.Combine(Mitero.GeneralTools.dataPath(), name);
            return name + ".xml";
        }

        public void LoadSettings()
        {
            Settings = new T();
            if (!File.Exists(FileName)) return;
            try
            {
                Settings = XmlFile.Load<T>(FileName);
            }
            catch (Exception ex)
            {
                MiteroLogFile.WriteToLog("Settings file " + FileName + " could not be read. " + ex.Message);
                if (_showMessages) MessageBox.Show("Settings file could not be read, defaults are used.".Translate() + "\n" + FileName);
            }
        }

        public void SaveSettings()
        {
            try
            {
                XmlFile.Save(Settings, FileName);
            }
            catch (Exception ex)
            {
                MiteroLogFile.WriteToLog("Settings file " + FileName + " could not be written. " + ex.Message);
                if (_showMessages) MessageBox.Show("Settings file could not be written.".Translate() + "\n" + FileName);
            }
        }

        public void ResetDefaultSettings()
        {
            Settings = new T();
            SaveSettings();
        }
    }
}

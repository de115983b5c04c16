using System;
using System.IO;
using System.Windows.Forms;
using Mitero.Library.XMLLib;
using Mitero.Translations;

namespace BrimeRix.ACADLib
{
    /// <summary>
    /// Settings of type T kept in a JSON file (public fields and properties; Newtonsoft.Json, whose
    /// [JsonConstructor] the settings classes use). A plain name is a file in the user's data folder
    /// (Mitero.GeneralTools.dataPath); a name with a folder is used as it is. A missing or unreadable
    /// file gives the defaults of T. Settings for one user and key (the third constructor) go to a file
    /// of their own, named after the key.
    /// </summary>
    public class DefaultSettings<T> where T : new()
    {
        private readonly bool _showMessages;

        // Lists and dictionaries that the constructor of T fills are replaced, not added to.
        private static readonly JsonSerializerSettings JsonOptions = new JsonSerializerSettings { ObjectCreationHandling = ObjectCreationHandling.Replace };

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
            return name + ".json";
        }

        public void LoadSettings()
        {
            Settings = new T();
            if (!File.Exists(FileName)) return;
            try
            {
                Settings = JsonConvert.DeserializeObject<T>(File.ReadAllText(FileName), JsonOptions) ?? new T();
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
                Directory.CreateDirectory(Path.GetDirectoryName(FileName));
                File.WriteAllText(FileName, JsonConvert.SerializeObject(Settings, Formatting.Indented, JsonOptions));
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

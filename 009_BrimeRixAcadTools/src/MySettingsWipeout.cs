/*
 * Opens a configuration file from the data folder and exposes one named section of it as the
 * polyline wipeout settings. Callers edit that section in memory and persist it with SaveSettings.
 */
using BrimeRix.Acad.Tools;
using System;
using System.Configuration;

namespace BrimeRix.Acad.Tools
{
    public class MySettingsWipeout
    {
        /// <summary>
        /// This field is static, so every instance shares the configuration opened last, and
        /// constructing a new instance replaces it for all of them.
        /// </summary>
        public static Configuration config;
        String ApplicationName;

        public MySettingsWipeout(string SettingsFileName)
        {
            // For a name "X" the file opened is "X.exe.config" in the data folder, and the section
            // used is "X.Settings".
            string path = System.IO.Path.Combine(Mitero.GeneralTools.dataPath(),
                                                    SettingsFileName + ".exe.config");
            config = ConfigurationManager.OpenMappedExeConfiguration(new ExeConfigurationFileMap() { ExeConfigFilename = path }, ConfigurationUserLevel.None);

            ApplicationName = SettingsFileName + ".Settings";
            ReloadSettings();
        }

        void ReloadSettings()
        {
            // do nothing
        }


        public BrimeRix.Acad.Properties.BrimeRixPolylineWipeoutSettings Settings
        {
            get
            {
                return (BrimeRix.Acad.Properties.BrimeRixPolylineWipeoutSettings)config.GetSection(ApplicationName);
            }
            set
            {
                // The old section is removed first so that the new one can be added under the same
                // name.
                config.Sections.Remove(ApplicationName);
                config.Sections.Add(ApplicationName, value);
            }
        }

        public  void SaveSettings()
        {
            // ForceSave makes the section get written even when it is unmodified.
            Settings.SectionInformation.ForceSave = true;
            Settings.Save(ConfigurationSaveMode.Full);
            config.Save(ConfigurationSaveMode.Full);
            ReloadSettings();
        }
    }//public class MySettingsWipeout
}

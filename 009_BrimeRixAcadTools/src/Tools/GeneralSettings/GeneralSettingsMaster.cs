/*
 * Keeps the general settings as static fields, filled once from the store named
 * MiteroACADGeneralSettings and written back by SaveSettings. Callers such as the settings form
 * change the fields directly, then call SaveSettings to persist them.
 */
using BrimeRix.ACADLib;

namespace BrimeRix.Acad.Tools.Tools.GeneralSettings
{
    public class GeneralSettingsDefinition : DefaultSettings<GeneralSettingsModel>
    {
        public GeneralSettingsDefinition(string FileName)
            : base(FileName)
        {

        }
        public GeneralSettingsDefinition(string FileName, bool ShowMessages)
            : base(FileName, ShowMessages)
        {
        }
    }

    public static class GeneralSettings
    {
        public static bool ShowContextualMenus;
        public static bool EnableExtendedPolylines;
        public static double XPlineMidOrdinateDistance;
        public static bool WriteLog;
        public static bool DisableDynamicUpdates;

        /// <summary>
        /// Runs once, before the first access to any field, so every reader sees the stored values;
        /// the definition is built with messages turned off.
        /// </summary>
        static GeneralSettings()
        {
            GeneralSettingsDefinition settings = new GeneralSettingsDefinition("MiteroACADGeneralSettings", false);
            ShowContextualMenus = settings.Settings.ShowContextualMenus;
            EnableExtendedPolylines = settings.Settings.EnableExtendedPolylines;
            XPlineMidOrdinateDistance = settings.Settings.XPlineMidOrdinateDistance;
            DisableDynamicUpdates = settings.Settings.DisableDynamicUpdates;
            WriteLog = settings.Settings.WriteLog;
        }

        public static void SaveSettings()
        {
            // The nested initializer assigns into the Settings object the definition already holds
            // rather than replacing it, and copies all five fields, so WriteLog and the
            // mid-ordinate distance, which the form does not edit, are saved as they are.
            new GeneralSettingsDefinition("MiteroACADGeneralSettings", false)
            {
                Settings =
                {
                    ShowContextualMenus = ShowContextualMenus,
                    EnableExtendedPolylines = EnableExtendedPolylines,
                    XPlineMidOrdinateDistance = XPlineMidOrdinateDistance,
                    WriteLog = WriteLog,
                    DisableDynamicUpdates = DisableDynamicUpdates
                }
            }.SaveSettings();
        }
    }

}

/*
 * Sets up the toolkit when AutoCAD loads it: logging, translations, event reactors, the trial
 * dialogue, ribbon tabs, the extended polyline overrule and CUI translation, in that order. Each
 * step has its own try/catch that logs the error, so a failure in one step does not stop the later
 * ones. Logging is configured first so the later catch blocks can write to the log. Terminate does
 * nothing, so nothing set up here is undone on unload.
 */
using BrimeRix.Acad.Tools.Tools.GeneralSettings;
using Mitero.Translations;
using BrimeRix.ACADLib;

using Autodesk.AutoCAD.Runtime;

using System.Collections.Generic;
using System.Windows;

namespace BrimeRix.Acad.Tools
{
    /// <summary>
    /// MyPlugin class - This class is instantiated by AutoCAD once and kept alive for the 
    /// duration of the session.
    /// </summary>
    public class MyPlugin : IExtensionApplication
    {
        void IExtensionApplication.Initialize()
        {
            // enable/disable logging
            try
            {
                // If the general settings cannot be read, the catch shows a message and turns
                // logging on.
                if (GeneralSettings.WriteLog)
                {
                    MiteroLogFile.WriteLog = true;
                    MiteroLogFile.WriteToLog("Logging started.");
                }
                else
                {
                    MiteroLogFile.WriteLog = false;
                }
            }
            catch
            {
                MessageBox.Show("Unable to read general settings file. Logging enabled.");
                MiteroLogFile.WriteLog = true;
            }

            // Lang stays null if the language file cannot be loaded; the Lang.Settings access
            // below then throws and is logged as a language initialization error.
            InitLanguage Lang = null;
            try
            {
                Lang = new InitLanguage(MiteroSetupUtils.LanguageFolder + "\\MITERO_ACADToolkit_LanguageSettings", false);
            }
            catch
            {
                MiteroLogFile.WriteToLog("Language file missing!");
            }
            
            // initiating translations
            try
            {
                // The product and its language folder are set before the current language is
                // chosen.
                TranslationManager.Instance.SetProduct("MITERO_ACADToolkit", MiteroSetupUtils.LanguageFolder);
                TranslationManager.Instance.SetCurrentLanguage(Lang.Settings.CurrentLanguage);
            }
            catch
            {
                MiteroLogFile.WriteToLog("Language initialization error.");
            }

            try
            {
                // add acad event reactors
                Tools.CentralEventHandler.CentralEventHandler.Init();
            }
            catch (System.Exception err)
            {
                MiteroLogFile.WriteToLog("Error at reactor init. " + err.Message);
            }

            try
            {
                MiteroLicense.ShowTrialExpiresDialogue();
            }
            catch (System.Exception err)
            {
                MiteroLogFile.WriteToLog("Error at trial dialogue. " + err.Message);
            }

            // remove toolkit UI
            bool showContextualMenus = true;
            try
            {
                showContextualMenus = GeneralSettings.ShowContextualMenus;
            }
            catch (System.Exception err)
            {
                MiteroLogFile.WriteToLog("Error reading contextual menu setting. " + err.Message);
            }
            if (!showContextualMenus)
            {
                try
                {
                    this.RemoveTab();
                }
                catch (System.Exception err)
                {
                    MiteroLogFile.WriteToLog("Error removing contextual menus. " + err.Message);
                }
            }

            #region extended polyline 

            // The ARX module is loaded before any ElevationEditorEngine call; if loading throws,
            // none of the overrule calls run.
            try
            {
                //load extended polyline overrule
                SystemObjects.DynamicLinker.LoadModule("MiteroCLibAcad.arx", true, true);

                if (GeneralSettings.EnableExtendedPolylines)
                {
                    // if the mid ordinate distance is 0 the overrule won't work
                    if (GeneralSettings.XPlineMidOrdinateDistance == 0)
                    {
                        // The corrected value is saved, so later reads of the settings get 0.01
                        // instead of 0.
                        GeneralSettings.XPlineMidOrdinateDistance = 0.01;
                        GeneralSettings.SaveSettings();
                    }

                    //get mid ordinate dist value
                    ElevationEditorEngine.mitero_featureline_set_default_mid_ordinate_dist(GeneralSettings.XPlineMidOrdinateDistance);
                    //add overrule
                    ElevationEditorEngine.mitero_featureline_add_overrule();
                }
                else
                {
                    //remove overrule
                    ElevationEditorEngine.mitero_featureline_remove_overrule();
                }

            }
            catch (System.Exception ex)
            {
                MiteroLogFile.WriteToLog("Error loading MiteroCLibAcad.arx. " + ex.Message);
            }

            #endregion

            #region translate CUI

            try
            {
                // Translation is done last, after the translation manager has its product and
                // language.
                MiteroNetUtils.TranslateCUI(@"Mitero_AcadToolkit.id_kobiacadtools", "MITERO_ACADTOOLKIT");
            }
            catch (System.Exception ex)
            {
                MiteroLogFile.WriteToLog("Error translating CUI. " + ex.Message);
            }
            #endregion
        }

        /// <summary>
        /// Removes ribbon tabs whose Id contains MITERO_ACADTOOLKIT and also Contextual or
        /// HideSelectedTab; the checks are case-sensitive. For example, an Id of
        /// MITERO_ACADTOOLKIT_Contextual_Edit is removed and MITERO_ACADTOOLKIT_Main is kept.
        /// Matches are first collected in a separate list because removing tabs from ribbon.Tabs
        /// while enumerating it would change the collection during the foreach.
        /// </summary>
        public void RemoveTab()
        {
            var ribbon = Autodesk.Windows.ComponentManager.Ribbon;
            var TabsToRemove = new List<Autodesk.Windows.RibbonTab>();

            foreach (var tab in ribbon.Tabs)
            {
                if (tab.Id.Contains("MITERO_ACADTOOLKIT"))
                {
                    if (tab.Id.Contains("Contextual") || tab.Id.Contains("HideSelectedTab"))
                    {
                        TabsToRemove.Add(tab);
                    }
                }
            }

            foreach (var tab in TabsToRemove)
            {
                ribbon.Tabs.Remove(tab);
            }
        }

        /// <summary>
        /// Left empty: no reactors, overrules or ribbon changes are undone on unload.
        /// </summary>
        void IExtensionApplication.Terminate()
        {
        }
    }
}

/*
 * Plain data holder for the five persisted general settings; its constructor sets the defaults,
 * with extended polylines on, contextual menus off and a mid-ordinate distance of 0.01.
 */
using BrimeRix.ACADLib;

namespace BrimeRix.Acad.Tools.Tools.GeneralSettings
{
    public class GeneralSettingsModel
    {
        public bool ShowContextualMenus;
        public bool EnableExtendedPolylines;
        public double XPlineMidOrdinateDistance;
        public bool WriteLog;
        public bool DisableDynamicUpdates;


        public GeneralSettingsModel()
        {
            //initialize values here
            ShowContextualMenus = false;
            EnableExtendedPolylines = true;
            XPlineMidOrdinateDistance = 0.01;
            WriteLog = false;
            DisableDynamicUpdates = false;
        }
    }
}

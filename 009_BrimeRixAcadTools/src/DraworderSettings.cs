/*
 * Declares the persisted shape for draw-order presets, a string-keyed dictionary of Preset values,
 * and a DefaultSettings subclass that stores it under a file name and an optional dictionary key.
 */
using System.Collections.Generic;

namespace BrimeRix.Acad.Tools
{
    using BrimeRix.ACADLib;
    using static BrimeRix.Acad.Tools.Tools.DrawOrderByLayer;

    public class DraworderPresetSettings 
    {
        //presets
        public Dictionary<string, Preset> presets;
        /// <summary>
        /// Starts with an empty dictionary, so a new settings object has no presets rather than a
        /// null map.
        /// </summary>
        public DraworderPresetSettings() 
        {
            presets = new Dictionary<string, Preset>();
        }
    }

    public class DraworderSettings:DefaultSettings<DraworderPresetSettings>
    {
        public DraworderSettings(string FileName) : base(FileName)
        {
        }

        public DraworderSettings(string FileName, string DctKey) : base(FileName, DctKey, true)
        {
        }
    }
}

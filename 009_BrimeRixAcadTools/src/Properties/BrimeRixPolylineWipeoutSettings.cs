using System.Configuration;

namespace BrimeRix.Acad.Properties
{
    /// <summary>
    /// The polyline wipeout's settings, a section of the configuration file that MySettingsWipeout
    /// opens in the data folder (Resources/BrimeRixPolylineWipeoutSettings.exe.config declares it).
    /// </summary>
    public sealed class BrimeRixPolylineWipeoutSettings : ConfigurationSection
    {
        /// <summary>Half the width of the wipeout band; 0 means not set yet.</summary>
        [ConfigurationProperty("Offset", DefaultValue = 0.0)]
        public double Offset
        {
            get { return (double)this["Offset"]; }
            set { this["Offset"] = value; }
        }

        /// <summary>Mid-ordinate distance for turning arcs into chords; 0 means not set yet.</summary>
        [ConfigurationProperty("midOrdDist", DefaultValue = 0.0)]
        public double midOrdDist
        {
            get { return (double)this["midOrdDist"]; }
            set { this["midOrdDist"] = value; }
        }

        /// <summary>
        /// Marks the whole section to be written (all values, defaults too) when the configuration
        /// that holds it is saved next, as MySettingsWipeout.SaveSettings does right after.
        /// </summary>
        public void Save(ConfigurationSaveMode mode)
        {
            SectionInformation.ForceSave = true;
        }
    }
}

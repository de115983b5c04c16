/*
 * Holds one extracted row as formatted strings: name, northing, easting, elevation and handle. It
 * also carries a duplicate flag. The lowercase properties only read and write the capitalised
 * private fields.
 */
using System;

namespace BrimeRix.Acad.Tools.Tools.WriteXYZ
{
    [Serializable]
    public class BlockDataParameters
    {
        private string Name;
        private string Northing;
        private string Easting;
        private string Elevation;
        private string Handle;

        /// <summary>
        /// The duplicate checks set this to tell the caller not to add the row. ResetDuplicates
        /// clears it.
        /// </summary>
        public bool IsDuplicate;

        // Name, Northing, Easting, Elevation, Handle
        public string name
        {
            get { return Name; }
            set { Name = value; }
        }
        public string northing
        {
            get { return Northing; }
            set { Northing = value; }
        }
        public string easting
        {
            get { return Easting; }
            set { Easting = value; }
        }
        public string elevation
        {
            get { return Elevation; }
            set { Elevation = value; }
        }
        public string handle
        {
            get { return Handle; }
            set { Handle = value; }
        }
    }
}

/*
 * Export settings that are saved to and loaded from JSON: column labels, the attribute tags read
 * for name and elevation, file extensions, decimal precision, delimiter and column order. The
 * constructor supplies the defaults used when no file exists.
 */
using System.Collections.Generic;

namespace BrimeRix.Acad.Tools.Tools.WriteXYZ
{
    public class PropertyNames
    {
        public string Name;
        public string Easting;
        public string Northing;
        public string Elevation;
        public string AttributeName;
        public string AttributeElevation;
        public string[] fileType;
        public string lastExtension;
        public int Precision;
        public string Delimiter;
        public Dictionary<string, int> DataOrder;

        public PropertyNames()
        {
            Name = "Name";
            Easting = "Easting";
            Northing = "Northing";
            Elevation = "Elevation";
            AttributeName = "OZNAKA";
            AttributeElevation = "VISINA";
            fileType = new string[] {"xyz","koo","txt" };
            lastExtension = "xyz";
            Precision = 3;
            Delimiter = "\t";
            // Maps each column label to its position from 1 to 4, so the default order is Name,
            // Easting, Northing, Elevation.
            DataOrder = new Dictionary<string, int>() { { "Name", 1 }, { "Easting", 2 }, { "Northing", 3 }, { "Elevation", 4 } }; ;
        }
    }
}

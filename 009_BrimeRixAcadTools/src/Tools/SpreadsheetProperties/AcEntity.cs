/*
 * Holds one drawing object's type name, its handle and its properties keyed by name.
 */
using Autodesk.AutoCAD.DatabaseServices;
using System.Collections.Generic;

namespace BrimeRix.Acad.Tools.Tools.SpreadsheetProperties
{
    public class AcEntity
    {
        public string Name;

        public Handle Handle; 

        public Dictionary<string, AcProperty> Properties;

    }
}

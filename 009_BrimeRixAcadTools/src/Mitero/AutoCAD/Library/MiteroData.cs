/*
 * Prints one summary line for an entity, then its XDATA, with one line per typed value.
 * Application names are indented two spaces. Other values are indented four spaces as (code .
 * value), formatted with the invariant culture so decimals use a period.
 */
using System.Globalization;
using Autodesk.AutoCAD.DatabaseServices;
using Mitero.Translations;

namespace Mitero.AutoCAD.Library
{
    public static class MiteroData
    {
        /// <summary>Writes the entity's type, handle and layer and all of its extended data (XDATA) to the command line.</summary>
        public static void DisplayInPrompt(Entity ent)
        {
            MiteroPrompts.WriteMessage(string.Format("\n{0} <{1}>, " + "Layer".Translate() + ": {2}", ent.GetType().Name, ent.Handle, ent.Layer));
            var xdata = ent.XData;
            if (xdata == null)
            {
                MiteroPrompts.WriteMessage("\n  " + "No XDATA.".Translate());
                return;
            }
            foreach (TypedValue tv in xdata)
            {
                // An application name starts each XDATA group, and the values after it belong to
                // that application.
                if (tv.TypeCode == (int)DxfCode.ExtendedDataRegAppName)
                    MiteroPrompts.WriteMessage("\n  " + tv.Value);
                else
                    MiteroPrompts.WriteMessage(string.Format(CultureInfo.InvariantCulture, "\n    ({0} . {1})", tv.TypeCode, tv.Value));
            }
        }
    }
}

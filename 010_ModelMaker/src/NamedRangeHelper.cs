using NetOffice.ExcelApi;
using System;
using System.Text.RegularExpressions;

namespace ModelMaker;

/// <summary>
/// Helper class for working with Excel named ranges.
/// </summary>
internal static class NamedRangeHelper
{
    public static bool IsValidNamedRangeName(string proposedName)
    {
        // name can include letters, numbers, and .s, ie a\..somefilename.1234_out must be possible parse.
        var r = new System.Text.RegularExpressions.Regex(@"^[\w\\\.]*$");
        if (r.IsMatch(proposedName) && proposedName.Length > 0)
        {
            if (char.IsLetter(proposedName[0]) || proposedName.StartsWith("_") || proposedName.StartsWith(@"\"))
                return true;
        }

        return false;
    }    

    public static NetOffice.ExcelApi.Name InsertExcelNamedRange(string namedRangeName, NetOffice.ExcelApi.Range rng)
    {
        if (rng == null) throw new ArgumentNullException("rng");

        Worksheet ws = rng.Worksheet;
        Names ns = ws.Names;
        string refersToFormula = string.Format("='{0}'!{1}", ws.Name, rng.get_Address(1));
        return ns.Add(namedRangeName, refersToFormula);
    }

    /// <summary>
    /// Deletes an Excel range if it exists. If it does not exist, no error results.
    /// </summary>
    public static void DeleteExcelNamedRange(string namedRangeName, NetOffice.ExcelApi.Range rng)
    {
        if (rng == null) throw new ArgumentNullException("rng");

        Worksheet ws = rng.Worksheet;
        try
        {
            ws.Names[namedRangeName].Delete();
        }
        catch(Exception) { }
    }

    /// <summary>
    /// Takes a name like OPENINGDEBT_1234. Everything after the last underscore is used to get a row number, which is returned.
    /// Returns 0 if the number cannot be parsed.
    /// </summary>
    internal static int ExtractRowNumberFromNamedRange(string namedRangeName)
    {
        try
        {
            var parts = namedRangeName.Split(new char[] { '_' });
            return Microsoft.VisualBasic.CompilerServices.Conversions.ToInteger(parts[parts.Length - 1]);
        }
        catch (Exception)
        {
            return 0;
        }
    }
}

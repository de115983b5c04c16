using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.Geometry;
using OfficeOpenXml;

namespace BrimeRix.Acad.Tools.Tools.Utils
{
    /// <summary>Helpers of the property spreadsheet: cell texts to property values and back, and the grid as a workbook.</summary>
    public static class SpreadsheetUtils
    {
        /// <summary>Types whose values can be typed in a cell.</summary>
        public static bool IsEditable(Type type)
        {
            return type == typeof(string) || type == typeof(double) || type == typeof(int) || type == typeof(short)
                || type == typeof(bool) || type.IsEnum || type == typeof(Point3d);
        }

        public static string ToText(object value)
        {
            if (value is double d) return d.ToString("R", CultureInfo.InvariantCulture);
            if (value is Point3d p) return string.Join(",", new[] { p.X, p.Y, p.Z }.Select(v => v.ToString("R", CultureInfo.InvariantCulture)));
            return Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        /// <summary>The value of the text for a property of the type; throws FormatException when the text does not fit.</summary>
        public static object ToValue(string text, Type type)
        {
            text = text ?? string.Empty;
            if (type == typeof(string)) return text;
            if (type.IsEnum) return Enum.Parse(type, text.Trim(), true);
            if (type == typeof(Point3d))
            {
                var v = text.Trim('(', ')', ' ').Split(',').Select(s => double.Parse(s, CultureInfo.InvariantCulture)).ToArray();
                if (v.Length < 2 || v.Length > 3) throw new FormatException(text);
                return new Point3d(v[0], v[1], v.Length == 3 ? v[2] : 0);
            }
            return Convert.ChangeType(text.Trim(), type, CultureInfo.InvariantCulture);
        }

        /// <summary>Writes the grid (headers and cell texts) to a new workbook with one sheet.</summary>
        public static void SaveToExcel(DataGridView grid, string fileName)
        {
            var file = new FileInfo(fileName);
            if (file.Exists) file.Delete();
            using (var package = new ExcelPackage(file))
            {
                var sheet = package.Workbook.Worksheets.Add("Properties");
                var columns = grid.Columns.Cast<DataGridViewColumn>().OrderBy(c => c.DisplayIndex).ToList();
                for (int c = 0; c < columns.Count; c++)
                {
                    sheet.Cells[1, c + 1].Value = columns[c].HeaderText;
                    for (int r = 0; r < grid.Rows.Count; r++)
                        sheet.Cells[r + 2, c + 1].Value = Convert.ToString(grid.Rows[r].Cells[columns[c].Index].Value);
                }
                package.Save();
            }
        }
    }
}

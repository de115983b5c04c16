// Stand-in for Excel's keeping of worksheet custom properties in the workbook file: each sheet lists
// them (customProperties) and each value sits in a part of its own as UTF-16 text, as Excel writes
// them, so that they outlast a save and a reopen of the file (.xlsx, .xlsm).
using System.IO;
using System.Linq;
using System.Text;
using DocumentFormat.OpenXml.Packaging;
using X = DocumentFormat.OpenXml.Spreadsheet;

namespace NetOffice.ExcelApi
{
	internal static class SheetCustomPropertiesFile
	{
		/// <summary>Writes the custom properties of the workbook's sheets into its file.</summary>
		internal static void WriteTo(string path, Workbook wb)
		{
			if (!OfficeApi.CustomXMLParts.IsOpenXml(path)) return;
			using (var doc = SpreadsheetDocument.Open(path, true))
				foreach (X.Sheet entry in doc.WorkbookPart.Workbook.Sheets.Elements<X.Sheet>())
				{
					Worksheet sheet = wb.KnownSheet(entry.Name);
					if (sheet == null || sheet.CustomProperties.Count == 0) continue;
					var part = (WorksheetPart)doc.WorkbookPart.GetPartById(entry.Id);
					var list = new X.CustomProperties();
					foreach (CustomProperty p in sheet.CustomProperties.Items)
					{
						CustomPropertyPart valuePart = part.AddCustomPropertyPart(CustomPropertyPartType.Spreadsheet);
						using (var stream = valuePart.GetStream(FileMode.Create))
						{
							byte[] text = Encoding.Unicode.GetBytes(p.Value?.ToString() ?? "");
							stream.Write(text, 0, text.Length);
						}
						list.Append(new X.CustomProperty { Name = p.Name, Id = part.GetIdOfPart(valuePart) });
					}
					part.Worksheet.RemoveAllChildren<X.CustomProperties>();
					part.Worksheet.AddChild(list);
					part.Worksheet.Save();
				}
		}

		/// <summary>Gives the sheets of a workbook just opened the custom properties its file holds.</summary>
		internal static void ReadFrom(string path, Workbook wb)
		{
			if (!OfficeApi.CustomXMLParts.IsOpenXml(path)) return;
			using (var doc = SpreadsheetDocument.Open(path, false))
				foreach (X.Sheet entry in doc.WorkbookPart.Workbook.Sheets.Elements<X.Sheet>())
				{
					var part = (WorksheetPart)doc.WorkbookPart.GetPartById(entry.Id);
					foreach (X.CustomProperty p in part.Worksheet.Elements<X.CustomProperties>().SelectMany(l => l.Elements<X.CustomProperty>()))
						using (var reader = new StreamReader(part.GetPartById(p.Id).GetStream(), Encoding.Unicode))
							((Worksheet)wb.Worksheets[entry.Name.Value]).CustomProperties.Add(p.Name, reader.ReadToEnd());
				}
		}
	}
}

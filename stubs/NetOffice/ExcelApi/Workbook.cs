// Stand-in for Excel's Workbook object (NetOffice.ExcelApi.Workbook): a SpreadsheetGear workbook of
// the 024 core, with what Excel keeps beside the cells (custom XML parts, document properties, VBA
// modules, window) held by the stand-in.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using NetOffice.ExcelApi.Enums;
using NetOffice.OfficeApi;
using NetOffice.VBIDEApi;
using SG = SpreadsheetGear;

namespace NetOffice.ExcelApi
{
	/// <summary>Excel's workbook interface; Activate lives here as in Excel's type library.</summary>
	public class _Workbook : COMObject
	{
		public void Activate()
		{
			var wb = (Workbook)this;
			wb.Application.Workbooks.Active = wb;
		}
	}

	public class Workbook : _Workbook
	{
		internal readonly SG.IWorkbook Book;
		private readonly Dictionary<SG.IWorksheet, Worksheet> _sheets = new Dictionary<SG.IWorksheet, Worksheet>();
		private Worksheet _activeSheet;
		private XlFileFormat? _fileFormat;

		internal Workbook(Application app, SG.IWorkbook book)
		{
			Application = app;
			Book = book;
			Window = new Window(this);
			Saved = true;
		}

		public Application Application { get; }

		public string Name => Book.Name;

		public string FullName => Book.FullName;

		public Sheets Worksheets => new Sheets(this, null);

		public Sheets Sheets => Worksheets;

		public Names Names => new Names(this, Book.Names);

		public object ActiveSheet
		{
			get
			{
				if (_activeSheet == null || _activeSheet.Deleted)
					_activeSheet = Book.Worksheets.Count > 0 ? SheetOf(Book.Worksheets[0]) : null;
				return _activeSheet;
			}
		}

		internal Window Window { get; }

		public Windows Windows => new Windows(new[] { Window });

		public CustomXMLParts CustomXMLParts { get; } = new CustomXMLParts();

		public DocumentProperties BuiltinDocumentProperties { get; } =
			new DocumentProperties("Title", "Subject", "Author", "Keywords", "Comments", "Category");

		public VBProject VBProject { get; } = new VBProject();

		/// <summary>False once anything in the workbook has been changed since it was last saved.</summary>
		public bool Saved { get; set; }

		/// <summary>The format the workbook was last saved in, or that its file name says.</summary>
		public XlFileFormat FileFormat => _fileFormat ?? FormatOf(FullName);

		/// <summary>The stand-in of the named sheet if one was made, else null.</summary>
		internal Worksheet KnownSheet(string name) =>
			_sheets.Values.FirstOrDefault(ws => !ws.Deleted && string.Equals(ws.Name, name, StringComparison.OrdinalIgnoreCase));

		/// <summary>The stand-in of the given core sheet, one per sheet for the workbook's life.</summary>
		internal Worksheet SheetOf(SG.IWorksheet sheet)
		{
			if (!_sheets.TryGetValue(sheet, out var ws))
				_sheets[sheet] = ws = new Worksheet(this, sheet);
			return ws;
		}

		internal void SetActiveSheet(Worksheet ws) => _activeSheet = ws;

		/// <summary>Saves to the workbook's file in its format.</summary>
		public void Save()
		{
			SaveAs(FullName, FileFormat);
		}

		/// <summary>Saves under a new name; the workbook takes that name, as in Excel.</summary>
		public void SaveAs(object filename = null, object fileFormat = null, object password = null,
			object writeResPassword = null, object readOnlyRecommended = null, object createBackup = null,
			object accessMode = null, object conflictResolution = null, object addToMru = null,
			object textCodepage = null, object textVisualLayout = null, object local = null)
		{
			var path = Path.GetFullPath((string)filename ?? FullName);
			var format = fileFormat == null ? FormatOf(path) : (XlFileFormat)Convert.ToInt32(fileFormat);
			Book.SaveAs(path, CoreFormat(format));
			CustomXMLParts.WriteTo(path);
			SheetCustomPropertiesFile.WriteTo(path, this);
			_fileFormat = format;
			Saved = true;
		}

		/// <summary>Writes a copy to another file; the workbook keeps its own name.</summary>
		public void SaveCopyAs(object filename)
		{
			var path = Path.GetFullPath((string)filename);
			File.WriteAllBytes(path, Book.SaveToMemory(CoreFormat(FormatOf(path))));
			CustomXMLParts.WriteTo(path);
			SheetCustomPropertiesFile.WriteTo(path, this);
		}

		/// <summary>Closes the workbook, saving it first when told to.</summary>
		public void Close(object saveChanges = null, object filename = null, object routeWorkbook = null)
		{
			if (saveChanges is bool save && save)
			{
				if (filename is string f) SaveAs(f); else Save();
			}
			Application.Workbooks.Remove(this);
			Book.Close();
		}

		/// <summary>Protects the workbook's structure with the password.</summary>
		public void Protect(object password = null, object structure = null, object windows = null)
		{
			Book.Protect(password as string, structure == null || Convert.ToBoolean(structure), windows != null && Convert.ToBoolean(windows));
		}

		/// <summary>The stand-in's workbooks hold no links to other workbooks, so there are none to list.</summary>
		public object LinkSources(object type = null) => null;

		public void ChangeLink(string name, string newName, XlLinkType type = XlLinkType.xlLinkTypeExcelLinks)
		{
			throw new COMException("The workbook has no link to " + name + ".");
		}

		internal static XlFileFormat FormatOf(string path)
		{
			switch (Path.GetExtension(path ?? "").ToLowerInvariant())
			{
				case ".xlsm": return XlFileFormat.xlOpenXMLWorkbookMacroEnabled;
				case ".xlsb": return XlFileFormat.xlExcel12;
				case ".xls": return XlFileFormat.xlExcel8;
				case ".csv": return XlFileFormat.xlCSV;
				default: return XlFileFormat.xlOpenXMLWorkbook;
			}
		}

		/// <summary>The core writes .xlsx, .xlsm, .xls and .csv; binary .xlsb it cannot write.</summary>
		private static SG.FileFormat CoreFormat(XlFileFormat format)
		{
			switch (format)
			{
				case XlFileFormat.xlOpenXMLWorkbookMacroEnabled: return SG.FileFormat.OpenXMLWorkbookMacroEnabled;
				case XlFileFormat.xlExcel8: return SG.FileFormat.Excel8;
				case XlFileFormat.xlCSV: return SG.FileFormat.CSV;
				case XlFileFormat.xlOpenXMLWorkbook: return SG.FileFormat.OpenXMLWorkbook;
				default: throw new COMException("This Excel stand-in cannot save in the format " + format + ".");
			}
		}
	}
}

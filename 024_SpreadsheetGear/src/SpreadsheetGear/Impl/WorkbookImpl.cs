// A workbook of a workbook set, held by an NPOI workbook (XSSF for .xlsx/.xlsm, HSSF for .xls):
// open, save, calculation, styles of cells, and the bridge to the set's custom functions.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using NPOI.HSSF.UserModel;
using NPOI.SS.Formula;
using NPOI.SS.Formula.Eval;
using NPOI.SS.Formula.Functions;
using NPOI.SS.Formula.UDF;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;
using SS = NPOI.SS.UserModel;

namespace SpreadsheetGear
{
	internal sealed class WorkbooksImpl : IWorkbooks
	{
		private readonly NameBuilderContext set;
		internal readonly List<WorkbookImpl> List = new List<WorkbookImpl>();
		/// <summary>
		/// Counts workbooks made without a file. It only ever grows, so closing "Book1" never lets
		/// its name be reused.
		/// </summary>
		private int created;

		internal WorkbooksImpl(NameBuilderContext set)
		{
			this.set = set;
		}

		internal WorkbookImpl Active { get; set; }

		public IWorkbookSet WorkbookSet { get { return set; } }

		public int Count { get { return List.Count; } }

		public IWorkbook this[int index] { get { return List[index]; } }

		public IWorkbook this[String name]
		{
			// A match on either the file name or the full path, ignoring case. The first match
			// wins, and null is returned when none matches.
			get { return List.FirstOrDefault(w => String.Equals(w.Name, name, StringComparison.OrdinalIgnoreCase) || String.Equals(w.FullName, name, StringComparison.OrdinalIgnoreCase)); }
		}

		public IEnumerator GetEnumerator()
		{
			// The enumerator walks a copy, so closing a workbook while enumerating leaves it
			// unaffected.
			return List.ToList().GetEnumerator();
		}

		/// <summary>
		/// Every add or open goes through here, so the workbook opened most recently becomes the
		/// active one.
		/// </summary>
		private WorkbookImpl Added(WorkbookImpl workbook)
		{
			List.Add(workbook);
			Active = workbook;
			return workbook;
		}

		public IWorkbook Add()
		{
			var book = new XSSFWorkbook();
			book.CreateSheet("Sheet1");
			created++;
			return Added(new WorkbookImpl(set, book, "Book" + created, FileFormat.OpenXMLWorkbook));
		}

		public IWorkbook Open(String filename)
		{
			return Open(filename, null);
		}

		public IWorkbook Open(String filename, String password)
		{
			// The full path becomes FullName, so Save later writes back to it. The extension is
			// passed on so that .xlsm is recognised.
			String path = Path.GetFullPath(filename);
			byte[] bytes = File.ReadAllBytes(path);
			FileFormat format;
			var book = WorkbookImpl.Read(bytes, set.Culture, out format, Path.GetExtension(path));
			return Added(new WorkbookImpl(set, book, path, format) { NamedStyles = WorkbookImpl.ReadNamedStyles(bytes) });
		}

		public IWorkbook OpenFromMemory(byte[] bytes)
		{
			FileFormat format;
			var book = WorkbookImpl.Read(bytes, set.Culture, out format, null);
			created++;
			return Added(new WorkbookImpl(set, book, "Book" + created, format) { NamedStyles = WorkbookImpl.ReadNamedStyles(bytes) });
		}

		/// <summary>
		/// Copies from the stream's current position to its end.
		/// </summary>
		public IWorkbook OpenFromStream(Stream stream)
		{
			var memory = new MemoryStream();
			stream.CopyTo(memory);
			return OpenFromMemory(memory.ToArray());
		}
	}

	internal sealed partial class WorkbookImpl : IWorkbook
	{
		internal readonly NameBuilderContext Set;
		internal readonly SS.IWorkbook Book;
		internal readonly IFormulaEvaluator Evaluator;
		internal readonly DataFormatter Formatter;
		private readonly List<WorksheetImpl> sheets = new List<WorksheetImpl>();
		private readonly WorksheetsImpl worksheets;
		private readonly NamesImpl names;
		private StylesImpl styles;
		private String fullName;
		private bool closed;

		/// <summary>Derived cell styles by (old style index, change), so equal changes share one style.</summary>
		private readonly Dictionary<String, ICellStyle> derivedStyles = new Dictionary<String, ICellStyle>();
		/// <summary>
		/// Fonts made by DerivedFont, keyed like derivedStyles by the old font's index and the
		/// change.
		/// </summary>
		private readonly Dictionary<String, SS.IFont> fonts = new Dictionary<String, SS.IFont>();

		internal WorkbookImpl(NameBuilderContext set, SS.IWorkbook book, String fullName, FileFormat format)
		{
			Set = set;
			Book = book;
			this.fullName = fullName;
			FileFormat = format;
			// The custom-function finder is added before the evaluator is created, so the set's
			// functions are known when formulas are parsed and evaluated.
			book.AddToolPack(new CustomFunctionFinder(set));
			Evaluator = book.GetCreationHelper().CreateFormulaEvaluator();
			Formatter = new DataFormatter(set.Culture);
			// Wrappers are made in NPOI's sheet order, so an index into sheets matches Book's
			// sheet index.
			for (int i = 0; i < book.NumberOfSheets; i++)
				sheets.Add(new WorksheetImpl(this, book.GetSheetAt(i)));
			worksheets = new WorksheetsImpl(this);
			names = new NamesImpl(this, null);
		}

		/// <summary>The named styles (name, format record, built in) of the .xlsx the workbook was opened from.</summary>
		internal List<Tuple<String, uint, bool>> NamedStyles;

		/// <summary>
		/// Reads the cellStyle entries of xl/styles.xml straight from the package. A missing xfId
		/// counts as 0, and a builtinId of any value marks a built-in style. Bytes that are no zip,
		/// such as .xls or text, raise InvalidDataException, and the caught exception leaves the
		/// list empty.
		/// </summary>
		internal static List<Tuple<String, uint, bool>> ReadNamedStyles(byte[] bytes)
		{
			var list = new List<Tuple<String, uint, bool>>();
			try
			{
				using (var zip = new System.IO.Compression.ZipArchive(new MemoryStream(bytes)))
				{
					var entry = zip.GetEntry("xl/styles.xml");
					if (entry == null)
						return list;
					var doc = System.Xml.Linq.XDocument.Load(entry.Open());
					foreach (var e in doc.Descendants().Where(x => x.Name.LocalName == "cellStyle"))
						list.Add(Tuple.Create((String)e.Attribute("name"), (uint?)e.Attribute("xfId") ?? 0, e.Attribute("builtinId") != null));
				}
			}
			catch (InvalidDataException)
			{
			}
			return list;
		}

		internal readonly HashSet<SS.IName> HiddenNames = new HashSet<SS.IName>();

		/// <summary>A copy, in this workbook, of a cell style of another workbook.</summary>
		internal ICellStyle ImportStyle(ICellStyle style, WorkbookImpl from)
		{
			// Keyed by the identity of the source style, so importing the same style twice reuses
			// one copy. The "import|" prefix keeps these keys apart from Derived's keys, which
			// start with a number.
			String key = "import|" + RuntimeHelpers.GetHashCode(style);
			ICellStyle copy;
			if (!derivedStyles.TryGetValue(key, out copy))
			{
				if (style is XSSFCellStyle && IsXssf)
				{
					copy = Book.CreateCellStyle();
					copy.CloneStyleFrom(style);
					// The copy's named-style record is the other workbook's: it takes Normal's here.
					((XSSFCellStyle)copy).GetCoreXf().xfId = 0;
				}
				else
					copy = Conversion.Between(from, Book).Style(style);
				derivedStyles[key] = copy;
			}
			return copy;
		}

		internal bool IsXssf { get { return Book is XSSFWorkbook; } }
		/// <summary>
		/// Zero-based last indexes: 1,048,576 rows and 16,384 columns for Open XML, 65,536 rows and
		/// 256 columns for .xls.
		/// </summary>
		internal int MaxRow { get { return IsXssf ? 1048575 : 65535; } }
		internal int MaxCol { get { return IsXssf ? 16383 : 255; } }
		internal List<WorksheetImpl> SheetList { get { return sheets; } }

		internal WorksheetImpl Wrap(SS.ISheet sheet)
		{
			// Throws InvalidOperationException for a sheet that has no wrapper in this workbook.
			return sheets.First(s => s.Sheet == sheet);
		}

		#region Reading and writing
		internal static SS.IWorkbook Read(byte[] bytes, CultureInfo culture, out FileFormat format, String extension)
		{
			// The format comes from the content, not from the name. "PK" starts a zip package
			// (Open XML), and D0 CF 11 E0 starts a compound file (.xls). Anything else is read as
			// text.
			if (bytes.Length >= 4 && bytes[0] == 0x50 && bytes[1] == 0x4B)
			{
				var book = new XSSFWorkbook(new MemoryStream(bytes));
				// OpenFromMemory passes no extension, so only the package itself can mark the
				// workbook as macro-enabled.
				format = String.Equals(extension, ".xlsm", StringComparison.OrdinalIgnoreCase) || book.IsMacroEnabled() ? FileFormat.OpenXMLWorkbookMacroEnabled : FileFormat.OpenXMLWorkbook;
				HideColumnsToTheEnd(book);
				return book;
			}
			if (bytes.Length >= 8 && bytes[0] == 0xD0 && bytes[1] == 0xCF && bytes[2] == 0x11 && bytes[3] == 0xE0)
			{
				format = FileFormat.Excel8;
				return new HSSFWorkbook(new MemoryStream(bytes));
			}
			format = FileFormat.CSV;
			return ReadText(bytes, culture);
		}

		/// <summary>
		/// NPOI reads a run of columns that reaches the sheet's last column only as far as the last column
		/// with cells; such a run that is hidden is hidden again to its end.
		/// </summary>
		private static void HideColumnsToTheEnd(XSSFWorkbook book)
		{
			// Only the column elements before sheetData are read, from the sheet part's own XML.
			foreach (XSSFSheet sheet in book)
				using (var reader = System.Xml.XmlReader.Create(sheet.GetPackagePart().GetInputStream()))
					while (reader.Read() && reader.LocalName != "sheetData")
					{
						// A hidden run is handled only when its one-based max is at least 16382.
						// For min 5 and max 16384, zero-based columns 4 to 16383 are hidden.
						if (reader.NodeType != System.Xml.XmlNodeType.Element || reader.LocalName != "col" || reader.GetAttribute("hidden") == null
							|| !System.Xml.XmlConvert.ToBoolean(reader.GetAttribute("hidden")) || int.Parse(reader.GetAttribute("max")) < NPOI.SS.SpreadsheetVersion.EXCEL2007.LastColumnIndex - 1)
							continue;
						for (int c = int.Parse(reader.GetAttribute("min")) - 1; c < int.Parse(reader.GetAttribute("max")); c++)
							sheet.SetColumnHidden(c, true);
					}
		}

		/// <summary>Text (as the clipboard or a .csv holds it): one row a line, cells split by tabs, else by the list separator.</summary>
		private static SS.IWorkbook ReadText(byte[] bytes, CultureInfo culture)
		{
			String text;
			// A byte order mark decides the encoding, and UTF-8 is used without one.
			using (var reader = new StreamReader(new MemoryStream(bytes), Encoding.UTF8, true))
				text = reader.ReadToEnd();
			var book = new XSSFWorkbook();
			var sheet = book.CreateSheet("Sheet1");
			String[] lines = text.Replace("\r\n", "\n").Replace('\r', '\n').Split('\n');
			int count = lines.Length;
			// A final line break leaves an empty last line, which is dropped: "a\nb\n" gives two
			// rows.
			if (count > 0 && lines[count - 1].Length == 0)
				count--;
			// A single tab anywhere makes the whole text tab-separated. Otherwise the culture's
			// list separator is used when it is one character, and ',' when it is not.
			char separator = text.IndexOf('\t') >= 0 ? '\t' : (culture.TextInfo.ListSeparator.Length == 1 ? culture.TextInfo.ListSeparator[0] : ',');
			for (int r = 0; r < count; r++)
			{
				List<String> fields = Fields(lines[r], separator);
				IRow row = sheet.CreateRow(r);
				for (int c = 0; c < fields.Count; c++)
				{
					String field = fields[c];
					// An empty field leaves its cell absent, but its column still counts, so later
					// fields keep their positions.
					if (field.Length == 0)
						continue;
					double number;
					bool logical;
					// Numbers follow the culture and may carry thousands separators: in en-US, a
					// quoted "1,234" becomes 1234. bool.TryParse accepts True or false in any
					// case. Anything else is stored as text.
					if (double.TryParse(field, NumberStyles.Float | NumberStyles.AllowThousands, culture, out number))
						row.CreateCell(c).SetCellValue(number);
					else if (bool.TryParse(field, out logical))
						row.CreateCell(c).SetCellValue(logical);
					else
						row.CreateCell(c).SetCellValue(field);
				}
			}
			return book;
		}

		/// <summary>The fields of a line; a field in double quotes may hold the separator, and "" in it stands for one quote.</summary>
		private static List<String> Fields(String line, char separator)
		{
			var fields = new List<String>();
			var field = new StringBuilder();
			bool quoted = false;
			for (int i = 0; i < line.Length; i++)
			{
				char ch = line[i];
				// Inside quotes, "" stands for one quote. A quote opens a quoted part only at the
				// start of a field and elsewhere is kept as text. So a,"b,c","d""e" gives a | b,c
				// | d"e.
				if (quoted && ch == '"' && i + 1 < line.Length && line[i + 1] == '"')
					field.Append(line[++i]);
				else if (ch == '"' && (quoted || field.Length == 0))
					quoted = !quoted;
				else if (ch == separator && !quoted)
				{
					fields.Add(field.ToString());
					field.Clear();
				}
				else
					field.Append(ch);
			}
			// The last field is always added, so an empty line gives one empty field.
			fields.Add(field.ToString());
			return fields;
		}

		private void Write(Stream stream, FileFormat fileFormat, String password)
		{
			if (!String.IsNullOrEmpty(password))
				throw new NotSupportedException("Saving with a password is not supported.");
			// Results are brought up to date before writing only under automatic calculation with
			// CalculateBeforeSave set.
			if (Set.Calculation == Calculation.Automatic && Set.CalculateBeforeSave)
				Recalculate();
			switch (fileFormat)
			{
				case FileFormat.CSV:
				case FileFormat.UnicodeText:
					((WorksheetImpl)ActiveWorksheet).WriteText(stream, fileFormat);
					return;
				case FileFormat.Excel8:
					if (IsXssf)
					{
						Conversion.Convert(this, true).Write(stream, true);
						return;
					}
					// An .xls workbook saved as Excel8 falls through to Book.Write below.
					break;
				default:
					// Every other format is written as Open XML, converting an .xls workbook
					// first. The macro-enabled formats set the XLSM type.
					var xssf = Book as XSSFWorkbook ?? (XSSFWorkbook)Conversion.Convert(this, false);
					bool macros = fileFormat == FileFormat.OpenXMLWorkbookMacroEnabled || fileFormat == FileFormat.OpenXMLTemplateMacroEnabled;
					xssf.WorkbookType = macros ? XSSFWorkbookType.XLSM : XSSFWorkbookType.XLSX;
					xssf.Write(stream, true);
					return;
			}
			Book.Write(stream, true);
		}

		public void Save()
		{
			// Only Open and SaveAs set a rooted path. Workbooks named "Book1" and the like must go
			// through SaveAs first.
			if (!Path.IsPathRooted(fullName))
				throw new InvalidOperationException("The workbook has not been saved to a file yet; use SaveAs.");
			SaveAs(fullName, FileFormat);
		}

		public void SaveAs(String filename, FileFormat fileFormat)
		{
			SaveAs(filename, fileFormat, null);
		}

		public void SaveAs(String filename, FileFormat fileFormat, String password)
		{
			// The whole file is built in memory first, so a failing Write leaves the existing file
			// and the workbook's name, format and modified flag unchanged.
			var memory = new MemoryStream();
			Write(memory, fileFormat, password);
			String path = Path.GetFullPath(filename);
			File.WriteAllBytes(path, memory.ToArray());
			fullName = path;
			FileFormat = fileFormat;
			IsModified = false;
		}

		public byte[] SaveToMemory(FileFormat fileFormat)
		{
			return SaveToMemory(fileFormat, null);
		}

		public byte[] SaveToMemory(FileFormat fileFormat, String password)
		{
			var memory = new MemoryStream();
			Write(memory, fileFormat, password);
			return memory.ToArray();
		}

		public Stream SaveToStream(FileFormat fileFormat)
		{
			// A new stream over the saved bytes, positioned at its start.
			return new MemoryStream(SaveToMemory(fileFormat));
		}

		public void SaveToStream(Stream stream, FileFormat fileFormat)
		{
			Write(stream, fileFormat, null);
		}

		public void SaveToStream(Stream stream, FileFormat fileFormat, String password)
		{
			Write(stream, fileFormat, password);
		}
		#endregion

		#region Calculation
		/// <summary>After any change of a cell, a name or a function: cached results are stale.</summary>
		internal void Changed()
		{
			Evaluator.ClearAllCachedResultValues();
			IsModified = true;
		}

		/// <summary>Evaluates every formula cell and stores its result in the cell.</summary>
		internal void Recalculate()
		{
			// The cache is cleared first so that every evaluation reads current inputs. Only rows
			// and cells that exist are visited.
			Evaluator.ClearAllCachedResultValues();
			foreach (var sheet in sheets)
				foreach (IRow row in sheet.Sheet)
					foreach (ICell cell in row)
						if (cell.CellType == CellType.Formula)
							EvaluateCell(cell);
		}

		/// <summary>Formula cells entered since they were last evaluated: they have no stored result yet.</summary>
		internal readonly HashSet<ICell> Entered = new HashSet<ICell>();

		/// <summary>
		/// Evaluates one formula cell. A function NPOI does not implement leaves the result stored
		/// in the file, or gives #NAME? in a formula just entered; a formula that refers to another
		/// workbook keeps its stored result; any other failure gives #VALUE!.
		/// </summary>
		internal void EvaluateCell(ICell cell)
		{
			// The entered mark is taken off before evaluating. Only the first evaluation after
			// entry can give #NAME?, and a later failure of the same kind keeps whatever result is
			// stored.
			bool entered = Entered.Remove(cell);
			try
			{
				Evaluator.EvaluateFormulaCell(cell);
			}
			catch (NotImplementedException)
			{
				// A cell read from a file is left holding its cached result.
				if (entered)
					cell.SetCellErrorValue(FormulaError.NAME.Code);
			}
			catch (Exception)
			{
				// A formula that refers to another workbook keeps its stored result rather than
				// getting #VALUE!.
				if (!References.OtherWorkbook(cell.CellFormula))
					cell.SetCellErrorValue(FormulaError.VALUE.Code);
			}
		}

		/// <summary>Reading a formula cell: under automatic calculation its result is brought up to date first.</summary>
		internal void Refresh(ICell cell)
		{
			// Under manual calculation, or with NeverRecalc set, a read returns the stored result
			// as it is.
			if (cell.CellType == CellType.Formula && Set.Calculation == Calculation.Automatic && !Set.NeverRecalc)
				EvaluateCell(cell);
		}
		#endregion

		#region Cell styles
		/// <summary>
		/// Gives each cell a style that is its own with the change applied; cells that shared a
		/// style share the changed one too.
		/// </summary>
		internal void ModifyStyles(IEnumerable<ICell> cells, String change, Action<ICellStyle> apply)
		{
			// Cells that shared style index 5 and get the change "bold" all receive the one style
			// stored under "5|bold".
			foreach (ICell cell in cells)
				cell.CellStyle = Derived(cell.CellStyle, change, apply);
			IsModified = true;
		}

		internal ICellStyle Derived(ICellStyle old, String change, Action<ICellStyle> apply)
		{
			// The change text must describe exactly what apply does. A later call with the same
			// index and change returns the cached style and never runs its apply.
			String key = old.Index + "|" + change;
			ICellStyle style;
			if (!derivedStyles.TryGetValue(key, out style))
			{
				style = Book.CreateCellStyle();
				style.CloneStyleFrom(old);
				apply(style);
				derivedStyles[key] = style;
			}
			return style;
		}

		/// <summary>A font like the given one with the change applied, shared by equal requests.</summary>
		internal SS.IFont DerivedFont(SS.IFont old, String change, Action<SS.IFont> apply)
		{
			String key = old.Index + "|" + change;
			SS.IFont font;
			if (!fonts.TryGetValue(key, out font))
			{
				font = Book.CreateFont();
				// The attributes are copied one by one. An Open XML font carrying an RGB colour
				// keeps it, and otherwise the indexed colour is copied.
				font.FontName = old.FontName;
				font.FontHeight = old.FontHeight;
				font.IsBold = old.IsBold;
				font.IsItalic = old.IsItalic;
				font.IsStrikeout = old.IsStrikeout;
				font.Underline = old.Underline;
				font.TypeOffset = old.TypeOffset;
				var xold = old as XSSFFont;
				if (xold != null && xold.GetXSSFColor() != null)
					((XSSFFont)font).SetColor(xold.GetXSSFColor());
				else
					font.Color = old.Color;
				apply(font);
				fonts[key] = font;
			}
			return font;
		}

		internal IColor MakeColor(Color color)
		{
			// Open XML stores the exact RGB. An .xls workbook takes the nearest colour of its own
			// palette.
			if (IsXssf)
				return new XSSFColor(new byte[] { color.R, color.G, color.B });
			return ((HSSFWorkbook)Book).GetCustomPalette().FindSimilarColor(color.R, color.G, color.B);
		}

		internal short ColorIndex(Color color)
		{
			// The palette of a new HSSFWorkbook is used, so the index is that of the nearest
			// default colour, whatever this workbook's palette holds.
			var palette = new HSSFWorkbook().GetCustomPalette();
			return palette.FindSimilarColor(color.R, color.G, color.B).Indexed;
		}

		internal Color ReadColor(IColor color, Color automatic)
		{
			if (color == null)
				return automatic;
			var x = color as XSSFColor;
			byte[] rgb = x != null ? x.RGB : ((NPOI.HSSF.Util.HSSFColor)color).RGB;
			if (rgb == null)
				return automatic;
			// The last three bytes are taken, so both three-byte RGB and four-byte ARGB arrays
			// give the same colour.
			return Color.FromArgb(rgb[rgb.Length - 3], rgb[rgb.Length - 2], rgb[rgb.Length - 1]);
		}

		internal Color ReadColorIndex(short index, Color automatic)
		{
			// The default palette again. The Automatic index, or an index with no colour, gives
			// the automatic colour.
			var c = new HSSFWorkbook().GetCustomPalette().GetColor(index);
			return c == null || index == NPOI.HSSF.Util.HSSFColor.Automatic.Index ? automatic : ReadColor(c, automatic);
		}
		#endregion

		public IWorksheets Worksheets { get { return worksheets; } }
		public ISheets Sheets { get { return worksheets; } }
		public IWorkbookSet WorkbookSet { get { return Set; } }
		public INames Names { get { return names; } }

		public IStyles Styles
		{
			get { return styles ?? (styles = new StylesImpl(this)); }
		}

		public IWorksheet ActiveWorksheet
		{
			// The active index is clamped to the last sheet; null when the workbook has no sheets.
			get { return sheets.Count == 0 ? null : sheets[Math.Min(Book.ActiveSheetIndex, sheets.Count - 1)]; }
		}

		public ISheet ActiveSheet { get { return ActiveWorksheet; } }

		public void Close()
		{
			// The workbook leaves the set's list. If it was active, the last remaining workbook
			// becomes active, or none when the list is empty. After this, IsDisposed is true.
			var list = ((WorkbooksImpl)Set.Workbooks).List;
			list.Remove(this);
			var all = (WorkbooksImpl)Set.Workbooks;
			if (all.Active == this)
				all.Active = list.LastOrDefault();
			closed = true;
		}

		public IColors Colors { get { return new ColorsImpl(this); } }

		public bool Date1904
		{
			get { return IsXssf ? ((XSSFWorkbook)Book).IsDate1904() : ((HSSFWorkbook)Book).IsDate1904(); }
		}

		public double DateTimeToNumber(DateTime dateTime)
		{
			// Serial number counted from 1900 or 1904, whichever the workbook uses.
			return DateUtil.GetExcelDate(dateTime, Date1904);
		}

		public DateTime NumberToDateTime(double number)
		{
			return DateUtil.GetJavaDate(number, Date1904);
		}

		public DisplayDrawingObjects DisplayDrawingObjects { get; set; }
		public FileFormat FileFormat { get; private set; }

		public String FullName
		{
			get { return fullName; }
			set { fullName = value; }
		}

		public String Name
		{
			// The file-name part. For a workbook never saved, such as "Book2", that is the whole
			// name.
			get { return Path.GetFileName(fullName); }
		}

		/// <summary>One table a worksheet, from its used range; the first row names the columns unless NoColumnHeaders.</summary>
		public DataSet GetDataSet(Data.GetDataFlags flags)
		{
			// One table per worksheet, each taking its sheet's name.
			var dataSet = new DataSet();
			foreach (var sheet in sheets)
				dataSet.Tables.Add(((RangeImpl)sheet.UsedRange).GetDataTable(sheet.Name, flags));
			return dataSet;
		}

		public DataSet GetDataSet(String reference, Data.GetDataFlags flags)
		{
			String sheetName;
			String address = References.SplitSheet(reference, out sheetName);
			IWorksheet sheet = sheetName == null ? ActiveWorksheet : worksheets[sheetName];
			// A defined name matching the whole reference text wins. Otherwise the address is read
			// on the named sheet, or on the active sheet when none is named.
			IName name = names[reference];
			var range = (RangeImpl)(name != null ? name.RefersToRange : sheet.Cells[address]);
			var dataSet = new DataSet();
			dataSet.Tables.Add(range.GetDataTable(range.Worksheet.Name, flags));
			return dataSet;
		}

		public bool IsModified { get; set; }
		public bool PrecisionAsDisplayed { get; set; }

		public void Protect(String password, bool protectStructure, bool protectWindows)
		{
			ProtectStructure = protectStructure;
			ProtectWindows = protectWindows;
			// The password is kept here only so that Unprotect can compare against it.
			protectPassword = password;
		}
		private String protectPassword;

		public void Unprotect(String password)
		{
			// Throws only when a non-empty password was given and differs. With none set, any
			// password unprotects.
			if (!String.IsNullOrEmpty(protectPassword) && protectPassword != password)
				throw new InvalidOperationException("The password is not correct.");
			protectPassword = null;
			ProtectStructure = false;
			ProtectWindows = false;
		}

		public bool ProtectStructure
		{
			// Open XML keeps this in the workbook's own lock. .xls keeps it in the field below.
			get { return IsXssf ? ((XSSFWorkbook)Book).IsStructureLocked() : protectStructure; }
			set
			{
				var xssf = Book as XSSFWorkbook;
				if (xssf == null) protectStructure = value;
				else if (value) xssf.LockStructure();
				else xssf.UnlockStructure();
			}
		}
		private bool protectStructure;

		public bool ProtectWindows
		{
			get { return IsXssf ? ((XSSFWorkbook)Book).IsWindowsLocked() : protectWindows; }
			set
			{
				var xssf = Book as XSSFWorkbook;
				if (xssf == null) protectWindows = value;
				else if (value) xssf.LockWindows();
				else xssf.UnlockWindows();
			}
		}
		private bool protectWindows;

		public bool ReadOnlyRecommended { get; set; }
		public bool SaveLinkValues { get; set; } = true;
		public Themes.ITheme Theme { get { return null; } }
		public UpdateLinks UpdateLinks { get; set; } = UpdateLinks.UserSetting;

		private WorkbookWindowInfoImpl windowInfo;
		public IWorkbookWindowInfo WindowInfo { get { return windowInfo ?? (windowInfo = new WorkbookWindowInfoImpl(this)); } }
		public IWorkbookWindowInfos WindowInfos { get { return new WindowInfosImpl<IWorkbookWindowInfo>(WindowInfo); } }
		public bool WriteReserved { get { return false; } }
		public String WriteReservedBy { get { return ""; } }
		public IIconSets IconSets { get { return null; } }
		public IChartSheet ActiveChartSheet { get { return null; } }
		public IChartSheets ChartSheets { get { return new EmptyCollection(); } }
		public IBuiltinDocumentProperties BuiltinDocumentProperties { get { return null; } }
		public IDocumentProperties CustomDocumentProperties { get { return null; } }
		public IFactory Factory { get { return FactoryImpl.Instance; } }
		public bool IsDisposed { get { return closed; } }

		public override String ToString()
		{
			return Name;
		}
	}

	/// <summary>The 56 colours of the workbook palette (Excel's indexes 8 to 63).</summary>
	internal sealed class ColorsImpl : IColors
	{
		private readonly WorkbookImpl workbook;

		internal ColorsImpl(WorkbookImpl workbook)
		{
			this.workbook = workbook;
		}

		public int Count { get { return 56; } }

		public Color this[int index]
		{
			// Index 0 reads palette index 8. The value comes from ReadColorIndex, with black when
			// there is no colour.
			get { return workbook.ReadColorIndex((short)(index + 8), Color.FromArgb(0, 0, 0)); }
			set
			{
				var hssf = workbook.Book as HSSFWorkbook;
				// Only .xls has an editable palette; Open XML throws.
				if (hssf == null)
					throw new NotSupportedException("The palette of an Open XML workbook is fixed.");
				hssf.GetCustomPalette().SetColorAtIndex((short)(index + 8), value.R, value.G, value.B);
			}
		}
	}

	/// <summary>Finds the workbook set's custom functions by name when NPOI parses or evaluates a call.</summary>
	internal sealed class CustomFunctionFinder : UDFFinder
	{
		private readonly NameBuilderContext set;

		internal CustomFunctionFinder(NameBuilderContext set)
		{
			this.set = set;
		}

		public override FreeRefFunction FindFunction(String name)
		{
			CustomFunctions.Function function;
			// Null tells NPOI the name is not one of the set's functions.
			return set.Functions.TryGetValue(name, out function) ? new CustomFunctionCall(function) : null;
		}
	}

	/// <summary>One evaluation of a custom function inside an NPOI formula.</summary>
	internal sealed class CustomFunctionCall : FreeRefFunction
	{
		private readonly CustomFunctions.Function function;

		internal CustomFunctionCall(CustomFunctions.Function function)
		{
			this.function = function;
		}

		public ValueEval Evaluate(ValueEval[] args, OperationEvaluationContext ec)
		{
			var values = new object[args.Length];
			for (int i = 0; i < args.Length; i++)
			{
				ValueEval v;
				try
				{
					// Each argument is reduced to one value relative to the evaluating cell's row
					// and column. A failure becomes that error value, so the function receives the
					// error rather than the evaluation stopping.
					v = OperandResolver.GetSingleValue(args[i], ec.RowIndex, ec.ColumnIndex);
				}
				catch (EvaluationException e)
				{
					v = e.GetErrorEval();
				}
				values[i] = Cells.FromEval(v);
			}
			// A function that sets nothing returns an empty value.
			var result = new ValueImpl();
			function.Evaluate(new ArgumentsImpl(values), result);
			return result.ToEval();
		}
	}

	internal sealed class ArgumentsImpl : CustomFunctions.IArguments
	{
		private readonly object[] values;

		internal ArgumentsImpl(object[] values)
		{
			this.values = values;
		}

		public int Count { get { return values.Length; } }

		public object this[int index] { get { return values[index]; } }

		public double GetNumber(int index)
		{
			// Null gives 0, true gives 1 and false gives 0. Any other value is formatted and
			// parsed invariantly: text "1.5" gives 1.5, while "abc" throws FormatException.
			object v = values[index];
			if (v == null) return 0;
			if (v is bool) return (bool)v ? 1 : 0;
			if (v is double) return (double)v;
			return double.Parse(Convert.ToString(v, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture);
		}

		public String GetText(int index)
		{
			// A null argument gives "".
			return Convert.ToString(values[index], CultureInfo.InvariantCulture) ?? "";
		}

		public bool GetLogical(int index)
		{
			object v = values[index];
			// Anything but a logical goes through GetNumber, so nonzero numbers are true and text
			// must parse as a number.
			return v is bool ? (bool)v : GetNumber(index) != 0;
		}
	}

	internal sealed class ValueImpl : CustomFunctions.IValue
	{
		/// <summary>
		/// One value, replaced by every setter, so the last one set decides both Type and the
		/// result.
		/// </summary>
		private object value;

		public ValueType Type
		{
			get
			{
				if (value == null) return ValueType.Empty;
				if (value is double) return ValueType.Number;
				if (value is bool) return ValueType.Logical;
				if (value is ValueError) return ValueType.Error;
				return ValueType.Text;
			}
		}

		public double Number
		{
			// Each getter returns a default (0, null, false or NA) when the value is of another
			// kind.
			get { return value is double ? (double)value : 0; }
			set { this.value = value; }
		}

		public String Text
		{
			get { return value as String; }
			// Null is stored as "", so the value stays Text rather than becoming Empty.
			set { this.value = value ?? ""; }
		}

		public bool Logical
		{
			get { return value is bool && (bool)value; }
			set { this.value = value; }
		}

		public ValueError Error
		{
			get { return value is ValueError ? (ValueError)value : ValueError.NA; }
			set { this.value = value; }
		}

		internal ValueEval ToEval()
		{
			return Cells.ToEval(value);
		}
	}
}

// Worksheets of a workbook over NPOI sheets: naming, order, copies, visibility, protection, the
// used range, evaluation of formulas in the sheet's context, and the window settings.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using NPOI.HSSF.UserModel;
using NPOI.SS.Formula;
using NPOI.SS.Formula.PTG;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using NPOI.XSSF.UserModel;
using SS = NPOI.SS.UserModel;

namespace SpreadsheetGear
{
	/// <summary>
	/// Wraps the workbook's SheetList without holding any sheets itself. SheetList.Add appends new
	/// sheets at the end while SetSheetOrder can place them anywhere, so the list order can differ
	/// from tab order; positional access therefore goes through Ordered.
	/// </summary>
	internal sealed class WorksheetsImpl : IWorksheets, ISheets
	{
		private readonly WorkbookImpl workbook;

		internal WorksheetsImpl(WorkbookImpl workbook)
		{
			this.workbook = workbook;
		}

		/// <summary>
		/// Sorts SheetList by each sheet's current position in the NPOI book, rebuilt on every call
		/// so that moves made through SetSheetOrder show up. The integer indexers and the
		/// enumerator use this order.
		/// </summary>
		private List<WorksheetImpl> Ordered
		{
			get { return workbook.SheetList.OrderBy(s => s.Index).ToList(); }
		}

		public int Count { get { return workbook.SheetList.Count; } }
		public IWorkbookSet WorkbookSet { get { return workbook.Set; } }

		public IWorksheet this[int index] { get { return Ordered[index]; } }

		/// <summary>
		/// Matches ignoring case, so "SHEET1" finds "Sheet1"; gives null when no sheet has the
		/// name, and Contains(String) relies on that null.
		/// </summary>
		public IWorksheet this[String name]
		{
			get { return workbook.SheetList.FirstOrDefault(s => String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase)); }
		}

		ISheet ISheets.this[int index] { get { return this[index]; } }
		ISheet ISheets.this[String name] { get { return this[name]; } }

		public bool Contains(String worksheetName)
		{
			return this[worksheetName] != null;
		}

		/// <summary>
		/// Uses the list's default equality, which for WorksheetImpl, overriding no Equals, is
		/// reference identity.
		/// </summary>
		public bool Contains(IWorksheet workSht)
		{
			return workbook.SheetList.Contains(workSht);
		}

		public IEnumerator GetEnumerator()
		{
			return Ordered.GetEnumerator();
		}

		/// <summary>
		/// Starts at Count + 1 and counts up past taken names. Example: with "Sheet1", "Sheet2" and
		/// "Sheet4", n starts at 4, which is taken, so the result is "Sheet5".
		/// </summary>
		private String NewName()
		{
			int n = Count + 1;
			while (Contains("Sheet" + n))
				n++;
			return "Sheet" + n;
		}

		/// <summary>
		/// NPOI creates the sheet at the end of the book; the wrapper joins SheetList and is then
		/// moved by name to position. A null name gets a generated one. Changed is called after the
		/// move.
		/// </summary>
		internal WorksheetImpl Create(String name, int position)
		{
			var sheet = new WorksheetImpl(workbook, workbook.Book.CreateSheet(name ?? NewName()));
			workbook.SheetList.Add(sheet);
			workbook.Book.SetSheetOrder(sheet.Name, position);
			workbook.Changed();
			return sheet;
		}

		public IWorksheet Add()
		{
			// Count is read before the new sheet joins the list, so with three sheets position 3
			// is the new last slot and the sheet stays at the end.
			return Create(null, Count);
		}

		public IWorksheet AddAfter(ISheet sheet)
		{
			// AddAfter uses the slot right after the target. AddBefore takes the target's own
			// slot, pushing the target one place right.
			return Create(null, sheet.Index + 1);
		}

		public IWorksheet AddBefore(ISheet sheet)
		{
			return Create(null, sheet.Index);
		}
	}

	/// <summary>
	/// Wraps one NPOI sheet together with its WorkbookImpl. Name and Index are read live from NPOI,
	/// so they follow renames and moves made through any path.
	/// </summary>
	internal sealed class WorksheetImpl : IWorksheet
	{
		internal readonly WorkbookImpl Book;
		internal readonly SS.ISheet Sheet;
		private readonly NamesImpl names;
		private readonly WorksheetWindowInfoImpl windowInfo;
		/// <summary>
		/// Set only by Delete; it makes IsDisposed true for a wrapper whose sheet is gone.
		/// </summary>
		private bool deleted;

		internal WorksheetImpl(WorkbookImpl workbook, SS.ISheet sheet)
		{
			Book = workbook;
			Sheet = sheet;
			names = new NamesImpl(workbook, this);
			windowInfo = new WorksheetWindowInfoImpl(this);
		}

		internal RangeImpl Area(Area area)
		{
			return new RangeImpl(this, new List<Area> { area });
		}

		/// <summary>
		/// Covers the full grid from (0,0) to the book's MaxRow and MaxCol; Cells and Range both
		/// return it.
		/// </summary>
		internal RangeImpl Whole
		{
			get { return Area(new Area(0, 0, Book.MaxRow, Book.MaxCol)); }
		}

		/// <summary>
		/// Without create, a missing row or cell gives null. With create, a missing row and cell
		/// are made.
		/// </summary>
		internal ICell Cell(int row, int col, bool create)
		{
			IRow r = Sheet.GetRow(row);
			if (r == null)
			{
				if (!create) return null;
				r = Sheet.CreateRow(row);
			}
			ICell c = r.GetCell(col);
			if (c == null && create)
			{
				c = r.CreateCell(col);
				// A row style wins over a column style; a style whose Index is 0 is not assigned.
				ICellStyle style = r.RowStyle ?? Sheet.GetColumnStyle(col);
				if (style != null && style.Index != 0)
					c.CellStyle = style;
			}
			return c;
		}

		public String Name
		{
			get { return Sheet.SheetName; }
			set
			{
				// Renames the sheet through its current position in the book.
				Book.Book.SetSheetName(Index, value);
				Book.Changed();
			}
		}

		public int Index { get { return Book.Book.GetSheetIndex(Sheet); } }

		public ISheet CopyAfter(ISheet sheet)
		{
			// The second argument is added to the target's index: 1 places the copy after the
			// target, 0 before it.
			return CopyTo(sheet, 1);
		}

		public ISheet CopyBefore(ISheet sheet)
		{
			return CopyTo(sheet, 0);
		}

		/// <summary>
		/// Copies this sheet beside a sheet of the same workbook, under a free name like "Name (2)"; into
		/// another workbook (.xlsx) it keeps its name where that is free there.
		/// </summary>
		private ISheet CopyTo(ISheet sheet, int after)
		{
			// Copy into another workbook: both books must be XSSF, and the copy keeps its own name
			// when that name is free in the destination.
			if (sheet.Workbook != Book)
			{
				var destBook = sheet.Workbook as WorkbookImpl;
				if (destBook == null || !(Sheet is XSSFSheet source) || !destBook.IsXssf)
					throw new NotSupportedException("A worksheet can only be copied between .xlsx workbooks.");
				String free = freeCopyName(destBook, true);
				source.CopyTo(destBook.Book, free, true, true);
				// The copied sheet is found again by its name in the destination, wrapped,
				// registered, and then placed relative to the target there.
				var moved = new WorksheetImpl(destBook, destBook.Book.GetSheet(free));
				destBook.SheetList.Add(moved);
				destBook.Book.SetSheetOrder(free, sheet.Index + after);
				destBook.Changed();
				return moved;
			}
			// In the same book the target's position and the free name are worked out first.
			// CloneSheet appends the clone at the end, which is why it is renamed through
			// copy.Index and then moved by name.
			int position = sheet.Index + after;
			String name = freeCopyName(Book, false);
			var copy = new WorksheetImpl(Book, Book.Book.CloneSheet(Index));
			Book.SheetList.Add(copy);
			Book.Book.SetSheetName(copy.Index, name);
			Book.Book.SetSheetOrder(copy.Name, position);
			Book.Changed();
			return copy;
		}

		/// <summary>
		/// A name for a copy of this sheet that no sheet of the book has: with ownNameFirst this sheet's own
		/// name where it is free, else "Name (2)", "Name (3)", ... (the name cut to 25 characters).
		/// </summary>
		private String freeCopyName(WorkbookImpl book, bool ownNameFirst)
		{
			// Name comparison ignores case. Example: copying "Data" while "Data (2)" exists gives
			// "Data (3)". A 30-character name is cut to 25, so the result stays within the
			// 31-character sheet-name limit of the file formats.
			Func<String, bool> taken = x => book.SheetList.Any(s => String.Equals(s.Name, x, StringComparison.OrdinalIgnoreCase));
			if (ownNameFirst && !taken(Name))
				return Name;
			String baseName = Name.Length > 25 ? Name.Substring(0, 25) : Name;
			int n = 2;
			while (taken(baseName + " (" + n + ")"))
				n++;
			return baseName + " (" + n + ")";
		}

		public void Delete()
		{
			// Only sheets that are plainly Visible count, so deleting fails when every other sheet
			// is hidden or very hidden.
			if (Book.SheetList.Count(s => s.Visible == SheetVisibility.Visible && s != this) == 0)
				throw new InvalidOperationException("A workbook must contain at least one visible sheet.");
			// The active index and this sheet's index are taken before removal shifts the
			// positions.
			int active = Book.Book.ActiveSheetIndex, index = Index;
			var workbook = Book.IsXssf ? (IFormulaParsingWorkbook)XSSFEvaluationWorkbook.Create((XSSFWorkbook)Book.Book) : HSSFEvaluationWorkbook.Create((HSSFWorkbook)Book.Book);
			String changed;
			// Formulas on every other sheet are rewritten while this sheet still exists, because
			// parsing must still resolve its name. RefErrors returns null when nothing changes, so
			// untouched formulas are not set again.
			foreach (var sheet in Book.SheetList.Where(s => s != this))
				foreach (IRow row in sheet.Sheet)
					foreach (ICell cell in row)
						if (cell.CellType == CellType.Formula && (changed = RefErrors(workbook, cell.CellFormula, FormulaType.Cell, sheet.Index)) != null)
							cell.SetCellFormula(changed);
			// Names scoped to the deleted sheet are skipped, as are function names; all other
			// names have their RefersTo rewritten the same way.
			foreach (SS.IName name in Book.Book.GetAllNames().Where(n => n.SheetIndex != index && !n.IsFunctionName))
				if ((changed = RefErrors(workbook, name.RefersToFormula, FormulaType.NamedRange, name.SheetIndex)) != null)
					name.RefersToFormula = changed;
			Book.Book.RemoveSheetAt(index);
			Book.SheetList.Remove(this);
			// When the deleted sheet was active, or the active index now lies past the end, the
			// sheet now at the deleted position becomes active, or the last sheet if there is none
			// there. Example: four sheets with the active last one deleted gives Min(3, 2) = 2.
			if (active >= Book.SheetList.Count || active == index)
				Book.Book.SetActiveSheet(Book.SheetList.Count > 0 ? Math.Min(index, Book.SheetList.Count - 1) : 0);
			deleted = true;
			Book.Changed();
		}

		/// <summary>The formula with its references to this sheet made #REF!, or null if it has none (or cannot be read).</summary>
		private String RefErrors(IFormulaParsingWorkbook workbook, String formula, FormulaType type, int sheetIndex)
		{
			var rendering = (IFormulaRenderingWorkbook)workbook;
			Ptg[] ptgs;
			try
			{
				ptgs = FormulaParser.Parse(formula, workbook, type, sheetIndex);
			}
			catch (Exception)
			{
				return null;
			}
			bool found = false;
			for (int i = 0; i < ptgs.Length; i++)
			{
				Ptg p = ptgs[i];
				// The Pxg forms carry the sheet name directly; the Ptg forms carry only an
				// extern-sheet index, which the rendering workbook resolves to a name.
				String sheetName = p is Ref3DPxg ? ((Ref3DPxg)p).SheetName : p is Area3DPxg ? ((Area3DPxg)p).SheetName
					: p is Ref3DPtg ? rendering.GetSheetFirstNameByExternSheet(((Ref3DPtg)p).ExternSheetIndex)
					: p is Area3DPtg ? rendering.GetSheetFirstNameByExternSheet(((Area3DPtg)p).ExternSheetIndex) : null;
				if (!String.Equals(sheetName, Name, StringComparison.OrdinalIgnoreCase))
					continue;
				// Single-cell references become a ref error and anything else an area error.
				ptgs[i] = p is RefPtgBase ? (Ptg)new RefErrorPtg() : new AreaErrPtg();
				found = true;
			}
			return found ? FormulaRenderer.ToFormulaString(rendering, ptgs) : null;
		}

		public ISheet MoveAfter(ISheet sheet)
		{
			// SetSheetOrder takes the final position. If the target is to the right, removing this
			// sheet shifts the target left, so the target's index is the slot after it. With A, B,
			// C: moving A after C gives 2, so B, C, A; moving C after A gives 1, so A, C, B.
			Book.Book.SetSheetOrder(Name, sheet.Index >= Index ? sheet.Index : sheet.Index + 1);
			return this;
		}

		public ISheet MoveBefore(ISheet sheet)
		{
			// With A, B, C: moving A before C gives 2 − 1 = 1, so B, A, C; moving C before A gives
			// 0.
			Book.Book.SetSheetOrder(Name, sheet.Index > Index ? sheet.Index - 1 : sheet.Index);
			return this;
		}

		public void Select()
		{
			Book.Book.SetActiveSheet(Index);
			Book.Book.SetSelectedTab(Index);
		}

		public ITab Tab { get { return new TabImpl(this); } }
		public SheetType Type { get { return SheetType.Worksheet; } }

		public SheetVisibility Visible
		{
			get
			{
				// Very hidden is checked first; otherwise the sheet is hidden or visible.
				if (Book.Book.IsSheetVeryHidden(Index)) return SheetVisibility.VeryHidden;
				return Book.Book.IsSheetHidden(Index) ? SheetVisibility.Hidden : SheetVisibility.Visible;
			}
			set
			{
				Book.Book.SetSheetHidden(Index, value == SheetVisibility.Visible ? SheetState.Visible : value == SheetVisibility.Hidden ? SheetState.Hidden : SheetState.VeryHidden);
			}
		}

		public IWorkbook Workbook { get { return Book; } }
		public IWorkbookSet WorkbookSet { get { return Book.Set; } }
		public bool IsDisposed { get { return deleted || Book.IsDisposed; } }
		public IFactory Factory { get { return FactoryImpl.Instance; } }

		public IRange Cells { get { return Whole; } }
		public IRange Range { get { return Whole; } }

		public IRange UsedRange
		{
			get
			{
				// The start values make the first counted cell set all four bounds. Blank cells
				// with style index 0 are not counted.
				int r1 = int.MaxValue, c1 = int.MaxValue, r2 = -1, c2 = -1;
				foreach (IRow row in Sheet)
					foreach (ICell cell in row)
					{
						if (cell.CellType == CellType.Blank && cell.CellStyle.Index == 0)
							continue;
						r1 = Math.Min(r1, cell.RowIndex); r2 = Math.Max(r2, cell.RowIndex);
						c1 = Math.Min(c1, cell.ColumnIndex); c2 = Math.Max(c2, cell.ColumnIndex);
					}
				// A sheet with nothing counted gives A1. Example: content at B2 and D5 gives
				// B2:D5.
				return r2 < 0 ? Area(new Area(0, 0, 0, 0)) : Area(new Area(r1, c1, r2, c2));
			}
		}

		public INames Names { get { return names; } }

		#region Evaluation in the sheet's context
		/// <summary>
		/// The sheet prefix is split off first. Unqualified text is tried as one of this sheet's
		/// names; otherwise the text is parsed as areas on the named sheet or on this one. An
		/// unknown sheet or unparseable text gives null.
		/// </summary>
		public IRange EvaluateRange(String formula)
		{
			String sheetName;
			String text = References.SplitSheet(formula, out sheetName);
			IName name = sheetName == null ? names[text] : null;
			if (name != null)
				return name.RefersToRange;
			var sheet = sheetName == null ? this : (WorksheetImpl)Book.Worksheets[sheetName];
			if (sheet == null)
				return null;
			var areas = References.ParseAreas(text, Book.MaxRow, Book.MaxCol);
			return areas == null ? null : new RangeImpl(sheet, areas);
		}

		public IRange[] EvaluateRanges(String formula)
		{
			var range = EvaluateRange(formula);
			// Gives one range per area, or an empty array when nothing resolves.
			return range == null ? new IRange[0] : range.Areas.Cast<IRange>().ToArray();
		}

		/// <summary>Evaluates the formula in a scratch cell of this sheet, which is removed again.</summary>
		public object EvaluateValue(String formula)
		{
			// Leading spaces and one "=" are stripped, so "  =1+1" is evaluated as "1+1".
			String text = formula.TrimStart();
			if (text.StartsWith("="))
				text = text.Substring(1);
			// The scratch cell sits at the grid's far corner. hadRow records whether that row
			// existed, so that a row created for the evaluation is removed again.
			int row = Book.MaxRow, col = Book.MaxCol;
			bool hadRow = Sheet.GetRow(row) != null;
			ICell cell = Cell(row, col, true);
			try
			{
				cell.SetCellFormula(text);
				// Caches are cleared before evaluating, so no cached result from an earlier use of
				// the same address is returned. They are cleared again in finally, so no result
				// depending on the removed cell remains.
				Book.Evaluator.ClearAllCachedResultValues();
				var value = Book.Evaluator.Evaluate(cell);
				if (value == null)
					return null;
				// Numbers come back as double, text as string, booleans as bool and errors through
				// Cells.ErrorOf; any other type gives null.
				switch (value.CellType)
				{
					case CellType.Numeric: return value.NumberValue;
					case CellType.String: return value.StringValue;
					case CellType.Boolean: return value.BooleanValue;
					case CellType.Error: return SpreadsheetGear.Cells.ErrorOf(value.ErrorValue);
					default: return null;
				}
			}
			finally
			{
				cell.Row.RemoveCell(cell);
				if (!hadRow)
					Sheet.RemoveRow(Sheet.GetRow(row));
				Book.Evaluator.ClearAllCachedResultValues();
			}
		}

		public object[] EvaluateValues(String formula)
		{
			var value = EvaluateValue(formula);
			return new[] { value };
		}
		#endregion

		#region Protection
		/// <summary>
		/// Held only in memory. Protect sets it and Unprotect clears it; ProtectContents = true
		/// re-protects with it, or with "" when none is set.
		/// </summary>
		private String password;

		public bool ProtectContents
		{
			get { return Sheet.Protect; }
			set
			{
				// In NPOI, ProtectSheet(null) removes protection.
				if (value) Sheet.ProtectSheet(password ?? "");
				else Sheet.ProtectSheet(null);
			}
		}

		public void Protect(String password = null, bool protectDrawingObjects = true, bool protectContents = true, bool protectScenarios = true, bool userInterfaceOnly = false, bool allowFormattingCells = false, bool allowFormattingColumns = false, bool allowFormattingRows = false, bool allowInsertingColumns = false, bool allowInsertingRows = false, bool allowInsertingHyperlinks = false, bool allowDeletingColumns = false, bool allowDeletingRows = false, bool allowSorting = false, bool allowFiltering = false, bool allowUsingPivotTables = false)
		{
			// The password is stored even when protectContents is false, so a later
			// ProtectContents = true uses it. Protect() with no arguments protects with "".
			this.password = password;
			ProtectDrawingObjects = protectDrawingObjects;
			ProtectScenarios = protectScenarios;
			ProtectionMode = userInterfaceOnly;
			if (protectContents)
				Sheet.ProtectSheet(password ?? "");
		}

		public void Unprotect(String password = null)
		{
			var xssf = Sheet as XSSFSheet;
			// The password is checked only on a locked XSSF sheet whose password was set through
			// Protect on this object; a mismatch throws and leaves protection in place.
			if (xssf != null && xssf.IsSheetLocked && !String.IsNullOrEmpty(this.password) && !xssf.ValidateSheetPassword(password ?? ""))
				throw new InvalidOperationException("The password is not correct.");
			Sheet.ProtectSheet(null);
			this.password = null;
		}

		public EnableSelection EnableSelection { get; set; }
		public bool ProtectionMode { get; set; }
		public bool ProtectDrawingObjects { get; set; }
		public bool ProtectScenarios { get; set; }
		public IProtection Protection { get { return null; } }
		#endregion

		#region Saving one sheet
		public void SaveAs(String filename, FileFormat fileFormat)
		{
			File.WriteAllBytes(filename, SaveToMemory(fileFormat));
		}

		public byte[] SaveToMemory(FileFormat fileFormat)
		{
			var memory = new MemoryStream();
			SaveToStream(memory, fileFormat);
			return memory.ToArray();
		}

		/// <summary>Text formats write this sheet; workbook formats write a copy of the workbook that holds this sheet only.</summary>
		public void SaveToStream(Stream stream, FileFormat fileFormat)
		{
			// CSV and UnicodeText write this sheet's text. Other formats save the whole book in
			// its own format, open those bytes as a second workbook in the same set, and strip it
			// down to this sheet.
			if (fileFormat == FileFormat.CSV || fileFormat == FileFormat.UnicodeText)
			{
				WriteText(stream, fileFormat);
				return;
			}
			var copy = (WorkbookImpl)Book.Set.Workbooks.OpenFromMemory(Book.SaveToMemory(Book.FileFormat));
			try
			{
				// Removal runs from the last index down so that lower indexes stay valid; Index is
				// this sheet's position in the original, which matches the copy. The copy is
				// closed even when writing fails.
				for (int i = copy.Book.NumberOfSheets - 1; i >= 0; i--)
					if (i != Index)
						copy.Book.RemoveSheetAt(i);
				copy.Book.Write(stream, true);
			}
			finally
			{
				copy.Close();
			}
		}

		/// <summary>
		/// Writes the UsedRange rectangle row by row using each cell's displayed Text. CSV uses
		/// UTF-8 without a BOM and commas; UnicodeText uses UTF-16 and tabs. The writer is flushed
		/// but not disposed, so the caller's stream stays open.
		/// </summary>
		internal void WriteText(Stream stream, FileFormat fileFormat)
		{
			char separator = fileFormat == FileFormat.CSV ? ',' : '\t';
			var writer = new StreamWriter(stream, fileFormat == FileFormat.CSV ? new UTF8Encoding(false) : Encoding.Unicode);
			var used = (RangeImpl)UsedRange;
			Area a = used.First;
			for (int r = a.Row1; r <= a.Row2; r++)
			{
				var fields = new List<String>();
				for (int c = a.Col1; c <= a.Col2; c++)
				{
					String text = ((RangeImpl)Area(new Area(r, c, r, c))).Text;
					// A CSV field containing a comma or a quote is wrapped in quotes with inner
					// quotes doubled: He said "hi", becomes "He said ""hi"",".
					if (separator == ',' && (text.IndexOf(',') >= 0 || text.IndexOf('"') >= 0))
						text = "\"" + text.Replace("\"", "\"\"") + "\"";
					fields.Add(text);
				}
				writer.WriteLine(String.Join(separator.ToString(), fields));
			}
			writer.Flush();
		}
		#endregion

		public double StandardWidth
		{
			get { return Sheet.DefaultColumnWidth; }
			set { Sheet.DefaultColumnWidth = value; }
		}

		public bool TransitionExpEval { get; set; }
		public bool TransitionFormEntry { get; set; }
		public bool DisplayAutomaticPageBreaks { get; set; }
		public IAutoFilter AutoFilter { get { return null; } }
		public bool AutoFilterMode { get; set; }
		/// <summary>
		/// A new EmptyCollection is returned on each call.
		/// </summary>
		public IHPageBreaks HPageBreaks { get { return new EmptyCollection(); } }
		public IVPageBreaks VPageBreaks { get { return new EmptyCollection(); } }
		public IHyperlinks Hyperlinks { get { return new EmptyCollection(); } }
		public IOutline Outline { get { return null; } }
		public IPageSetup PageSetup { get { return null; } }
		public Shapes.IShapes Shapes { get { return new EmptyCollection(); } }
		public IComments Comments { get { return new EmptyCollection(); } }
		public IWorksheetWindowInfo WindowInfo { get { return windowInfo; } }
		public IWorksheetWindowInfos WindowInfos { get { return new WindowInfosImpl<IWorksheetWindowInfo>(windowInfo); } }

		public override String ToString()
		{
			return Name;
		}
	}

	/// <summary>
	/// Tab colour exists only for XSSF sheets; other sheets read transparent black (ARGB 0,0,0,0)
	/// and ignore sets.
	/// </summary>
	internal sealed class TabImpl : ITab
	{
		private readonly WorksheetImpl sheet;

		internal TabImpl(WorksheetImpl sheet)
		{
			this.sheet = sheet;
		}

		public Color Color
		{
			get
			{
				var xssf = sheet.Sheet as XSSFSheet;
				return xssf == null ? Color.FromArgb(0, 0, 0, 0) : sheet.Book.ReadColor(xssf.TabColor, Color.FromArgb(0, 0, 0, 0));
			}
			set
			{
				var xssf = sheet.Sheet as XSSFSheet;
				if (xssf != null)
					xssf.TabColor = (XSSFColor)sheet.Book.MakeColor(value);
			}
		}

		public int ColorIndex
		{
			// The index is the book's palette index minus 8, so ColorIndex 2 reads and writes
			// palette entry 10.
			get { return sheet.Book.ColorIndex(Color) - 8; }
			set { Color = sheet.Book.ReadColorIndex((short)(value + 8), Color.FromArgb(0, 0, 0)); }
		}
	}

	internal sealed class WorksheetWindowInfoImpl : IWorksheetWindowInfo
	{
		private readonly WorksheetImpl sheet;

		internal WorksheetWindowInfoImpl(WorksheetImpl sheet)
		{
			this.sheet = sheet;
		}

		public bool DisplayGridlines
		{
			get { return sheet.Sheet.DisplayGridlines; }
			set { sheet.Sheet.DisplayGridlines = value; }
		}

		public bool DisplayHeadings
		{
			get { return sheet.Sheet.DisplayRowColHeadings; }
			set { sheet.Sheet.DisplayRowColHeadings = value; }
		}

		/// <summary>
		/// Kept only in this object and defaults to ARGB C0,C0,C0; it is not written to the sheet.
		/// </summary>
		public Color GridlineColor { get; set; } = Color.FromArgb(0xC0, 0xC0, 0xC0);

		/// <summary>
		/// Cached in memory; of the two, only the active cell reaches the file.
		/// </summary>
		private IRange selection, activeCell;

		/// <summary>Selects the range with the active cell in it (the file keeps the active cell).</summary>
		public void SetSelection(IRange range, IRange activeCell)
		{
			var cell = (RangeImpl)activeCell;
			// The active cell range must be a RangeImpl; its Row and Column become the sheet's
			// active-cell address.
			sheet.Sheet.ActiveCell = new CellAddress(cell.Row, cell.Column);
			selection = range;
			this.activeCell = cell;
		}

		public IRange ActiveCell
		{
			get
			{
				// Read lazily from the sheet, with A1 when the sheet has none, and cached
				// afterwards.
				if (activeCell == null)
				{
					CellAddress a = sheet.Sheet.ActiveCell;
					activeCell = sheet.Area(a == null ? new Area(0, 0, 0, 0) : new Area(a.Row, a.Column, a.Row, a.Column));
				}
				return activeCell;
			}
		}

		public IRange RangeSelection
		{
			// Before any SetSelection, the selection is just the active cell.
			get { return selection ?? ActiveCell; }
		}

		public int ScrollRow
		{
			get { return sheet.Sheet.TopRow; }
			// TopRow is a short, so values above 32767 are clamped.
			set { sheet.Sheet.TopRow = (short)Math.Min(value, short.MaxValue); }
		}

		public int ScrollColumn
		{
			get { return sheet.Sheet.LeftCol; }
			// NPOI's XSSF sheet has no LeftCol setter; ShowInPane sets the top-left cell of either format.
			set { sheet.Sheet.ShowInPane(sheet.Sheet.TopRow, value); }
		}

		public int SplitRows
		{
			get { var p = sheet.Sheet.PaneInformation; return p == null ? 0 : p.HorizontalSplitPosition; }
			// Writes a freeze pane with the new row count and the current column count;
			// SplitColumns does the reverse. So setting either one creates a frozen split.
			set { sheet.Sheet.CreateFreezePane(SplitColumns, value); }
		}

		public int SplitColumns
		{
			get { var p = sheet.Sheet.PaneInformation; return p == null ? 0 : p.VerticalSplitPosition; }
			set { sheet.Sheet.CreateFreezePane(value, SplitRows); }
		}

		public bool FreezePanes
		{
			// True only when pane information exists and reports a freeze. Setting true changes
			// nothing; setting false calls CreateFreezePane(0, 0).
			get { var p = sheet.Sheet.PaneInformation; return p != null && p.IsFreezePane(); }
			set
			{
				if (!value)
					sheet.Sheet.CreateFreezePane(0, 0);
			}
		}

		/// <summary>One pane, two where rows or columns are split off, four where both are.</summary>
		public IPanes Panes { get { return new PanesImpl(this); } }

		private sealed class PanesImpl : IPanes
		{
			private readonly WorksheetWindowInfoImpl window;

			internal PanesImpl(WorksheetWindowInfoImpl window)
			{
				this.window = window;
			}

			public int Count
			{
				// Each split axis doubles the count: 3 split rows and no split columns give 2
				// panes, and both give 4.
				get { return (window.SplitRows > 0 ? 2 : 1) * (window.SplitColumns > 0 ? 2 : 1); }
			}

			public IPane this[int index]
			{
				get
				{
					if (index < 0 || index >= Count)
						throw new ArgumentOutOfRangeException("index");
					// Only the last index gets the scrolling pane.
					return new PaneImpl(window, index == Count - 1);
				}
			}
		}

		/// <summary>The last pane is the one that scrolls: its position is the sheet's; the others keep their origin.</summary>
		private sealed class PaneImpl : IPane
		{
			private readonly WorksheetWindowInfoImpl window;
			private readonly bool scrolling;

			internal PaneImpl(WorksheetWindowInfoImpl window, bool scrolling)
			{
				this.window = window;
				this.scrolling = scrolling;
			}

			public int ScrollRow
			{
				// Panes other than the scrolling one report 0 and ignore sets.
				get { return scrolling ? window.ScrollRow : 0; }
				set { if (scrolling) window.ScrollRow = value; }
			}

			public int ScrollColumn
			{
				get { return scrolling ? window.ScrollColumn : 0; }
				set { if (scrolling) window.ScrollColumn = value; }
			}
		}

		public int Zoom
		{
			// Returns the value stored here, starting at 100, rather than reading the sheet; the
			// setter also writes it to the sheet.
			get { return zoom; }
			set { zoom = value; sheet.Sheet.SetZoom(value); }
		}
		private int zoom = 100;
	}
}

// A range of cells on one worksheet: one or more rectangular areas. Reads and writes values and
// formulas (A1 and R1C1), navigates, copies, inserts and deletes, and follows precedents.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using NPOI.HSSF.UserModel;
using NPOI.SS.Formula;
using NPOI.SS.Formula.PTG;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;

namespace SpreadsheetGear
{
	internal sealed partial class RangeImpl : IRange
	{
		/// <summary>
		/// Every area of the range lies on this one worksheet. Union and Intersect compare it by
		/// reference, and all reads and writes go through it.
		/// </summary>
		internal readonly WorksheetImpl Sheet;
		/// <summary>
		/// The constructor stores the list as given, without copying it. Most members (Row, Value,
		/// Formula, Resize, Copy, Insert, Delete) use only the first area. Members that loop over
		/// AreaList use all of them.
		/// </summary>
		internal readonly List<Area> AreaList;

		/// <summary>
		/// No bounds check is done here. Callers that build areas from offsets go through Make
		/// instead.
		/// </summary>
		internal RangeImpl(WorksheetImpl sheet, List<Area> areas)
		{
			Sheet = sheet;
			AreaList = areas;
		}

		/// <summary>
		/// The first area, which many members treat as the whole range. An empty AreaList makes
		/// this indexer throw.
		/// </summary>
		internal Area First { get { return AreaList[0]; } }
		private WorkbookImpl Book { get { return Sheet.Book; } }
		private int MaxRow { get { return Book.MaxRow; } }
		private int MaxCol { get { return Book.MaxCol; } }

		/// <summary>
		/// Rejects any area that starts before row or column 0 or ends past the workbook's last row
		/// or column. The range itself is then built by Sheet.Area.
		/// </summary>
		private RangeImpl Make(Area area)
		{
			if (area.Row1 < 0 || area.Col1 < 0 || area.Row2 > MaxRow || area.Col2 > MaxCol)
				throw new ArgumentOutOfRangeException("The range would fall outside the worksheet.");
			return Sheet.Area(area);
		}

		/// <summary>
		/// True for whole columns (rows 0 to MaxRow) or whole rows (columns 0 to MaxCol). Such
		/// areas are walked through their existing cells only, so millions of empty cells are never
		/// created.
		/// </summary>
		private bool IsBig(Area a)
		{
			return (a.Row1 == 0 && a.Row2 == MaxRow) || (a.Col1 == 0 && a.Col2 == MaxCol);
		}

		/// <summary>The cells to write: every cell of ordinary areas, the existing cells of whole rows or columns.</summary>
		internal IEnumerable<ICell> CellsForWrite()
		{
			// A whole-row or whole-column area is first gathered into a list. Writes the caller
			// makes while iterating therefore cannot change which cells are visited.
			foreach (Area a in AreaList)
			{
				if (IsBig(a))
				{
					foreach (ICell cell in ExistingCells(a).ToList())
						yield return cell;
					continue;
				}
				// Ordinary areas yield every cell row by row, creating missing cells so that each
				// one can be written.
				for (int r = a.Row1; r <= a.Row2; r++)
					for (int c = a.Col1; c <= a.Col2; c++)
						yield return Sheet.Cell(r, c, true);
			}
		}

		internal IEnumerable<ICell> ExistingCells()
		{
			return AreaList.SelectMany(ExistingCells);
		}

		private IEnumerable<ICell> ExistingCells(Area a)
		{
			// Rows past the sheet's last row cannot hold cells, so the scan stops there even for
			// whole-column areas.
			int last = Math.Min(a.Row2, Sheet.Sheet.LastRowNum);
			for (int r = a.Row1; r <= last; r++)
			{
				// Rows that were never created are skipped. Within a row, the cells are copied to
				// a list so that a consumer removing or adding cells does not break the
				// enumeration.
				IRow row = Sheet.Sheet.GetRow(r);
				if (row == null)
					continue;
				foreach (ICell cell in row.Cells.ToList())
					if (cell.ColumnIndex >= a.Col1 && cell.ColumnIndex <= a.Col2)
						yield return cell;
			}
		}

		/// <summary>
		/// Getters pass create false, so reading an empty top-left cell does not add a cell to the
		/// sheet.
		/// </summary>
		private ICell TopLeft(bool create)
		{
			return Sheet.Cell(First.Row1, First.Col1, create);
		}

		private bool IsEmpty(int r, int c)
		{
			// A missing cell, a blank cell and an empty string all count as empty. A formula cell
			// never does, whatever its result.
			ICell cell = Sheet.Cell(r, c, false);
			return cell == null || cell.CellType == CellType.Blank || (cell.CellType == CellType.String && cell.StringCellValue.Length == 0);
		}

		#region Shape and navigation
		public IRange this[int row, int column]
		{
			// Offsets count from the first area's top-left cell. For a range starting at B2 (row
			// 1, column 1), this[2, 3] is row 3, column 4, which is E4. Negative offsets are
			// allowed as long as Make finds the cell on the sheet.
			get { return Make(new Area(First.Row1 + row, First.Col1 + column, First.Row1 + row, First.Col1 + column)); }
		}

		public IRange this[int row1, int column1, int row2, int column2]
		{
			// Same anchoring as the two-index form. Both corners are offsets from the first area's
			// top-left cell.
			get { return Make(new Area(First.Row1 + row1, First.Col1 + column1, First.Row1 + row2, First.Col1 + column2)); }
		}

		/// <summary>An address relative to this range's top left cell, a reference on a named sheet, or a defined name.</summary>
		public IRange this[String address]
		{
			get
			{
				// Lookup order: a sheet-qualified address is evaluated on that sheet with no
				// shifting. Otherwise the text is parsed as an address. Failing that, it is looked
				// up as a name, first in this sheet's scope and then in the workbook's.
				String sheetName;
				String text = References.SplitSheet(address, out sheetName);
				if (sheetName != null)
				{
					IRange onSheet = Sheet.Book.Worksheets[sheetName] == null ? null : Sheet.Book.Worksheets[sheetName].EvaluateRange(text);
					if (onSheet == null)
						throw new ArgumentException("Invalid reference: " + address);
					return onSheet;
				}
				var areas = References.ParseAreas(text, MaxRow, MaxCol);
				if (areas == null)
				{
					IName name = Sheet.Names[text] ?? Book.Names[text];
					if (name != null && name.RefersToRange != null)
						return name.RefersToRange;
					// A name that refers to no single-sheet range fails just like an unparsable
					// address.
					throw new ArgumentException("Invalid reference: " + address);
				}
				// Addresses are relative to the top-left cell, so nothing moves when that cell is
				// A1. For a range at C3, this["B2"] becomes D4.
				if (First.Row1 == 0 && First.Col1 == 0)
					return new RangeImpl(Sheet, areas);
				return new RangeImpl(Sheet, areas.Select(a => Shift(a, First.Row1, First.Col1)).ToList());
			}
		}

		private Area Shift(Area a, int rows, int cols)
		{
			// A whole-row area moves only its rows and a whole-column area only its columns. For a
			// range at C3, "1:1" gives row 3. An area spanning both is tested as whole rows first.
			if (IsBig(a))
				return a.Col1 == 0 && a.Col2 == MaxCol ? new Area(a.Row1 + rows, 0, a.Row2 + rows, MaxCol) : new Area(0, a.Col1 + cols, MaxRow, a.Col2 + cols);
			return new Area(a.Row1 + rows, a.Col1 + cols, a.Row2 + rows, a.Col2 + cols);
		}

		/// <summary>
		/// These return this same range. There are no separate row or column views.
		/// </summary>
		public IRange Cells { get { return this; } }
		public IRange Range { get { return this; } }
		public IRange Rows { get { return this; } }
		public IRange Columns { get { return this; } }

		public IRange EntireRow
		{
			// Each area is widened to full width across the same rows.
			get { return new RangeImpl(Sheet, AreaList.Select(a => new Area(a.Row1, 0, a.Row2, MaxCol)).ToList()); }
		}

		public IRange EntireColumn
		{
			get { return new RangeImpl(Sheet, AreaList.Select(a => new Area(0, a.Col1, MaxRow, a.Col2)).ToList()); }
		}

		/// <summary>
		/// Every area is shifted, not just the first.
		/// </summary>
		public IRange Offset(int rowOffset, int columnOffset = 0)
		{
			var areas = AreaList.Select(a => new Area(a.Row1 + rowOffset, a.Col1 + columnOffset, a.Row2 + rowOffset, a.Col2 + columnOffset)).ToList();
			// Each shifted area is passed through Make only for its bounds check, so an offset
			// that pushes any area off the sheet throws before the range is built.
			foreach (Area a in areas)
				Make(a);
			return new RangeImpl(Sheet, areas);
		}

		public IRange Resize(int rowCount, int columnCount)
		{
			// Sized from the first area's top-left cell. Other areas are dropped. For a range at
			// B2, Resize(3, 2) gives B2:C4.
			return Make(new Area(First.Row1, First.Col1, First.Row1 + rowCount - 1, First.Col1 + columnCount - 1));
		}

		public IRange Union(IRange range)
		{
			// The areas are simply concatenated, with no merging or removal of overlaps. A cell in
			// two areas is therefore counted twice by CellCount and visited twice by the
			// enumerator.
			var other = (RangeImpl)range;
			if (other.Sheet != Sheet)
				throw new ArgumentException("The ranges are on different worksheets.");
			return new RangeImpl(Sheet, AreaList.Concat(other.AreaList).ToList());
		}

		public IRange Intersect(IRange range)
		{
			var other = (RangeImpl)range;
			if (other.Sheet != Sheet)
				return null;
			// Every area is intersected with every area of the other range. The result is null
			// when the sheets differ or no pair overlaps.
			var list = new List<Area>();
			foreach (Area a in AreaList)
				foreach (Area b in other.AreaList)
				{
					Area? i = a.Intersect(b);
					if (i != null)
						list.Add(i.Value);
				}
			return list.Count == 0 ? null : new RangeImpl(Sheet, list);
		}

		/// <summary>Grows the range while a neighbouring row or column holds a value.</summary>
		public IRange CurrentRegion
		{
			get
			{
				// Grows from the first area only. Each pass pushes any side outward whose
				// neighbouring line holds a non-empty cell. Passes repeat until one grows nothing,
				// so values reached only through newly added cells are picked up too.
				int r1 = First.Row1, c1 = First.Col1, r2 = First.Row2, c2 = First.Col2;
				bool grown = true;
				while (grown)
				{
					grown = false;
					// Each neighbouring line extends one cell past both ends, clamped to the
					// sheet, so diagonal neighbours count. With values in A1 and B2, starting at
					// A1, the row below includes B2, and the region becomes A1:B2.
					int cl = Math.Max(c1 - 1, 0), cr = Math.Min(c2 + 1, MaxCol), rt = Math.Max(r1 - 1, 0), rb = Math.Min(r2 + 1, MaxRow);
					if (r1 > 0 && Enumerable.Range(cl, cr - cl + 1).Any(c => !IsEmpty(r1 - 1, c))) { r1--; grown = true; }
					if (r2 < MaxRow && Enumerable.Range(cl, cr - cl + 1).Any(c => !IsEmpty(r2 + 1, c))) { r2++; grown = true; }
					if (c1 > 0 && Enumerable.Range(rt, rb - rt + 1).Any(r => !IsEmpty(r, c1 - 1))) { c1--; grown = true; }
					if (c2 < MaxCol && Enumerable.Range(rt, rb - rt + 1).Any(r => !IsEmpty(r, c2 + 1))) { c2++; grown = true; }
				}
				return Make(new Area(r1, c1, r2, c2));
			}
		}

		/// <summary>Ctrl+arrow: to the edge of the block of values, or to the next value, or to the sheet's edge.</summary>
		private IRange End(int dr, int dc)
		{
			int r = First.Row1, c = First.Col1;
			Func<int, int, bool> inside = (x, y) => x >= 0 && y >= 0 && x <= MaxRow && y <= MaxCol;
			// The right edge is needed only for rightward moves. NPOI's LastCellNum is one past
			// the row's last cell index, so a column greater than it is beyond every value.
			int lastRow = Sheet.Sheet.LastRowNum, lastCol = 0;
			if (dc > 0)
				foreach (IRow row in Sheet.Sheet)
					lastCol = Math.Max(lastCol, row.LastCellNum);
			// Starting on a value that has a value next to it: walk to the last value of that
			// block.
			if (!IsEmpty(r, c) && inside(r + dr, c + dc) && !IsEmpty(r + dr, c + dc))
			{
				while (inside(r + dr, c + dc) && !IsEmpty(r + dr, c + dc))
				{
					r += dr;
					c += dc;
				}
			}
			else
			{
				// Otherwise, step once, then skip empty cells until a value is found.
				r += dr;
				c += dc;
				while (inside(r, c) && IsEmpty(r, c))
				{
					// Past the last used row (down) or column (right) no value can follow, so the
					// walk jumps to the sheet's edge instead of checking every cell. With data
					// ending at row 10, EndDown from an empty A1 gives the last row of the sheet.
					if ((dr > 0 && r > lastRow) || (dc > 0 && c > lastCol))
					{
						r = dr > 0 ? MaxRow : r;
						c = dc > 0 ? MaxCol : c;
						break;
					}
					r += dr;
					c += dc;
				}
				// The loop can stop one step outside the sheet when moving up or left. Clamping
				// brings it back to row or column 0.
				r = Math.Max(0, Math.Min(r, MaxRow));
				c = Math.Max(0, Math.Min(c, MaxCol));
			}
			return Make(new Area(r, c, r, c));
		}

		public IRange EndUp { get { return End(-1, 0); } }
		public IRange EndDown { get { return End(1, 0); } }
		public IRange EndLeft { get { return End(0, -1); } }
		public IRange EndRight { get { return End(0, 1); } }

		public IAreas Areas { get { return new AreasImpl(this); } }
		public int AreaCount { get { return AreaList.Count; } }
		public int Row { get { return First.Row1; } }
		public int Column { get { return First.Col1; } }
		public int RowCount { get { return First.RowCount; } }
		public int ColumnCount { get { return First.ColCount; } }

		public int CellCount
		{
			// The sum is taken in long because a whole-sheet area has more cells than int can
			// hold. The result is capped at int.MaxValue.
			get { return (int)Math.Min(int.MaxValue, AreaList.Sum(a => (long)a.RowCount * a.ColCount)); }
		}

		public bool IsEntireRows { get { return AreaList.All(a => a.Col1 == 0 && a.Col2 == MaxCol); } }
		public bool IsEntireColumns { get { return AreaList.All(a => a.Row1 == 0 && a.Row2 == MaxRow); } }

		public IWorksheet Worksheet { get { return Sheet; } }
		public IWorkbookSet WorkbookSet { get { return Book.Set; } }

		/// <summary>
		/// Yields one single-cell range per cell, in area order. Whole-row and whole-column areas
		/// yield only their existing cells.
		/// </summary>
		public IEnumerator GetEnumerator()
		{
			foreach (Area a in AreaList)
			{
				if (IsBig(a))
				{
					foreach (ICell cell in ExistingCells(a))
						yield return Make(new Area(cell.RowIndex, cell.ColumnIndex, cell.RowIndex, cell.ColumnIndex));
					continue;
				}
				for (int r = a.Row1; r <= a.Row2; r++)
					for (int c = a.Col1; c <= a.Col2; c++)
						yield return Make(new Area(r, c, r, c));
			}
		}
		#endregion

		#region Addresses
		public String Address
		{
			get { return GetAddress(); }
		}

		public String GetAddress(bool rowAbsolute = true, bool columnAbsolute = true, ReferenceStyle referenceStyle = ReferenceStyle.A1, bool external = false, IRange relativeTo = null)
		{
			// The base cell matters only for R1C1 output, where relative references are measured
			// from it.
			int baseRow = relativeTo == null ? 0 : relativeTo.Row, baseCol = relativeTo == null ? 0 : relativeTo.Column;
			String prefix = external ? References.SheetPrefix(Book.Name, Sheet.Name) : "";
			// Each area is written separately and joined with commas. The sheet prefix, when
			// external is requested, is repeated before each area.
			return String.Join(",", AreaList.Select(a => prefix + (referenceStyle == ReferenceStyle.R1C1
				? References.AreaR1C1(a, rowAbsolute, columnAbsolute, baseRow, baseCol, MaxRow, MaxCol)
				: References.AreaA1(a, rowAbsolute, columnAbsolute, MaxRow, MaxCol))));
		}

		public override String ToString()
		{
			// Uses absolute A1 with the workbook and sheet prefix.
			return GetAddress(true, true, ReferenceStyle.A1, true);
		}
		#endregion

		#region Values and formulas
		public object Value
		{
			get
			{
				// A single cell gives its value directly. A larger first area gives a 2D array the
				// size of that area, where cells that do not exist stay null.
				if (First.RowCount == 1 && First.ColCount == 1)
					return SpreadsheetGear.Cells.Read(TopLeft(false), Book);
				var values = new object[First.RowCount, First.ColCount];
				foreach (ICell cell in ExistingCells(First))
					values[cell.RowIndex - First.Row1, cell.ColumnIndex - First.Col1] = SpreadsheetGear.Cells.Read(cell, Book);
				return values;
			}
			set
			{
				// A 1D array fills the first row from the left, starting at its own lower bound.
				// For A1:C2 and {1, 2, 3, 4}, A1:C1 get 1, 2, 3; the 4 is dropped and row 2 is
				// untouched.
				var array = value as Array;
				if (array != null && array.Rank == 1)
				{
					int cols = Math.Min(array.Length, First.ColCount), lc = array.GetLowerBound(0);
					for (int c = 0; c < cols; c++)
						SpreadsheetGear.Cells.Write(Sheet.Cell(First.Row1, First.Col1 + c, true), array.GetValue(lc + c), Book);
				}
				else if (array != null && array.Rank == 2)
				{
					// A 2D array writes only where it overlaps the first area. Extra cells on
					// either side are ignored.
					int rows = Math.Min(array.GetLength(0), First.RowCount), cols = Math.Min(array.GetLength(1), First.ColCount);
					int lr = array.GetLowerBound(0), lc = array.GetLowerBound(1);
					for (int r = 0; r < rows; r++)
						for (int c = 0; c < cols; c++)
							SpreadsheetGear.Cells.Write(Sheet.Cell(First.Row1 + r, First.Col1 + c, true), array.GetValue(lr + r, lc + c), Book);
				}
				else
				{
					// Anything that is not an array is written into every cell of every area.
					// Whole rows and columns touch only the cells that already exist.
					foreach (ICell cell in CellsForWrite())
						SpreadsheetGear.Cells.Write(cell, value, Book);
				}
				Book.Changed();
			}
		}

		public ValueType ValueType
		{
			get
			{
				// Classified by the runtime type of the top-left value. Anything that is not null,
				// double, bool or ValueError counts as text.
				object v = SpreadsheetGear.Cells.Read(TopLeft(false), Book);
				if (v == null) return ValueType.Empty;
				if (v is double) return ValueType.Number;
				if (v is bool) return ValueType.Logical;
				if (v is ValueError) return ValueType.Error;
				return ValueType.Text;
			}
		}

		/// <summary>The top left cell as it is displayed, with its number format applied.</summary>
		public String Text
		{
			get
			{
				// A missing cell displays as an empty string. Constants are formatted directly.
				ICell cell = TopLeft(false);
				if (cell == null)
					return "";
				if (cell.CellType != CellType.Formula)
					return Book.Formatter.FormatCellValue(cell);
				// The formula cell is refreshed through the workbook before its cached result type
				// is read.
				Book.Refresh(cell);
				switch (cell.CachedFormulaResultType)
				{
					case CellType.Numeric:
						// Numbers use the cell's number format, as shown on screen.
						return Book.Formatter.FormatRawCellContents(cell.NumericCellValue, cell.CellStyle.DataFormat, cell.CellStyle.GetDataFormatString());
					case CellType.String: return cell.StringCellValue;
					case CellType.Boolean: return cell.BooleanCellValue ? "TRUE" : "FALSE";
					case CellType.Error: return FormulaError.ForInt(cell.ErrorCellValue).String;
					default: return "";
				}
			}
		}

		private long FormulaCount
		{
			// Counted in long so a large range cannot overflow.
			get { return ExistingCells().LongCount(c => c.CellType == CellType.Formula); }
		}

		/// <summary>True when every cell of the range holds a formula.</summary>
		public bool HasFormula
		{
			get
			{
				long count = FormulaCount;
				// Compares the number of formula cells with the total cell count. For A1:B2 with
				// three formulas, 3 does not equal 4, so the result is false. A range with no
				// formulas is false.
				return count > 0 && count == AreaList.Sum(a => (long)a.RowCount * a.ColCount);
			}
		}

		/// <summary>False when the range mixes cells with and without formulas.</summary>
		public bool HasFormulaDefined
		{
			get
			{
				long count = FormulaCount;
				// True for no formulas or all formulas. For A1:B2 with three formulas, the result
				// is false.
				return count == 0 || count == AreaList.Sum(a => (long)a.RowCount * a.ColCount);
			}
		}

		/// <summary>The top left cell's formula with "=", or its constant as text.</summary>
		public String Formula
		{
			// Setting a value writes every cell of the range, not only the top-left one.
			get { return FormulaOf(TopLeft(false)); }
			set { SetFormulas(value, false); }
		}

		public String FormulaR1C1
		{
			get
			{
				String formula = FormulaOf(TopLeft(false));
				// Only real formulas are converted, relative to the first area's top-left cell.
				// Constants are returned unchanged.
				return formula.StartsWith("=") ? References.A1ToR1C1(formula, First.Row1, First.Col1) : formula;
			}
			set { SetFormulas(value, true); }
		}

		private String FormulaOf(ICell cell)
		{
			if (cell == null)
				return "";
			switch (cell.CellType)
			{
				case CellType.Formula: return "=" + cell.CellFormula;
				// The "R" format keeps enough digits for the text to read back as the same double,
				// using the set's culture.
				case CellType.Numeric: return cell.NumericCellValue.ToString("R", Book.Set.Culture);
				case CellType.String: return cell.StringCellValue;
				case CellType.Boolean: return cell.BooleanCellValue ? "TRUE" : "FALSE";
				case CellType.Error: return FormulaError.ForInt(cell.ErrorCellValue).String;
				default: return "";
			}
		}

		/// <summary>
		/// Sets each cell of the range: a text starting with "=" is a formula, adjusted to each cell
		/// as Excel does when one formula is entered into a range; other text is a constant.
		/// </summary>
		private void SetFormulas(String text, bool r1c1)
		{
			// A lone "=" is not taken as a formula. It goes to SetConstant like any other text,
			// which receives the text untrimmed.
			String trimmed = (text ?? "").Trim();
			bool isFormula = trimmed.StartsWith("=") && trimmed.Length > 1;
			String relative = null;
			if (isFormula)
			{
				String body = trimmed.Substring(1).Trim();
				// References to this workbook by its own bracketed name are removed, so they read
				// as local references.
				body = Regex.Replace(body, Regex.Escape("[" + Book.Name + "]"), "", RegexOptions.IgnoreCase);
				// The formula is converted once into R1C1 relative to the first area's top-left
				// cell. For each target cell it is converted back to A1. Entering "=A1*2" into
				// B1:B3 therefore gives A2*2 in B2 and A3*2 in B3.
				relative = r1c1 ? body : References.A1ToR1C1(body, First.Row1, First.Col1);
			}
			foreach (ICell cell in CellsForWrite())
			{
				if (!isFormula)
				{
					SetConstant(cell, text);
					continue;
				}
				String a1 = References.R1C1ToA1(relative, cell.RowIndex, cell.ColumnIndex);
				try
				{
					// NPOI cannot parse a reference to another workbook: such a formula is kept as text (.xlsx), with no result yet.
					if (Book.IsXssf && References.OtherWorkbook(a1))
					{
						// The old content is cleared first. Validation is then turned off on the
						// workbook so that SetCellFormula accepts the external reference.
						cell.SetBlank();
						((XSSFWorkbook)Book.Book).CellFormulaValidation = false;
					}
					// Once turned off, NPOI's own check stays off (its setter does not store true): the formula is parsed here as NPOI would.
					else if (Book.IsXssf && !((XSSFWorkbook)Book.Book).CellFormulaValidation)
						FormulaParser.Parse(a1, XSSFEvaluationWorkbook.Create((XSSFWorkbook)Book.Book), FormulaType.Cell, Sheet.Index, cell.RowIndex);
					// The cell is also added to Book.Entered.
					cell.SetCellFormula(a1);
					Book.Entered.Add(cell);
				}
				catch (Exception e)
				{
					// The loop stops at the first bad formula. Cells already set earlier in the
					// loop keep their new formulas.
					throw new ArgumentException("Invalid formula: " + text, e);
				}
			}
			// Evaluation runs in a second pass, after every cell holds its formula, so cells of
			// the range that refer to each other are evaluated against their new formulas.
			Book.Changed();
			if (isFormula)
				foreach (ICell cell in CellsForWrite())
					Book.EvaluateCell(cell);
		}

		private void SetConstant(ICell cell, String text)
		{
			// Checks run in a fixed order. An apostrophe forces text ("'123" stays the text 123),
			// then number, then percent ("12%" becomes 0.12), then TRUE or FALSE, then error
			// codes, and anything else is text.
			CultureInfo culture = Book.Set.Culture;
			double number;
			String t = text ?? "";
			// A formula cell is made blank first. In NPOI, setting a value on a formula cell
			// changes only its cached result.
			if (cell.CellType == CellType.Formula)
				cell.SetCellType(CellType.Blank);
			if (t.Length == 0)
				cell.SetBlank();
			else if (t.StartsWith("'"))
				cell.SetCellValue(t.Substring(1));
			else if (double.TryParse(t, NumberStyles.Float | NumberStyles.AllowThousands, culture, out number))
				cell.SetCellValue(number);
			else if (t.EndsWith("%") && double.TryParse(t.TrimEnd('%'), NumberStyles.Float, culture, out number))
				cell.SetCellValue(number / 100);
			else if (String.Equals(t, "TRUE", StringComparison.OrdinalIgnoreCase) || String.Equals(t, "FALSE", StringComparison.OrdinalIgnoreCase))
				cell.SetCellValue(String.Equals(t, "TRUE", StringComparison.OrdinalIgnoreCase));
			else if (t.StartsWith("#") && FormulaError.IsValidCode(ErrorCode(t)))
				cell.SetCellErrorValue((byte)ErrorCode(t));
			else
				cell.SetCellValue(t);
		}

		private static int ErrorCode(String text)
		{
			// Matches the text case-insensitively against seven error values. Returns -1 when none
			// matches.
			foreach (FormulaError e in new[] { FormulaError.NULL, FormulaError.DIV0, FormulaError.VALUE, FormulaError.REF, FormulaError.NAME, FormulaError.NUM, FormulaError.NA })
				if (String.Equals(e.String, text, StringComparison.OrdinalIgnoreCase))
					return e.Code;
			return -1;
		}

		public void Clear()
		{
			// Removes the cells themselves, with their values, styles and comments. The list is
			// taken first because removing cells changes the rows being enumerated.
			foreach (ICell cell in ExistingCells().ToList())
			{
				cell.RemoveCellComment();
				cell.Row.RemoveCell(cell);
			}
			Book.Changed();
		}

		public void ClearContents()
		{
			// Keeps the cells and their styles and drops only the contents.
			foreach (ICell cell in ExistingCells().ToList())
				cell.SetBlank();
			Book.Changed();
		}

		public void ClearFormats()
		{
			// Style 0 is the workbook's first style. Only the modified flag is set; Changed is not
			// called, unlike the content-clearing methods.
			ICellStyle normal = Book.Book.GetCellStyleAt(0);
			foreach (ICell cell in ExistingCells().ToList())
				cell.CellStyle = normal;
			Book.IsModified = true;
		}
		#endregion

		#region Copy, insert and delete
		public void Copy(IRange destination)
		{
			Copy(destination, PasteType.All, PasteOperation.None, false, false);
		}

		/// <summary>
		/// Pastes this range's cells at the destination's top left cell (repeated where the
		/// destination is a multiple of this range's size). Formulas move relative to their cells.
		/// </summary>
		public void Copy(IRange destination, PasteType pasteType, PasteOperation pasteOperation, bool skipBlanks = false, bool transpose = false)
		{
			var dest = (RangeImpl)destination;
			Area src = First;
			// Transposing swaps the block's height and width at the destination.
			int rows = transpose ? src.ColCount : src.RowCount, cols = transpose ? src.RowCount : src.ColCount;
			// The block repeats only when the destination's size is an exact multiple. A 2-row
			// source into A1:A6 repeats 3 times; into A1:A5 it pastes once. A single-cell
			// destination always pastes once.
			int repeatRows = dest.First.RowCount % rows == 0 ? Math.Max(1, dest.First.RowCount / rows) : 1;
			int repeatCols = dest.First.ColCount % cols == 0 ? Math.Max(1, dest.First.ColCount / cols) : 1;
			// A whole-row or whole-column source is never repeated.
			if (IsBig(src))
			{
				repeatRows = repeatCols = 1;
			}
			var buffer = new List<Tuple<int, int, ICell>>();
			// Positions are stored relative to the source's top-left cell.
			foreach (ICell cell in ExistingCells(src))
				buffer.Add(Tuple.Create(cell.RowIndex - src.Row1, cell.ColumnIndex - src.Col1, cell));
			// Every source cell is read before anything is written. A destination that overlaps
			// the source therefore cannot feed pasted values back into the copy.
			var snapshot = buffer.Select(t => new CellCopy(t.Item1, t.Item2, t.Item3, Book)).ToList();
			bool sameBook = dest.Book == Book;
			// These flags decide what is pasted. Values and ValuesAndNumberFormats paste results
			// instead of formulas.
			bool values = pasteType == PasteType.All || pasteType == PasteType.Values || pasteType == PasteType.Formulas || pasteType == PasteType.AllExceptBorders
				|| pasteType == PasteType.FormulasAndNumberFormats || pasteType == PasteType.ValuesAndNumberFormats;
			bool formats = pasteType == PasteType.All || pasteType == PasteType.Formats || pasteType == PasteType.AllExceptBorders;
			bool numberFormats = pasteType == PasteType.FormulasAndNumberFormats || pasteType == PasteType.ValuesAndNumberFormats;
			bool keepFormulas = pasteType != PasteType.Values && pasteType != PasteType.ValuesAndNumberFormats;
			for (int rr = 0; rr < repeatRows; rr++)
				for (int rc = 0; rc < repeatCols; rc++)
					foreach (CellCopy copy in snapshot)
					{
						// With skipBlanks, source cells that hold neither a value nor a formula
						// leave their targets untouched.
						if (skipBlanks && copy.Value == null && copy.Formula == null)
							continue;
						// Each repeat is offset by a whole block. Transposing swaps a cell's row
						// and column offsets. Targets past the sheet's last row or column are
						// skipped rather than raising an error.
						int r = dest.First.Row1 + rr * rows + (transpose ? copy.Col : copy.Row);
						int c = dest.First.Col1 + rc * cols + (transpose ? copy.Row : copy.Col);
						if (r > dest.MaxRow || c > dest.MaxCol)
							continue;
						ICell target = dest.Sheet.Cell(r, c, true);
						if (values)
							copy.PasteValue(target, keepFormulas, pasteOperation, dest.Book);
						// Within one workbook the style object is shared. Across workbooks it is
						// imported into the destination first.
						if (formats)
							target.CellStyle = sameBook ? copy.Style : dest.Book.ImportStyle(copy.Style, Book);
						else if (numberFormats)
							dest.Book.ModifyStyles(new[] { target }, "nf=" + copy.Style.GetDataFormatString(), s => s.DataFormat = dest.Book.Book.CreateDataFormat().GetFormat(copy.Style.GetDataFormatString()));
					}
			dest.Book.Changed();
		}

		/// <summary>What one source cell holds, read before anything is pasted.</summary>
		private sealed class CellCopy
		{
			/// <summary>
			/// Row and Col are offsets from the source's top-left cell in Copy, and absolute
			/// positions in MoveBlock.
			/// </summary>
			internal readonly int Row, Col;
			internal readonly object Value;
			/// <summary>
			/// Non-null only for formula cells. It is held in R1C1 relative to the source cell, so
			/// pasting it elsewhere moves its relative references.
			/// </summary>
			internal readonly String Formula;
			internal readonly ICellStyle Style;

			internal CellCopy(int row, int col, ICell cell, WorkbookImpl book)
			{
				Row = row;
				Col = col;
				Style = cell.CellStyle;
				Value = SpreadsheetGear.Cells.Read(cell, book);
				if (cell.CellType == CellType.Formula)
					Formula = References.A1ToR1C1(cell.CellFormula, cell.RowIndex, cell.ColumnIndex);
			}

			internal void PasteValue(ICell target, bool keepFormulas, PasteOperation operation, WorkbookImpl book)
			{
				// A kept formula is re-anchored at the target cell, and the paste operation does
				// not apply to it.
				if (Formula != null && keepFormulas)
				{
					target.SetCellFormula(References.R1C1ToA1(Formula, target.RowIndex, target.ColumnIndex));
					return;
				}
				object value = Value;
				// Operations apply only to numeric pasted values, with a non-numeric target
				// counted as 0. For a target of 10, a pasted 4 and Subtract, the result is 6;
				// Divide gives 10 / 4.
				if (operation != PasteOperation.None && value is double)
				{
					object old = SpreadsheetGear.Cells.Read(target, book);
					double a = old is double ? (double)old : 0, b = (double)value;
					value = operation == PasteOperation.Add ? a + b : operation == PasteOperation.Subtract ? a - b : operation == PasteOperation.Multiply ? a * b : a / b;
				}
				SpreadsheetGear.Cells.Write(target, value, book);
			}
		}

		public void Insert()
		{
			// A range wider than it is tall, or square, shifts down; a taller one shifts right.
			Insert(First.ColCount >= First.RowCount ? InsertShiftDirection.Down : InsertShiftDirection.Right);
		}

		/// <summary>Whole rows or columns are inserted with NPOI's shift, which adjusts the formulas that refer across.</summary>
		public void Insert(InsertShiftDirection shiftDirection)
		{
			Area a = First;
			var sheet = Sheet.Sheet;
			// Rows are shifted when every area is whole rows. They are also shifted when not every
			// area is whole columns, Down is asked for, and the first area spans whole rows or
			// columns.
			if (IsEntireRows || (!IsEntireColumns && shiftDirection == InsertShiftDirection.Down && IsBig(a)))
			{
				// Shifting is needed only when some row exists at or below the insert point.
				if (a.Row1 <= sheet.LastRowNum)
					sheet.ShiftRows(a.Row1, sheet.LastRowNum, a.RowCount);
			}
			else if (IsEntireColumns)
				ShiftColumns(a.Col1, a.ColCount);
			else if (shiftDirection == InsertShiftDirection.Down)
				MoveBlock(new Area(a.Row1, a.Col1, Math.Max(a.Row1, sheet.LastRowNum), a.Col2), a.RowCount, 0);
			else
				MoveBlock(new Area(a.Row1, a.Col1, a.Row2, MaxUsedCol(a.Row1, a.Row2)), 0, a.ColCount);
			Book.Changed();
		}

		public void Delete()
		{
			// Uses the same shape rule as Insert, choosing between Up and Left.
			Delete(First.ColCount >= First.RowCount ? DeleteShiftDirection.Up : DeleteShiftDirection.Left);
		}

		public void Delete(DeleteShiftDirection shiftDirection)
		{
			Area a = First;
			var sheet = Sheet.Sheet;
			if (IsEntireRows)
			{
				// The deleted rows are removed first. The rows below then move up by the range's
				// height.
				for (int r = a.Row1; r <= Math.Min(a.Row2, sheet.LastRowNum); r++)
				{
					IRow row = sheet.GetRow(r);
					if (row != null)
						sheet.RemoveRow(row);
				}
				if (a.Row2 < sheet.LastRowNum)
					sheet.ShiftRows(a.Row2 + 1, sheet.LastRowNum, -a.RowCount);
			}
			else if (IsEntireColumns)
			{
				// The cells of the deleted columns are removed. Everything to their right then
				// moves left by the number of deleted columns.
				foreach (ICell cell in ExistingCells(a).ToList())
					cell.Row.RemoveCell(cell);
				ShiftColumns(a.Col2 + 1, -a.ColCount);
			}
			else
			{
				// Clearing first makes room, so the cells moved in land on emptied positions.
				Clear();
				if (shiftDirection == DeleteShiftDirection.Up)
					MoveBlock(new Area(a.Row2 + 1, a.Col1, Math.Max(a.Row2 + 1, sheet.LastRowNum), a.Col2), -a.RowCount, 0);
				else
					MoveBlock(new Area(a.Row1, a.Col2 + 1, a.Row2, Math.Max(a.Col2 + 1, MaxUsedCol(a.Row1, a.Row2))), 0, -a.ColCount);
			}
			Book.Changed();
		}

		private void ShiftColumns(int from, int n)
		{
			// The last used column is searched over every row of the sheet. Nothing is shifted
			// when the start lies beyond it.
			int last = MaxUsedCol(0, Sheet.Sheet.LastRowNum);
			if (from > last)
				return;
			var xssf = Sheet.Sheet as XSSFSheet;
			if (xssf != null)
				xssf.ShiftColumns(from, last, n);
			else
				throw new NotSupportedException("Columns of an .xls workbook cannot be inserted or deleted.");
		}

		private int MaxUsedCol(int r1, int r2)
		{
			// Returns 0 when no row in the span has cells, because LastCellNum - 1 then stays
			// below 0.
			int max = 0;
			foreach (IRow row in Sheet.Sheet)
				if (row.RowNum >= r1 && row.RowNum <= r2)
					max = Math.Max(max, row.LastCellNum - 1);
			return max;
		}

		/// <summary>Moves the cells of a block by whole cells (part rows or columns); their formulas move as they are.</summary>
		private void MoveBlock(Area block, int dr, int dc)
		{
			// All cells are read, then all are removed, and only then written back. A shift
			// smaller than the block therefore never overwrites a cell that has not been read yet.
			var cells = new RangeImpl(Sheet, new List<Area> { block }).ExistingCells().ToList();
			var copies = cells.Select(c => new CellCopy(c.RowIndex, c.ColumnIndex, c, Book)).ToList();
			foreach (ICell cell in cells)
				cell.Row.RemoveCell(cell);
			foreach (CellCopy copy in copies)
			{
				int r = copy.Row + dr, c = copy.Col + dc;
				// Cells that would move off the sheet are dropped.
				if (r < 0 || c < 0 || r > MaxRow || c > MaxCol)
					continue;
				ICell target = Sheet.Cell(r, c, true);
				if (copy.Formula != null)
					target.SetCellFormula(References.R1C1ToA1(copy.Formula, copy.Row, copy.Col));
				else
					SpreadsheetGear.Cells.Write(target, copy.Value, Book);
				target.CellStyle = copy.Style;
			}
		}
		#endregion

		#region Rows and columns
		public bool Hidden
		{
			get
			{
				// Columns are used when every area is whole columns but not whole rows; otherwise
				// rows are used. A missing row counts as not hidden.
				if (IsEntireColumns && !IsEntireRows)
					return Enumerable.Range(First.Col1, First.ColCount).All(c => Sheet.Sheet.IsColumnHidden(c));
				// At most 1 + LastRowNum rows are checked, starting at the first row, so a
				// whole-column range does not walk every row of the sheet.
				return Enumerable.Range(First.Row1, Math.Min(First.RowCount, 1 + Sheet.Sheet.LastRowNum)).All(r => Sheet.Sheet.GetRow(r) != null && Sheet.Sheet.GetRow(r).ZeroHeight);
			}
			set
			{
				if (IsEntireColumns && !IsEntireRows)
					for (int c = First.Col1; c <= First.Col2; c++)
						Sheet.Sheet.SetColumnHidden(c, value);
				else
					for (int r = First.Row1; r <= First.Row2; r++)
						(Sheet.Sheet.GetRow(r) ?? Sheet.Sheet.CreateRow(r)).ZeroHeight = value;
			}
		}

		public double RowHeight
		{
			get
			{
				IRow row = Sheet.Sheet.GetRow(First.Row1);
				// A row that was never created has the sheet's default height.
				return row == null ? Sheet.Sheet.DefaultRowHeightInPoints : row.HeightInPoints;
			}
			set
			{
				for (int r = First.Row1; r <= First.Row2; r++)
					(Sheet.Sheet.GetRow(r) ?? Sheet.Sheet.CreateRow(r)).HeightInPoints = (float)value;
			}
		}

		public double ColumnWidth
		{
			// NPOI stores widths in 1/256 of a character.
			get { return Sheet.Sheet.GetColumnWidth(First.Col1) / 256.0; }
			set
			{
				for (int c = First.Col1; c <= Math.Min(First.Col2, MaxCol); c++)
					Sheet.Sheet.SetColumnWidth(c, (int)Math.Round(Math.Min(value, 255) * 256));
			}
		}

		/// <summary>Widens each column to its longest displayed text (in characters of the standard font).</summary>
		public void AutoFitColumns()
		{
			// Only existing cells count. Each column keeps the length of its longest displayed
			// text.
			var widths = new Dictionary<int, int>();
			foreach (ICell cell in ExistingCells())
			{
				int length = ((RangeImpl)Make(new Area(cell.RowIndex, cell.ColumnIndex, cell.RowIndex, cell.ColumnIndex))).Text.Length;
				int old;
				widths.TryGetValue(cell.ColumnIndex, out old);
				widths[cell.ColumnIndex] = Math.Max(old, length);
			}
			foreach (var pair in widths)
				Sheet.Sheet.SetColumnWidth(pair.Key, Math.Min(255, Math.Max(pair.Value + 2, 3)) * 256);
		}

		public void AutoFitRows()
		{
			for (int r = First.Row1; r <= Math.Min(First.Row2, Sheet.Sheet.LastRowNum); r++)
			{
				IRow row = Sheet.Sheet.GetRow(r);
				// Setting the height to -1 returns the row to the default height.
				if (row != null)
					row.Height = -1;
			}
		}

		public void Group()
		{
			// Columns are grouped only for whole-column ranges that are not also whole rows.
			if (IsEntireColumns && !IsEntireRows)
				Sheet.Sheet.GroupColumn(First.Col1, First.Col2);
			else
				Sheet.Sheet.GroupRow(First.Row1, First.Row2);
		}

		public int OutlineLevel
		{
			get
			{
				if (IsEntireColumns && !IsEntireRows)
					return Sheet.Sheet.GetColumnOutlineLevel(First.Col1) + 1;
				IRow row = Sheet.Sheet.GetRow(First.Row1);
				return (row == null ? 0 : row.OutlineLevel) + 1;
			}
			set
			{
				// Moves one level at a time. Going from 1 to 3 calls Group twice, and each step
				// down ungroups once.
				int level = OutlineLevel;
				for (; level < value; level++)
					Group();
				for (; level > value; level--)
				{
					if (IsEntireColumns && !IsEntireRows)
						Sheet.Sheet.UngroupColumn(First.Col1, First.Col2);
					else
						Sheet.Sheet.UngroupRow(First.Row1, First.Row2);
				}
			}
		}

		public bool ShowDetail
		{
			get
			{
				IRow row = Sheet.Sheet.GetRow(First.Row1);
				// Reads the first row's hidden flag, even for a column range. A missing row counts
				// as showing detail.
				return row == null || !row.ZeroHeight;
			}
			set
			{
				if (IsEntireColumns && !IsEntireRows)
					Sheet.Sheet.SetColumnGroupCollapsed(First.Col1, !value);
				else
					Sheet.Sheet.SetRowGroupCollapsed(First.Row1, !value);
			}
		}
		#endregion

		#region Selection and names
		public void Activate()
		{
			Sheet.Select();
			// The selection becomes only the top-left cell, which is also the active cell.
			Sheet.WindowInfo.SetSelection(this[0, 0], this[0, 0]);
		}

		public void Select()
		{
			Sheet.Select();
			// The whole range is selected, with its top-left cell active.
			Sheet.WindowInfo.SetSelection(this, this[0, 0]);
		}

		/// <summary>The defined name that refers to exactly this range, or null.</summary>
		public IName Name
		{
			get
			{
				// Ranges are compared by their absolute A1 address without sheet prefix, together
				// with the sheet reference. Sheet-scoped names are tried before workbook names,
				// and the first match wins.
				String address = GetAddress(true, true, ReferenceStyle.A1, false);
				foreach (IName name in Sheet.Names.Cast<IName>().Concat(Book.Names.Cast<IName>()))
				{
					var target = name.RefersToRange as RangeImpl;
					if (target != null && target.Sheet == Sheet && target.GetAddress(true, true, ReferenceStyle.A1, false) == address)
						return name;
				}
				return null;
			}
		}
		#endregion

		#region Searching
		public IRange SpecialCells(SpecialCellType type, SpecialCellValueType value)
		{
			var found = new List<Area>();
			if (type == SpecialCellType.LastCell)
			{
				var used = (RangeImpl)Sheet.UsedRange;
				// The bottom-right cell of the sheet's used range, whatever this range covers.
				return Make(new Area(used.First.Row2, used.First.Col2, used.First.Row2, used.First.Col2));
			}
			if (type == SpecialCellType.Blanks)
			{
				// Only cells inside the used range can be reported as blank, so a whole-column
				// range is not scanned to the sheet's last row.
				var used = (RangeImpl)Sheet.UsedRange;
				foreach (Area a in AreaList)
				{
					Area? part = a.Intersect(used.First);
					if (part == null) continue;
					for (int r = part.Value.Row1; r <= part.Value.Row2; r++)
						for (int c = part.Value.Col1; c <= part.Value.Col2; c++)
							if (IsEmpty(r, c))
								found.Add(new Area(r, c, r, c));
				}
			}
			else
			{
				foreach (ICell cell in ExistingCells())
				{
					bool match;
					switch (type)
					{
						case SpecialCellType.Constants:
						case SpecialCellType.Formulas:
							bool formula = cell.CellType == CellType.Formula;
							object v = SpreadsheetGear.Cells.Read(cell, Book);
							// Values that are not numbers, logicals or errors count as text.
							SpecialCellValueType kind = v is double ? SpecialCellValueType.Numbers : v is bool ? SpecialCellValueType.Logical : v is ValueError ? SpecialCellValueType.Errors : SpecialCellValueType.TextValues;
							// The cell's formula status must match the type asked for. A constant
							// also needs a value, and the value's kind must be among the flags
							// passed in.
							match = formula == (type == SpecialCellType.Formulas) && (v != null || formula) && (value & kind) != 0;
							break;
						case SpecialCellType.Comments:
							match = cell.CellComment != null;
							break;
						default:
							// Types other than these four are rejected.
							throw new NotSupportedException("SpecialCells " + type + " is not supported.");
					}
					if (match)
						found.Add(new Area(cell.RowIndex, cell.ColumnIndex, cell.RowIndex, cell.ColumnIndex));
				}
			}
			if (found.Count == 0)
				return null;
			var runs = new List<Area>();
			// Found cells are sorted by row, then column. Neighbours on the same row are merged
			// into one area: B2, C2, D2 and B3 become B2:D2 and B3. Cells above one another stay
			// separate.
			foreach (Area a in found.OrderBy(x => x.Row1).ThenBy(x => x.Col1))
			{
				if (runs.Count > 0 && runs[runs.Count - 1].Row1 == a.Row1 && runs[runs.Count - 1].Col2 + 1 == a.Col1)
					runs[runs.Count - 1] = new Area(a.Row1, runs[runs.Count - 1].Col1, a.Row1, a.Col2);
				else
					runs.Add(a);
			}
			return new RangeImpl(Sheet, runs);
		}

		/// <summary>Finds the next (or previous) cell after 'after' whose formula, value or comment matches, wrapping round; null if none.</summary>
		public IRange Find(object what, IRange after, FindLookIn lookIn, LookAt lookAt, SearchOrder searchOrder, SearchDirection searchDirection, bool matchCase)
		{
			// Regex.Escape turns * and ? into \* and \?, which then become .* and . as wildcards.
			// "a*c" gives ^a.*c$. Singleline lets the dot match line breaks.
			String pattern = "^" + Regex.Escape(Convert.ToString(what, CultureInfo.InvariantCulture) ?? "").Replace("\\*", ".*").Replace("\\?", ".") + "$";
			if (lookAt == LookAt.Part)
				pattern = ".*" + pattern.Substring(1, pattern.Length - 2) + ".*";
			var regex = new Regex(pattern, (matchCase ? RegexOptions.None : RegexOptions.IgnoreCase) | RegexOptions.Singleline);
			// Blank cells are searched only when they carry a comment.
			var cells = ExistingCells().Where(c => c.CellType != CellType.Blank || c.CellComment != null).ToList();
			cells = searchOrder == SearchOrder.ByRows
				? cells.OrderBy(c => c.RowIndex).ThenBy(c => c.ColumnIndex).ToList()
				: cells.OrderBy(c => c.ColumnIndex).ThenBy(c => c.RowIndex).ToList();
			if (searchDirection == SearchDirection.Previous)
				cells.Reverse();
			if (cells.Count == 0)
				return null;
			int start = 0;
			if (after != null)
			{
				int ar = after.Row, ac = after.Column;
				// The key orders cells as the search order does. By rows, row 2 column 3 gives
				// 40003. It is computed the same way for the 'after' cell.
				Func<ICell, long> key = c => searchOrder == SearchOrder.ByRows ? (long)c.RowIndex * 20000 + c.ColumnIndex : (long)c.ColumnIndex * 2000000 + c.RowIndex;
				long afterKey = searchOrder == SearchOrder.ByRows ? (long)ar * 20000 + ac : (long)ac * 2000000 + ar;
				// The search starts at the first cell strictly beyond 'after' in the search
				// direction. When there is none it wraps to the first cell, so 'after' itself is
				// checked last.
				start = cells.FindIndex(c => searchDirection == SearchDirection.Next ? key(c) > afterKey : key(c) < afterKey);
				if (start < 0)
					start = 0;
			}
			for (int i = 0; i < cells.Count; i++)
			{
				ICell cell = cells[(start + i) % cells.Count];
				String text = lookIn == FindLookIn.Formulas ? FormulaOf(cell)
					: lookIn == FindLookIn.Comments ? (cell.CellComment == null ? null : cell.CellComment.String.String)
					: ((RangeImpl)Make(new Area(cell.RowIndex, cell.ColumnIndex, cell.RowIndex, cell.ColumnIndex))).Text;
				if (!String.IsNullOrEmpty(text) && regex.IsMatch(text))
					return Make(new Area(cell.RowIndex, cell.ColumnIndex, cell.RowIndex, cell.ColumnIndex));
			}
			return null;
		}
		#endregion

		/// <summary>Replaces text in the formulas and constants of the range's cells; true if any cell changed.</summary>
		public bool Replace(String what, String replacement, LookAt lookAt, SearchOrder searchOrder, bool matchCase)
		{
			if (String.IsNullOrEmpty(what))
				return false;
			var options = matchCase ? RegexOptions.None : RegexOptions.IgnoreCase;
			// With Whole, the pattern must match the cell's entire formula text or constant text.
			String pattern = lookAt == LookAt.Whole ? "^" + Regex.Escape(what) + "$" : Regex.Escape(what);
			bool changed = false;
			foreach (ICell cell in ExistingCells().ToList())
			{
				if (cell.CellType == CellType.Blank)
					continue;
				String before = FormulaOf(cell);
				// Each $ in the replacement is doubled, so Regex.Replace inserts it literally
				// rather than as a group reference.
				String after = Regex.Replace(before, pattern, (replacement ?? "").Replace("$", "$$"), options);
				if (after == before)
					continue;
				((RangeImpl)Make(new Area(cell.RowIndex, cell.ColumnIndex, cell.RowIndex, cell.ColumnIndex))).SetFormulas(after, false);
				changed = true;
			}
			return changed;
		}

		#region Precedents and dependents
		/// <summary>The areas of this sheet that the formula of a cell refers to (through names too).</summary>
		private List<Area> DirectPrecedentsOf(ICell cell)
		{
			var list = new List<Area>();
			if (cell == null || cell.CellType != CellType.Formula)
				return list;
			// The formula is parsed with the evaluation workbook matching the file format.
			IFormulaParsingWorkbook parsing = Book.IsXssf ? (IFormulaParsingWorkbook)XSSFEvaluationWorkbook.Create((XSSFWorkbook)Book.Book) : HSSFEvaluationWorkbook.Create((HSSFWorkbook)Book.Book);
			Ptg[] ptgs;
			try
			{
				ptgs = FormulaParser.Parse(cell.CellFormula, parsing, FormulaType.Cell, Sheet.Index);
			}
			catch (Exception)
			{
				// A formula that cannot be parsed contributes no precedents.
				return list;
			}
			foreach (Ptg ptg in ptgs)
			{
				String sheetName = ptg is Ref3DPxg ? ((Ref3DPxg)ptg).SheetName : ptg is Area3DPxg ? ((Area3DPxg)ptg).SheetName : null;
				// References to other sheets are skipped, because this method returns areas of
				// this sheet only.
				if (sheetName != null && !String.Equals(sheetName, Sheet.Name, StringComparison.OrdinalIgnoreCase))
					continue;
				if (ptg is RefPtgBase)
				{
					var r = (RefPtgBase)ptg;
					list.Add(new Area(r.Row, r.Column, r.Row, r.Column));
				}
				else if (ptg is AreaPtgBase)
				{
					var a = (AreaPtgBase)ptg;
					// Whole-column and whole-row references are clipped to the sheet's last row
					// and column.
					list.Add(new Area(a.FirstRow, a.FirstColumn, Math.Min(a.LastRow, MaxRow), Math.Min(a.LastColumn, MaxCol)));
				}
				else if (ptg is NamePtg)
				{
					// A name token is resolved to the workbook-level name of the same text. Only
					// its areas on this sheet are kept.
					var name = Book.Book.GetNameAt(((NamePtg)ptg).Index);
					var target = name == null ? null : Book.Names[name.NameName];
					var range = target == null ? null : target.RefersToRange as RangeImpl;
					if (range != null && range.Sheet == Sheet)
						list.AddRange(range.AreaList);
				}
			}
			return list;
		}

		/// <summary>All the cells of this sheet that the formulas of the range depend on, at any depth; null if none.</summary>
		public IRange Precedents
		{
			get
			{
				var result = new List<Area>();
				var seen = new HashSet<long>();
				// The search starts from the range's formula cells and works outward, breadth
				// first.
				var queue = new Queue<ICell>(ExistingCells().Where(c => c.CellType == CellType.Formula));
				while (queue.Count > 0)
				{
					foreach (Area a in DirectPrecedentsOf(queue.Dequeue()))
					{
						result.Add(a);
						foreach (ICell next in ExistingCells(a))
							if (next.CellType == CellType.Formula && seen.Add((long)next.RowIndex * 20000 + next.ColumnIndex))
								queue.Enqueue(next);
					}
				}
				return result.Count == 0 ? null : new RangeImpl(Sheet, result);
			}
		}

		/// <summary>All the formula cells of this sheet that depend on the range, at any depth; null if none.</summary>
		public IRange Dependents
		{
			get
			{
				var formulas = new List<Tuple<ICell, List<Area>>>();
				// Every formula on the sheet is parsed once, up front. Each round then only tests
				// those precomputed precedent areas.
				foreach (IRow row in Sheet.Sheet)
					foreach (ICell cell in row)
						if (cell.CellType == CellType.Formula)
							formulas.Add(Tuple.Create(cell, DirectPrecedentsOf(cell)));
				var frontier = new List<Area>(AreaList);
				var found = new List<Area>();
				var done = new HashSet<ICell>();
				while (frontier.Count > 0)
				{
					var next = new List<Area>();
					foreach (var f in formulas)
						if (!done.Contains(f.Item1) && f.Item2.Any(p => frontier.Any(x => x.Intersect(p) != null)))
						{
							// Marking a cell done keeps it from being reported twice, and lets
							// cycles end.
							done.Add(f.Item1);
							var area = new Area(f.Item1.RowIndex, f.Item1.ColumnIndex, f.Item1.RowIndex, f.Item1.ColumnIndex);
							found.Add(area);
							next.Add(area);
						}
					frontier = next;
				}
				return found.Count == 0 ? null : new RangeImpl(Sheet, found);
			}
		}
		#endregion

		/// <summary>A table of the range's cells; the first row names the columns unless NoColumnHeaders.</summary>
		internal DataTable GetDataTable(String name, Data.GetDataFlags flags)
		{
			var table = new DataTable(name);
			bool headers = (flags & Data.GetDataFlags.NoColumnHeaders) == 0;
			// Either text flag gives displayed text. Otherwise values are returned, with DBNull
			// for empty cells.
			bool asText = (flags & (Data.GetDataFlags.FormattedText | Data.GetDataFlags.AllText)) != 0;
			Area a = First;
			for (int c = a.Col1; c <= a.Col2; c++)
			{
				// Only the first area is read. An empty or repeated header is replaced by its
				// position: an empty header in the third column becomes "Column3".
				String header = headers ? ((RangeImpl)Make(new Area(a.Row1, c, a.Row1, c))).Text : "";
				if (header.Length == 0 || table.Columns.Contains(header))
					header = "Column" + (c - a.Col1 + 1);
				table.Columns.Add(header, typeof(object));
			}
			// With headers, the first row becomes column names and the data starts on the next
			// row.
			for (int r = headers ? a.Row1 + 1 : a.Row1; r <= a.Row2; r++)
			{
				var values = new object[a.ColCount];
				for (int c = a.Col1; c <= a.Col2; c++)
				{
					var cell = (RangeImpl)Make(new Area(r, c, r, c));
					values[c - a.Col1] = asText ? cell.Text : (cell.Value ?? DBNull.Value);
				}
				table.Rows.Add(values);
			}
			return table;
		}
	}

	/// <summary>
	/// A view of a range's areas. Each one is built through Sheet.Area on demand, without Make's
	/// bounds check.
	/// </summary>
	internal sealed class AreasImpl : IAreas
	{
		private readonly RangeImpl range;

		internal AreasImpl(RangeImpl range)
		{
			this.range = range;
		}

		public int Count { get { return range.AreaList.Count; } }

		public IRange this[int index]
		{
			get { return range.Sheet.Area(range.AreaList[index]); }
		}

		public IEnumerator GetEnumerator()
		{
			return range.AreaList.Select(a => range.Sheet.Area(a)).GetEnumerator();
		}
	}
}

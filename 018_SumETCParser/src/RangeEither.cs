/*
 * Wraps a cell range that comes either from a live Excel instance through NetOffice or from a
 * SpreadsheetGear workbook, and exposes one set of members over both. A private flag set by the
 * constructor picks the backend, and each member branches on it, reading only the matching
 * underlying range field. Row and column numbers are taken and returned 1-based as in Excel, so
 * the SpreadsheetGear branches add or subtract one to match its zero-based indexing. Navigation
 * members such as Cells, Offset, End and RowNumber return new wrappers on the same backend, and
 * most Excel calls go through ExcelTrier. Equality and hashing use the sheet-qualified address
 * alone.
 */
using System;
using System.Runtime.InteropServices;
using FenbeRo;
using ExcelManager;
using XLParser;
using NetOffice.ExcelApi;
using NetOffice.ExcelApi.Enums;

	public class RangeEither
	{
		/// <summary>
		/// Wraps the block of cells the backend reports as this range's current region; the result
		/// keeps the same backend.
		/// </summary>
		public RangeEither? CurrentRegion
		{
			get
			{
				if (_fromXL)
				{
					return new RangeEither(_baseXLRange.CurrentRegion);
				}
				else
				{
					return new RangeEither(_baseSSGearRange.CurrentRegion);
				}
			}
		}
		/// <summary>
		/// On the Excel side the sheet is fetched through ExcelTrier and cast to a nullable
		/// Worksheet before wrapping.
		/// </summary>
		public WorksheetEither Worksheet
		{
			get
			{
				if (_fromXL)
				{
					return new WorksheetEither((NetOffice.ExcelApi.Worksheet?)ExcelTrier.tryExcelFunction(() => _baseXLRange!.Worksheet));
				}
				else
				{
					return new WorksheetEither(_baseSSGearRange.Worksheet);
				}
			}
		}
		/// <summary>
		/// Only Excel ranges can be shown; SpreadsheetGear ranges throw NotSupportedException. The
		/// workbook and then the sheet are activated before the range is selected, so the selection
		/// is made on the active sheet.
		/// </summary>
		public void ShowMe()
		{
			if (_fromXL)
			{
				NetOffice.ExcelApi.Worksheet? w = (NetOffice.ExcelApi.Worksheet?)ExcelTrier.tryExcelFunction(() => _baseXLRange!.Worksheet);
				// If the sheet can't be fetched, the problem goes to telemetry and nothing is
				// shown.
				if (w == null)
				{
					Telemetry.SubmitIssue("Could not display the active workbook");
					return;
				}
				((NetOffice.ExcelApi.Workbook)w.Parent).Activate();
				w.Select();
				w.Activate();
				_baseXLRange.Select();
				_baseXLRange.Activate();
			}
			else
			{
				throw new NotSupportedException();
			}
		}
		/// <summary>
		/// 1-based column of the range's first cell; SpreadsheetGear counts columns from zero,
		/// hence the +1, so column A is 1 on both backends.
		/// </summary>
		public int? Column
		{
			get
			{
				if (_fromXL)
				{
					return ExcelTrier.tryExcelFunction(() => _baseXLRange!.Column);
				}
				else
				{
					return _baseSSGearRange.Column + 1;
				}
			}
		}
		public int? RowCount
		{
			get
			{
				if (_fromXL)
				{
					return ExcelTrier.tryExcelFunction(() => _baseXLRange!.Rows.Count);
				}
				else
				{
					return _baseSSGearRange.RowCount;
				}
			}
		}
		public int? ColumnCount
		{
			get
			{
				if (_fromXL)
				{
					return ExcelTrier.tryExcelFunction(() => _baseXLRange!.Columns!.Count);
				}
				else
				{
					return _baseSSGearRange.ColumnCount;
				}
			}
		}
		/// <summary>
		/// An SEHException from either backend is sent to telemetry and read as null, so the result
		/// alone doesn't tell a failed read from an empty cell.
		/// </summary>
		public object? Value
		{
			get
			{
				if (_fromXL)
				{
					try
					{
						return ExcelTrier.tryExcelFunction(() => _baseXLRange!.Value);
					}
					catch (System.Runtime.InteropServices.SEHException err)
					{
						Telemetry.SubmitException(err);
						Telemetry.SubmitIssue("Could not find the value of an Excel cell");
						return null;
					}
				}
				else
				{
					// The workbook set lock is taken before the read and released in the finally
					// block, so it is let go whether the read returns, fails with SEHException, or
					// throws anything else.
					_baseSSGearRange.WorkbookSet.GetLock();
					try
					{
						return _baseSSGearRange.Value;
					}
					catch (SEHException err)
					{
						Telemetry.SubmitException(err);
						Telemetry.SubmitIssue("Could not find the value of a SpreadsheetGear cell");
						return null;
					}
					finally
					{
						_baseSSGearRange.WorkbookSet.ReleaseLock();
					}
				}
			}
		}

		public bool IsEmpty
		{
			get
			{
				if (_fromXL)
				{
					// A single Excel cell is empty when its formula text is empty; a constant
					// shows up as its own formula text, so constants count as content.
					if (_baseXLRange.Cells!.Count == 1)
					{
						return String.IsNullOrEmpty(_baseXLRange.Formula!.ToString());
					}
					else
					{
						// For several cells, constants and formulas are counted separately with
						// SpecialCells; Excel raises an error when no cell of a type exists, so a
						// failure counts as zero, and the range is empty only when both counts are
						// zero.
						long CellCount;
						try { CellCount = (long)_baseXLRange.SpecialCells(XlCellType.xlCellTypeConstants).CountLarge; } catch (Exception) { CellCount = 0; }
						long FormulaCount;
						try { FormulaCount = (long)_baseXLRange.SpecialCells(XlCellType.xlCellTypeFormulas).CountLarge; } catch (Exception) { FormulaCount = 0; }
						return CellCount + FormulaCount == 0;
					}
				}
				else
				{
					// A SpreadsheetGear range is empty when its Value is null.
					return _baseSSGearRange.Value == null;
				}
			}
		}
		public bool FromExcel
		{
			get
			{
				return _fromXL;
			}
		}
		/// <summary>
		/// Set only by the SpreadsheetGear constructors; Excel wrappers leave it unassigned.
		/// </summary>
		private SpreadsheetGear.IRange _baseSSGearRange;
		public RangeEither(SpreadsheetGear.IRange BaseRange)
		{
			_fromXL = false;
			_baseSSGearRange = BaseRange ?? throw new ArgumentNullException("BaseRange");
		}
		/// <summary>
		/// Also records the path of the file the workbook came from; RowNumber(int) passes it on to
		/// the wrapper it creates.
		/// </summary>
		public RangeEither(SpreadsheetGear.IRange BaseRange, string fullPathOfOriginalExcelFile)
		{
			_fromXL = false;
			_baseSSGearRange = BaseRange ?? throw new ArgumentNullException("BaseRange");
			FullPathOfOriginalExcelFile = fullPathOfOriginalExcelFile;
		}
		/// <summary>
		/// Set only by the Excel constructor; _fromXL decides which of the two fields every member
		/// reads.
		/// </summary>
		private NetOffice.ExcelApi.Range? _baseXLRange;
        private bool _fromXL;
		/// <summary>
		/// Only Excel ranges have pivot tables here; SpreadsheetGear ranges throw
		/// InvalidOperationException.
		/// </summary>
		public NetOffice.ExcelApi.PivotTable? PivotTable
		{
			get
			{
				if (_fromXL)
				{
					return (NetOffice.ExcelApi.PivotTable?)ExcelTrier.tryExcelFunction(() => _baseXLRange!.PivotTable);
				}
				else
				{
					throw new InvalidOperationException("SpreadsheetGear does not support PivotTables");
				}
			}
		}

		public string WorkSheetName()
		{
			if (_fromXL)
			{
				return ExcelTrier.tryExcelFunction(() => _baseXLRange!.Worksheet.Name);
			}
			else
			{
				return _baseSSGearRange.Worksheet.Name;
			}
		}
		/// <summary>
		/// The field is assigned before the null check, but the throw keeps a wrapper with a null
		/// Excel range from being returned.
		/// </summary>
		public RangeEither(NetOffice.ExcelApi.Range BaseRange)
		{
			_fromXL = true;
			_baseXLRange = BaseRange;
			if (_baseXLRange == null)
			{
				throw new ArgumentNullException("BaseRange");
			}
		}
		/// <summary>
		/// On SpreadsheetGear any exception while reading the text yields an empty string.
		/// </summary>
		public string Text
		{
			get
			{
				if (_fromXL)
				{
					return ExcelTrier.tryExcelFunction(() => Convert.ToString(_baseXLRange!.Text));
				}
				else
				{
					try
					{
						return _baseSSGearRange.Text;
					}
					catch (Exception)
					{
						return "";
					}
				}
			}
		}
		/// <summary>
		/// Excel's Formula is a 2-D array only for multi-cell ranges, so a single cell gives null
		/// through the as-cast. The SpreadsheetGear branch builds the same 1-based shape: index 0
		/// in both dimensions stays unused, and rows and columns are capped at 1,000,000 and
		/// 16,350. For a 2x3 range the array is 3x4 and o[1,1] holds the top-left formula; any
		/// exception returns null.
		/// </summary>
		public object[,]? FormulaMultiCell
		{
			get
			{
				if (_fromXL)
				{
					return ExcelTrier.tryExcelFunction(() => _baseXLRange!.Formula as object[,]);
				}
				else
				{
					try
					{
						int rows = _baseSSGearRange.RowCount;
						if (rows > 1000000)
						{
							rows = 1000000;
						}
						int columns = _baseSSGearRange.ColumnCount;
						if (columns > 16350)
						{
							columns = 16350;
						}
						object[,] o = new object[rows + 1, columns + 1];
						for (int row = 0; row < rows; row++)
						{
							for (int column = 0; column < columns; column++)
							{
								o[row + 1, column + 1] = _baseSSGearRange[row, column].Formula;
							}
						}
						return o;
					}
					catch (Exception)
					{
					}
					return null;
				}
			}
		}
		public string? Formula
		{
			get
			{
				if (_fromXL)
				{
					return ExcelTrier.tryExcelFunction(() => Convert.ToString(_baseXLRange!.Formula));
				}
				else
				{
					return _baseSSGearRange.Formula;
				}
			}
			set
			{
				if (_fromXL)
				{
					ExcelTrier.tryExcelAction(() => _baseXLRange!.Formula = value);
				}
				else
				{
					_baseSSGearRange.Formula = value;
				}
			}
		}
		/// <summary>
		/// Sheet name in single quotes, then !, then the backend's address text, for example
		/// 'Sheet1'!$A$1; Equals and GetHashCode depend on it.
		/// </summary>
		public string FullAddress
		{
			get
			{
				if (_fromXL)
				{
					return $"'{ExcelTrier.tryExcelFunction(() => _baseXLRange!.Worksheet.Name)}'!{ExcelTrier.tryExcelFunction(() => _baseXLRange!.Address)}";
				}
				else
				{
					return $"'{_baseSSGearRange.Worksheet.Name}'!{_baseSSGearRange.Address}";
				}
			}
		}
		/// <summary>
		/// 1-based row of the first cell; SpreadsheetGear rows are zero-based, hence the +1.
		/// </summary>
		public int? Row
		{
			get
			{
				if (_fromXL)
				{
					return ExcelTrier.tryExcelFunction(() => _baseXLRange!.Row);
				}
				else
				{
					return _baseSSGearRange.Row + 1;
				}
			}
		}
		public RangeEither? EntireRow
		{
			get
			{
				if (_fromXL)
				{
					return new RangeEither(ExcelTrier.TryGetRange(() => _baseXLRange!.EntireRow));
				}
				else
				{
					return new RangeEither(_baseSSGearRange.EntireRow);
				}
			}
		}
		public RangeEither? EntireColumn
		{
			get
			{
				if (_fromXL)
				{
					return new RangeEither(ExcelTrier.TryGetRange(() => _baseXLRange!.EntireColumn));
				}
				else
				{
					return new RangeEither(_baseSSGearRange.EntireColumn);
				}
			}
		}
		/// <summary>
		/// Takes 1-based coordinates relative to this range; Excel delegates to the four-argument
		/// overload with a one-cell span, SpreadsheetGear indexes the zero-based cell directly.
		/// </summary>
		public RangeEither? Cells(int row, int column)
		{
			if (row < 1 || column < 1)
			{
				throw new ArgumentOutOfRangeException("Tried to move to row or col zero");
			}
			if (_fromXL)
			{
				return Cells(row, column, row, column);
			}
			else
			{
				return new RangeEither(_baseSSGearRange.Cells[row - 1, column - 1]);
			}
		}
		/// <summary>
		/// Corners are 1-based, inclusive and relative to this range. Excel takes the top-left cell
		/// and resizes it, so Cells(2,3,4,5) becomes a 3-row, 3-column block; SpreadsheetGear takes
		/// the same corners shifted to zero-based.
		/// </summary>
		public RangeEither Cells(int row, int column, int row1, int column1)
		{
			if (row < 1 || column < 1 || row1 < 1 || column1 < 1)
			{
				throw new ArgumentOutOfRangeException("Tried to move to row or col zero");
			}
			if (_fromXL)
			{
				return new RangeEither(ExcelTrier.TryGetRange(() => _baseXLRange!.Cells[row, column]).Resize(row1 - row + 1, column1 - column + 1));
			}
			else
			{
				return new RangeEither(_baseSSGearRange.Cells[row - 1, column - 1, row1 - 1, column1 - 1]);
			}
		}
		/// <summary>
		/// Whole sheet row holding the pRowNumber-th row of pRange, counted from 1 inside the
		/// range.
		/// </summary>
		private static NetOffice.ExcelApi.Range getBaseRow(int pRowNumber, NetOffice.ExcelApi.Range pRange)
		{
			return ExcelTrier.TryGetRange(() => pRange.Cells[pRowNumber, 1].EntireRow);
		}
		/// <summary>
		/// Whole rows covering topRow to bottomRow of pRange; Resize with one argument changes only
		/// the row count, so rows 3 to 5 give 3 rows.
		/// </summary>
		private static NetOffice.ExcelApi.Range getBaseRow(int topRow, int bottomRow, NetOffice.ExcelApi.Range pRange)
		{
			return ExcelTrier.TryGetRange(() => pRange.Cells[topRow, 1].Resize(bottomRow - topRow + 1).EntireRow);
		}
		/// <summary>
		/// Accepts 1 to 1,000,000, counted from the top of this range; Excel returns null if
		/// getBaseRow yields null, while SpreadsheetGear widens the cell to its entire row and
		/// carries over the original file path.
		/// </summary>
		public RangeEither? RowNumber(int pRowNumber)
		{
			if (pRowNumber < 1 || pRowNumber > 1000000)
			{
				throw new ArgumentOutOfRangeException(pRowNumber.ToString() + " is not a valid row number in Excel");
			}
			if (_fromXL)
			{
				NetOffice.ExcelApi.Range? r = getBaseRow(pRowNumber, _baseXLRange!);
				if (r == null)
				{
					return null;
				}
				return new RangeEither(r);
			}
			else
			{
				return new RangeEither(_baseSSGearRange.Cells[pRowNumber - 1, 1].EntireRow, FullPathOfOriginalExcelFile!);
			}
		}

		/// <summary>
		/// Both ends are validated and ordered before the span is built; equal ends give a single
		/// row.
		/// </summary>
		public RangeEither? RowNumber(int topRow, int BottomRow)
		{
			if (topRow < 1 || topRow > 1000000)
			{
				throw new ArgumentOutOfRangeException(topRow.ToString() + " is not a valid row number in Excel");
			}
			if (BottomRow < 1 || BottomRow > 1000000)
			{
				throw new ArgumentOutOfRangeException(BottomRow.ToString() + " is not a valid row number in Excel");
			}
			if (topRow > BottomRow)
			{
				throw new ArgumentException("The top row must be above the bottom row");
			}
			if (_fromXL)
			{
				NetOffice.ExcelApi.Range? r = getBaseRow(topRow, BottomRow, _baseXLRange!);
				if (r == null)
				{
					return null;
				}
				return new RangeEither(r);
			}
			else
			{
				return new RangeEither(_baseSSGearRange.Cells[topRow - 1, 1, BottomRow - 1, 1].EntireRow);
			}
		}

		public string? FormulaR1C1
		{
			get
			{
				if (_fromXL)
				{
					return ExcelTrier.tryExcelFunction(() => _baseXLRange!.FormulaR1C1!.ToString());
				}
				else
				{
					return _baseSSGearRange.FormulaR1C1;
				}
			}
		}

		/// <summary>
		/// Throws InvalidOperationException unless this wrapper was built over an Excel range.
		/// </summary>
		public NetOffice.ExcelApi.Range UnderlyingXLRange
		{
			get
			{
				if (_fromXL)
				{
					return _baseXLRange!;
				}
				else
				{
					throw new InvalidOperationException();
				}
			}
		}

		/// <summary>
		/// Throws InvalidOperationException unless this wrapper was built over a SpreadsheetGear
		/// range.
		/// </summary>
		public SpreadsheetGear.IRange UnderlyingSSGearRange
		{
			get
			{
				if (_fromXL)
				{
					throw new InvalidOperationException();
				}
				else
				{
					return _baseSSGearRange;
				}
			}
		}			

		/// <summary>
		/// Rightmost used column over all rows of the range, where coloured visible cells right of
		/// the last value also count; the SpreadsheetGear helper returns a zero-based column, so
		/// one is added.
		/// </summary>
		public int NumberOfLastColumn
		{
			get
			{
				if (_fromXL)
				{
					return maxLastCol(_baseXLRange!, true);
				}
				else
				{
					return maxLastCol(_baseSSGearRange, true) + 1;
				}
			}
		}

		/// <summary>
		/// Checks each row in turn and keeps the largest result; rows giving no value are skipped,
		/// and 0 is returned if none give one.
		/// </summary>
		private static int maxLastCol(NetOffice.ExcelApi.Range pRange, bool formattedCellCountsAsUsed)
		{
			int maximum = 0;
			for (int i = 1; i <=  pRange.Rows!.Count; i++)
			{
				int? lastColInRow = maxLastColOneRow(pRange.Cells![i,1], formattedCellCountsAsUsed);
				if (lastColInRow.HasValue && maximum < lastColInRow.GetValueOrDefault())
				{
					maximum = lastColInRow.GetValueOrDefault();
				}
			}
			return maximum;
		}
		private static int? maxLastColOneRow(NetOffice.ExcelApi.Range pRange, bool formattedCellCountsAsUsed)
		{
			// End(xlToLeft) from column 16380 of the row lands on the rightmost cell with content,
			// or on column 1 when the row is empty.
			var lastColInRow = ExcelTrier.tryExcelFunction(() => pRange.EntireRow!.Cells![1, 16380].End(XlDirection.xlToLeft)) as NetOffice.ExcelApi.Range;
			// Walks right while the next cell is coloured and in a visible column, stopping before
			// column 16350, then steps back one. Example: last value in column 5, columns 6 and 7
			// coloured, column 8 plain gives 7.
			if (formattedCellCountsAsUsed)
			{
				do
				{
					lastColInRow = lastColInRow!.Offset(0, 1);
				}
				while (lastColInRow!.Column < 16350 && hasInteriorColorAndIsVisible(lastColInRow));
				return lastColInRow.Offset(0, -1).Column;
			}
			else
			{
				return lastColInRow!.Column;
			}
		}

		/// <summary>
		/// Same scan as the Excel overload, on zero-based rows and columns.
		/// </summary>
		private static int maxLastCol(SpreadsheetGear.IRange pRange, bool formattedCellCountsAsUsed)
		{
			int maximum = 0;
			for (int i = 0; i < pRange.RowCount; i++)
			{
				int? lastColInRow = maxLastColOneRow(pRange.Cells[i, 0], formattedCellCountsAsUsed);
				if (lastColInRow.HasValue && maximum < lastColInRow.GetValueOrDefault())
				{
					maximum = lastColInRow.GetValueOrDefault();
				}
			}
			return maximum;
		}
		/// <summary>
		/// Same walk as the Excel version but with zero-based columns; any exception returns null,
		/// which maxLastCol skips.
		/// </summary>
		private static int? maxLastColOneRow(SpreadsheetGear.IRange pRange, bool formattedCellCountsAsUsed)
		{
			try
			{
				var lastColInRow = pRange.EntireRow!.Cells![0, 16380].EndLeft!;
				if (formattedCellCountsAsUsed)
				{
					do
					{
						lastColInRow = lastColInRow.Offset(0, 1);
					}
					while (lastColInRow.Column < 16350 && hasInteriorColorAndIsVisible(lastColInRow));
					return lastColInRow.Offset(0, -1).Column;
				}
				else
				{
					return lastColInRow.Column;
				}
			}
			catch (Exception)
			{
				return null;
			}
		}

		/// <summary>
		/// Any ColorIndex other than -2 counts as coloured; a cell in a hidden column never counts.
		/// </summary>
		private static bool hasInteriorColorAndIsVisible(SpreadsheetGear.IRange range)
		{
			return range!.Interior!.ColorIndex != -2 && !range.EntireColumn!.Hidden;
		}
		private static bool tryHasInteriorColorAndIsVisible(NetOffice.ExcelApi.Range range)
		{
			// Fails when the colour index is xlColorIndexNone or the column is hidden.
			return (XlColorIndex)range!.Interior!.ColorIndex != XlColorIndex.xlColorIndexNone && !(bool)range.EntireColumn!.Hidden!;
		}
		private static bool hasInteriorColorAndIsVisible(NetOffice.ExcelApi.Range range)
		{
			// A null result from ExcelTrier becomes false, which ends the rightward walk.
			return ExcelTrier.tryExcelFunction(() => tryHasInteriorColorAndIsVisible(range), false, false).GetValueOrDefault();
		}
		public bool? HasFormula
		{
			get
			{
				if (_fromXL)
				{
					return ExcelTrier.tryExcelFunction(() => Convert.ToBoolean(_baseXLRange!.HasFormula));
				}
				else
				{
					return _baseSSGearRange.HasFormula;
				}
			}
		}

		/// <summary>
		/// Excel handles up and down with a search for a blank cell and other directions with
		/// Excel's own End; SpreadsheetGear uses EndLeft and EndRight, steps cell by cell for up
		/// and down, and throws for any other direction.
		/// </summary>
		internal RangeEither? End(NetOffice.ExcelApi.Enums.XlDirection Direction)
		{
			if (_fromXL)
			{
				switch (Direction)
				{
					case XlDirection.xlUp:
						return blankXLAbove(_baseXLRange!);
					case XlDirection.xlDown:
						return blankXLBelow(_baseXLRange!);
					default:
						return new RangeEither(ExcelTrier.TryGetRange(() => _baseXLRange!.End(Direction)));
				}
			}
			else
			{
				switch (Direction)
				{
					case XlDirection.xlToLeft:
						return new RangeEither(_baseSSGearRange.EndLeft);
					case XlDirection.xlDown:
						return new RangeEither(stepUntilBlank(_baseSSGearRange, +1, 0));
					case XlDirection.xlToRight:
						return new RangeEither(_baseSSGearRange.EndRight);
					case XlDirection.xlUp:
						return new RangeEither(stepUntilBlank(_baseSSGearRange, -1, 0));
					default:
						throw new ArgumentOutOfRangeException();
				}
			}
		}

		/// <summary>
		/// Walks from the range's first cell by the given offsets while the next cell's formula is
		/// non-empty and inside the row and column limits.
		/// </summary>
		private SpreadsheetGear.IRange stepUntilBlank(SpreadsheetGear.IRange baseSSGearRange, int rowOffset, int colOffset)
		{
            SpreadsheetGear.IRange cells = baseSSGearRange.Worksheet.Cells;
			int row = baseSSGearRange.Row;
			int col = baseSSGearRange.Column;
			do
			{
				row += rowOffset;
				col += colOffset;
				if (col < 0)
				{
					col = 0;
				}
			}
			while (row > 0 && row < 1000000 && col >= 0 && col < 16350 && cells[row, col].Formula != "");
			if (row < 0)
			{
				row = 0;
			}
			if (col < 0)
			{
				col = 0;
			}
			if (row >= 1000000)
			{
				row = 1000000;
			}
			if (col >= 16350)
			{
				col = 16350;
			}
			// Steps back one from where the walk stopped, giving the last non-blank cell passed.
			// Example: start at row 5 going down with rows 6 and 7 filled and row 8 blank returns
			// row 7; if row 6 is blank, the start cell comes back.
			return cells[row - rowOffset, col - colOffset];
		}

		/// <summary>
		/// Scans upward one cell at a time and returns the nearest cell above whose Value is null;
		/// returns null when starting in row 1 or when every cell above has a value.
		/// </summary>
		private RangeEither? blankXLAbove(NetOffice.ExcelApi.Range baseXLRange)
		{
			if (baseXLRange!.Row == 1)
			{
				return null;
			}
			for (int i = 1; i < baseXLRange.Row; i++)
			{
				if (baseXLRange.Offset(-i,0)!.Value == null)
				{
					return new RangeEither(baseXLRange.Offset(-i, 0));
				}
			}
			return null;
		}
		/// <summary>
		/// Scans downward the same way, stopping short of row 1,000,000; returns null when starting
		/// at or below that row or when no blank is found.
		/// </summary>
		private RangeEither? blankXLBelow(NetOffice.ExcelApi.Range baseXLRange)
		{
			if (baseXLRange!.Row >= 1000000)
			{
				return null;
			}
			for (int i = 1; i < 1000000 - baseXLRange.Row; i++)
			{
				if (baseXLRange.Offset(i, 0)!.Value == null)
				{
					return new RangeEither(baseXLRange.Offset(i, 0));
				}
			}
			return null;
		}
		internal RangeEither? Offset(int row, int col)
		{
			if (_fromXL)
			{
				return new RangeEither(ExcelTrier.TryGetRange(() => _baseXLRange!.Offset(row, col)));
			}
			else
			{
				return new RangeEither(_baseSSGearRange.Offset(row, col));
			}
		}
		public RangeEither? Rows()
		{
			if (_fromXL)
			{
				return new RangeEither(ExcelTrier.TryGetRange(() => _baseXLRange!.Rows));
			}
			else
			{
				return new RangeEither(_baseSSGearRange.Rows);
			}
		}
		public RangeEither? Columns()
		{
			if (_fromXL)
			{
				return new RangeEither(ExcelTrier.TryGetRange(() => _baseXLRange!.Columns));
			}
			else
			{
				return new RangeEither(_baseSSGearRange.Columns);
			}
		}
		/// <summary>
		/// Excel reads and writes the colour index through Rows.Interior; on SpreadsheetGear,
		/// setting null stores 0 through GetValueOrDefault.
		/// </summary>
		public int? InteriorColorIndex
		{
			get
			{
				if (_fromXL)
				{
					return ExcelTrier.tryExcelFunction(() => (int)_baseXLRange!.Rows!.Interior!.ColorIndex);
				}
				else
				{
					return _baseSSGearRange.Interior.ColorIndex;
				}
			}
			set
			{
				if (_fromXL)
				{
					ExcelTrier.tryExcelAction(() => _baseXLRange!.Rows!.Interior!.ColorIndex = value);
				}
				else
				{
					_baseSSGearRange.Interior.ColorIndex = value.GetValueOrDefault();
				}
			}
		}
		/// <summary>
		/// On Excel, SpecialCells raises an error when no formula cell exists, which is caught and
		/// read as false.
		/// </summary>
		public bool HasAnyFormulas
		{
			get
			{
				if (_fromXL)
				{
					try
					{
						return _baseXLRange!.SpecialCells(XlCellType.xlCellTypeFormulas).Cells!.Count > 0;
					}
					catch (Exception)
					{
						return false;
					}
				}
				else
				{
					return !_baseSSGearRange.HasFormulaDefined || _baseSSGearRange.HasFormula;
				}
			}
		}
		/// <summary>
		/// Same 1-based array shape, caps and null-on-exception rule as FormulaMultiCell, filled
		/// with R1C1 formulas.
		/// </summary>
		public object[,]? FormulaR1C1MultiCell
		{
			get
			{
				if (_fromXL)
				{
					return ExcelTrier.tryExcelFunction(() => _baseXLRange!.FormulaR1C1 as object[,]);
				}
				else
				{
					try
					{
						int rows = _baseSSGearRange.RowCount;
						int columns = _baseSSGearRange.ColumnCount;
						if (rows > 1000000)
						{
							rows = 1000000;
						}
						if (columns > 16350)
						{
							columns = 16350;
						}
						object[,] o = new object[rows + 1, columns + 1];
						for (int row = 0; row < rows; row++)
						{
							for (int column = 0; column < columns; column++)
							{
								o[row + 1, column + 1] = _baseSSGearRange.Cells[row, column].FormulaR1C1;
							}
						}
						return o;
					}
					catch (Exception)
					{
						return null;
					}
				}
			}
		}

		public object? ColumnWidth
		{
			get
			{
				if (_fromXL)
				{
					return ExcelTrier.tryExcelFunction(() => _baseXLRange!.ColumnWidth);
				}
				else
				{
					return _baseSSGearRange.ColumnWidth;
				}
			}
		}

		/// <summary>
		/// Null unless the two-argument SpreadsheetGear constructor was used.
		/// </summary>
		public string? FullPathOfOriginalExcelFile { get; }

		/// <summary>
		/// The sheet is selected before the range on both backends.
		/// </summary>
		public void Select()
		{
			if (_fromXL)
			{
				ExcelTrier.tryExcelAction(() => _baseXLRange!.Worksheet.Select());
				ExcelTrier.tryExcelAction(() => _baseXLRange!.Select());
			}
			else
			{
				_baseSSGearRange.Worksheet.Select();
				_baseSSGearRange.Select();
			}
		}

		/// <summary>
		/// Does nothing for SpreadsheetGear ranges.
		/// </summary>
		public void CopyToClipboard()
		{
			if (_fromXL)
			{
				ExcelTrier.tryExcelAction(() => _baseXLRange!.Copy());
			}
		}

		/// <summary>
		/// Hashes the same FullAddress that Equals compares, so equal wrappers get equal hashes.
		/// </summary>
		public override int GetHashCode()
		{
			if (FullAddress==null) {return 0;}
			return FullAddress.GetHashCode();
		}

		public override bool Equals(object? obj)
		{
			return obj is RangeEither either && either.FullAddress == this.FullAddress;
		}

		/// <summary>
		/// Text of the Excel cell comment, or an empty string when there is none; SpreadsheetGear
		/// ranges always give an empty string.
		/// </summary>
		internal string CommentText()
		{
			if (this._fromXL)
			{
				var o = this._baseXLRange!.Comment;
				if (o == null) { return ""; }
				return o.Text();
			}
			else
			{
				return "";
			}
		}
	}

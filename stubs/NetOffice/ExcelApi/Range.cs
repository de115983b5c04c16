// Stand-in for Excel's Range object (NetOffice.ExcelApi.Range): cells of a SpreadsheetGear worksheet
// of the 024 core. Values, formulas, text, formats and calculation are the core's; Excel's moves
// (End, CurrentRegion, Find, SpecialCells, Offset, Resize) are worked out here over the core's cells.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using NetOffice.ExcelApi.Enums;
using SG = SpreadsheetGear;

namespace NetOffice.ExcelApi
{
	internal enum RangeMode { Cells, Rows, Columns }

	public class Range : COMObject, IEnumerable
	{
		internal const int MaxRows = 1048576, MaxColumns = 16384;

		internal readonly Worksheet Ws;
		internal readonly SG.IRange R;
		private readonly RangeMode _mode;

		internal Range(Worksheet ws, SG.IRange r, RangeMode mode = RangeMode.Cells)
		{
			Ws = ws;
			R = r;
			_mode = mode;
		}

		// Zero-based bounds of the first area.
		private int R0 => R.Row;
		private int C0 => R.Column;
		private int R1 => R.Row + R.RowCount - 1;
		private int C1 => R.Column + R.ColumnCount - 1;

		private SG.IRange CoreCell(int row0, int col0) => Ws.Sheet.Cells[row0, col0];

		private Range Area(int r0, int c0, int r1, int c1)
		{
			if (r0 < 0 || c0 < 0 || r1 >= MaxRows || c1 >= MaxColumns || r1 < r0 || c1 < c0)
				throw new COMException("The range would lie outside the worksheet.");
			return new Range(Ws, Ws.Sheet.Cells[r0, c0, r1, c1]);
		}

		/// <summary>The areas of a range such as "A1:B2,D4", one core range each.</summary>
		private IEnumerable<SG.IRange> CoreAreas
		{
			get
			{
				var parts = R.Address.Split(',');
				return parts.Length == 1 ? new[] { R } : parts.Select(a => Ws.Sheet.Range[a]);
			}
		}

		/// <summary>Zero-based row and column of every cell, area by area, row by row.</summary>
		private IEnumerable<(int Row, int Col)> CellCoordinates()
		{
			foreach (var a in CoreAreas)
				for (int r = a.Row; r < a.Row + a.RowCount; r++)
					for (int c = a.Column; c < a.Column + a.ColumnCount; c++)
						yield return (r, c);
		}

		public Application Application => Ws.Application;

		public Worksheet Worksheet => Ws;

		public int Row => R0 + 1;

		public int Column => C0 + 1;

		/// <summary>Cells, rows or columns, as the range was reached through Cells, Rows or Columns.</summary>
		public int Count => (int)CountOf();

		public object CountLarge => CountOf();

		private long CountOf()
		{
			switch (_mode)
			{
				case RangeMode.Rows: return R.RowCount;
				case RangeMode.Columns: return R.ColumnCount;
				default: return CoreAreas.Sum(a => (long)a.RowCount * a.ColumnCount);
			}
		}

		public Range Cells => new Range(Ws, R);

		public Range Rows => new Range(Ws, R, RangeMode.Rows);

		public Range Columns => new Range(Ws, R, RangeMode.Columns);

		public Range EntireRow => Area(R0, 0, R1, MaxColumns - 1);

		public Range EntireColumn => Area(0, C0, MaxRows - 1, C1);

		public Areas Areas => new Areas(CoreAreas.Select(a => new Range(Ws, a)));

		/// <summary>
		/// Cells[row, column] counts from the top left cell, 1-based, and may reach past the range;
		/// a single index counts rows of Rows, columns of Columns, or cells row by row.
		/// </summary>
		public Range this[object rowIndex, object columnIndex = null]
		{
			get
			{
				int i = Convert.ToInt32(rowIndex);
				if (columnIndex != null)
				{
					int r = R0 + i - 1, c = C0 + Convert.ToInt32(columnIndex) - 1;
					return Area(r, c, r, c);
				}
				switch (_mode)
				{
					case RangeMode.Rows: return Area(R0 + i - 1, C0, R0 + i - 1, C1);
					case RangeMode.Columns: return Area(R0, C0 + i - 1, R1, C0 + i - 1);
					default:
						int width = R.ColumnCount, row = R0 + (i - 1) / width, col = C0 + (i - 1) % width;
						return Area(row, col, row, col);
				}
			}
		}

		public object Value
		{
			get => Read(c => c.Value);
			set => Write(value, (c, v) => c.Value = v);
		}

		public object Value2
		{
			get => Value;
			set => Value = value;
		}

		/// <summary>The formula, or the constant as typed; an array of them for several cells.</summary>
		public object Formula
		{
			get => Read(c => c.Formula);
			set => Write(value, (c, v) => c.Formula = Convert.ToString(v, CultureInfo.InvariantCulture) ?? "");
		}

		public object FormulaR1C1
		{
			get => Read(c => c.FormulaR1C1);
			set => Write(value, (c, v) => c.FormulaR1C1 = Convert.ToString(v, CultureInfo.InvariantCulture) ?? "");
		}

		/// <summary>The cell's value as displayed.</summary>
		public object Text => R.Text;

		public object HasFormula => R.HasFormula;

		/// <summary>One cell gives its own value; several give a 1-based array, as Excel does.</summary>
		private object Read(Func<SG.IRange, object> get)
		{
			if (R.RowCount == 1 && R.ColumnCount == 1) return get(R);
			var a = (object[,])Array.CreateInstance(typeof(object), new[] { R.RowCount, R.ColumnCount }, new[] { 1, 1 });
			for (int r = 0; r < R.RowCount; r++)
				for (int c = 0; c < R.ColumnCount; c++)
					a[r + 1, c + 1] = get(CoreCell(R0 + r, C0 + c));
			return a;
		}

		/// <summary>An array is spread over the cells from the top left; anything else goes into every cell.</summary>
		private void Write(object value, Action<SG.IRange, object> set)
		{
			if (value is Array arr && arr.Rank == 2)
			{
				int lr = arr.GetLowerBound(0), lc = arr.GetLowerBound(1);
				for (int r = 0; r < Math.Min(R.RowCount, arr.GetLength(0)); r++)
					for (int c = 0; c < Math.Min(R.ColumnCount, arr.GetLength(1)); c++)
						set(CoreCell(R0 + r, C0 + c), arr.GetValue(lr + r, lc + c));
			}
			else
			{
				foreach (var a in CoreAreas) set(a, value);
			}
			Ws.Changed(this);
		}

		/// <summary>The absolute A1 address, e.g. "$A$1:$B$2".</summary>
		public string Address => get_Address();

		public string get_Address(object rowAbsolute = null, object columnAbsolute = null, object referenceStyle = null,
			object external = null, object relativeTo = null)
		{
			bool rowAbs = rowAbsolute == null || Convert.ToBoolean(rowAbsolute);
			bool colAbs = columnAbsolute == null || Convert.ToBoolean(columnAbsolute);
			bool r1c1 = referenceStyle != null && Convert.ToInt32(referenceStyle) == (int)XlReferenceStyle.xlR1C1;
			var text = string.Join(",", CoreAreas.Select(a =>
			{
				var first = CellAddress(a.Row, a.Column, rowAbs, colAbs, r1c1);
				return a.RowCount == 1 && a.ColumnCount == 1 ? first
					: first + ":" + CellAddress(a.Row + a.RowCount - 1, a.Column + a.ColumnCount - 1, rowAbs, colAbs, r1c1);
			}));
			if (external != null && Convert.ToBoolean(external))
				text = "[" + Ws.Book.Name + "]" + Ws.Name + "!" + text;
			return text;
		}

		internal static string CellAddress(int row0, int col0, bool rowAbs, bool colAbs, bool r1c1)
		{
			if (r1c1) return "R" + (row0 + 1) + "C" + (col0 + 1);
			var letters = new StringBuilder();
			for (int c = col0 + 1; c > 0; c = (c - 1) / 26)
				letters.Insert(0, (char)('A' + (c - 1) % 26));
			return (colAbs ? "$" : "") + letters + (rowAbs ? "$" : "") + (row0 + 1);
		}

		public Range Offset(object rowOffset = null, object columnOffset = null)
		{
			int dr = rowOffset == null ? 0 : Convert.ToInt32(rowOffset), dc = columnOffset == null ? 0 : Convert.ToInt32(columnOffset);
			return Area(R0 + dr, C0 + dc, R1 + dr, C1 + dc);
		}

		public Range Resize(object rowSize = null, object columnSize = null)
		{
			int rows = rowSize == null ? R.RowCount : Convert.ToInt32(rowSize), cols = columnSize == null ? R.ColumnCount : Convert.ToInt32(columnSize);
			return Area(R0, C0, R0 + rows - 1, C0 + cols - 1);
		}

		/// <summary>The smallest range holding both.</summary>
		internal static Range Span(Range a, Range b)
		{
			return a.Area(Math.Min(a.R0, b.R0), Math.Min(a.C0, b.C0), Math.Max(a.R1, b.R1), Math.Max(a.C1, b.C1));
		}

		private bool Filled(int row0, int col0)
		{
			var c = CoreCell(row0, col0);
			return c.HasFormula || c.Value != null;
		}

		/// <summary>Where Ctrl+arrow goes from the top left cell: the end of a run of filled cells, or the next filled cell, or the sheet's edge.</summary>
		public Range End(XlDirection direction)
		{
			int dr = direction == XlDirection.xlDown ? 1 : direction == XlDirection.xlUp ? -1 : 0;
			int dc = direction == XlDirection.xlToRight ? 1 : direction == XlDirection.xlToLeft ? -1 : 0;
			var used = Ws.Sheet.UsedRange;
			int lastRow = used.Row + used.RowCount - 1, lastCol = used.Column + used.ColumnCount - 1;
			int r = R0, c = C0;
			bool Inside(int rr, int cc) => rr >= 0 && cc >= 0 && rr < MaxRows && cc < MaxColumns;
			if (!Inside(r + dr, c + dc)) return Area(r, c, r, c);
			if (Filled(r, c) && Filled(r + dr, c + dc))
			{
				while (Inside(r + dr, c + dc) && Filled(r + dr, c + dc)) { r += dr; c += dc; }
				return Area(r, c, r, c);
			}
			r += dr; c += dc;
			while (!Filled(r, c))
			{
				// Past the used cells nothing more is filled: go straight to the edge.
				if ((dr > 0 && r >= lastRow) || (dc > 0 && c >= lastCol))
				{
					r = dr > 0 ? MaxRows - 1 : r;
					c = dc > 0 ? MaxColumns - 1 : c;
					break;
				}
				if (!Inside(r + dr, c + dc)) break;
				r += dr; c += dc;
			}
			return Area(r, c, r, c);
		}

		/// <summary>The block of filled cells around the range, bounded by empty rows and columns.</summary>
		public Range CurrentRegion
		{
			get
			{
				int r0 = R0, c0 = C0, r1 = R1, c1 = C1;
				bool AnyFilled(int ra, int ca, int rb, int cb)
				{
					for (int r = Math.Max(ra, 0); r <= Math.Min(rb, MaxRows - 1); r++)
						for (int c = Math.Max(ca, 0); c <= Math.Min(cb, MaxColumns - 1); c++)
							if (Filled(r, c)) return true;
					return false;
				}
				for (bool grown = true; grown;)
				{
					grown = false;
					if (r0 > 0 && AnyFilled(r0 - 1, c0 - 1, r0 - 1, c1 + 1)) { r0--; grown = true; }
					if (r1 < MaxRows - 1 && AnyFilled(r1 + 1, c0 - 1, r1 + 1, c1 + 1)) { r1++; grown = true; }
					if (c0 > 0 && AnyFilled(r0 - 1, c0 - 1, r1 + 1, c0 - 1)) { c0--; grown = true; }
					if (c1 < MaxColumns - 1 && AnyFilled(r0 - 1, c1 + 1, r1 + 1, c1 + 1)) { c1++; grown = true; }
				}
				return Area(r0, c0, r1, c1);
			}
		}

		/// <summary>
		/// The next cell of the range, after the given one and wrapping round, whose formula
		/// (xlFormulas) or displayed text matches; * and ? are wildcards. Null when none matches.
		/// </summary>
		public Range Find(object what, object after = null, object lookIn = null, object lookAt = null, object searchOrder = null,
			XlSearchDirection searchDirection = XlSearchDirection.xlNext, object matchCase = null, object matchByte = null, object searchFormat = null)
		{
			var pattern = Regex.Escape(Convert.ToString(what, CultureInfo.InvariantCulture)).Replace(@"\*", ".*").Replace(@"\?", ".");
			bool whole = lookAt != null && Convert.ToInt32(lookAt) == (int)XlLookAt.xlWhole;
			var regex = new Regex(whole ? "^" + pattern + "$" : pattern,
				matchCase != null && Convert.ToBoolean(matchCase) ? RegexOptions.None : RegexOptions.IgnoreCase);
			bool inValues = lookIn != null && Convert.ToInt32(lookIn) == (int)XlFindLookIn.xlValues;
			bool byColumns = searchOrder != null && Convert.ToInt32(searchOrder) == (int)XlSearchOrder.xlByColumns;

			var cells = UsedCells().ToList();
			if (byColumns) cells = cells.OrderBy(p => p.Col).ThenBy(p => p.Row).ToList();
			if (searchDirection == XlSearchDirection.xlPrevious) cells.Reverse();
			int start = 0;
			if (after is Range a)
			{
				int at = cells.FindIndex(p => p.Row == a.R0 && p.Col == a.C0);
				start = at + 1;
			}
			for (int k = 0; k < cells.Count; k++)
			{
				var (r, c) = cells[(start + k) % cells.Count];
				var cell = CoreCell(r, c);
				var text = inValues ? cell.Text : cell.Formula;
				if (!string.IsNullOrEmpty(text) && regex.IsMatch(text)) return Area(r, c, r, c);
			}
			return null;
		}

		/// <summary>The range's cells that lie within the sheet's used range, row by row.</summary>
		private IEnumerable<(int Row, int Col)> UsedCells()
		{
			var used = Ws.Sheet.UsedRange;
			int ur1 = used.Row + used.RowCount - 1, uc1 = used.Column + used.ColumnCount - 1;
			foreach (var a in CoreAreas)
				for (int r = Math.Max(a.Row, used.Row); r <= Math.Min(a.Row + a.RowCount - 1, ur1); r++)
					for (int c = Math.Max(a.Column, used.Column); c <= Math.Min(a.Column + a.ColumnCount - 1, uc1); c++)
						yield return (r, c);
		}

		/// <summary>
		/// The last used cell of the sheet, or the cells holding constants or formulas, optionally
		/// only those whose value is a number, text, logical or error. As in Excel, a single cell
		/// stands for the whole used range, and finding nothing throws.
		/// </summary>
		public Range SpecialCells(XlCellType type, object value = null)
		{
			var used = Ws.Sheet.UsedRange;
			if (type == XlCellType.xlCellTypeLastCell)
			{
				int r = used.Row + used.RowCount - 1, c = used.Column + used.ColumnCount - 1;
				return Area(r, c, r, c);
			}
			var scope = R.RowCount == 1 && R.ColumnCount == 1 && CoreAreas.Count() == 1 ? new Range(Ws, used) : this;
			int kinds = value == null ? 0 : Convert.ToInt32(value);
			var found = scope.UsedCells().Where(p =>
			{
				var cell = CoreCell(p.Row, p.Col);
				bool formula = cell.HasFormula;
				if (type == XlCellType.xlCellTypeFormulas ? !formula : formula || cell.Value == null) return false;
				if (kinds == 0) return true;
				var t = cell.ValueType;
				return ((kinds & (int)XlSpecialCellsValue.xlNumbers) != 0 && t == SG.ValueType.Number)
					|| ((kinds & (int)XlSpecialCellsValue.xlTextValues) != 0 && t == SG.ValueType.Text)
					|| ((kinds & (int)XlSpecialCellsValue.xlLogical) != 0 && t == SG.ValueType.Logical)
					|| ((kinds & (int)XlSpecialCellsValue.xlErrors) != 0 && t == SG.ValueType.Error);
			}).ToList();
			if (found.Count == 0) throw new COMException("No cells were found.");
			// Runs of neighbouring cells in a row make one area each.
			var areas = new List<string>();
			for (int i = 0; i < found.Count;)
			{
				int j = i;
				while (j + 1 < found.Count && found[j + 1].Row == found[i].Row && found[j + 1].Col == found[j].Col + 1) j++;
				var first = CellAddress(found[i].Row, found[i].Col, false, false, false);
				areas.Add(i == j ? first : first + ":" + CellAddress(found[j].Row, found[j].Col, false, false, false));
				i = j + 1;
			}
			return new Range(Ws, Ws.Sheet.Range[string.Join(",", areas)]);
		}

		public Interior Interior => new Interior(R);

		public object Hidden
		{
			get => R.Hidden;
			set => R.Hidden = Convert.ToBoolean(value);
		}

		public object ColumnWidth
		{
			get => R.ColumnWidth;
			set => R.ColumnWidth = Convert.ToDouble(value);
		}

		/// <summary>Fits the widths of the columns (or the heights of the rows) to their contents.</summary>
		public object AutoFit()
		{
			if (_mode == RangeMode.Rows) R.AutoFitRows(); else R.AutoFitColumns();
			return true;
		}

		/// <summary>Distance in points from the sheet's left edge.</summary>
		public object Left => Ws.ColumnLeft(C0);

		/// <summary>Distance in points from the sheet's top edge.</summary>
		public object Top => Ws.RowTop(R0);

		/// <summary>The top left cell's note, or null.</summary>
		public Comment Comment
		{
			get
			{
				var c = CoreCell(R0, C0).Comment;
				return c == null ? null : new Comment(c);
			}
		}

		public Comment AddComment(object text = null) => new Comment(CoreCell(R0, C0).AddComment(Convert.ToString(text) ?? ""));

		public void ClearComments() => R.ClearComments();

		public object Clear()
		{
			R.Clear();
			Ws.Changed(this);
			return true;
		}

		public object ClearContents()
		{
			R.ClearContents();
			Ws.Changed(this);
			return true;
		}

		/// <summary>Copies the cells to the destination, or onto the stand-in's clipboard for PasteSpecial.</summary>
		public object Copy(object destination = null)
		{
			if (destination is Range d)
			{
				R.Copy(d.R);
				d.Ws.Changed(d);
			}
			else Application.Clipboard = this;
			return true;
		}

		/// <summary>Pastes the clipboard here: everything, values, or values with number formats.</summary>
		public object PasteSpecial(XlPasteType paste = XlPasteType.xlPasteAll, object operation = null, object skipBlanks = null, object transpose = null)
		{
			var src = Application.Clipboard ?? throw new COMException("There is nothing to paste.");
			if (paste == XlPasteType.xlPasteAll) src.R.Copy(R);
			else
				for (int r = 0; r < src.R.RowCount; r++)
					for (int c = 0; c < src.R.ColumnCount; c++)
					{
						SG.IRange from = src.CoreCell(src.R0 + r, src.C0 + c), to = CoreCell(R0 + r, C0 + c);
						to.Value = from.Value;
						if (paste == XlPasteType.xlPasteValuesAndNumberFormats) to.NumberFormat = from.NumberFormat;
					}
			Ws.Changed(Resize(src.R.RowCount, src.R.ColumnCount));
			return true;
		}

		/// <summary>Makes this the selection of its sheet (and its cell the active cell).</summary>
		public object Select()
		{
			Ws.Selection = this;
			return true;
		}

		/// <summary>Scrolls the window to the range; there is no window to scroll here.</summary>
		public object Show() => true;

		public object Activate()
		{
			Ws.Activate();
			Ws.Selection = this;
			return true;
		}

		/// <summary>The pivot cell placed on the range's first cell; elsewhere, as in Excel outside a pivot table, this throws.</summary>
		public PivotCell PivotCell
		{
			get => Ws.PivotCells.TryGetValue((R0, C0), out PivotCell cell) ? cell : throw new COMException("The cell is not in a PivotTable.");
			set => Ws.PivotCells[(R0, C0)] = value;
		}

		public PivotTable PivotTable => throw new COMException("The cell is not in a PivotTable.");

		public IEnumerator GetEnumerator()
		{
			switch (_mode)
			{
				case RangeMode.Rows:
					for (int r = R0; r <= R1; r++) yield return Area(r, C0, r, C1);
					break;
				case RangeMode.Columns:
					for (int c = C0; c <= C1; c++) yield return Area(R0, c, R1, c);
					break;
				default:
					foreach (var (r, c) in CellCoordinates()) yield return Area(r, c, r, c);
					break;
			}
		}
	}

	public class Areas : COMObject, IEnumerable<Range>
	{
		private readonly List<Range> _items;

		internal Areas(IEnumerable<Range> items) { _items = items.ToList(); }

		public int Count => _items.Count;

		public IEnumerator<Range> GetEnumerator() => _items.GetEnumerator();
		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
	}

	/// <summary>The fill of a range: Color as an OLE colour (red + green*256 + blue*65536), ColorIndex from Excel's palette.</summary>
	public class Interior : COMObject
	{
		private readonly SG.IRange _r;

		internal Interior(SG.IRange r) { _r = r; }

		public object Color
		{
			get { var c = _r.Interior.Color; return c.R + c.G * 256 + c.B * 65536; }
			set
			{
				int ole = Convert.ToInt32(value);
				_r.Interior.Color = SG.Color.FromArgb(ole & 0xFF, (ole >> 8) & 0xFF, (ole >> 16) & 0xFF);
			}
		}

		/// <summary>xlColorIndexNone when the cells have no fill.</summary>
		public object ColorIndex
		{
			get => _r.Interior.Pattern == SG.Pattern.None ? (int)XlColorIndex.xlColorIndexNone : _r.Interior.ColorIndex;
			set
			{
				int i = Convert.ToInt32(value);
				if (i == (int)XlColorIndex.xlColorIndexNone || i == 0) _r.Interior.Pattern = SG.Pattern.None;
				else _r.Interior.ColorIndex = i;
			}
		}
	}

	/// <summary>A cell's note, held by the core.</summary>
	public class Comment : COMObject
	{
		private readonly SG.IComment _c;

		internal Comment(SG.IComment c) { _c = c; }

		/// <summary>Reads the note, or replaces it when text is given.</summary>
		public string Text(object text = null, object start = null, object overwrite = null)
		{
			return text == null ? _c.Text() : _c.Text(Convert.ToString(text));
		}
	}
}

/// <summary>
/// Range.Address with arguments, called as a method from C# (Address(false, false)). An extension
/// method outside any namespace, because C# callers reach the stand-in through a namespace alias too.
/// </summary>
public static class NetOfficeRangeAddressExtension
{
	public static string Address(this NetOffice.ExcelApi.Range range, object RowAbsolute = null, object ColumnAbsolute = null,
		object ReferenceStyle = null, object External = null, object RelativeTo = null)
	{
		return range.get_Address(RowAbsolute, ColumnAbsolute, ReferenceStyle, External, RelativeTo);
	}
}

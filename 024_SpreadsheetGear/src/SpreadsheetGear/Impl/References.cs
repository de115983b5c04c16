// Cell addresses: A1 and R1C1 text of areas, parsing of references, and the conversion of
// formulas between A1 and R1C1 (NPOI parses A1 formulas only).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;

namespace SpreadsheetGear
{
	/// <summary>A rectangle of cells, zero-based and inclusive.</summary>
	internal struct Area
	{
		/// <summary>
		/// Kept ordered by the constructor, so Row1 &lt;= Row2 and Col1 &lt;= Col2 for every Area
		/// built through it.
		/// </summary>
		internal readonly int Row1, Col1, Row2, Col2;

		/// <summary>
		/// Any two opposite corners give the same area: new Area(5, 3, 2, 1) has rows 2 to 5 and
		/// columns 1 to 3.
		/// </summary>
		internal Area(int row1, int col1, int row2, int col2)
		{
			Row1 = Math.Min(row1, row2);
			Row2 = Math.Max(row1, row2);
			Col1 = Math.Min(col1, col2);
			Col2 = Math.Max(col1, col2);
		}

		/// <summary>
		/// Both ends count, so a single cell has RowCount 1 and ColCount 1.
		/// </summary>
		internal int RowCount { get { return Row2 - Row1 + 1; } }
		internal int ColCount { get { return Col2 - Col1 + 1; } }

		internal bool Contains(int row, int col)
		{
			return row >= Row1 && row <= Row2 && col >= Col1 && col <= Col2;
		}

		/// <summary>
		/// Null when the areas share no cell. For example, rows 0 to 4 and rows 3 to 9 (with
		/// overlapping columns) give rows 3 to 4.
		/// </summary>
		internal Area? Intersect(Area other)
		{
			int r1 = Math.Max(Row1, other.Row1), r2 = Math.Min(Row2, other.Row2);
			int c1 = Math.Max(Col1, other.Col1), c2 = Math.Min(Col2, other.Col2);
			if (r1 > r2 || c1 > c2)
				return null;
			return new Area(r1, c1, r2, c2);
		}
	}

	internal static class References
	{
		/// <summary>
		/// Base 26 with no zero digit. Trace for 27: col becomes 28; m = 27 % 26 = 1 gives 'B' and
		/// col = 1; then m = 0 gives 'A'. The result is "AB".
		/// </summary>
		internal static String ColumnName(int col)
		{
			var sb = new StringBuilder();
			col++;
			while (col > 0)
			{
				int m = (col - 1) % 26;
				sb.Insert(0, (char)('A' + m));
				col = (col - m - 1) / 26;
			}
			return sb.ToString();
		}

		/// <summary>
		/// Inverse of ColumnName and case-insensitive. "ab" gives 1, then 1 * 26 + 2 = 28, then
		/// minus 1, so 27. It expects letters only, which the regexes below ensure.
		/// </summary>
		internal static int ColumnIndex(String letters)
		{
			int col = 0;
			foreach (char ch in letters.ToUpperInvariant())
				col = col * 26 + (ch - 'A' + 1);
			return col - 1;
		}

		/// <summary>Quotes a sheet name (with an optional [book] prefix) where Excel needs it.</summary>
		internal static String SheetPrefix(String book, String sheet)
		{
			String name = (book == null ? "" : "[" + book + "]") + sheet;
			// The test looks at the sheet alone, never the book. A bare name must start with a
			// letter or underscore and must not look like a cell address. So "Data_1" stays bare,
			// while "Q3" and "My sheet" are quoted, and a quote inside is doubled.
			if (Regex.IsMatch(sheet, @"^[A-Za-z_][A-Za-z0-9_.]*$") && !Regex.IsMatch(sheet, @"^[A-Za-z]{1,3}[0-9]+$"))
				return name + "!";
			return "'" + name.Replace("'", "''") + "'!";
		}

		/// <summary>
		/// Areas spanning every column come out as rows ("2:4") and are tested first, so the whole
		/// sheet is written as "1:1048576" on Open XML. Areas spanning every row come out as
		/// columns ("B:D").
		/// </summary>
		internal static String AreaA1(Area a, bool rowAbs, bool colAbs, int maxRow, int maxCol)
		{
			String r = rowAbs ? "$" : "", c = colAbs ? "$" : "";
			if (a.Col1 == 0 && a.Col2 == maxCol)
				return r + (a.Row1 + 1) + ":" + r + (a.Row2 + 1);
			if (a.Row1 == 0 && a.Row2 == maxRow)
				return c + ColumnName(a.Col1) + ":" + c + ColumnName(a.Col2);
			String first = c + ColumnName(a.Col1) + r + (a.Row1 + 1);
			if (a.RowCount == 1 && a.ColCount == 1)
				return first;
			return first + ":" + c + ColumnName(a.Col2) + r + (a.Row2 + 1);
		}

		/// <summary>
		/// Relative parts are offsets from (baseRow, baseCol). Row 4 seen from row 2 gives "R[2]",
		/// and the base row itself gives a bare "R". A single whole row stays alone ("R[1]"),
		/// whereas AreaA1 writes "2:2".
		/// </summary>
		internal static String AreaR1C1(Area a, bool rowAbs, bool colAbs, int baseRow, int baseCol, int maxRow, int maxCol)
		{
			Func<int, String> row = x => rowAbs ? "R" + (x + 1) : (x == baseRow ? "R" : "R[" + (x - baseRow) + "]");
			Func<int, String> col = x => colAbs ? "C" + (x + 1) : (x == baseCol ? "C" : "C[" + (x - baseCol) + "]");
			if (a.Col1 == 0 && a.Col2 == maxCol)
				return a.RowCount == 1 ? row(a.Row1) : row(a.Row1) + ":" + row(a.Row2);
			if (a.Row1 == 0 && a.Row2 == maxRow)
				return a.ColCount == 1 ? col(a.Col1) : col(a.Col1) + ":" + col(a.Col2);
			String first = row(a.Row1) + col(a.Col1);
			if (a.RowCount == 1 && a.ColCount == 1)
				return first;
			return first + ":" + row(a.Row2) + col(a.Col2);
		}

		/// <summary>Splits "Sheet1!A1:B2" or "'My sheet'!A1" into sheet (null when absent) and the rest.</summary>
		internal static String SplitSheet(String reference, out String sheet)
		{
			// The result is the address text after the last '!'. "'It''s'!A1" gives sheet "It's"
			// and returns "A1". "[Book1.xlsx]Sheet1!A1" gives sheet "Sheet1", because the book
			// part is dropped after unquoting.
			sheet = null;
			reference = reference.Trim();
			if (reference.StartsWith("="))
				reference = reference.Substring(1).Trim();
			int bang = reference.LastIndexOf('!');
			if (bang < 0)
				return reference;
			String s = reference.Substring(0, bang);
			if (s.StartsWith("'") && s.EndsWith("'"))
				s = s.Substring(1, s.Length - 2).Replace("''", "'");
			int close = s.IndexOf(']');
			if (s.StartsWith("[") && close > 0)
				s = s.Substring(close + 1);
			sheet = s;
			return reference.Substring(bang + 1);
		}

		static readonly Regex cellRef = new Regex(@"^\$?([A-Za-z]{1,3})\$?([0-9]+)$");
		static readonly Regex colRef = new Regex(@"^\$?([A-Za-z]{1,3})$");
		static readonly Regex rowRef = new Regex(@"^\$?([0-9]+)$");

		/// <summary>Parses "A1", "A1:B2", "A:C", "1:3" and lists of them separated by commas; null if it is no reference.</summary>
		internal static List<Area> ParseAreas(String text, int maxRow, int maxCol)
		{
			var list = new List<Area>();
			// Each comma part must parse, or the whole text gives null. Two ends are tried first
			// as cells, then as columns ("A:C" takes every row), then as rows ("1:3" takes every
			// column). A lone "3", or a part with two colons, gives null.
			foreach (String part in text.Split(','))
			{
				String[] ends = part.Trim().Split(':');
				if (ends.Length == 1)
				{
					Match m = cellRef.Match(ends[0]);
					if (!m.Success)
						return null;
					int r = int.Parse(m.Groups[2].Value) - 1, c = ColumnIndex(m.Groups[1].Value);
					list.Add(new Area(r, c, r, c));
				}
				else if (ends.Length == 2)
				{
					Match m1 = cellRef.Match(ends[0]), m2 = cellRef.Match(ends[1]);
					if (m1.Success && m2.Success)
					{
						list.Add(new Area(int.Parse(m1.Groups[2].Value) - 1, ColumnIndex(m1.Groups[1].Value), int.Parse(m2.Groups[2].Value) - 1, ColumnIndex(m2.Groups[1].Value)));
						continue;
					}
					m1 = colRef.Match(ends[0]); m2 = colRef.Match(ends[1]);
					if (m1.Success && m2.Success)
					{
						list.Add(new Area(0, ColumnIndex(m1.Groups[1].Value), maxRow, ColumnIndex(m2.Groups[1].Value)));
						continue;
					}
					m1 = rowRef.Match(ends[0]); m2 = rowRef.Match(ends[1]);
					if (m1.Success && m2.Success)
					{
						list.Add(new Area(int.Parse(m1.Groups[1].Value) - 1, 0, int.Parse(m2.Groups[1].Value) - 1, maxCol));
						continue;
					}
					return null;
				}
				else
					return null;
			}
			// Bounds are checked only after parsing. "A0" gives row -1, and "XFE1" gives column
			// 16384, past MaxCol 16383 of Open XML; both return null.
			foreach (Area a in list)
				if (a.Row1 < 0 || a.Col1 < 0 || a.Row2 > maxRow || a.Col2 > maxCol)
					return null;
			return list;
		}

		/// <summary>
		/// A bracketed book, then an optional quoted or bare sheet name, then '!'.
		/// </summary>
		static readonly Regex otherWorkbook = new Regex(@"\[[^\[\]]+\]'?[^\[\]!'()*+,\-/:;<=>&^]*'?!");

		/// <summary>True when the formula refers to a sheet of another workbook ([Book.xlsx]Sheet!A1).</summary>
		internal static bool OtherWorkbook(String formula)
		{
			// A null formula counts as empty and gives false.
			return otherWorkbook.IsMatch(formula ?? "");
		}

		// An R1C1 reference: a cell (RnCn), a row (Rn) or a column (Cn), each part absolute (n) or relative ([n]).
		static readonly Regex r1c1Token = new Regex(@"(?<![A-Za-z0-9_.\]])(?:R(\[-?\d+\]|\d+)?C(\[-?\d+\]|\d+)?|R(\[-?\d+\]|\d+)?|C(\[-?\d+\]|\d+)?)(?![A-Za-z0-9_(\[.!])");
		/// <summary>
		/// Three alternatives. Groups 1 to 4 hold a whole cell ($ before the column, letters, $
		/// before the row, digits). Groups 5 and 6 hold a bare column or row that is followed by
		/// ':' (group 7 sits inside the lookahead). Groups 8 and 9 hold the bare end that follows
		/// ':'.
		/// </summary>
		static readonly Regex a1Token = new Regex(@"(?<![A-Za-z0-9_.$\]])(\$?)([A-Za-z]{1,3})(\$?)([0-9]{1,7})(?![A-Za-z0-9_(!])|(?<![A-Za-z0-9_.$\]])(\$?)([A-Za-z]{1,3}|[0-9]{1,7})(?=\s*:\s*\$?([A-Za-z]{1,3}|[0-9]{1,7})(?![A-Za-z0-9_(]))|(?<=:\s*)(\$?)([A-Za-z]{1,3}|[0-9]{1,7})(?![A-Za-z0-9_(!])");

		/// <summary>Applies convert to the parts of a formula outside "..." literals and '...' sheet names.</summary>
		static String OutsideLiterals(String formula, Func<String, String> convert)
		{
			// Quoted runs are copied as they are, and a doubled quote stays inside its run. In
			// =A1&"B2" only "=A1&" reaches convert.
			var sb = new StringBuilder();
			int i = 0;
			while (i < formula.Length)
			{
				char q = formula[i];
				if (q == '"' || q == '\'')
				{
					int j = i + 1;
					while (j < formula.Length)
					{
						if (formula[j] == q)
						{
							if (j + 1 < formula.Length && formula[j + 1] == q) { j += 2; continue; }
							break;
						}
						j++;
					}
					// An unterminated literal leaves j at Length; the clamp copies it to the end
					// of the formula.
					j = Math.Min(j, formula.Length - 1);
					sb.Append(formula, i, j - i + 1);
					i = j + 1;
				}
				else
				{
					int j = i;
					while (j < formula.Length && formula[j] != '"' && formula[j] != '\'')
						j++;
					sb.Append(convert(formula.Substring(i, j - i)));
					i = j;
				}
			}
			return sb.ToString();
		}

		/// <summary>
		/// Empty means the base itself, "[n]" is an offset from the base, and a plain "n" is
		/// one-based absolute. With base 5, "[-1]" gives 4 and "3" gives 2.
		/// </summary>
		static int R1C1Part(String part, int baseIndex)
		{
			if (String.IsNullOrEmpty(part))
				return baseIndex;
			if (part.StartsWith("["))
				return baseIndex + int.Parse(part.Substring(1, part.Length - 2), CultureInfo.InvariantCulture);
			return int.Parse(part, CultureInfo.InvariantCulture) - 1;
		}

		/// <summary>Turns an R1C1 formula into A1 for the cell at (row, col).</summary>
		internal static String R1C1ToA1(String formula, int row, int col)
		{
			return OutsideLiterals(formula, text => r1c1Token.Replace(text, m =>
			{
				Func<String, bool> abs = p => p.Length > 0 && !p.StartsWith("[");
				// Only a token naming both a row and a column is a cell. For example, R[1]C2 at
				// (0, 0) becomes "$B2".
				if (m.Value.Contains("R") && m.Value.Contains("C"))
				{
					String rp = m.Groups[1].Value, cp = m.Groups[2].Value;
					return (abs(cp) ? "$" : "") + ColumnName(R1C1Part(cp, col)) + (abs(rp) ? "$" : "") + (R1C1Part(rp, row) + 1);
				}
				// A whole row or column: one end of a range, or alone (then it is the range n:n).
				bool inRange = Regex.IsMatch(text.Substring(0, m.Index), @":\s*$") || Regex.IsMatch(text.Substring(m.Index + m.Length), @"^\s*:");
				String one = m.Value.StartsWith("R")
					? (abs(m.Groups[3].Value) ? "$" : "") + (R1C1Part(m.Groups[3].Value, row) + 1)
					: (abs(m.Groups[4].Value) ? "$" : "") + ColumnName(R1C1Part(m.Groups[4].Value, col));
				return inRange ? one : one + ":" + one;
			}));
		}

		/// <summary>Turns an A1 formula into R1C1 relative to the cell at (row, col).</summary>
		internal static String A1ToR1C1(String formula, int row, int col)
		{
			return OutsideLiterals(formula, text => a1Token.Replace(text, m =>
			{
				if (m.Groups[2].Success)
				{
					// Group 1 is the $ before the column and group 3 the $ before the row. "B3" at
					// (0, 0) gives "R[2]C[1]", and "$A$1" gives "R1C1".
					int r = int.Parse(m.Groups[4].Value) - 1, c = ColumnIndex(m.Groups[2].Value);
					return (m.Groups[3].Value == "$" ? "R" + (r + 1) : (r == row ? "R" : "R[" + (r - row) + "]"))
						+ (m.Groups[1].Value == "$" ? "C" + (c + 1) : (c == col ? "C" : "C[" + (c - col) + "]"));
				}
				// Digits stand for a row and letters for a column. "A:B" seen from column 1 gives
				// "C[-1]:C".
				bool abs = m.Groups[6].Success ? m.Groups[5].Value == "$" : m.Groups[8].Value == "$";
				String v = m.Groups[6].Success ? m.Groups[6].Value : m.Groups[9].Value;
				int n;
				if (int.TryParse(v, out n))
					return abs ? "R" + n : (n - 1 == row ? "R" : "R[" + (n - 1 - row) + "]");
				int ci = ColumnIndex(v);
				return abs ? "C" + (ci + 1) : (ci == col ? "C" : "C[" + (ci - col) + "]");
			}));
		}
	}
}

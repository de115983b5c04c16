// Copies a workbook into a new NPOI workbook of the other kind (Open XML to .xls and back), for
// saving in the other format: sheets, cells, formulas, cell formats, sizes and names.
using System;
using System.Collections.Generic;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;
using SS = NPOI.SS.UserModel;

namespace SpreadsheetGear
{
	/// <summary>
	/// One source and target pair per conversion; the styles field keeps, by source format index,
	/// the format already made in the target, so cells that share a source format share one target
	/// format.
	/// </summary>
	internal sealed class Conversion
	{
		private readonly WorkbookImpl source;
		private readonly SS.IWorkbook target;
		private readonly Dictionary<short, ICellStyle> styles = new Dictionary<short, ICellStyle>();

		private Conversion(WorkbookImpl source, SS.IWorkbook target)
		{
			this.source = source;
			this.target = target;
		}

		/// <summary>Copies cell formats of the source workbook into the target one.</summary>
		internal static Conversion Between(WorkbookImpl source, SS.IWorkbook target)
		{
			// Nothing is copied here: each later call to Style copies one source format the first
			// time that format is asked for.
			return new Conversion(source, target);
		}

		/// <summary>The workbook as an .xls (HSSF) workbook when toXls, else as an Open XML one.</summary>
		internal static SS.IWorkbook Convert(WorkbookImpl source, bool toXls)
		{
			SS.IWorkbook target = toXls ? (SS.IWorkbook)new HSSFWorkbook() : new XSSFWorkbook();
			// The target is given a finder for the source workbook set's custom functions before
			// any formula is copied, because CopyValue hands formulas to the target's own parser.
			target.AddToolPack(new CustomFunctionFinder(source.Set));
			new Conversion(source, target).Run();
			return target;
		}

		private void Run()
		{
			SS.IWorkbook book = source.Book;
			// Every sheet is created before the names and the cells are copied, so a name's
			// SheetIndex, or a formula that refers to a later sheet, already has its sheet in the
			// target.
			for (int i = 0; i < book.NumberOfSheets; i++)
				target.CreateSheet(book.GetSheetName(i));
			foreach (SS.IName name in book.GetAllNames())
			{
				// Names flagged as function names are skipped.
				if (name.IsFunctionName)
					continue;
				// A name the target rejects is dropped without error, and the copy goes on with
				// the remaining names.
				try
				{
					SS.IName copy = target.CreateName();
					copy.NameName = name.NameName;
					copy.SheetIndex = name.SheetIndex;
					copy.RefersToFormula = name.RefersToFormula;
				}
				catch (Exception)
				{
				}
			}
			// Target sheets were created in the same order, so source sheet i is copied into
			// target sheet i.
			for (int i = 0; i < book.NumberOfSheets; i++)
				CopySheet(book.GetSheetAt(i), target.GetSheetAt(i), i);
			target.SetActiveSheet(book.ActiveSheetIndex);
		}

		private void CopySheet(SS.ISheet from, SS.ISheet to, int index)
		{
			if (source.Book.IsSheetHidden(index))
				target.SetSheetHidden(index, source.Book.IsSheetVeryHidden(index) ? SheetState.VeryHidden : SheetState.Hidden);
			// maxCol and maxRow are the last zero-based column and row index the target kind
			// holds; a source cell past them stops the whole conversion rather than being dropped,
			// so converting a sheet with a cell in column index 256 to .xls throws.
			int maxCol = target is HSSFWorkbook ? 255 : 16383, maxRow = target is HSSFWorkbook ? 65535 : 1048575;
			int lastCol = 0;
			// Only rows and cells that exist in the source are visited, so empty positions create
			// nothing in the target.
			foreach (IRow row in from)
			{
				if (row.RowNum > maxRow)
					throw new NotSupportedException("The workbook has more rows than an .xls sheet holds.");
				IRow copy = to.CreateRow(row.RowNum);
				// A row format is copied only where the source row is marked as formatted; height
				// and the hidden flag are always copied.
				if (row.IsFormatted)
					copy.RowStyle = Style(row.RowStyle);
				copy.Height = row.Height;
				copy.ZeroHeight = row.ZeroHeight;
				foreach (ICell cell in row)
				{
					if (cell.ColumnIndex > maxCol)
						throw new NotSupportedException("The workbook has more columns than an .xls sheet holds.");
					// lastCol records the rightmost column used by any cell of the sheet, for the
					// width loop below.
					lastCol = Math.Max(lastCol, cell.ColumnIndex);
					ICell c = copy.CreateCell(cell.ColumnIndex);
					c.CellStyle = Style(cell.CellStyle);
					CopyValue(cell, c);
				}
			}
			// Widths and hidden flags are copied only for columns 0 to lastCol, so a resized or
			// hidden column to the right of all cells keeps the target's default.
			for (int c = 0; c <= lastCol; c++)
			{
				to.SetColumnWidth(c, from.GetColumnWidth(c));
				to.SetColumnHidden(c, from.IsColumnHidden(c));
			}
			to.DisplayGridlines = from.DisplayGridlines;
		}

		/// <summary>Copies the value, or the formula where the other kind parses it (else its result).</summary>
		private void CopyValue(ICell from, ICell to)
		{
			// The formula text is kept where the target accepts it; if setting it throws, control
			// falls through and the cell gets the constant value read from the source instead.
			if (from.CellType == CellType.Formula)
			{
				try
				{
					to.SetCellFormula(from.CellFormula);
					return;
				}
				catch (Exception)
				{
				}
			}
			// Cells.Read refreshes a formula through the source workbook and gives its result; a
			// null (blank) result writes no value, so the copied cell keeps only its format.
			object value = Cells.Read(from, source);
			if (value is ValueError)
				to.SetCellErrorValue(Cells.CodeOf((ValueError)value));
			else if (value is double)
				to.SetCellValue((double)value);
			else if (value is bool)
				to.SetCellValue((bool)value);
			else if (value != null)
				to.SetCellValue(value.ToString());
		}

		/// <summary>The cell format in the target workbook, made once for each format of the source.</summary>
		internal ICellStyle Style(ICellStyle from)
		{
			ICellStyle style;
			// Formats are keyed by the source format index, so the second and later cells with the
			// same format get the cached target format.
			if (styles.TryGetValue(from.Index, out style))
				return style;
			style = target.CreateCellStyle();
			// A null format string becomes "General", and the string is looked up or added in the
			// target's own format table because format indexes differ between workbooks.
			style.DataFormat = target.CreateDataFormat().GetFormat(from.GetDataFormatString() ?? "General");
			style.Alignment = from.Alignment;
			style.VerticalAlignment = from.VerticalAlignment;
			style.WrapText = from.WrapText;
			style.Indention = from.Indention;
			style.Rotation = from.Rotation;
			style.IsLocked = from.IsLocked;
			style.IsHidden = from.IsHidden;
			style.ShrinkToFit = from.ShrinkToFit;
			style.BorderTop = from.BorderTop;
			style.BorderBottom = from.BorderBottom;
			style.BorderLeft = from.BorderLeft;
			style.BorderRight = from.BorderRight;
			var black = Color.FromArgb(0, 0, 0);
			var x = from as XSSFCellStyle;
			// The fill colour is read only when the source has a fill: from the colour object of
			// an Open XML format, or from the palette index of an .xls one, with white as the
			// fallback; an Open XML target takes the colour as RGB bytes and an .xls target takes
			// the palette index ColorIndex gives for it.
			if (Formats.Fill(from) != FillPattern.NoFill)
			{
				Color fill = x != null ? source.ReadColor(x.FillForegroundXSSFColor, Color.FromArgb(255, 255, 255)) : source.ReadColorIndex(from.FillForegroundColor, Color.FromArgb(255, 255, 255));
				if (style is XSSFCellStyle) ((XSSFCellStyle)style).SetFillForegroundColor(new XSSFColor(new byte[] { fill.R, fill.G, fill.B }));
				else style.FillForegroundColor = source.ColorIndex(fill);
				style.FillPattern = Formats.Fill(from);
			}
			// Each new target format gets its own new font, even where several source formats
			// share one font; its colour is carried over as for the fill, with black as the
			// fallback.
			SS.IFont font = from.GetFont(source.Book);
			SS.IFont f = target.CreateFont();
			f.FontName = font.FontName;
			f.FontHeight = font.FontHeight;
			f.IsBold = font.IsBold;
			f.IsItalic = font.IsItalic;
			f.IsStrikeout = font.IsStrikeout;
			f.Underline = font.Underline;
			Color color = font is XSSFFont ? source.ReadColor(((XSSFFont)font).GetXSSFColor(), black) : source.ReadColorIndex(font.Color, black);
			if (f is XSSFFont) ((XSSFFont)f).SetColor(new XSSFColor(new byte[] { color.R, color.G, color.B }));
			else f.Color = source.ColorIndex(color);
			style.SetFont(f);
			// Stored before returning, so any later request for the same source index reuses this
			// format.
			styles[from.Index] = style;
			return style;
		}
	}
}

// Cell formats of ranges and named styles: number formats, alignment, protection, fonts, fills and
// borders (NPOI cell styles, derived per change), plus comments, validation and conditional formats.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using NPOI.XSSF.UserModel;
using NPOI.XSSF.UserModel.Extensions;
using SS = NPOI.SS.UserModel;
using NpoiValidationType = NPOI.SS.UserModel.ValidationType;

namespace SpreadsheetGear
{
	/// <summary>What a format object reads and changes: the cells of a range, or a named style.</summary>
	internal abstract class StyleTarget
	{
		/// <summary>
		/// The workbook whose NPOI workbook makes the number formats, fonts and colours used by an
		/// edit.
		/// </summary>
		internal abstract WorkbookImpl Book { get; }
		/// <summary>
		/// The one format that getters report, even when the target covers many cells.
		/// </summary>
		internal abstract ICellStyle Read();
		/// <summary>Applies the change to the style of each cell the filter (row, column) accepts (null: all).</summary>
		internal abstract void Modify(String change, Action<ICellStyle> apply, Func<int, int, bool> filter = null);
	}

	/// <summary>
	/// Edits go to each cell the range writes to, and for whole rows or whole columns also to the
	/// row or column default format.
	/// </summary>
	internal sealed class RangeStyleTarget : StyleTarget
	{
		private readonly RangeImpl range;

		internal RangeStyleTarget(RangeImpl range)
		{
			this.range = range;
		}

		internal override WorkbookImpl Book { get { return range.Sheet.Book; } }

		internal override ICellStyle Read()
		{
			// Reads the top left cell of the first area; where Cell gives null, format index 0 of
			// the workbook is reported.
			ICell cell = range.Sheet.Cell(range.First.Row1, range.First.Col1, false);
			return cell == null ? Book.Book.GetCellStyleAt(0) : cell.CellStyle;
		}

		internal override void Modify(String change, Action<ICellStyle> apply, Func<int, int, bool> filter = null)
		{
			// The filter is applied lazily and the cells are listed once before ModifyStyles, so
			// the filter runs once per cell.
			var cells = range.CellsForWrite();
			if (filter != null)
				cells = cells.Where(c => filter(c.RowIndex, c.ColumnIndex));
			// The change string names the edit and its value, for example setting WrapText to true
			// passes "wrap=True", and ModifyStyles receives it together with the action that
			// performs the edit.
			Book.ModifyStyles(cells.ToList(), change, apply);
			// Filtered edits, the edge and inside borders, stop here, so they never reach row or
			// column default formats.
			if (filter != null)
				return;
			// Whole rows and columns keep the format for their cells to come as well.
			var sheet = range.Sheet.Sheet;
			ICellStyle normal = Book.Book.GetCellStyleAt(0);
			foreach (Area a in range.AreaList)
			{
				// An area from column 0 to MaxCol counts as whole rows: each of its rows (created
				// where missing, and never past MaxRow) gets a row format derived from its own or
				// from format 0, so an area over rows 4 to 6 changes three row formats; otherwise
				// an area from row 0 to MaxRow counts as whole columns and each column's default
				// format is derived the same way; an area that is both takes the row branch only.
				if (a.Col1 == 0 && a.Col2 == Book.MaxCol)
					for (int r = a.Row1; r <= a.Row2 && r <= Book.MaxRow; r++)
					{
						IRow row = sheet.GetRow(r) ?? sheet.CreateRow(r);
						row.RowStyle = Book.Derived(row.RowStyle ?? normal, change, apply);
					}
				else if (a.Row1 == 0 && a.Row2 == Book.MaxRow)
					for (int c = a.Col1; c <= a.Col2; c++)
						sheet.SetDefaultColumnStyle(c, Book.Derived(sheet.GetColumnStyle(c) ?? normal, change, apply));
			}
		}
	}

	/// <summary>
	/// Edits change the named style's template itself: the change string and the filter are
	/// ignored, and every cell given this template by the Range.Style setter shares it, so those
	/// cells change with it.
	/// </summary>
	internal sealed class NamedStyleTarget : StyleTarget
	{
		private readonly StyleImpl style;

		internal NamedStyleTarget(StyleImpl style)
		{
			this.style = style;
		}

		internal override WorkbookImpl Book { get { return style.Book; } }
		internal override ICellStyle Read() { return style.Template; }

		internal override void Modify(String change, Action<ICellStyle> apply, Func<int, int, bool> filter = null)
		{
			apply(style.Template);
			Book.IsModified = true;
		}
	}

	internal sealed partial class RangeImpl
	{
		/// <summary>
		/// A new wrapper on each access holds no state, so every read sees the cells as they are
		/// now.
		/// </summary>
		private StyleTarget Target { get { return new RangeStyleTarget(this); } }

		public IFont Font { get { return new FontImpl(Target); } }
		public IInterior Interior { get { return new InteriorImpl(Target); } }
		/// <summary>
		/// The range is passed so that edge and inside borders can be limited to the cells on those
		/// lines.
		/// </summary>
		public IBorders Borders { get { return new BorderImpl(Target, null, this); } }

		public String NumberFormat
		{
			get { return Formats.GetNumberFormat(Target); }
			set { Formats.SetNumberFormat(Target, value); }
		}

		public HAlign HorizontalAlignment
		{
			get { return Formats.ToHAlign(Target.Read().Alignment); }
			// The value is captured by the lambda and is also part of the change string, for
			// example "ha=Center".
			set { Target.Modify("ha=" + value, s => s.Alignment = Formats.FromHAlign(value)); }
		}

		public VAlign VerticalAlignment
		{
			get { return Formats.ToVAlign(Target.Read().VerticalAlignment); }
			set { Target.Modify("va=" + value, s => s.VerticalAlignment = Formats.FromVAlign(value)); }
		}

		public bool WrapText
		{
			get { return Target.Read().WrapText; }
			set { Target.Modify("wrap=" + value, s => s.WrapText = value); }
		}

		public int IndentLevel
		{
			get { return Target.Read().Indention; }
			// The indent is cast to short before it is stored, as Orientation below casts its
			// rotation.
			set { Target.Modify("indent=" + value, s => s.Indention = (short)value); }
		}

		public bool Locked
		{
			get { return Target.Read().IsLocked; }
			set { Target.Modify("locked=" + value, s => s.IsLocked = value); }
		}

		public bool FormulaHidden
		{
			get { return Target.Read().IsHidden; }
			set { Target.Modify("hidden=" + value, s => s.IsHidden = value); }
		}

		public bool ShrinkToFit
		{
			get { return Target.Read().ShrinkToFit; }
			set { Target.Modify("shrink=" + value, s => s.ShrinkToFit = value); }
		}

		public int Orientation
		{
			get { return Target.Read().Rotation; }
			set { Target.Modify("rotation=" + value, s => s.Rotation = (short)value); }
		}

		/// <summary>The named style of the top left cell (Normal where the cell has none).</summary>
		public IStyle Style
		{
			get { return ((StylesImpl)Book.Styles).Of(Target.Read()); }
			set
			{
				// A style from another workbook is first resolved to one of this workbook (same
				// name, or an imported copy), and each cell then gets the template itself, which
				// replaces the cell's whole format and not only the parts the style includes.
				ICellStyle template = ((StylesImpl)Book.Styles).Resolve((StyleImpl)value).Template;
				foreach (ICell cell in CellsForWrite())
					cell.CellStyle = template;
				Book.IsModified = true;
			}
		}

		public IComment Comment
		{
			get
			{
				// Only the top left cell of the first area is asked; no cell, or a cell with no
				// comment, gives null.
				ICell cell = Sheet.Cell(First.Row1, First.Col1, false);
				return cell == null || cell.CellComment == null ? null : new CommentImpl(cell);
			}
		}

		/// <summary>Gives the top left cell a comment with the text (replacing one it had).</summary>
		public IComment AddComment(String text)
		{
			ICell cell = Sheet.Cell(First.Row1, First.Col1, true);
			// Any old comment is removed first, so the new one replaces it.
			cell.RemoveCellComment();
			// The sheet's single drawing is reused, or created on the first comment, and the
			// comment is anchored on it.
			var drawing = Sheet.Sheet.DrawingPatriarch ?? Sheet.Sheet.CreateDrawingPatriarch();
			var helper = Book.Book.GetCreationHelper();
			IClientAnchor anchor = helper.CreateClientAnchor();
			// The box starts one column right of the cell, in the cell's row, and spans three
			// columns and four rows: a cell at row 2, column 3 gets a box from column 4, row 2 to
			// column 7, row 6.
			anchor.Col1 = First.Col1 + 1;
			anchor.Col2 = First.Col1 + 4;
			anchor.Row1 = First.Row1;
			anchor.Row2 = First.Row1 + 4;
			SS.IComment comment = drawing.CreateCellComment(anchor);
			// A null text gives an empty comment.
			comment.String = helper.CreateRichTextString(text ?? "");
			cell.CellComment = comment;
			Book.IsModified = true;
			return new CommentImpl(cell);
		}

		public void ClearComments()
		{
			// The cells are listed before any comment is removed, so removal does not alter the
			// sequence being walked.
			foreach (ICell cell in ExistingCells().ToList())
				cell.RemoveCellComment();
		}

		public bool HasValidation
		{
			// Only overlap with the first area counts; an .xls sheet always gives false, since
			// Find returns null there.
			get { return ValidationImpl.Find(this) != null; }
		}

		public IValidation Validation { get { return new ValidationImpl(this); } }
		public IFormatConditions FormatConditions { get { return new FormatConditionsImpl(this); } }
	}

	internal static class Formats
	{
		/// <summary>The fill pattern; NPOI cannot read a pattern fill that names no type, which is no fill.</summary>
		internal static FillPattern Fill(ICellStyle style)
		{
			// FillPattern is read inside a try because NPOI throws for a pattern fill with no
			// type; that case reads as no fill.
			try
			{
				return style.FillPattern;
			}
			catch (InvalidOperationException)
			{
				return FillPattern.NoFill;
			}
		}

		internal static String GetNumberFormat(StyleTarget target)
		{
			return target.Read().GetDataFormatString() ?? "General";
		}

		internal static void SetNumberFormat(StyleTarget target, String format)
		{
			// The format string is looked up or added once, before the edit, so every changed cell
			// gets the same index; a null format is stored as "General" while the change string
			// becomes just "nf=".
			short index = target.Book.Book.CreateDataFormat().GetFormat(format ?? "General");
			target.Modify("nf=" + format, s => s.DataFormat = index);
		}

		/// <summary>
		/// Any NPOI alignment not listed, General included, reads as General.
		/// </summary>
		internal static HAlign ToHAlign(HorizontalAlignment a)
		{
			switch (a)
			{
				case NPOI.SS.UserModel.HorizontalAlignment.Left: return HAlign.Left;
				case NPOI.SS.UserModel.HorizontalAlignment.Center: return HAlign.Center;
				case NPOI.SS.UserModel.HorizontalAlignment.Right: return HAlign.Right;
				case NPOI.SS.UserModel.HorizontalAlignment.Fill: return HAlign.Fill;
				case NPOI.SS.UserModel.HorizontalAlignment.Justify: return HAlign.Justify;
				case NPOI.SS.UserModel.HorizontalAlignment.CenterSelection: return HAlign.CenterAcrossSelection;
				case NPOI.SS.UserModel.HorizontalAlignment.Distributed: return HAlign.Distributed;
				default: return HAlign.General;
			}
		}

		internal static HorizontalAlignment FromHAlign(HAlign a)
		{
			switch (a)
			{
				case HAlign.Left: return NPOI.SS.UserModel.HorizontalAlignment.Left;
				case HAlign.Center: return NPOI.SS.UserModel.HorizontalAlignment.Center;
				case HAlign.Right: return NPOI.SS.UserModel.HorizontalAlignment.Right;
				case HAlign.Fill: return NPOI.SS.UserModel.HorizontalAlignment.Fill;
				case HAlign.Justify: return NPOI.SS.UserModel.HorizontalAlignment.Justify;
				case HAlign.CenterAcrossSelection: return NPOI.SS.UserModel.HorizontalAlignment.CenterSelection;
				case HAlign.Distributed: return NPOI.SS.UserModel.HorizontalAlignment.Distributed;
				default: return NPOI.SS.UserModel.HorizontalAlignment.General;
			}
		}

		/// <summary>
		/// Bottom is the fallback both ways, so NPOI's Bottom and any unlisted alignment read as
		/// Bottom.
		/// </summary>
		internal static VAlign ToVAlign(VerticalAlignment a)
		{
			switch (a)
			{
				case NPOI.SS.UserModel.VerticalAlignment.Top: return VAlign.Top;
				case NPOI.SS.UserModel.VerticalAlignment.Center: return VAlign.Center;
				case NPOI.SS.UserModel.VerticalAlignment.Justify: return VAlign.Justify;
				case NPOI.SS.UserModel.VerticalAlignment.Distributed: return VAlign.Distributed;
				default: return VAlign.Bottom;
			}
		}

		internal static VerticalAlignment FromVAlign(VAlign a)
		{
			switch (a)
			{
				case VAlign.Top: return NPOI.SS.UserModel.VerticalAlignment.Top;
				case VAlign.Center: return NPOI.SS.UserModel.VerticalAlignment.Center;
				case VAlign.Justify: return NPOI.SS.UserModel.VerticalAlignment.Justify;
				case VAlign.Distributed: return NPOI.SS.UserModel.VerticalAlignment.Distributed;
				default: return NPOI.SS.UserModel.VerticalAlignment.Bottom;
			}
		}
	}

	/// <summary>
	/// Reads the font of the one format the target reports; each setter builds, for every cell, a
	/// new font from that cell's own font, so setting Bold keeps each cell's name and size.
	/// </summary>
	internal sealed class FontImpl : IFont
	{
		private readonly StyleTarget target;

		internal FontImpl(StyleTarget target)
		{
			this.target = target;
		}

		private SS.IFont Current { get { return target.Read().GetFont(target.Book.Book); } }

		private void Change(String change, Action<SS.IFont> apply)
		{
			var book = target.Book;
			// The "font:" prefix keeps font change strings apart from format ones, for example
			// "font:bold=True".
			target.Modify("font:" + change, s => s.SetFont(book.DerivedFont(s.GetFont(book.Book), change, apply)));
		}

		public String Name
		{
			get { return Current.FontName; }
			set { Change("name=" + value, f => f.FontName = value); }
		}

		public double Size
		{
			get { return Current.FontHeightInPoints; }
			// The size is read and written in points.
			set { Change("size=" + value, f => f.FontHeightInPoints = value); }
		}

		public bool Bold
		{
			get { return Current.IsBold; }
			set { Change("bold=" + value, f => f.IsBold = value); }
		}

		public bool Italic
		{
			get { return Current.IsItalic; }
			set { Change("italic=" + value, f => f.IsItalic = value); }
		}

		public UnderlineStyle Underline
		{
			get
			{
				switch (Current.Underline)
				{
					case FontUnderlineType.Single: return UnderlineStyle.Single;
					case FontUnderlineType.Double: return UnderlineStyle.Double;
					case FontUnderlineType.SingleAccounting: return UnderlineStyle.SingleAccounting;
					case FontUnderlineType.DoubleAccounting: return UnderlineStyle.DoubleAccounting;
					default: return UnderlineStyle.None;
				}
			}
			set
			{
				// Any other value is written as no underline.
				var type = value == UnderlineStyle.Single ? FontUnderlineType.Single : value == UnderlineStyle.Double ? FontUnderlineType.Double
					: value == UnderlineStyle.SingleAccounting ? FontUnderlineType.SingleAccounting : value == UnderlineStyle.DoubleAccounting ? FontUnderlineType.DoubleAccounting : FontUnderlineType.None;
				Change("underline=" + value, f => f.Underline = type);
			}
		}

		public Color Color
		{
			get
			{
				var x = Current as XSSFFont;
				Color black = Color.FromArgb(0, 0, 0);
				// Open XML fonts are read from their colour object and .xls fonts from their
				// palette index, with black as the fallback for both.
				return x != null ? target.Book.ReadColor(x.GetXSSFColor(), black) : target.Book.ReadColorIndex(Current.Color, black);
			}
			set
			{
				var book = target.Book;
				Change("color=" + value, f =>
				{
					// Open XML fonts take the colour object MakeColor gives; .xls fonts take the
					// palette index ColorIndex gives.
					if (f is XSSFFont) ((XSSFFont)f).SetColor((XSSFColor)book.MakeColor(value));
					else f.Color = book.ColorIndex(value);
				});
			}
		}
	}

	internal sealed class InteriorImpl : IInterior
	{
		private readonly StyleTarget target;

		internal InteriorImpl(StyleTarget target)
		{
			this.target = target;
		}

		/// <summary>The fill colour; white where the cell has no fill. A transparent colour removes the fill.</summary>
		public Color Color
		{
			get
			{
				ICellStyle s = target.Read();
				Color white = Color.FromArgb(255, 255, 255);
				// With no fill the colour reads as white, whatever foreground colour the format
				// still stores.
				if (Formats.Fill(s) == FillPattern.NoFill)
					return white;
				var x = s as XSSFCellStyle;
				return x != null ? target.Book.ReadColor(x.FillForegroundXSSFColor, white) : target.Book.ReadColorIndex(s.FillForegroundColor, white);
			}
			set
			{
				var book = target.Book;
				// Only alpha is tested: any colour whose A is 0 clears the fill, whatever its red,
				// green and blue.
				if (value.A == 0)
				{
					target.Modify("fill=none", s => s.FillPattern = FillPattern.NoFill);
					return;
				}
				// Setting a colour also makes the pattern solid, so a cell with a gray pattern
				// turns solid.
				target.Modify("fill=" + value, s =>
				{
					if (s is XSSFCellStyle) ((XSSFCellStyle)s).SetFillForegroundColor((XSSFColor)book.MakeColor(value));
					else s.FillForegroundColor = book.ColorIndex(value);
					s.FillPattern = FillPattern.SolidForeground;
				});
			}
		}

		/// <summary>The palette index (0 to 55) nearest the fill colour, or -2 where there is no fill.</summary>
		public int ColorIndex
		{
			// The reported index is the workbook palette index minus 8: a fill whose colour gives
			// palette index 10 reads as 2, and no fill reads as -2.
			get { return Formats.Fill(target.Read()) == FillPattern.NoFill ? -2 : target.Book.ColorIndex(Color) - 8; }
			set
			{
				// Any negative value clears the fill through a transparent colour; otherwise the
				// colour of palette entry value + 8 is read and set through Color, so the value 2
				// sets the colour of entry 10.
				if (value < 0)
					Color = Color.FromArgb(0, 0, 0, 0);
				else
					Color = target.Book.ReadColorIndex((short)(value + 8), Color.FromArgb(255, 255, 255));
			}
		}

		public Pattern Pattern
		{
			get
			{
				// Only six NPOI patterns have their own name; every other pattern reads as Gray8.
				switch (Formats.Fill(target.Read()))
				{
					case FillPattern.NoFill: return Pattern.None;
					case FillPattern.SolidForeground: return Pattern.Solid;
					case FillPattern.FineDots: return Pattern.Gray50;
					case FillPattern.AltBars: return Pattern.Gray75;
					case FillPattern.SparseDots: return Pattern.Gray25;
					case FillPattern.ThickHorizontalBands: return Pattern.Gray16;
					default: return Pattern.Gray8;
				}
			}
			set
			{
				// Gray8, and any value not listed, is written as thin horizontal bands, which read
				// back as Gray8; setting the pattern leaves the colour alone.
				FillPattern p = value == Pattern.None ? FillPattern.NoFill : value == Pattern.Solid ? FillPattern.SolidForeground : value == Pattern.Gray50 ? FillPattern.FineDots
					: value == Pattern.Gray75 ? FillPattern.AltBars : value == Pattern.Gray25 ? FillPattern.SparseDots : value == Pattern.Gray16 ? FillPattern.ThickHorizontalBands : FillPattern.ThinHorizontalBands;
				target.Modify("pattern=" + value, s => s.FillPattern = p);
			}
		}
	}

	/// <summary>One border of a range (index given) or all of them (the IBorders collection itself).</summary>
	internal sealed class BorderImpl : IBorders
	{
		private readonly StyleTarget target;
		private readonly BordersIndex? index;
		private readonly RangeImpl range;

		internal BorderImpl(StyleTarget target, BordersIndex? index, RangeImpl range)
		{
			this.target = target;
			this.index = index;
			this.range = range;
		}

		public IBorder this[BordersIndex index]
		{
			get { return new BorderImpl(target, index, range); }
		}

		/// <summary>The sides of the cells that this border is made of, with the cells that carry them.</summary>
		private IEnumerable<Tuple<BorderSide, Func<int, int, bool>>> Sides()
		{
			// A named style has no range, so a zero area is built and the edges get no filter;
			// NamedStyleTarget ignores filters, so the whole template changes.
			Area a = range == null ? new Area(0, 0, 0, 0) : range.First;
			bool named = range == null;
			switch (index)
			{
				// Edges are limited to the cells on the matching edge of the first area: for rows
				// 2 to 5, EdgeTop changes TOP only in row 2; inside lines are the BOTTOM or RIGHT
				// side of all but the last row or column, so InsideHorizontal changes BOTTOM in
				// rows 2, 3 and 4.
				case BordersIndex.EdgeTop: yield return Tuple.Create(BorderSide.TOP, named ? null : (Func<int, int, bool>)((r, c) => r == a.Row1)); break;
				case BordersIndex.EdgeBottom: yield return Tuple.Create(BorderSide.BOTTOM, named ? null : (Func<int, int, bool>)((r, c) => r == a.Row2)); break;
				case BordersIndex.EdgeLeft: yield return Tuple.Create(BorderSide.LEFT, named ? null : (Func<int, int, bool>)((r, c) => c == a.Col1)); break;
				case BordersIndex.EdgeRight: yield return Tuple.Create(BorderSide.RIGHT, named ? null : (Func<int, int, bool>)((r, c) => c == a.Col2)); break;
				case BordersIndex.InsideHorizontal: yield return Tuple.Create(BorderSide.BOTTOM, (Func<int, int, bool>)((r, c) => r < a.Row2)); break;
				case BordersIndex.InsideVertical: yield return Tuple.Create(BorderSide.RIGHT, (Func<int, int, bool>)((r, c) => c < a.Col2)); break;
				// The collection yields all four sides with no filter, so each cell gets a full
				// box and lines appear inside the range too.
				case null:
					foreach (BorderSide side in new[] { BorderSide.TOP, BorderSide.BOTTOM, BorderSide.LEFT, BorderSide.RIGHT })
						yield return Tuple.Create(side, (Func<int, int, bool>)null);
					break;
			}
		}

		private static BorderStyle Get(ICellStyle s, BorderSide side)
		{
			// Any side that is not TOP, BOTTOM or LEFT is treated as RIGHT, as in Set below.
			return side == BorderSide.TOP ? s.BorderTop : side == BorderSide.BOTTOM ? s.BorderBottom : side == BorderSide.LEFT ? s.BorderLeft : s.BorderRight;
		}

		private static void Set(ICellStyle s, BorderSide side, BorderStyle b)
		{
			if (side == BorderSide.TOP) s.BorderTop = b;
			else if (side == BorderSide.BOTTOM) s.BorderBottom = b;
			else if (side == BorderSide.LEFT) s.BorderLeft = b;
			else s.BorderRight = b;
		}

		private BorderStyle Current
		{
			// The first side of the list, read from the top left cell, stands for the whole
			// border; for the collection that is TOP.
			get { var first = Sides().FirstOrDefault(); return first == null ? BorderStyle.None : Get(target.Read(), first.Item1); }
		}

		private void Apply(String change, Func<BorderStyle, BorderStyle> style)
		{
			// One edit per side, each with its own filter and change string, for example
			// "borderTOP=line=Dash" for the collection, where the null index adds nothing to the
			// string.
			foreach (var side in Sides().ToList())
				target.Modify("border" + side.Item1 + index + "=" + change, s => Set(s, side.Item1, style(Get(s, side.Item1))), side.Item2);
		}

		/// <summary>
		/// Dashed line styles pick their medium variant for Medium and Thick; Dot, Double and
		/// SlantDashDot ignore the weight; Continuous, like any other value, gives Hair, Thin,
		/// Medium or Thick by the weight.
		/// </summary>
		private static BorderStyle Make(LineStyle line, BorderWeight weight)
		{
			switch (line)
			{
				case LineStyle.None: return BorderStyle.None;
				case LineStyle.Dash: return weight >= BorderWeight.Medium ? BorderStyle.MediumDashed : BorderStyle.Dashed;
				case LineStyle.DashDot: return weight >= BorderWeight.Medium ? BorderStyle.MediumDashDot : BorderStyle.DashDot;
				case LineStyle.DashDotDot: return weight >= BorderWeight.Medium ? BorderStyle.MediumDashDotDot : BorderStyle.DashDotDot;
				case LineStyle.Dot: return BorderStyle.Dotted;
				case LineStyle.Double: return BorderStyle.Double;
				case LineStyle.SlantDashDot: return BorderStyle.SlantedDashDot;
				default: return weight == BorderWeight.Hairline ? BorderStyle.Hair : weight == BorderWeight.Medium ? BorderStyle.Medium : weight == BorderWeight.Thick ? BorderStyle.Thick : BorderStyle.Thin;
			}
		}

		public LineStyle LineStyle
		{
			get
			{
				switch (Current)
				{
					case BorderStyle.None: return LineStyle.None;
					case BorderStyle.Dashed: case BorderStyle.MediumDashed: return LineStyle.Dash;
					case BorderStyle.DashDot: case BorderStyle.MediumDashDot: return LineStyle.DashDot;
					case BorderStyle.DashDotDot: case BorderStyle.MediumDashDotDot: return LineStyle.DashDotDot;
					case BorderStyle.Dotted: return LineStyle.Dot;
					case BorderStyle.Double: return LineStyle.Double;
					case BorderStyle.SlantedDashDot: return LineStyle.SlantDashDot;
					// Hair, Thin, Medium and Thick all read as Continuous.
					default: return LineStyle.Continuous;
				}
			}
			// The weight is read once, from the first side, before the change and is applied to
			// every side, so a Medium border set to Dash becomes MediumDashed.
			set { BorderWeight w = Weight; Apply("line=" + value, old => Make(value, w)); }
		}

		public BorderWeight Weight
		{
			get
			{
				switch (Current)
				{
					case BorderStyle.Hair: return BorderWeight.Hairline;
					// Double reads as Thick; Dotted and every other style read as Thin.
					case BorderStyle.Medium: case BorderStyle.MediumDashed: case BorderStyle.MediumDashDot: case BorderStyle.MediumDashDotDot: return BorderWeight.Medium;
					case BorderStyle.Thick: case BorderStyle.Double: return BorderWeight.Thick;
					default: return BorderWeight.Thin;
				}
			}
			set
			{
				// Setting a weight on a side with no line draws a Continuous one, so None with
				// Thick gives Thick; on Dot, Double or SlantDashDot the weight makes no change.
				LineStyle line = LineStyle == LineStyle.None ? LineStyle.Continuous : LineStyle;
				Apply("weight=" + value, old => Make(line, value));
			}
		}

		public Color Color
		{
			get
			{
				// Reads the colour of the first side from the top left cell, black when there is
				// no side.
				var first = Sides().FirstOrDefault();
				ICellStyle s = target.Read();
				Color black = Color.FromArgb(0, 0, 0);
				var x = s as XSSFCellStyle;
				if (first == null)
					return black;
				if (x != null)
					return target.Book.ReadColor(x.GetBorderColor(first.Item1), black);
				// An .xls format keeps one palette index per side, chosen here by the side.
				short i = first.Item1 == BorderSide.TOP ? s.TopBorderColor : first.Item1 == BorderSide.BOTTOM ? s.BottomBorderColor : first.Item1 == BorderSide.LEFT ? s.LeftBorderColor : s.RightBorderColor;
				return target.Book.ReadColorIndex(i, black);
			}
			set
			{
				var book = target.Book;
				// The colour goes to each side with that side's filter, just as Apply does for
				// line and weight.
				foreach (var side in Sides().ToList())
					target.Modify("bordercolor" + side.Item1 + index + "=" + value, s =>
					{
						if (s is XSSFCellStyle)
							((XSSFCellStyle)s).SetBorderColor(side.Item1, (XSSFColor)book.MakeColor(value));
						else
						{
							short i = book.ColorIndex(value);
							if (side.Item1 == BorderSide.TOP) s.TopBorderColor = i;
							else if (side.Item1 == BorderSide.BOTTOM) s.BottomBorderColor = i;
							else if (side.Item1 == BorderSide.LEFT) s.LeftBorderColor = i;
							else s.RightBorderColor = i;
						}
					}, side.Item2);
			}
		}
	}

	/// <summary>A named style: a template cell style that cells take on when the style is applied.</summary>
	internal sealed class StyleImpl : IStyle
	{
		/// <summary>
		/// Template is the cell format that cells given this style take on directly.
		/// </summary>
		internal readonly WorkbookImpl Book;
		internal readonly ICellStyle Template;
		private readonly StylesImpl styles;

		internal StyleImpl(StylesImpl styles, WorkbookImpl book, String name, ICellStyle template, bool builtIn)
		{
			this.styles = styles;
			Book = book;
			Name = name;
			Template = template;
			BuiltIn = builtIn;
		}

		private StyleTarget Target { get { return new NamedStyleTarget(this); } }

		public String Name { get; }
		public bool BuiltIn { get; }
		public IFont Font { get { return new FontImpl(Target); } }
		public IInterior Interior { get { return new InteriorImpl(Target); } }
		public IBorders Borders { get { return new BorderImpl(Target, null, null); } }

		public String NumberFormat
		{
			get { return Formats.GetNumberFormat(Target); }
			set { Formats.SetNumberFormat(Target, value); }
		}

		public HAlign HorizontalAlignment
		{
			// These setters write the template directly, unlike NumberFormat, Font, Interior and
			// Borders, which go through NamedStyleTarget.Modify and set IsModified.
			get { return Formats.ToHAlign(Template.Alignment); }
			set { Template.Alignment = Formats.FromHAlign(value); }
		}

		public VAlign VerticalAlignment
		{
			get { return Formats.ToVAlign(Template.VerticalAlignment); }
			set { Template.VerticalAlignment = Formats.FromVAlign(value); }
		}

		public bool WrapText { get { return Template.WrapText; } set { Template.WrapText = value; } }
		public int IndentLevel { get { return Template.Indention; } set { Template.Indention = (short)value; } }
		public bool Locked { get { return Template.IsLocked; } set { Template.IsLocked = value; } }
		public bool FormulaHidden { get { return Template.IsHidden; } set { Template.IsHidden = value; } }
		public bool ShrinkToFit { get { return Template.ShrinkToFit; } set { Template.ShrinkToFit = value; } }
		public int Orientation { get { return Template.Rotation; } set { Template.Rotation = (short)value; } }
		/// <summary>
		/// AddIndent and the Include flags are only stored on this object; AddIndent starts false
		/// and the others true.
		/// </summary>
		public bool AddIndent { get; set; }
		public bool IncludeAlignment { get; set; } = true;
		public bool IncludeBorder { get; set; } = true;
		public bool IncludeFont { get; set; } = true;
		public bool IncludeNumber { get; set; } = true;
		public bool IncludePatterns { get; set; } = true;
		public bool IncludeProtection { get; set; } = true;

		public void Delete()
		{
			// Only built-in styles throw; any other is taken off the list, while its template
			// stays in the workbook and cells using it keep their format.
			if (BuiltIn)
				throw new InvalidOperationException("A built-in style cannot be deleted.");
			styles.List.Remove(this);
		}
	}

	/// <summary>Normal, the named styles of an opened .xlsx, and those added.</summary>
	internal sealed class StylesImpl : IStyles
	{
		private readonly WorkbookImpl book;
		internal readonly List<StyleImpl> List = new List<StyleImpl>();

		internal StylesImpl(WorkbookImpl book)
		{
			this.book = book;
			// Normal is always first and uses format 0; Of falls back to it.
			List.Add(new StyleImpl(this, book, "Normal", book.Book.GetCellStyleAt(0), true));
			var xssf = book.Book as XSSFWorkbook;
			// Named styles of an opened file are read for Open XML workbooks only; entries whose
			// record id is 0 are skipped, and so are names already listed, compared without case,
			// so a second "normal" is dropped.
			if (xssf == null || book.NamedStyles == null)
				return;
			foreach (var style in book.NamedStyles)
			{
				if (style.Item2 == 0 || this[style.Item1] != null)
					continue;
				List.Add(new StyleImpl(this, book, style.Item1, TemplateFor(xssf, style.Item2), style.Item3));
			}
		}

		/// <summary>A cell format that uses the named style's format record, found among the cells' formats or made from it.</summary>
		private static ICellStyle TemplateFor(XSSFWorkbook xssf, uint xfId)
		{
			var table = xssf.GetStylesSource();
			// The first existing cell format that points at the style's record is the template;
			// only where none does is a new format made, taking font, fill, border, number format,
			// alignment and protection from that record.
			for (int i = 0; i < xssf.NumCellStyles; i++)
			{
				var s = (XSSFCellStyle)xssf.GetCellStyleAt(i);
				if (s.GetCoreXf().xfId == xfId)
					return s;
			}
			var created = (XSSFCellStyle)xssf.CreateCellStyle();
			// A second XSSFCellStyle is built only to read the named style's own record through
			// GetStyleXf.
			var source = new XSSFCellStyle(created.Index, (int)xfId, table, xssf.GetTheme()).GetStyleXf();
			var xf = created.GetCoreXf();
			xf.xfId = xfId;
			xf.fontId = source.fontId;
			xf.fillId = source.fillId;
			xf.borderId = source.borderId;
			xf.numFmtId = source.numFmtId;
			xf.alignment = source.alignment;
			xf.protection = source.protection;
			return xssf.GetCellStyleAt(created.Index);
		}

		/// <summary>
		/// A style of this workbook for one that may come from another: the style of the same name,
		/// else a copy of it made in this workbook under its name.
		/// </summary>
		internal StyleImpl Resolve(StyleImpl style)
		{
			// A style of this workbook comes back as is; one from another workbook matches a style
			// of this workbook by name without case, else its template is imported and added as a
			// style that is not built in.
			if (style.Book == book)
				return style;
			var own = (StyleImpl)this[style.Name];
			if (own != null)
				return own;
			var copy = new StyleImpl(this, book, style.Name, book.ImportStyle(style.Template, style.Book), false);
			List.Add(copy);
			return copy;
		}

		internal StyleImpl Of(ICellStyle style)
		{
			// An exact format index match comes first, which covers Normal; for Open XML a format
			// whose style record id equals that of a template other than Normal also matches, and
			// id 0 never matches that way.
			StyleImpl found = List.FirstOrDefault(s => s.Template.Index == style.Index);
			var x = style as XSSFCellStyle;
			if (found == null && x != null)
				found = List.Skip(1).FirstOrDefault(s => ((XSSFCellStyle)s.Template).GetCoreXf().xfId == x.GetCoreXf().xfId && x.GetCoreXf().xfId != 0);
			return found ?? List[0];
		}

		public int Count { get { return List.Count; } }
		public IStyle this[int index] { get { return List[index]; } }

		public IStyle this[String name]
		{
			get { return List.FirstOrDefault(s => String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase)); }
		}

		public IEnumerator GetEnumerator()
		{
			// Enumerates a copy of the list, so deleting a style inside a foreach does not disturb
			// the loop.
			return List.ToList().GetEnumerator();
		}
	}

	/// <summary>
	/// Wraps the cell rather than the comment, so every call reads the comment the cell has now,
	/// and Text gives "" once it is deleted.
	/// </summary>
	internal sealed class CommentImpl : IComment
	{
		private readonly ICell cell;

		internal CommentImpl(ICell cell)
		{
			this.cell = cell;
		}

		public String Text()
		{
			return cell.CellComment == null ? "" : cell.CellComment.String.String;
		}

		public String Text(String text)
		{
			var helper = cell.Sheet.Workbook.GetCreationHelper();
			// The new text replaces the old rich text, and the text read back from the cell is
			// returned.
			cell.CellComment.String = helper.CreateRichTextString(text ?? "");
			return Text();
		}

		public void Delete()
		{
			cell.RemoveCellComment();
		}
	}

	/// <summary>The data validation of a range's cells (Open XML workbooks).</summary>
	internal sealed class ValidationImpl : IValidation
	{
		private readonly RangeImpl range;

		internal ValidationImpl(RangeImpl range)
		{
			this.range = range;
		}

		/// <summary>
		/// The first validation in sheet order with any region overlapping the first area of the
		/// range; other areas are not checked, and .xls sheets give null.
		/// </summary>
		internal static IDataValidation Find(RangeImpl range)
		{
			var xssf = range.Sheet.Sheet as XSSFSheet;
			if (xssf == null)
				return null;
			foreach (IDataValidation v in xssf.GetDataValidations())
				foreach (CellRangeAddress a in v.Regions.CellRangeAddresses)
					if (new Area(a.FirstRow, a.FirstColumn, a.LastRow, a.LastColumn).Intersect(range.First) != null)
						return v;
			return null;
		}

		private IDataValidation Current
		{
			get
			{
				var v = Find(range);
				if (v == null)
					throw new InvalidOperationException("The range has no validation.");
				return v;
			}
		}

		private XSSFSheet Sheet
		{
			get
			{
				var xssf = range.Sheet.Sheet as XSSFSheet;
				if (xssf == null)
					throw new NotSupportedException("Validation is supported in Open XML workbooks only.");
				return xssf;
			}
		}

		public void Add(ValidationType type, ValidationAlertStyle alertStyle, ValidationOperator validationOperator, String formula1, String formula2)
		{
			var helper = Sheet.GetDataValidationHelper();
			// Default becomes between; any other operator is its enum value minus 1, so Between
			// (1) is passed as 0 and LessEqual (8) as 7.
			int op = validationOperator == ValidationOperator.Default ? OperatorType.BETWEEN : (int)validationOperator - 1;
			IDataValidationConstraint constraint;
			// A leading "=" is removed from both formulas, and an empty second formula becomes
			// null.
			String f1 = formula1 == null ? null : formula1.TrimStart('=');
			String f2 = String.IsNullOrEmpty(formula2) ? null : formula2.TrimStart('=');
			switch (type)
			{
				case ValidationType.List:
					// A first formula starting with "=" gives a formula list; otherwise it is
					// split on commas and each item trimmed, so "a, b ,c" gives a, b and c.
					constraint = formula1 != null && formula1.StartsWith("=") ? helper.CreateFormulaListConstraint(f1) : helper.CreateExplicitListConstraint(f1.Split(',').Select(s => s.Trim()).ToArray());
					break;
				case ValidationType.WholeNumber: constraint = helper.CreateintConstraint(op, f1, f2); break;
				case ValidationType.Decimal: constraint = helper.CreateDecimalConstraint(op, f1, f2); break;
				case ValidationType.TextLength: constraint = helper.CreateTextLengthConstraint(op, f1, f2); break;
				case ValidationType.Date: constraint = helper.CreateDateConstraint(op, f1, f2, null); break;
				case ValidationType.Time: constraint = helper.CreateTimeConstraint(op, f1, f2); break;
				case ValidationType.Custom: constraint = helper.CreateCustomConstraint(f1); break;
				// InputOnly, or any type not listed, gets a custom constraint of TRUE, which every
				// value passes.
				default: constraint = helper.CreateCustomConstraint("TRUE"); break;
			}
			var regions = new CellRangeAddressList();
			// One validation covers every area of the range, not only the first.
			foreach (Area a in range.AreaList)
				regions.AddCellRangeAddress(a.Row1, a.Col1, a.Row2, a.Col2);
			IDataValidation validation = helper.CreateValidation(constraint, regions);
			// Any alert style other than Stop or Warning is stored as information; the error box
			// is shown and the drop-down arrow left on.
			validation.ErrorStyle = alertStyle == ValidationAlertStyle.Stop ? ERRORSTYLE.STOP : alertStyle == ValidationAlertStyle.Warning ? ERRORSTYLE.WARNING : ERRORSTYLE.INFO;
			validation.ShowErrorBox = true;
			validation.SuppressDropDownArrow = false;
			Sheet.AddValidationData(validation);
		}

		public void Modify(ValidationType type, ValidationAlertStyle alertStyle, ValidationOperator validationOperator, String formula1, String formula2)
		{
			// Every validation overlapping the first area is removed whole, even the cells it
			// covers outside the range, before the new one is added.
			Delete();
			Add(type, alertStyle, validationOperator, formula1, formula2);
		}

		/// <summary>Removes every validation that covers the range's first area.</summary>
		public void Delete()
		{
			// Works on the sheet's XML list directly: each sqref is split on spaces, a part that
			// does not parse keeps its validation, and the stored count is updated to the new list
			// length.
			var list = Sheet.GetCTWorksheet().dataValidations;
			if (list == null || list.dataValidation == null)
				return;
			list.dataValidation.RemoveAll(v => v.sqref != null && v.sqref.Split(' ').Any(part =>
			{
				var areas = References.ParseAreas(part, range.Sheet.Book.MaxRow, range.Sheet.Book.MaxCol);
				return areas != null && areas.Any(a => a.Intersect(range.First) != null);
			}));
			list.count = (uint)list.dataValidation.Count;
		}

		public ValidationType Type
		{
			get
			{
				// Any other NPOI type reads as InputOnly.
				switch (Current.ValidationConstraint.GetValidationType())
				{
					case NpoiValidationType.INTEGER: return ValidationType.WholeNumber;
					case NpoiValidationType.DECIMAL: return ValidationType.Decimal;
					case NpoiValidationType.LIST: return ValidationType.List;
					case NpoiValidationType.DATE: return ValidationType.Date;
					case NpoiValidationType.TIME: return ValidationType.Time;
					case NpoiValidationType.TEXT_LENGTH: return ValidationType.TextLength;
					case NpoiValidationType.FORMULA: return ValidationType.Custom;
					default: return ValidationType.InputOnly;
				}
			}
		}

		public ValidationAlertStyle AlertStyle
		{
			// Any stored style other than stop or warning reads as Information.
			get { int s = Current.ErrorStyle; return s == ERRORSTYLE.STOP ? ValidationAlertStyle.Stop : s == ERRORSTYLE.WARNING ? ValidationAlertStyle.Warning : ValidationAlertStyle.Information; }
			set { Current.ErrorStyle = value == ValidationAlertStyle.Stop ? ERRORSTYLE.STOP : value == ValidationAlertStyle.Warning ? ERRORSTYLE.WARNING : ERRORSTYLE.INFO; }
		}

		/// <summary>The first formula: "=" and a formula, or the items of an explicit list joined by commas.</summary>
		public String Formula1
		{
			get
			{
				var c = Current.ValidationConstraint;
				// List items come back joined without spaces, so a list set as "a, b" reads "a,b";
				// a formula gets its "=" back.
				if (c.ExplicitListValues != null)
					return String.Join(",", c.ExplicitListValues);
				return c.Formula1 == null ? null : "=" + c.Formula1;
			}
		}

		public bool InCellDropdown
		{
			// The API flag is the negation of NPOI's suppress flag.
			get { return !Current.SuppressDropDownArrow; }
			set { Current.SuppressDropDownArrow = !value; }
		}

		public String ErrorTitle
		{
			get { return Current.ErrorBoxTitle; }
			// CreateErrorBox sets title and text together, so each setter passes the other's
			// current value to keep it.
			set { var v = Current; v.CreateErrorBox(value, v.ErrorBoxText); }
		}

		public String ErrorMessage
		{
			get { return Current.ErrorBoxText; }
			set { var v = Current; v.CreateErrorBox(v.ErrorBoxTitle, value); }
		}

		public bool ShowInput
		{
			get { return Current.ShowPromptBox; }
			set { Current.ShowPromptBox = value; }
		}

		public bool ShowError
		{
			get { return Current.ShowErrorBox; }
			set { Current.ShowErrorBox = value; }
		}

		/// <summary>Whether the top left cell's value passes a list validation (other kinds pass).</summary>
		public bool Value
		{
			get
			{
				// With no validation, or one that is not an explicit list, the value passes; an
				// empty cell text passes; otherwise the text must equal a list item exactly, so
				// "yes" fails a list holding "Yes".
				var v = Find(range);
				if (v == null || v.ValidationConstraint.ExplicitListValues == null)
					return true;
				String text = range[0, 0].Text;
				return text.Length == 0 || v.ValidationConstraint.ExplicitListValues.Contains(text);
			}
		}
	}

	/// <summary>Conditional formats on a range (Open XML workbooks).</summary>
	internal sealed class FormatConditionsImpl : IFormatConditions
	{
		private readonly RangeImpl range;

		internal FormatConditionsImpl(RangeImpl range)
		{
			this.range = range;
		}

		private ISheetConditionalFormatting Formatting
		{
			get { return range.Sheet.Sheet.SheetConditionalFormatting; }
		}

		/// <summary>
		/// Pairs of (formatting index, rule index), one for each rule of each sheet formatting with
		/// any range overlapping the first area, in sheet order; they are worked out again on every
		/// call, so Count and the indexer follow the sheet as it is now.
		/// </summary>
		private List<Tuple<int, int>> Rules()
		{
			var list = new List<Tuple<int, int>>();
			for (int i = 0; i < Formatting.NumConditionalFormattings; i++)
			{
				var cf = Formatting.GetConditionalFormattingAt(i);
				if (cf.GetFormattingRanges().Any(a => new Area(a.FirstRow, a.FirstColumn, a.LastRow, a.LastColumn).Intersect(range.First) != null))
					for (int j = 0; j < cf.NumberOfRules; j++)
						list.Add(Tuple.Create(i, j));
			}
			return list;
		}

		public int Count { get { return Rules().Count; } }

		public IFormatCondition this[int index]
		{
			get { var r = Rules()[index]; return new FormatConditionImpl(range, r.Item1, r.Item2); }
		}

		public IFormatCondition Add(FormatConditionType type, FormatConditionOperator formatConditionOperator = FormatConditionOperator.Between, String formula1 = null, String formula2 = null)
		{
			String f1 = formula1 == null ? null : formula1.TrimStart('=');
			String f2 = String.IsNullOrEmpty(formula2) ? null : formula2.TrimStart('=');
			// An expression with no formula gets "TRUE"; a cell value rule casts the operator plus
			// 1 to NPOI's ComparisonOperator, so Between (0) is passed as 1.
			IConditionalFormattingRule rule = type == FormatConditionType.Expression
				? Formatting.CreateConditionalFormattingRule(f1 ?? "TRUE")
				: Formatting.CreateConditionalFormattingRule((ComparisonOperator)(formatConditionOperator + 1), f1, f2);
			// CellRangeAddress takes first row, last row, first column, last column, an order
			// unlike Area's row, column, row, column.
			var regions = range.AreaList.Select(a => new CellRangeAddress(a.Row1, a.Row2, a.Col1, a.Col2)).ToArray();
			int index = Formatting.AddConditionalFormatting(regions, rule);
			// The new formatting holds the one rule, so it is rule 0 at the index the sheet
			// returned.
			return new FormatConditionImpl(range, index, 0);
		}

		public void Delete()
		{
			// Whole formattings are removed, with all their rules and ranges, from the highest
			// index down, so the lower indexes still to be removed stay valid.
			foreach (int i in Rules().Select(r => r.Item1).Distinct().OrderByDescending(i => i))
				Formatting.RemoveConditionalFormatting(i);
		}

		public IEnumerator GetEnumerator()
		{
			return Enumerable.Range(0, Count).Select(i => this[i]).GetEnumerator();
		}
	}

	/// <summary>
	/// Holds the two positions rather than the rule, so each member reads whatever rule is at those
	/// positions when it is called.
	/// </summary>
	internal sealed class FormatConditionImpl : IFormatCondition, IInterior
	{
		private readonly RangeImpl range;
		private readonly int formatting, rule;

		internal FormatConditionImpl(RangeImpl range, int formatting, int rule)
		{
			this.range = range;
			this.formatting = formatting;
			this.rule = rule;
		}

		private IConditionalFormattingRule Rule
		{
			get { return range.Sheet.Sheet.SheetConditionalFormatting.GetConditionalFormattingAt(formatting).GetRule(rule); }
		}

		public FormatConditionType Type
		{
			get { return Rule.ConditionType == ConditionType.Formula ? FormatConditionType.Expression : FormatConditionType.CellValue; }
		}

		/// <summary>
		/// The "=" is always added, so a rule with no first formula reads as "=".
		/// </summary>
		public String Formula1 { get { return "=" + Rule.Formula1; } }

		public void Delete()
		{
			// Removes the whole formatting, with every rule in it, not only this rule.
			range.Sheet.Sheet.SheetConditionalFormatting.RemoveConditionalFormatting(formatting);
		}

		/// <summary>
		/// The interior is this object, so its members edit the rule's own fill rather than any
		/// cell format.
		/// </summary>
		public IInterior Interior { get { return this; } }

		/// <summary>The fill of the condition's format.</summary>
		public Color Color
		{
			get
			{
				var fill = Rule.PatternFormatting;
				// The fill's background colour is the one reported, with white where the rule has
				// no fill.
				return fill == null ? Color.FromArgb(255, 255, 255) : range.Sheet.Book.ReadColor(fill.FillBackgroundColorColor, Color.FromArgb(255, 255, 255));
			}
			set
			{
				// CreatePatternFormatting gives the rule's fill, and the pattern is made solid
				// after the colour is set.
				var fill = Rule.CreatePatternFormatting();
				if (fill is XSSFPatternFormatting)
					((XSSFPatternFormatting)fill).FillBackgroundColorColor = (XSSFColor)range.Sheet.Book.MakeColor(value);
				else
					fill.FillBackgroundColor = range.Sheet.Book.ColorIndex(value);
				fill.FillPattern = FillPattern.SolidForeground;
			}
		}

		public Pattern Pattern
		{
			get { var fill = Rule.PatternFormatting; return fill == null || fill.FillPattern == FillPattern.NoFill ? Pattern.None : Pattern.Solid; }
			// Only None and Solid are kept; any other pattern is written as solid.
			set { Rule.CreatePatternFormatting().FillPattern = value == Pattern.None ? FillPattern.NoFill : FillPattern.SolidForeground; }
		}

		public int ColorIndex
		{
			// Minus 8 as in InteriorImpl, with no -2 case: a rule with no fill reads as white, so
			// the index of white is reported.
			get { return range.Sheet.Book.ColorIndex(Color) - 8; }
			set { Color = range.Sheet.Book.ReadColorIndex((short)(value + 8), Color.FromArgb(255, 255, 255)); }
		}
	}
}

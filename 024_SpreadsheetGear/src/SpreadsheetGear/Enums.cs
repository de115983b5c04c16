// The enumerations of the SpreadsheetGear API that the parts use, with the members they name.
namespace SpreadsheetGear
{
	/// <summary>
	/// Excel is a second name for Excel8, so the two compare equal and are the same value.
	/// </summary>
	public enum FileFormat { Excel8, OpenXMLWorkbook, OpenXMLWorkbookMacroEnabled, OpenXMLTemplate, OpenXMLTemplateMacroEnabled, CSV, UnicodeText, Excel = Excel8 }
	public enum ReferenceStyle { A1, R1C1 }
	public enum Calculation { Automatic, Manual, SemiAutomatic }
	/// <summary>
	/// The type of a value or result, as IValue.Type reports it; CustomFunctions declares its own
	/// ValueType with other members, and code inside that namespace resolves the short name to that
	/// one first.
	/// </summary>
	public enum ValueType { Empty, Number, Text, Logical, Error }
	/// <summary>
	/// Cells pairs the first seven members, by position, with cell error codes in both directions;
	/// None has no pair there.
	/// </summary>
	public enum ValueError { Null, Div0, Value, Ref, Name, Num, NA, None }
	public enum PasteType { All, Formats, Formulas, Values, Comments, Validation, AllExceptBorders, ColumnWidths, FormulasAndNumberFormats, ValuesAndNumberFormats }
	public enum PasteOperation { None, Add, Subtract, Multiply, Divide }
	public enum BordersIndex { DiagonalDown, DiagonalUp, EdgeLeft, EdgeTop, EdgeBottom, EdgeRight, InsideVertical, InsideHorizontal }
	public enum LineStyle { None, Continuous, Dash, DashDot, DashDotDot, Dot, Double, SlantDashDot }
	/// <summary>
	/// The order is relied on: BorderImpl.Make tests weight &gt;= Medium, so Medium and Thick both
	/// choose the medium variants of dashed lines.
	/// </summary>
	public enum BorderWeight { Hairline, Thin, Medium, Thick }
	public enum HAlign { General, Left, Center, Right, Fill, Justify, CenterAcrossSelection, Distributed }
	public enum VAlign { Top, Center, Bottom, Justify, Distributed }
	public enum SheetVisibility { Visible, Hidden, VeryHidden }
	public enum SheetType { Worksheet, Chart, Dialog, Excel4MacroSheet, Excel4IntlMacroSheet }
	public enum DisplayDrawingObjects { DisplayShapes, Placeholders, Hide }
	public enum UpdateLinks { Always, Never, UserSetting }
	public enum EnableSelection { NoRestrictions, UnlockedCells, NoSelection }
	public enum UnderlineStyle { None, Single, Double, SingleAccounting, DoubleAccounting }
	/// <summary>
	/// InteriorImpl gives each name one NPOI fill pattern; Gray8 is written as thin horizontal
	/// bands, and any NPOI pattern it does not list reads back as Gray8.
	/// </summary>
	public enum Pattern { None, Solid, Gray50, Gray75, Gray25, Gray16, Gray8 }
	public enum DeleteShiftDirection { Left, Up }
	public enum InsertShiftDirection { Right, Down }
	public enum Direction { Up, Down, ToLeft, ToRight }
	public enum SpecialCellType { Blanks, Constants, Formulas, LastCell, Comments, Visible, AllFormatConditions, AllValidation, SameFormatConditions, SameValidation }
	/// <summary>
	/// The values are single bits that combine: All is 23, which is 1 + 2 + 4 + 16.
	/// </summary>
	public enum SpecialCellValueType { Numbers = 1, TextValues = 2, Logical = 4, Errors = 16, All = 23 }
	public enum FormatConditionType { CellValue, Expression }
	/// <summary>
	/// The order is relied on: FormatConditionsImpl.Add adds 1 and casts the value to NPOI's
	/// ComparisonOperator, so Between (0) is passed as 1 and LessEqual (7) as 8.
	/// </summary>
	public enum FormatConditionOperator { Between, NotBetween, Equal, NotEqual, Greater, Less, GreaterEqual, LessEqual }
	public enum ValidationType { InputOnly, WholeNumber, Decimal, List, Date, Time, TextLength, Custom }
	/// <summary>
	/// The order is relied on: ValidationImpl.Add turns Default into between and subtracts 1 from
	/// the others, so Between (1) is passed to NPOI as 0 and LessEqual (8) as 7.
	/// </summary>
	public enum ValidationOperator { Default, Between, NotBetween, Equal, NotEqual, Greater, Less, GreaterEqual, LessEqual }
	public enum ValidationAlertStyle { Stop, Warning, Information }
	public enum FindLookIn { Formulas, Values, Comments }
	public enum LookAt { Part, Whole }
	public enum SearchOrder { ByRows, ByColumns }
	public enum SearchDirection { Next, Previous }
}

namespace SpreadsheetGear.Data
{
	/// <summary>
	/// Members are bits and combine with |; for example NoColumnHeaders | AllText has the value 5,
	/// and None (0) sets no bit.
	/// </summary>
	[System.Flags]
	public enum GetDataFlags { None = 0, NoColumnHeaders = 1, FormattedText = 2, AllText = 4, NoColumnTypes = 8 }
}

namespace SpreadsheetGear.Printing
{
	public enum PrintWhat { Sheet, Selection, Workbook }
}

namespace SpreadsheetGear.Commands
{
	public enum CommandUndoSupport { None, NoUndo, Undo, Ignore }
}

namespace SpreadsheetGear.CustomFunctions
{
	public enum Volatility { Invariant, Volatile, Recalc }
	/// <summary>
	/// Unlike the top-level ValueType it has Variant and Reference, and Empty is last rather than
	/// first, so the two enums must not be cast into each other by number.
	/// </summary>
	public enum ValueType { Variant, Number, Text, Logical, Reference, Error, Empty }
}

namespace SpreadsheetGear.Charts
{
	public enum ChartType { ColumnClustered, ColumnStacked, BarClustered, BarStacked, Line, LineMarkers, Pie, Area, XYScatter }
}

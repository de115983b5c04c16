// The interfaces of the SpreadsheetGear API that the parts call or implement (020_FenbeRo's
// WorkbookExtended, XLTemplateBook, WorksheetExtended and WorksheetsExtended fix the members of
// IWorkbook, IWorksheet, ISheet and IWorksheets). Implemented over NPOI in SpreadsheetGear/Impl.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;

namespace SpreadsheetGear
{
	/// <summary>
	/// Has no members; WorksheetImpl.Factory returns FactoryImpl.Instance as its value.
	/// </summary>
	public interface IFactory
	{
	}

	/// <summary>
	/// Internal, so only code in this assembly creates workbooks and sets through it. Each overload
	/// has a variant that takes a CultureInfo.
	/// </summary>
	internal interface IWorkbookFactory : IFactory
	{
		IWorkbook CreateWorkbook();
		IWorkbook CreateWorkbook(CultureInfo cultureInfo);
		IWorkbook CreateWorkbook(String filename);
		IWorkbook CreateWorkbook(String filename, CultureInfo cultureInfo);
		IWorkbookSet CreateWorkbookSet();
		IWorkbookSet CreateWorkbookSet(CultureInfo cultureInfo);
	}

	/// <summary>
	/// WorksheetImpl reports IsDisposed once it has been deleted or once its workbook is disposed.
	/// </summary>
	public interface IFactoryChild
	{
		IFactory Factory { get; }
		bool IsDisposed { get; }
	}

	/// <summary>
	/// WorksheetsImpl and WorksheetImpl both return their workbook's Set from WorkbookSet, so all
	/// sheets of a book share one set.
	/// </summary>
	public interface IWorkbookSet : IFactoryChild, IDisposable
	{
		IWorkbooks Workbooks { get; }
		void GetLock();
		void ReleaseLock();
		void Add(CustomFunctions.Function function);
		Calculation Calculation { get; set; }
		void Calculate();
		void CalculateFull();
		bool CalculateBeforeSave { get; set; }
		void CalculateFullRebuild();
		bool BackgroundCalculation { get; set; }
		bool NeverRecalc { get; set; }
		event EventHandler<EndCalculateEventArgs> EndCalculate;
		CultureInfo Culture { get; }
		ReferenceStyle ReferenceStyle { get; set; }
		IWorkbook ActiveWorkbook { get; }
		IWorksheet ActiveWorksheet { get; }
	}

	/// <summary>
	/// WorksheetImpl.SaveToStream opens a saved copy of its workbook through OpenFromMemory and
	/// closes it after writing.
	/// </summary>
	public interface IWorkbooks : IEnumerable
	{
		int Count { get; }
		IWorkbook this[int index] { get; }
		IWorkbook this[String name] { get; }
		IWorkbook Add();
		IWorkbook Open(String filename);
		IWorkbook Open(String filename, String password);
		IWorkbook OpenFromMemory(byte[] bytes);
		IWorkbook OpenFromStream(Stream stream);
		IWorkbookSet WorkbookSet { get; }
	}

	/// <summary>
	/// Worksheets and Sheets both list the book's sheets. In WorksheetImpl, Worksheets[name] is
	/// cast to WorksheetImpl and a null result counts as an unknown sheet.
	/// </summary>
	public interface IWorkbook : IFactoryChild
	{
		IWorksheets Worksheets { get; }
		IWorkbookSet WorkbookSet { get; }
		IStyles Styles { get; }
		INames Names { get; }
		IWorksheet ActiveWorksheet { get; }
		ISheet ActiveSheet { get; }
		void Close();
		IColors Colors { get; }
		bool Date1904 { get; }
		double DateTimeToNumber(DateTime dateTime);
		DisplayDrawingObjects DisplayDrawingObjects { get; set; }
		FileFormat FileFormat { get; }
		String FullName { get; set; }
		DataSet GetDataSet(Data.GetDataFlags flags);
		DataSet GetDataSet(String reference, Data.GetDataFlags flags);
		bool IsModified { get; set; }
		String Name { get; }
		DateTime NumberToDateTime(double number);
		bool PrecisionAsDisplayed { get; set; }
		void Protect(String password, bool protectStructure, bool protectWindows);
		bool ProtectStructure { get; set; }
		bool ProtectWindows { get; set; }
		bool ReadOnlyRecommended { get; set; }
		void Save();
		void SaveAs(String filename, FileFormat fileFormat);
		void SaveAs(String filename, FileFormat fileFormat, String password);
		bool SaveLinkValues { get; set; }
		byte[] SaveToMemory(FileFormat fileFormat);
		byte[] SaveToMemory(FileFormat fileFormat, String password);
		Stream SaveToStream(FileFormat fileFormat);
		void SaveToStream(Stream stream, FileFormat fileFormat);
		void SaveToStream(Stream stream, FileFormat fileFormat, String password);
		ISheets Sheets { get; }
		Themes.ITheme Theme { get; }
		void Unprotect(String password);
		UpdateLinks UpdateLinks { get; set; }
		IWorkbookWindowInfo WindowInfo { get; }
		bool WriteReserved { get; }
		String WriteReservedBy { get; }
		IIconSets IconSets { get; }
		IWorkbookWindowInfos WindowInfos { get; }
		IChartSheet ActiveChartSheet { get; }
		IChartSheets ChartSheets { get; }
		IBuiltinDocumentProperties BuiltinDocumentProperties { get; }
		IDocumentProperties CustomDocumentProperties { get; }
	}

	/// <summary>
	/// In WorksheetImpl, Index is the zero-based tab position read live from NPOI, and the copy and
	/// move members place sheets relative to the target's Index.
	/// </summary>
	public interface ISheet
	{
		String Name { get; set; }
		/// <summary>
		/// Both return the new sheet. In WorksheetImpl the target may belong to another workbook
		/// only when both are .xlsx; otherwise NotSupportedException is thrown.
		/// </summary>
		ISheet CopyAfter(ISheet sheet);
		ISheet CopyBefore(ISheet sheet);
		/// <summary>
		/// In WorksheetImpl, Delete throws when no other plainly visible sheet would remain, and
		/// turns references from other sheets into #REF! before removing the sheet.
		/// </summary>
		void Delete();
		/// <summary>
		/// The text is read in this sheet's context. In WorksheetImpl, EvaluateRange gives null
		/// when nothing resolves, and EvaluateValue gives a double, string, bool, error value or
		/// null.
		/// </summary>
		IRange EvaluateRange(String formula);
		IRange[] EvaluateRanges(String formula);
		object EvaluateValue(String formula);
		object[] EvaluateValues(String formula);
		int Index { get; }
		/// <summary>
		/// In WorksheetImpl both return the moved sheet itself.
		/// </summary>
		ISheet MoveAfter(ISheet sheet);
		ISheet MoveBefore(ISheet sheet);
		void Select();
		ITab Tab { get; }
		SheetType Type { get; }
		/// <summary>
		/// Three states; in WorksheetImpl very hidden takes precedence when reading.
		/// </summary>
		SheetVisibility Visible { get; set; }
		IWorkbook Workbook { get; }
		IWorkbookSet WorkbookSet { get; }
		bool IsDisposed { get; }
	}

	/// <summary>
	/// IsDisposed is declared by both ISheet and IFactoryChild; one member satisfies both.
	/// </summary>
	public interface IWorksheet : ISheet, IFactoryChild
	{
		IAutoFilter AutoFilter { get; }
		bool AutoFilterMode { get; set; }
		/// <summary>
		/// WorksheetImpl returns the whole grid for both Cells and Range.
		/// </summary>
		IRange Cells { get; }
		bool DisplayAutomaticPageBreaks { get; set; }
		IHPageBreaks HPageBreaks { get; }
		IHyperlinks Hyperlinks { get; }
		INames Names { get; }
		IOutline Outline { get; }
		IPageSetup PageSetup { get; }
		bool ProtectContents { get; set; }
		IRange Range { get; }
		void SaveAs(String filename, FileFormat fileFormat);
		byte[] SaveToMemory(FileFormat fileFormat);
		void SaveToStream(Stream stream, FileFormat fileFormat);
		Shapes.IShapes Shapes { get; }
		double StandardWidth { get; set; }
		bool TransitionExpEval { get; set; }
		bool TransitionFormEntry { get; set; }
		/// <summary>
		/// Every parameter has a default, so Protect() means: no password, contents, drawing
		/// objects and scenarios protected, and userInterfaceOnly false.
		/// </summary>
		void Protect(String password = null, bool protectDrawingObjects = true, bool protectContents = true, bool protectScenarios = true, bool userInterfaceOnly = false, bool allowFormattingCells = false, bool allowFormattingColumns = false, bool allowFormattingRows = false, bool allowInsertingColumns = false, bool allowInsertingRows = false, bool allowInsertingHyperlinks = false, bool allowDeletingColumns = false, bool allowDeletingRows = false, bool allowSorting = false, bool allowFiltering = false, bool allowUsingPivotTables = false);
		void Unprotect(String password = null);
		/// <summary>
		/// In WorksheetImpl this is the bounding box of cells with content or a non-default style,
		/// or A1 on an empty sheet.
		/// </summary>
		IRange UsedRange { get; }
		IVPageBreaks VPageBreaks { get; }
		IWorksheetWindowInfo WindowInfo { get; }
		IWorksheetWindowInfos WindowInfos { get; }
		IComments Comments { get; }
		EnableSelection EnableSelection { get; set; }
		bool ProtectionMode { get; set; }
		IProtection Protection { get; }
		bool ProtectDrawingObjects { get; set; }
		bool ProtectScenarios { get; set; }
	}

	/// <summary>
	/// WorksheetsImpl implements these indexers explicitly by forwarding to its IWorksheet
	/// indexers.
	/// </summary>
	public interface ISheets : IEnumerable
	{
		int Count { get; }
		ISheet this[int index] { get; }
		ISheet this[String name] { get; }
	}

	public interface IWorksheets : IEnumerable
	{
		int Count { get; }
		IWorkbookSet WorkbookSet { get; }
		IWorksheet Add();
		bool Contains(String worksheetName);
		bool Contains(IWorksheet workSht);
		/// <summary>
		/// WorksheetsImpl matches names ignoring case and returns null for an unknown name.
		/// </summary>
		IWorksheet this[String name] { get; }
		IWorksheet this[int index] { get; }
		/// <summary>
		/// Both take an ISheet, so any sheet's Index can serve as the anchor for the new one.
		/// </summary>
		IWorksheet AddAfter(ISheet sheet);
		IWorksheet AddBefore(ISheet sheet);
	}

	/// <summary>
	/// A range can hold several rectangular areas; Areas and AreaCount expose them.
	/// </summary>
	public interface IRange : IEnumerable
	{
		IRange this[int row, int column] { get; }
		IRange this[int row1, int column1, int row2, int column2] { get; }
		IRange this[String address] { get; }
		IRange Cells { get; }
		IRange Range { get; }
		IRange Rows { get; }
		IRange Columns { get; }
		IRange EntireRow { get; }
		IRange EntireColumn { get; }
		/// <summary>
		/// Only the row offset is required; the column offset defaults to 0.
		/// </summary>
		IRange Offset(int rowOffset, int columnOffset = 0);
		IRange Resize(int rowCount, int columnCount);
		IRange Union(IRange range);
		IRange Intersect(IRange range);
		IRange CurrentRegion { get; }
		IRange EndUp { get; }
		IRange EndDown { get; }
		IRange EndLeft { get; }
		IRange EndRight { get; }
		/// <summary>
		/// WorksheetImpl.EvaluateRanges turns each entry here into one element of its result array.
		/// </summary>
		IAreas Areas { get; }
		IRange Dependents { get; }
		IRange Precedents { get; }
		bool HasFormula { get; }
		bool HasFormulaDefined { get; }
		/// <summary>
		/// WorksheetWindowInfoImpl takes Row and Column from the active-cell range as the cell
		/// address it stores.
		/// </summary>
		int Row { get; }
		int Column { get; }
		int RowCount { get; }
		int ColumnCount { get; }
		int CellCount { get; }
		bool IsEntireRows { get; }
		bool IsEntireColumns { get; }
		bool HasValidation { get; }
		bool ShrinkToFit { get; set; }
		int Orientation { get; set; }
		int AreaCount { get; }
		int OutlineLevel { get; set; }
		bool ShowDetail { get; set; }
		String Address { get; }
		/// <summary>
		/// With its defaults, this gives an absolute A1 address with no workbook or sheet
		/// qualifier.
		/// </summary>
		String GetAddress(bool rowAbsolute = true, bool columnAbsolute = true, ReferenceStyle referenceStyle = ReferenceStyle.A1, bool external = false, IRange relativeTo = null);
		object Value { get; set; }
		/// <summary>
		/// WorksheetImpl.WriteText uses this displayed text as the content of each CSV or tab
		/// field.
		/// </summary>
		String Text { get; }
		String Formula { get; set; }
		String FormulaR1C1 { get; set; }
		ValueType ValueType { get; }
		String NumberFormat { get; set; }
		IFont Font { get; }
		IInterior Interior { get; }
		IBorders Borders { get; }
		IStyle Style { get; set; }
		HAlign HorizontalAlignment { get; set; }
		VAlign VerticalAlignment { get; set; }
		bool WrapText { get; set; }
		int IndentLevel { get; set; }
		bool Locked { get; set; }
		bool FormulaHidden { get; set; }
		bool Hidden { get; set; }
		double RowHeight { get; set; }
		double ColumnWidth { get; set; }
		void AutoFitColumns();
		void AutoFitRows();
		IComment Comment { get; }
		IComment AddComment(String text);
		void ClearComments();
		IValidation Validation { get; }
		IFormatConditions FormatConditions { get; }
		IName Name { get; }
		IWorksheet Worksheet { get; }
		IWorkbookSet WorkbookSet { get; }
		void Activate();
		void Select();
		void Clear();
		void ClearContents();
		void ClearFormats();
		void Copy(IRange destination);
		void Copy(IRange destination, PasteType pasteType, PasteOperation pasteOperation, bool skipBlanks = false, bool transpose = false);
		void Delete();
		void Delete(DeleteShiftDirection shiftDirection);
		void Insert();
		void Insert(InsertShiftDirection shiftDirection);
		void Group();
		IRange SpecialCells(SpecialCellType type, SpecialCellValueType value);
		IRange Find(object what, IRange after, FindLookIn lookIn, LookAt lookAt, SearchOrder searchOrder, SearchDirection searchDirection, bool matchCase);
		bool Replace(String what, String replacement, LookAt lookAt, SearchOrder searchOrder, bool matchCase);
	}

	public interface IAreas : IEnumerable
	{
		int Count { get; }
		IRange this[int index] { get; }
	}

	/// <summary>
	/// WorkbookSet is get-only and set once in the constructor.
	/// </summary>
	public class EndCalculateEventArgs : EventArgs
	{
		public EndCalculateEventArgs(IWorkbookSet workbookSet)
		{
			WorkbookSet = workbookSet;
		}

		public IWorkbookSet WorkbookSet { get; }
	}

	public interface IName
	{
		String Name { get; set; }
		String RefersTo { get; set; }
		/// <summary>
		/// WorksheetImpl.EvaluateRange returns this directly when the text matches one of the
		/// sheet's names.
		/// </summary>
		IRange RefersToRange { get; }
		String Comment { get; set; }
		bool Visible { get; set; }
		int Index { get; }
		void Delete();
		IWorkbook Workbook { get; }
		IWorksheet Worksheet { get; }
	}

	public interface INames : IEnumerable
	{
		int Count { get; }
		IName this[int index] { get; }
		/// <summary>
		/// WorksheetImpl.EvaluateRange treats a null result from this indexer as no matching name.
		/// </summary>
		IName this[String name] { get; }
		IName Add(String name, String refersTo);
		IName Add(String name, String refersTo, ReferenceStyle referenceStyle);
		IName Add(String name, String refersTo, bool visible);
		IName Add(String name, String refersTo, ReferenceStyle referenceStyle, bool visible);
	}

	public interface IStyle
	{
		String Name { get; }
		bool BuiltIn { get; }
		IFont Font { get; }
		IInterior Interior { get; }
		IBorders Borders { get; }
		String NumberFormat { get; set; }
		HAlign HorizontalAlignment { get; set; }
		VAlign VerticalAlignment { get; set; }
		bool WrapText { get; set; }
		int IndentLevel { get; set; }
		bool Locked { get; set; }
		bool FormulaHidden { get; set; }
		bool ShrinkToFit { get; set; }
		int Orientation { get; set; }
		bool AddIndent { get; set; }
		bool IncludeAlignment { get; set; }
		bool IncludeBorder { get; set; }
		bool IncludeFont { get; set; }
		bool IncludeNumber { get; set; }
		bool IncludePatterns { get; set; }
		bool IncludeProtection { get; set; }
		void Delete();
	}

	public interface IStyles : IEnumerable
	{
		int Count { get; }
		IStyle this[int index] { get; }
		IStyle this[String name] { get; }
	}

	public interface IFont
	{
		String Name { get; set; }
		double Size { get; set; }
		bool Bold { get; set; }
		bool Italic { get; set; }
		UnderlineStyle Underline { get; set; }
		Color Color { get; set; }
	}

	public interface IInterior
	{
		Color Color { get; set; }
		Pattern Pattern { get; set; }
		int ColorIndex { get; set; }
	}

	public interface IBorder
	{
		LineStyle LineStyle { get; set; }
		BorderWeight Weight { get; set; }
		Color Color { get; set; }
	}

	/// <summary>
	/// A border in its own right and also an indexer over single borders by BordersIndex.
	/// </summary>
	public interface IBorders : IBorder
	{
		IBorder this[BordersIndex index] { get; }
	}

	public interface IComment
	{
		/// <summary>
		/// The overload without arguments reads the text; the other takes the new text.
		/// </summary>
		String Text();
		String Text(String text);
		void Delete();
	}

	public interface IComments : IEnumerable
	{
		int Count { get; }
	}

	public interface IValidation
	{
		void Add(ValidationType type, ValidationAlertStyle alertStyle, ValidationOperator validationOperator, String formula1, String formula2);
		void Modify(ValidationType type, ValidationAlertStyle alertStyle, ValidationOperator validationOperator, String formula1, String formula2);
		void Delete();
		ValidationType Type { get; }
		ValidationAlertStyle AlertStyle { get; set; }
		String Formula1 { get; }
		bool InCellDropdown { get; set; }
		String ErrorTitle { get; set; }
		String ErrorMessage { get; set; }
		bool ShowInput { get; set; }
		bool ShowError { get; set; }
		bool Value { get; }
	}

	public interface IFormatCondition
	{
		FormatConditionType Type { get; }
		String Formula1 { get; }
		IInterior Interior { get; }
		void Delete();
	}

	public interface IFormatConditions : IEnumerable
	{
		int Count { get; }
		IFormatCondition this[int index] { get; }
		IFormatCondition Add(FormatConditionType type, FormatConditionOperator formatConditionOperator = FormatConditionOperator.Between, String formula1 = null, String formula2 = null);
		void Delete();
	}

	public interface ITab
	{
		Color Color { get; set; }
		/// <summary>
		/// TabImpl offsets this value by 8 from the book's palette index.
		/// </summary>
		int ColorIndex { get; set; }
	}

	public interface IColors
	{
		Color this[int index] { get; set; }
		int Count { get; }
	}

	public interface IWorkbookWindowInfo
	{
		IWorksheet ActiveWorksheet { get; set; }
		bool DisplayWorkbookTabs { get; set; }
		bool DisplayHorizontalScrollBar { get; set; }
		bool DisplayVerticalScrollBar { get; set; }
	}

	public interface IWorkbookWindowInfos : IEnumerable
	{
		int Count { get; }
		IWorkbookWindowInfo this[int index] { get; }
	}

	/// <summary>
	/// In WorksheetWindowInfoImpl, gridline colour, selection and zoom are kept in memory, while
	/// gridlines, headings, scroll position and splits go to the sheet.
	/// </summary>
	public interface IWorksheetWindowInfo
	{
		bool DisplayGridlines { get; set; }
		bool DisplayHeadings { get; set; }
		Color GridlineColor { get; set; }
		void SetSelection(IRange range, IRange activeCell);
		IRange ActiveCell { get; }
		IRange RangeSelection { get; }
		/// <summary>
		/// WorksheetWindowInfoImpl gives 1, 2 or 4 panes depending on which axes are split.
		/// </summary>
		IPanes Panes { get; }
		int ScrollRow { get; set; }
		int ScrollColumn { get; set; }
		int SplitRows { get; set; }
		int SplitColumns { get; set; }
		bool FreezePanes { get; set; }
		int Zoom { get; set; }
	}

	/// <summary>
	/// In PaneImpl only the last pane follows the sheet's scroll position; the others read 0.
	/// </summary>
	public interface IPane
	{
		int ScrollRow { get; set; }
		int ScrollColumn { get; set; }
	}

	public interface IPanes
	{
		int Count { get; }
		IPane this[int index] { get; }
	}

	public interface IWorksheetWindowInfos : IEnumerable
	{
		int Count { get; }
		/// <summary>
		/// WorksheetImpl.WindowInfos wraps its single window info.
		/// </summary>
		IWorksheetWindowInfo this[int index] { get; }
	}

	/// <summary>
	/// WorksheetImpl returns null for AutoFilter, Outline, PageSetup and Protection.
	/// </summary>
	public interface IAutoFilter
	{
		IRange Range { get; }
	}

	public interface IHPageBreaks : IEnumerable
	{
		int Count { get; }
	}

	public interface IVPageBreaks : IEnumerable
	{
		int Count { get; }
	}

	public interface IHyperlinks : IEnumerable
	{
		int Count { get; }
	}

	public interface IOutline
	{
	}

	public interface IPageSetup
	{
	}

	public interface IProtection
	{
	}

	public interface IIconSets
	{
		int Count { get; }
	}

	/// <summary>
	/// Adds no members to ISheet.
	/// </summary>
	public interface IChartSheet : ISheet
	{
	}

	public interface IChartSheets : IEnumerable
	{
		int Count { get; }
	}

	public interface IDocumentProperty
	{
		String Name { get; }
		object Value { get; set; }
	}

	public interface IDocumentProperties : IEnumerable
	{
		int Count { get; }
		IDocumentProperty this[String name] { get; }
	}

	public interface IBuiltinDocumentProperties
	{
	}

	public interface IPrintable
	{
	}
}

namespace SpreadsheetGear.Themes
{
	public interface ITheme
	{
		String Name { get; }
	}
}

namespace SpreadsheetGear.Shapes
{
	public interface IShape
	{
		String Name { get; set; }
		bool Visible { get; set; }
		void Delete();
	}

	/// <summary>
	/// WorksheetImpl.Shapes returns an empty collection.
	/// </summary>
	public interface IShapes : IEnumerable
	{
		int Count { get; }
		IShape this[int index] { get; }
		IShape this[String name] { get; }
	}
}

namespace SpreadsheetGear.Charts
{
	public interface IChart
	{
		ISheet Sheet { get; }
	}
}

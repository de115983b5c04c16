// Stand-in for NetOffice.ExcelApi.Enums: the Excel constants that the parts use, with Excel's own values.
namespace NetOffice.ExcelApi.Enums
{
	/// <summary>
	/// Each enum here holds only a few of the members that NetOffice's enum of the same name has,
	/// so code using any other Excel constant will not compile against this stub.
	/// </summary>
	public enum XlApplicationInternational { xlDateOrder = 32 }
	public enum XlAxisGroup { xlPrimary = 1, xlSecondary = 2 }
	public enum XlAxisType { xlCategory = 1, xlValue = 2 }
	public enum XlCalculation { xlCalculationAutomatic = -4105, xlCalculationManual = -4135, xlCalculationSemiautomatic = 2 }
	public enum XlCellType { xlCellTypeConstants = 2, xlCellTypeFormulas = -4123, xlCellTypeLastCell = 11 }
	public enum XlColorIndex { xlColorIndexAutomatic = -4105, xlColorIndexNone = -4142 }
	public enum XlDirection { xlDown = -4121, xlToLeft = -4159, xlToRight = -4161, xlUp = -4162 }
	public enum XlFileFormat { xlCSV = 6, xlExcel12 = 50, xlOpenXMLWorkbook = 51, xlWorkbookDefault = 51, xlOpenXMLWorkbookMacroEnabled = 52, xlExcel8 = 56 }
	public enum XlFindLookIn { xlFormulas = -4123, xlValues = -4163 }
	public enum XlLink { xlExcelLinks = 1 }
	public enum XlLinkType { xlLinkTypeExcelLinks = 1 }
	public enum XlListObjectSourceType { xlSrcRange = 1 }
	public enum XlLookAt { xlWhole = 1, xlPart = 2 }
	public enum XlPasteType { xlPasteAll = -4104, xlPasteValues = -4163, xlPasteValuesAndNumberFormats = 12 }
	public enum XlReferenceStyle { xlA1 = 1, xlR1C1 = -4150 }
	public enum XlSearchDirection { xlNext = 1, xlPrevious = 2 }
	public enum XlSearchOrder { xlByRows = 1, xlByColumns = 2 }
	public enum XlSheetVisibility { xlSheetVisible = -1, xlSheetHidden = 0, xlSheetVeryHidden = 2 }
	public enum XlSpecialCellsValue { xlNumbers = 1, xlTextValues = 2, xlLogical = 4, xlErrors = 16 }
	public enum XlSummaryColumn { xlSummaryOnLeft = -4131, xlSummaryOnRight = -4152 }
	public enum XlSummaryRow { xlSummaryAbove = 0, xlSummaryBelow = 1 }
	public enum XlYesNoGuess { xlGuess = 0, xlYes = 1, xlNo = 2 }
}

namespace NetOffice.ExcelApi.Tools
{
	// NetOffice's add-in helper namespace; 003 imports it and uses none of its types.
	internal static class ToolsNamespace { }
}

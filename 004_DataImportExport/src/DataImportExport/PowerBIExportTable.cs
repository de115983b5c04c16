/*
 * Writes model line items into a worksheet as a long table for Power BI, with one row per item,
 * element combination and period. InsertVarInfo checks its inputs and picks a layout from
 * PowerBIFormat. The standard layout collects either report lines or plain variables, writes a
 * heading row, then makes one pass per timeline. Each pass expands every item over its dimension
 * element combinations and its periods. getAllValues reads each value and a back-reference formula
 * from the item's source location, and the values go either into one wide table or into separate
 * side-by-side tables by value kind. A row counter passed through the insert methods keeps each
 * item below the previous one, while the separated layout looks up the first empty row of its
 * target table instead.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using FenbeRo;
using SpreadsheetGear;

namespace DataImportExport
{
	public static partial class PowerBIExportTable
	{
		/// <summary>
		/// Returns an n-by-2 array with the cell value in column 0 and, in column 1, a formula
		/// pointing back to that cell as an absolute A1 address with a quoted sheet name. For
		/// example, a location spanning C5:E5 on sheet Calc gives 3 rows, and row 1 holds D5's
		/// value and "='Calc'!$D$5". A missing location is sent to telemetry and gives a 0x0 array,
		/// so no rows are written for it.
		/// </summary>
		private static object[,] getAllValues(LineItemToInsert lineItem, MMElements elems)
		{
			object[,] array;
			IRange locationInExcel = lineItem.GetLocationInExcel(elems);
			if (locationInExcel == null)
			{
				FenbeRo.Telemetry.SubmitIssue("Could not find " + lineItem.Name + " when creating the PowerBI table", lineItem);
				return new object[0,0];
			}
			// The first cell is the anchor, and every later period is read as a column offset
			// along its row.
			IRange range = locationInExcel[0, 0];
			if (range == null)
			{
				return new object[0,0];
			}
			// A constant gives exactly one row however wide its location is, so it is written
			// against the first date only.
			if (lineItem.IsConstant)
			{
				array = new object[1, 2];
				array[0, 0] = range.Value;
				IWorksheet worksheet = range.Worksheet;
				array[0, 1] = "='" + worksheet.Name + "'!" + range.GetAddress(true, true, ReferenceStyle.A1, false, null);
			}
			else
			{
				// Periods run across columns, so the width of the location sets the number of
				// periods.
				int columnCnt = locationInExcel.ColumnCount;
				array = new object[columnCnt, 2];
				for (int i = 0; i < columnCnt; i++)
				{
					array[i, 0] = range.Offset(0, i).Value;
					IWorksheet worksheet = range.Offset(0, i).Worksheet;
					array[i, 1] = "='" + worksheet.Name + "'!" + range.Offset(0, i).GetAddress(true, true, ReferenceStyle.A1, false, null);
				}
			}
			return array;
		}

		/// <summary>
		/// Public entry point. Only destinationSheet and varsToInsert are null-checked here, and
		/// the result is the sheet's used range after writing. noOfPeriods and dateFormat reach
		/// only the one-column-per-item layout. reportsOnly, separatedTables, singleValueColumn and
		/// singleVariesByColumn reach only the standard layout.
		/// </summary>
		public static IRange InsertVarInfo(IWorksheet destinationSheet, SourceModelVariables varsToInsert, ICollection<IReport> reports, bool reportsOnly, bool staticValues, bool separatedTables, bool singleValueColumn, bool singleVariesByColumn, Dictionary<TimeAxis, string> timelinesToInclude, PowerBIFormat powerBIFormat, int noOfPeriods, string dateFormat)
		{
			if (destinationSheet == null)
			{
				throw new ArgumentNullException("destinationSheet");
			}
			if (varsToInsert == null)
			{
				throw new ArgumentNullException("varsToInsert");
			}
			switch (powerBIFormat)
			{
				case PowerBIFormat.StandardTable:
					return insertVarInfoStandardPowerBIFormat(destinationSheet, varsToInsert, reports, reportsOnly, staticValues, separatedTables, singleValueColumn, singleVariesByColumn, timelinesToInclude);
				case PowerBIFormat.OneColumnPerItem:
					return insertVarInfoOneColumnPerItem(destinationSheet, varsToInsert, reports, staticValues, noOfPeriods, dateFormat, timelinesToInclude);
				default:
					// Any value outside the two handled members, such as a cast integer, ends the
					// call with this exception before anything is written.
					throw new InvalidOperationException(string.Concat(new string[]
					{
						powerBIFormat.ToString(),
						" is not a valid PowerBI table format"
					}));
			}
		}

		/// <summary>
		/// Builds the union of dimensions across all items in first-seen order, because Distinct
		/// keeps the first occurrence. Items without dimensions add nothing, so the list may be
		/// empty. This order becomes the order of the dimension columns in InsertTitles.
		/// </summary>
		private static IList<MMDimension> getUnionofDimensions(IList<LineItemToInsert> varsToInsert)
		{
			var list = new List<MMDimension>();
			foreach (LineItemToInsert lineItemToInsert in varsToInsert)
			{
				if (lineItemToInsert.HasDimensions)
				{
					list.AddRange(lineItemToInsert.Dimensions);
				}
			}
			return list.Distinct().ToList();
		}

		/// <summary>
		/// reportsOnly comes from whether reports is non-null, not from the caller's flag, and
		/// timelinesToInclude is not passed on.
		/// </summary>
		private static IRange insertVarInfoOneColumnPerItem(IWorksheet destinationSheet, SourceModelVariables varsToInsert, ICollection<IReport> reports, bool staticValues, int noOfPeriods, string dateFormat, Dictionary<TimeAxis, string> timelinesToInclude)
		{
			bool reportsOnly = reports != null;
			return insertVarInfoOneColumnPerItemPrimaryTimelineOnly(destinationSheet, varsToInsert, reports, staticValues, noOfPeriods, dateFormat, reportsOnly);
		}

		/// <summary>
		/// startCol is carried from item to item, so each item's columns begin where the previous
		/// item's ended.
		/// </summary>
		private static IRange insertVarsByColumn(IWorksheet destinationSheet, Dictionary<string, LineItemToInsert> selectedVarsToInsert, bool staticValues, int startCol, int noOfPeriods)
		{
			foreach (var keyValuePair in selectedVarsToInsert)
			{
				startCol = insertOneVarInfoInColumn(destinationSheet, keyValuePair.Value, startCol, staticValues, "", noOfPeriods);
			}
			return destinationSheet.UsedRange;
		}

		/// <summary>
		/// Reports are required here. Each report's title becomes the header text for its block of
		/// columns, and the blocks follow each other to the right.
		/// </summary>
		private static IRange insertVarsByColumnReportsOnly(IWorksheet destinationSheet, Dictionary<string, ReportLineItemToInsert> selectedVarsToInsert, ICollection<IReport> reports, bool staticValues, int startCol, int noOfPeriods)
		{
			if (reports == null)
			{
				throw new ArgumentNullException("reports");
			}
			foreach (IReport report in reports)
			{
				startCol = insertVarsByColumnReportOnlyOneReport(destinationSheet, selectedVarsToInsert, staticValues, report.Title, startCol, noOfPeriods);
			}
			return destinationSheet.UsedRange;
		}

		private static int insertVarsByColumnReportOnlyOneReport(IWorksheet destinationSheet, Dictionary<string, ReportLineItemToInsert> selectedVarsToInsert, bool staticValues, string reportName, int startCol, int noOfPeriods)
		{
			foreach (var keyValuePair in selectedVarsToInsert)
			{
				startCol = insertOneVarInfoInColumn(destinationSheet, keyValuePair.Value, startCol, staticValues, reportName, noOfPeriods);
			}
			return startCol;
		}

		/// <summary>
		/// Returns the next free column. A dimensioned item adds the column count written for each
		/// element combination in turn. An undimensioned item makes one call with null elements.
		/// </summary>
		private static int insertOneVarInfoInColumn(IWorksheet destinationSheet, LineItemToInsert itemToInsert, int column, bool staticValues, string headerText, int noOfPeriods)
		{
			if (itemToInsert.HasDimensions)
			{
				int num = column;
				using (IEnumerator<MMElements> enumerator = itemToInsert.Dimensions.AllCombinations().GetEnumerator())
				{
					while (enumerator.MoveNext())
					{
						MMElements elems = enumerator.Current;
						num += insertOneVarOneElementInfoInColumn(destinationSheet, itemToInsert, num, staticValues, headerText, elems, noOfPeriods);
					}
					return num;
				}
			}
			return column + insertOneVarOneElementInfoInColumn(destinationSheet, itemToInsert, column, staticValues, headerText, null, noOfPeriods);
		}

		/// <summary>
		/// The standard layout works in three steps: gather items, write the heading row, then
		/// write value rows timeline by timeline. flag records whether a Timeline column is
		/// present. dictionary stays null for the separated or single varies-by layouts, which
		/// makes populateVariesByColumns write the whole element combination as one string.
		/// </summary>
		private static IRange insertVarInfoStandardPowerBIFormat(IWorksheet destinationSheet, SourceModelVariables varsToInsert, IEnumerable<IReport> reports, bool insertReportsOnly, bool staticValues, bool separatedTables, bool singleValueColumn, bool singleVariesByColumn, Dictionary<TimeAxis, string> timeLinesToInclude)
		{
			Dictionary<MMDimension, int> dictionary = null;
			bool flag = timeLinesToInclude != null;
			// Primary period-end dates serve plain variables and uncompressed reports. Compressed
			// reports get their own dates in getTimeHeadings.
			DateTime[] primaryDates = pbiDatesOneAxis(varsToInsert, TimeAxis.Primary);
			Dictionary<IReport, DateTime[]> timeHeadings = getTimeHeadings(reports, primaryDates);
			List<LineItemToInsert> list;
			if (insertReportsOnly)
			{
				list = getAllReportLinesAndPositions(varsToInsert, reports);
			}
			else
			{
				list = getAllItemsExceptReportLineDuplicates(varsToInsert);
			}
			IList<MMDimension> unionofDimensions = getUnionofDimensions(list);
			// Row 0 holds the headings, so data starts at row 1.
			int num = 1;
			int lastColumnForVariesBy;
			if (separatedTables)
			{
				InsertTitlesSeparatedTables(destinationSheet, flag);
				// The separated layout places its own columns, so this value only passes through
				// unused there.
				lastColumnForVariesBy = 2;
			}
			else
			{
				dictionary = InsertTitles(destinationSheet, singleValueColumn, singleVariesByColumn, flag, unionofDimensions, out lastColumnForVariesBy);
			}
			if (timeLinesToInclude == null)
			{
				num = insertValuesPowerBIOneTimeline(destinationSheet, staticValues, separatedTables, singleValueColumn, dictionary, list, num, lastColumnForVariesBy, TimeAxis.Primary, primaryDates, "", timeHeadings);
				// With no timeline filter, base-time items are written first and then items on
				// the Report axis, continuing from the row the first pass ended on.
				num = insertValuesPowerBIOneTimeline(destinationSheet, staticValues, separatedTables, singleValueColumn, dictionary, list, num, lastColumnForVariesBy, TimeAxis.Report, primaryDates, "", timeHeadings);
			}
			else
			{
				// Each requested axis gets its own pass, and the dictionary value is written into
				// the Timeline column. Rows continue from where the previous pass ended.
				foreach (var keyValuePair in timeLinesToInclude)
				{
					num = insertValuesPowerBIOneTimeline(destinationSheet, staticValues, separatedTables, singleValueColumn, dictionary, list, num, lastColumnForVariesBy, keyValuePair.Key, primaryDates, keyValuePair.Value, timeHeadings);
				}
			}
			return destinationSheet.UsedRange;
		}

		/// <summary>
		/// Compressed reports get dates running from their first time cell to the last primary
		/// date, while other reports share the primary array. An empty primary array makes Last
		/// throw once any compressed report is met.
		/// </summary>
		private static Dictionary<IReport, DateTime[]> getTimeHeadings(IEnumerable<IReport> reports, DateTime[] primaryTimeHeadings)
		{
			var dictionary = new Dictionary<IReport, DateTime[]>();
			foreach (IReport report in reports)
			{
				if (report.IsCompressed)
				{
					dictionary.Add(report, pbiDates(report, primaryTimeHeadings.Last()));
				}
				else
				{
					dictionary.Add(report, primaryTimeHeadings);
				}
			}
			return dictionary;
		}

		/// <summary>
		/// Gathers the period-end dates for both the Primary and Report axes, keyed by axis.
		/// </summary>
		private static Dictionary<TimeAxis, DateTime[]> pbiDates(SourceModelVariables varsToInsert)
		{
			var dictionary = new Dictionary<TimeAxis, DateTime[]>();
			dictionary.Add(TimeAxis.Primary, pbiDatesOneAxis(varsToInsert, TimeAxis.Primary));
			dictionary.Add(TimeAxis.Report, pbiDatesOneAxis(varsToInsert, TimeAxis.Report));
			return dictionary;
		}

		/// <summary>
		/// Builds one start date per period by stepping with NextPeriod from StartDate. For 3
		/// periods the result is [start, next(start), next(next(start))]. A period count below 1 is
		/// sent to telemetry and then thrown.
		/// </summary>
		private static DateTime[] pbiDates(IReport tReport, DateTime endDate)
		{
			var timePeriod = new TimePeriod(getStartDateFromCell(tReport.FirstTimeCell, endDate), tReport.TimeStep, endDate);
			int numberOfPeriods = timePeriod.NumberOfPeriods;
			if (numberOfPeriods < 1)
			{
				FenbeRo.Telemetry.SubmitIssue("Could not find the number of periods for ", timePeriod);
				throw new InvalidOperationException("Could not find the number of periods");
			}
			DateTime[] array = new DateTime[numberOfPeriods];
			array[0] = timePeriod.StartDate;
			for (int i = 1; i < numberOfPeriods; i++)
			{
				array[i] = timePeriod.NextPeriod(array[i - 1]);
			}
			return array;
		}

		private static DateTime getStartDateFromCell(IRange firstTimeCell, DateTime defaultValue)
		{
			if (firstTimeCell == null)
			{
				FenbeRo.Telemetry.SubmitIssue("Could not find the start date cell for a report", null);
				return defaultValue;
			}
			DateTime result;
			try
			{
				result = DateTime.FromOADate(Convert.ToDouble(firstTimeCell.Value));
			}
			catch (InvalidCastException)
			{
				result = defaultValue;
			}
			return result;
		}

		/// <summary>
		/// The width comes from the start cell to the end of its filled block on the right. For
		/// example, a start in column 3 with EndRight in column 14 gives 12 entries. Empty or
		/// non-numeric cells stay at default(DateTime), and parsing uses the current culture.
		/// </summary>
		private static DateTime[] pbiDates(IRange varModelPeriodEnd)
		{
			int columnCnt = varModelPeriodEnd.EndRight.Column - varModelPeriodEnd.Column + 1;
			DateTime[] array = new DateTime[columnCnt];
			for (int i = 0; i < columnCnt; i++)
			{
				double num;
				if (varModelPeriodEnd.Cells[0, i].Value != null && double.TryParse(varModelPeriodEnd.Cells[0, i].Value.ToString(), out num))
				{
					array[i] = DateTime.FromOADate(num);
				}
			}
			return array;
		}

		/// <summary>
		/// Reads the dates from the ModelPeriodEnd row as placed on the given axis.
		/// </summary>
		private static DateTime[] pbiDatesOneAxis(SourceModelVariables varsToInsert, TimeAxis axis)
		{
			return pbiDates(varsToInsert.Item(StandardNameEnum.ModelPeriodEnd, axis).GetWhereInExcel(null, false, axis));
		}

		/// <summary>
		/// Writes only the items whose MainAxis matches this pass and returns the next free row. A
		/// report line takes its parent report's dates, so that report must be one of those given
		/// to getTimeHeadings.
		/// </summary>
		private static int insertValuesPowerBIOneTimeline(IWorksheet destinationSheet, bool staticValues, bool separatedTables, bool singleValueColumn, Dictionary<MMDimension, int> columnForEachDimension, List<LineItemToInsert> selectedVarsToInsert, int tRow, int lastColumnForVariesBy, TimeAxis axis, DateTime[] dateHeadingsPrimaryAxis, string friendlyTimeAxisLabel, Dictionary<IReport, DateTime[]> dateHeadingsForReports)
		{
			foreach (LineItemToInsert lineItemToInsert in selectedVarsToInsert.Where((LineItemToInsert x) => x.MainAxis == axis))
			{
				ReportLineItemToInsert reportLineItemToInsert = lineItemToInsert as ReportLineItemToInsert;
				int num;
				if (reportLineItemToInsert != null)
				{
					DateTime[] dates = dateHeadingsForReports[reportLineItemToInsert.ParentReport];
					num = InsertVar(lineItemToInsert, destinationSheet, tRow, dates, staticValues, separatedTables, singleValueColumn, columnForEachDimension, lastColumnForVariesBy, friendlyTimeAxisLabel);
				}
				else
				{
					num = InsertVar(lineItemToInsert, destinationSheet, tRow, dateHeadingsPrimaryAxis, staticValues, separatedTables, singleValueColumn, columnForEachDimension, lastColumnForVariesBy, friendlyTimeAxisLabel);
				}
				tRow += num;
			}
			return tRow;
		}

		/// <summary>
		/// Only lines with a schematic node are kept. The in-report index counts only those lines
		/// and starts at 1 for each report.
		/// </summary>
		private static List<LineItemToInsert> getAllReportLinesAndPositions(SourceModelVariables varsToInsert, IEnumerable<IReport> reports)
		{
			var list = new List<LineItemToInsert>();
			foreach (IReport report in reports)
			{
				if (report.ReportLines != null)
				{
					int indexInReport = 1;
					for (int i = 0; i < report.ReportLines.Count; i++)
					{
						IReportLine reportLine = report.ReportLines[i];
						if (reportLine.AssociatedSchematicNode != null)
						{
							ISourceModelVariable item = varsToInsert.ItemByName(report.ReportLines[i].UnNegatedName, false);
							list.Add(new ReportLineItemToInsert(item, reportLine, report, indexInReport, totalLevel(reportLine)));
							indexInReport++;
						}
					}
				}
			}
			return list;
		}

		/// <summary>
		/// Subtotal and sum-of-above lines get level 1 and all other lines get 0. This value fills
		/// the Heading level column.
		/// </summary>
		private static int totalLevel(IReportLine line)
		{
			if (line.SubTotalNotSumOfAbove || line.IsSumOfAbove)
			{
				return 1;
			}
			return 0;
		}

		/// <summary>
		/// Keeps every variable except report lines and names ending in "!!BEG".
		/// </summary>
		private static List<LineItemToInsert> getAllItemsExceptReportLineDuplicates(SourceModelVariables varsToInsert)
		{
			var list = new List<LineItemToInsert>();
			foreach (KeyValuePair<VariableNameAndType, ISourceModelVariable> keyValuePair in varsToInsert)
			{
				if (!keyValuePair.Key.IsReportLine && !keyValuePair.Value.Name.EndsWith("!!BEG"))
				{
					list.Add(new StandardLineItemToInsert(keyValuePair.Value));
				}
			}
			return list;
		}

		/// <summary>
		/// Returns the number of rows written. Each element combination starts at tRow plus the
		/// rows already written for this item.
		/// </summary>
		private static int InsertVar(LineItemToInsert variable, IWorksheet destinationSheet, int tRow, DateTime[] dates, bool staticValues, bool separatedTables, bool singleVarColumn, Dictionary<MMDimension, int> columnForEachDimension, int lastVariesByColumn, string friendlyTimeAxisLabel)
		{
			if (variable.HasDimensions)
			{
				int num = 0;
				using (IEnumerator<MMElements> enumerator = variable.Dimensions.AllCombinations().GetEnumerator())
				{
					while (enumerator.MoveNext())
					{
						MMElements elems = enumerator.Current;
						num += InsertVarOneElement(variable, elems, destinationSheet, tRow + num, dates, staticValues, separatedTables, singleVarColumn, columnForEachDimension, lastVariesByColumn, friendlyTimeAxisLabel);
					}
					return num;
				}
			}
			return InsertVarOneElement(variable, null, destinationSheet, tRow, dates, staticValues, separatedTables, singleVarColumn, columnForEachDimension, lastVariesByColumn, friendlyTimeAxisLabel);
		}

		/// <summary>
		/// Writes the periods for one element combination. The count is the smaller of values and
		/// dates, so 12 values against 10 dates write 10 periods. A period is written only when its
		/// value or its formula is non-null, and only those periods are counted. Each row sits at
		/// tRow plus its period index.
		/// </summary>
		private static int InsertVarOneElement(LineItemToInsert variable, MMElements elems, IWorksheet destinationSheet, int tRow, DateTime[] dates, bool staticValues, bool separatedTables, bool singleVarColumn, Dictionary<MMDimension, int> columnForEachDimension, int lastVariesByColumn, string friendlyTimeAxisLabel)
		{
			object[,] allValues = getAllValues(variable, elems);
			int num = Math.Min(allValues.GetLength(0), dates.Length);
			int num2 = 0;
			for (int i = 0; i < num; i++)
			{
				if (allValues[i, 0] != null || allValues[i, 1] != null)
				{
					num2++;
					if (separatedTables)
					{
						InsertOneRowSeparatedTables(variable, elems, destinationSheet, dates[i], allValues[i, 0], allValues[i, 1], staticValues, friendlyTimeAxisLabel);
					}
					else
					{
						InsertOneRow(variable, elems, destinationSheet, tRow + i, dates[i], allValues[i, 0], allValues[i, 1], staticValues, singleVarColumn, columnForEachDimension, lastVariesByColumn, friendlyTimeAxisLabel);
					}
				}
			}
			return num2;
		}

		/// <summary>
		/// The column layout must match InsertTitles. For example, with 2 dimension columns and no
		/// timeline: Report name in column 3, Index 4, Date 5, the four value columns 6 to 9,
		/// Heading level 10 and Reference 11. With singleValueColumn the single value sits in
		/// column 6 and the last two columns move left by three.
		/// </summary>
		private static void InsertOneRow(LineItemToInsert variable, MMElements elems, IWorksheet destinationSheet, int tRow, DateTime date, object data, object formula, bool staticValues, bool singleValueColumn, Dictionary<MMDimension, int> columnForEachDimension, int lastVariesByColumn, string friendlyTimeAxisLabel)
		{
			// Dates use the current culture's short date pattern, so the same export can look
			// different on another machine.
			string shortDatePattern = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern;
			// Rows past index 1,000,000 end the export with this exception, and rows already
			// written stay on the sheet.
			if (tRow > 1000000)
			{
				throw new CalmetoSheetTooBigException("There are too many rows to fit on the PowerBI sheet. It will be incomplete.");
			}
			destinationSheet.Cells[tRow, 0].Value = variable.Name;
			populateVariesByColumns(destinationSheet, tRow, 1, columnForEachDimension, elems);
			int num = lastVariesByColumn;
			num++;
			if (!string.IsNullOrEmpty(friendlyTimeAxisLabel))
			{
				destinationSheet.Cells[tRow, num].Value = friendlyTimeAxisLabel;
				num++;
			}
			destinationSheet.Cells[tRow, num].Value = variable.ReportName;
			num++;
			destinationSheet.Cells[tRow, num].Value = variable.IndexInReport;
			num++;
			destinationSheet.Cells[tRow, num].Value = date.ToOADate();
			destinationSheet.Cells[tRow, num].NumberFormat = shortDatePattern;
			num++;
			if (singleValueColumn)
			{
				if (staticValues)
				{
					destinationSheet.Cells[tRow, num].Value = data;
				}
				else
				{
					destinationSheet.Cells[tRow, num].Value = formula;
				}
				num++;
			}
			else
			{
				if (variable.IsDate)
				{
					if (staticValues)
					{
						destinationSheet.Cells[tRow, num].Value = data;
					}
					else
					{
						destinationSheet.Cells[tRow, num].Value = formula;
					}
					destinationSheet.Cells[tRow, num].NumberFormat = shortDatePattern;
				}
				else if (variable.IsPercent)
				{
					if (staticValues)
					{
						destinationSheet.Cells[tRow, num + 1].Value = data;
					}
					else
					{
						destinationSheet.Cells[tRow, num + 1].Value = formula;
					}
					destinationSheet.Cells[tRow, num + 1].NumberFormat = "0.00%";
				}
				else
				{
					double num2 = convertToDouble(data);
					if (double.IsNaN(num2))
					{
						if (staticValues)
						{
							destinationSheet.Cells[tRow, num + 3].Value = data;
						}
						else
						{
							destinationSheet.Cells[tRow, num + 3].Value = formula;
						}
					}
					else if (staticValues)
					{
						destinationSheet.Cells[tRow, num + 2].Value = num2;
					}
					else
					{
						destinationSheet.Cells[tRow, num + 2].Value = formula;
					}
				}
				// Skips past all four value columns, whichever one was filled.
				num += 4;
			}
			destinationSheet.Cells[tRow, num].Value = variable.IndentLevelInReport;
			num++;
			destinationSheet.Cells[tRow, num].Value = uniquePBIKey(variable);
		}

		/// <summary>
		/// The key joins report name and item name. Plain variables have an empty report name, so
		/// their key starts with " - ".
		/// </summary>
		private static object uniquePBIKey(LineItemToInsert variable)
		{
			string name = variable.Name;
			return variable.ReportName + " - " + name;
		}

		/// <summary>
		/// No elements means nothing is written. Without a column map the whole combination goes as
		/// text into the first varies-by column. Otherwise each element's name goes into the column
		/// of its parent dimension, and that dimension must be in the map.
		/// </summary>
		private static void populateVariesByColumns(IWorksheet destinationSheet, int tRow, int firstVariesByColumn, Dictionary<MMDimension, int> columnForEachDimension, MMElements elems)
		{
			if (elems == null)
			{
				return;
			}
			if (columnForEachDimension == null)
			{
				destinationSheet.Cells[tRow, firstVariesByColumn].Value = elems.ToString();
				return;
			}
			foreach (MMElement mmelement in elems)
			{
				MMDimension parent = mmelement.Parent;
				destinationSheet.Cells[tRow, columnForEachDimension[parent]].Value = mmelement.Name;
			}
		}

		/// <summary>
		/// Writes the heading row in one of two shapes and returns the dimension-to-column map,
		/// with dimension i in column i+1. lastVariesByColumn is the index of the last varies-by
		/// column: 1 for the single column, or the dimension count, which is 0 when there are no
		/// dimensions.
		/// </summary>
		private static Dictionary<MMDimension, int> InsertTitles(IWorksheet destinationSheet, bool singleValueColumn, bool singleVariesByColumn, bool includeAllTimelines, IList<MMDimension> dimensions, out int lastVariesByColumn)
		{
			int num = 0;
			if (singleVariesByColumn)
			{
				destinationSheet.Cells[0, num].Value = "Name";
				num++;
				destinationSheet.Cells[0, num].Value = "Varies by";
				num++;
				if (includeAllTimelines)
				{
					num = insertTimelineColumn(destinationSheet, num);
				}
				destinationSheet.Cells[0, num].Value = "Report name";
				num++;
				destinationSheet.Cells[0, num].Value = "Index";
				num++;
				destinationSheet.Cells[0, num].Value = "Date";
				num++;
				if (singleValueColumn)
				{
					destinationSheet.Cells[0, num].Value = "Value";
					num++;
				}
				else
				{
					destinationSheet.Cells[0, num].Value = "ValueDate";
					num++;
					destinationSheet.Cells[0, num].Value = "ValuePercentage";
					num++;
					destinationSheet.Cells[0, num].Value = "ValueNumber";
					num++;
					destinationSheet.Cells[0, num].Value = "ValueText";
					num++;
				}
				destinationSheet.Cells[0, num].Value = "Heading level";
				num++;
				destinationSheet.Cells[0, num].Value = "Reference";
				lastVariesByColumn = 1;
				return null;
			}
			var dictionary = new Dictionary<MMDimension, int>();
			destinationSheet.Cells[0, 0].Value = "Name";
			num++;
			int count = dimensions.Count;
			for (int i = 0; i < count; i++)
			{
				destinationSheet.Cells[0, num].Value = dimensions[i].Name;
				dictionary.Add(dimensions[i], i + 1);
				num++;
			}
			if (includeAllTimelines)
			{
				num = insertTimelineColumn(destinationSheet, num);
			}
			destinationSheet.Cells[0, num].Value = "Report name";
			num++;
			destinationSheet.Cells[0, num].Value = "Index";
			num++;
			destinationSheet.Cells[0, num].Value = "Date";
			num++;
			if (singleValueColumn)
			{
				destinationSheet.Cells[0, num].Value = "Value";
				num++;
			}
			else
			{
				destinationSheet.Cells[0, num].Value = "ValueDate";
				num++;
				destinationSheet.Cells[0, num].Value = "ValuePercentage";
				num++;
				destinationSheet.Cells[0, num].Value = "ValueNumber";
				num++;
				destinationSheet.Cells[0, num].Value = "ValueText";
				num++;
			}
			destinationSheet.Cells[0, num].Value = "Heading level";
			num++;
			destinationSheet.Cells[0, num].Value = "Reference";
			lastVariesByColumn = count;
			return dictionary;
		}

		/// <summary>
		/// Heads four blocks side by side, one per value kind: date, percentage, number and text.
		/// Each block has Name, Varies by, an optional Timeline, Date and its own value column.
		/// </summary>
		private static void InsertTitlesSeparatedTables(IWorksheet destinationSheet, bool includeTimelinesColumn)
		{
			int i = 0;
			destinationSheet.Cells[0, 0].Value = "Name";
			i++;
			destinationSheet.Cells[0, i].Value = "Varies by";
			i++;
			if (includeTimelinesColumn)
			{
				i = insertTimelineColumn(destinationSheet, i);
			}
			destinationSheet.Cells[0, i].Value = "Date";
			i++;
			destinationSheet.Cells[0, i].Value = "ValueDate";
			i++;
			destinationSheet.Cells[0, i].Value = "Name";
			i++;
			destinationSheet.Cells[0, i].Value = "Varies by";
			i++;
			if (includeTimelinesColumn)
			{
				i = insertTimelineColumn(destinationSheet, i);
			}
			destinationSheet.Cells[0, i].Value = "Date";
			i++;
			destinationSheet.Cells[0, i].Value = "ValuePercentage";
			i++;
			destinationSheet.Cells[0, i].Value = "Name";
			i++;
			destinationSheet.Cells[0, i].Value = "Varies by";
			i++;
			if (includeTimelinesColumn)
			{
				i = insertTimelineColumn(destinationSheet, i);
			}
			destinationSheet.Cells[0, i].Value = "Date";
			i++;
			destinationSheet.Cells[0, i].Value = "ValueNumber";
			i++;
			destinationSheet.Cells[0, i].Value = "Name";
			i++;
			destinationSheet.Cells[0, i].Value = "Varies by";
			i++;
			if (includeTimelinesColumn)
			{
				i = insertTimelineColumn(destinationSheet, i);
			}
			destinationSheet.Cells[0, i].Value = "Date";
			i++;
			destinationSheet.Cells[0, i].Value = "ValueText";
			i++;
		}

		/// <summary>
		/// Writes the Timeline heading and returns the next free column.
		/// </summary>
		private static int insertTimelineColumn(IWorksheet destinationSheet, int nextCol)
		{
			destinationSheet.Cells[0, nextCol].Value = "Timeline";
			return nextCol + 1;
		}

		/// <summary>
		/// Picks a block by value kind. Non-date, non-percentage data that parses as a number with
		/// the invariant culture goes to the number block, and anything else goes to the text
		/// block. Parsing accepts signs, parentheses, decimal points and exponents but not
		/// thousands separators, so "1,000" lands in the text block. The row is the first empty row
		/// of the chosen block. Name, element string, date serial and either the value or the
		/// formula then go at offsets 0 to 3 from the block's first column.
		/// </summary>
		private static void InsertOneRowSeparatedTables(LineItemToInsert variable, MMElements elems, IWorksheet destinationSheet, DateTime date, object data, object formula, bool staticValues, string friendlyTimeAxisLabel)
		{
			int num;
			const System.Globalization.NumberStyles numberStyles = System.Globalization.NumberStyles.AllowLeadingWhite | System.Globalization.NumberStyles.AllowTrailingWhite | System.Globalization.NumberStyles.AllowLeadingSign | System.Globalization.NumberStyles.AllowTrailingSign | System.Globalization.NumberStyles.AllowParentheses | System.Globalization.NumberStyles.AllowDecimalPoint | System.Globalization.NumberStyles.AllowExponent;
			int i;
			if (variable.IsDate)
			{
				i = 0;
				num = GetFirstAvailableRowInTable(destinationSheet, i);
				destinationSheet.Cells[num, i + 3].NumberFormat = "m/d/yyyy";
			}
			else if (variable.IsPercent)
			{
				i = 5;
				num = GetFirstAvailableRowInTable(destinationSheet, i);
				destinationSheet.Cells[num, i + 3].NumberFormat = "0.00%";
			}
			else
			{
				double num2;
				if (data != null && double.TryParse(data.ToString(), numberStyles, CultureInfo.InvariantCulture, out num2))
				{
					i = 10;
					num = GetFirstAvailableRowInTable(destinationSheet, i);
				}
				else
				{
					i = 15;
					num = GetFirstAvailableRowInTable(destinationSheet, i);
				}
			}
			destinationSheet.Cells[num, i].Value = variable.Name;
			if (elems != null)
			{
				destinationSheet.Cells[num, i + 1].Value = elems.ToString();
			}
			destinationSheet.Cells[num, i + 2].Value = date.ToOADate();
			if (staticValues)
			{
				destinationSheet.Cells[num, i + 3].Value = data;
				return;
			}
			destinationSheet.Cells[num, i + 3].Value = formula;
		}

		/// <summary>
		/// Starts from the sheet's last row and uses EndUp to reach the last filled cell in the
		/// block's first column, then adds 1. Because row 0 holds headings, the first data row is
		/// 1.
		/// </summary>
		private static int GetFirstAvailableRowInTable(IWorksheet destinationSheet, int firstTableColumn)
		{
			return destinationSheet.Cells[destinationSheet.Cells.RowCount - 1, firstTableColumn].EndUp.Row + 1;
		}

		/// <summary>
		/// Any conversion exception becomes NaN, which InsertOneRow reads as "not a number".
		/// </summary>
		private static double convertToDouble(object data)
		{
			double result;
			try
			{
				result = Convert.ToDouble(data);
			}
			catch (Exception)
			{
				result = double.NaN;
			}
			return result;
		}

		/// <summary>
		/// Wraps a plain model variable by passing every trait straight through, with an empty
		/// report name, index 0 and heading level 0.
		/// </summary>
		private class StandardLineItemToInsert : LineItemToInsert
		{
			protected internal override bool HasDimensions
			{
				get
				{
					return base.LineItem.HasDimensions;
				}
			}

			protected internal override MMDimensions Dimensions
			{
				get
				{
					return base.LineItem.Dimensions;
				}
			}

			protected internal override TimeAxis MainAxis
			{
				get
				{
					return base.LineItem.MainAxis;
				}
			}

			protected internal override string Name
			{
				get
				{
					return base.LineItem.Name;
				}
			}

			protected internal override bool IsDate
			{
				get
				{
					return base.LineItem.IsDate;
				}
			}

			protected internal override bool IsPercent
			{
				get
				{
					return base.LineItem.IsPercent;
				}
			}

			protected internal override bool IsConstant
			{
				get
				{
					return base.LineItem.IsConstant;
				}
			}

			internal StandardLineItemToInsert(ISourceModelVariable lineItem)
			{
				base.LineItem = lineItem;
				base.ReportName = "";
				base.IndexInReport = 0;
				base.IndentLevelInReport = 0;
			}
		}

		/// <summary>
		/// Wraps one report line. Its traits come from the line's schematic node rather than from
		/// LineItem. Its location comes from the report's own link cells on the Report axis, and
		/// from the variable otherwise.
		/// </summary>
		private class ReportLineItemToInsert : LineItemToInsert
		{
			internal IReportLine ReportLine { get; private set; }

			protected internal override bool HasDimensions
			{
				get
				{
					return ReportLine.AssociatedSchematicNode.HasDimensions;
				}
			}

			protected internal override MMDimensions Dimensions
			{
				get
				{
					return ReportLine.AssociatedSchematicNode.Dimensions;
				}
			}

			protected internal override TimeAxis MainAxis
			{
				get
				{
					// Lines of compressed reports belong to the Report axis, so they are written in that
					// timeline pass and read from the report's own link cells.
					if (ParentReport.IsCompressed)
					{
						return TimeAxis.Report;
					}
					return TimeAxis.Primary;
				}
			}

			protected internal override string Name
			{
				get
				{
					return ReportLine.AssociatedSchematicNode.Name;
				}
			}

			protected internal override bool IsDate
			{
				get
				{
					return ReportLine.AssociatedSchematicNode.IsDate;
				}
			}

			protected internal override bool IsPercent
			{
				get
				{
					// A node without units counts as not a percentage.
					bool? isPercent = ReportLine.AssociatedSchematicNode.Units?.IsPercent;
					return isPercent.GetValueOrDefault();
				}
			}

			protected internal override bool IsConstant
			{
				get
				{
					return ReportLine.AssociatedSchematicNode.IsConstant;
				}
			}

			/// <summary>
			/// Lines on the Report axis read ExcelReportLink for the given elements. Other lines
			/// use the variable's own location.
			/// </summary>
			protected internal override IRange GetLocationInExcel(MMElements elems)
			{
				if (useBaseReport())
				{
					return base.GetLocationInExcel(elems);
				}
				return ReportLine.ExcelReportLink[elems];
			}

			private bool useBaseReport()
			{
				return MainAxis != TimeAxis.Report;
			}

			protected internal IReport ParentReport { get; private set; }

			internal ReportLineItemToInsert(ISourceModelVariable lineItem, IReportLine reportLine, IReport report, int indexInReport, int indentLevelInReport)
			{
				base.LineItem = lineItem;
				ReportLine = reportLine;
				base.ReportName = report.Title;
				ParentReport = report;
				base.IndexInReport = indexInReport;
				base.IndentLevelInReport = indentLevelInReport;
			}
		}

		/// <summary>
		/// Gives plain variables and report lines one shape, so the insert methods can treat them
		/// the same way.
		/// </summary>
		internal abstract class LineItemToInsert
		{
			protected internal ISourceModelVariable LineItem { get; protected set; }

			protected internal string ReportName { get; protected set; }

			protected internal int IndexInReport { get; protected set; }

			protected internal int IndentLevelInReport { get; protected set; }

			protected internal abstract bool HasDimensions { get; }

			protected internal abstract MMDimensions Dimensions { get; }

			protected internal abstract TimeAxis MainAxis { get; }

			protected internal abstract string Name { get; }

			protected internal abstract bool IsDate { get; }

			protected internal abstract bool IsPercent { get; }

			protected internal abstract bool IsConstant { get; }

			/// <summary>
			/// Balance items read their closing location, and every other item reads its main
			/// location.
			/// </summary>
			protected internal virtual IRange GetLocationInExcel(MMElements elems)
			{
				if (LineItem.IsBalance)
				{
					return LineItem.GetWhereClosingInExcel(elems, false);
				}
				return LineItem.GetWhereInExcel(elems, false);
			}
		}
	}
}

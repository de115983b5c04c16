using System;
using System.Collections.Generic;
using System.Linq;
using FenbeRo;
using SpreadsheetGear;

namespace DataImportExport
{
	// The one-column-per-item layout: column 0 holds the primary timeline's period-end dates, one
	// period a row under a "Date" title, and each item (each element combination of an item with
	// dimensions) takes one column to its right, headed by its name.
	public static partial class PowerBIExportTable
	{
		private static IRange insertVarInfoOneColumnPerItemPrimaryTimelineOnly(IWorksheet destinationSheet, SourceModelVariables varsToInsert, ICollection<IReport> reports, bool staticValues, int noOfPeriods, string dateFormat, bool reportsOnly)
		{
			DateTime[] dates = pbiDatesOneAxis(varsToInsert, TimeAxis.Primary);
			int periods = Math.Min(noOfPeriods, dates.Length);
			destinationSheet.Cells[0, 0].Value = "Date";
			for (int i = 0; i < periods; i++)
			{
				destinationSheet.Cells[i + 1, 0].Value = dates[i].ToOADate();
				destinationSheet.Cells[i + 1, 0].NumberFormat = dateFormat;
			}
			if (reportsOnly)
			{
				var reportLines = new Dictionary<string, ReportLineItemToInsert>();
				foreach (ReportLineItemToInsert line in getAllReportLinesAndPositions(varsToInsert, reports).Where(x => x.MainAxis == TimeAxis.Primary))
				{
					// A line that appears in several reports is written once per report, under that
					// report's title, by insertVarsByColumnReportsOnly.
					if (!reportLines.ContainsKey(line.Name))
						reportLines.Add(line.Name, (ReportLineItemToInsert)line);
				}
				return insertVarsByColumnReportsOnly(destinationSheet, reportLines, reports, staticValues, 1, periods);
			}
			var items = new Dictionary<string, LineItemToInsert>();
			foreach (LineItemToInsert item in getAllItemsExceptReportLineDuplicates(varsToInsert).Where(x => x.MainAxis == TimeAxis.Primary))
			{
				if (!items.ContainsKey(item.Name))
					items.Add(item.Name, item);
			}
			return insertVarsByColumn(destinationSheet, items, staticValues, 1, periods);
		}

		/// <summary>
		/// Writes one item (one element combination) into one column: a heading in row 0 (report
		/// title, name and elements, each where there is one) and a value, or a link to the model
		/// cell, for each period below it. A constant fills every period with its one value.
		/// Returns the number of columns used.
		/// </summary>
		private static int insertOneVarOneElementInfoInColumn(IWorksheet destinationSheet, LineItemToInsert itemToInsert, int column, bool staticValues, string headerText, MMElements elems, int noOfPeriods)
		{
			var heading = new List<string>();
			if (!string.IsNullOrEmpty(headerText))
				heading.Add(headerText);
			heading.Add(itemToInsert.Name);
			if (elems != null)
				heading.Add(elems.ToString());
			destinationSheet.Cells[0, column].Value = string.Join(" - ", heading);
			object[,] allValues = getAllValues(itemToInsert, elems);
			int valueCount = allValues.GetLength(0);
			if (valueCount == 0)
				return 1;
			for (int i = 0; i < noOfPeriods; i++)
			{
				int valueIndex = itemToInsert.IsConstant ? 0 : i;
				if (valueIndex >= valueCount)
					break;
				destinationSheet.Cells[i + 1, column].Value = staticValues ? allValues[valueIndex, 0] : allValues[valueIndex, 1];
				if (itemToInsert.IsPercent)
					destinationSheet.Cells[i + 1, column].NumberFormat = "0.00%";
			}
			return 1;
		}
	}
}

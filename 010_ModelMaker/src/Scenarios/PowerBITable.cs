using System.Collections.Generic;
using System.Linq;
using FenbeRo;
using SpreadsheetGear;

namespace ModelMaker.Scenarios
{
	/// <summary>
	/// The Power BI table of scenario results: one row per scenario, variable and element
	/// combination (the left-hand columns), then its value in each period (a constant fills every
	/// period).
	/// </summary>
	public partial class ResultsOfModels
	{
		internal static readonly string[] PowerBILeftHeaders = { "Scenario", "Variable", "Elements" };

		/// <summary>
		/// Writes the headers in the first row and returns the cell where the first result row
		/// starts.
		/// </summary>
		private IRange populateSheetHeaders(IWorksheet sheet)
		{
			int periods = Values.SelectMany(m => m.Values).SelectMany(v => v.Values)
				.Select(r => r.IsConstant || r.TimeValue == null ? 1 : r.TimeValue.Length)
				.DefaultIfEmpty(1).Max();
			IRange cells = sheet.Cells;
			for (int i = 0; i < PowerBILeftHeaders.Length; i++)
			{
				cells[0, i].Value = PowerBILeftHeaders[i];
			}
			for (int p = 0; p < periods; p++)
			{
				cells[0, PowerBILeftHeaders.Length + p].Value = "Period " + (p + 1);
			}
			return cells[1, 0];
		}
	}

	public partial class ModelResultOneElementCombination
	{
		/// <summary>
		/// Writes one row at startCell: the left-hand columns, then the value of each period.
		/// Returns the cell below startCell, where the next row goes.
		/// </summary>
		public IRange ExportToPowerBITable(IRange startCell, List<string> leftHandColumns)
		{
			int col = 0;
			foreach (string text in leftHandColumns)
			{
				startCell[0, col++].Value = text;
			}
			if (IsConstant)
			{
				int periods = startCell.Worksheet.UsedRange.ColumnCount - col;
				for (int p = 0; p < System.Math.Max(1, periods); p++)
				{
					startCell[0, col + p].Value = ConstantValue;
				}
			}
			else if (TimeValue != null)
			{
				for (int p = 0; p < TimeValue.Length; p++)
				{
					startCell[0, col + p].Value = TimeValue[p];
				}
			}
			return startCell[1, 0];
		}
	}
}

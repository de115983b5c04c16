using System.Collections.Generic;
using System.Linq;
using FenbeRo;
using SpreadsheetGear;

namespace ModelMaker
{
	/// <summary>
	/// Looks for a circular reference among the formulas of a built workbook (a cell that,
	/// through the cells it uses, uses itself) and says where it is, naming the model items
	/// whose names appear in the formulas involved.
	/// </summary>
	public class CircularInSpreadsheet
	{
		private readonly IWorkbook _book;
		private readonly SourceModelVariables _variables;

		public CircularInSpreadsheet(IWorkbook book, SourceModelVariables variables)
		{
			_book = book;
			_variables = variables;
		}

		/// <summary>A message for the user, or "" when the workbook has no circular reference.</summary>
		public string WhereCircularInSpreadsheet()
		{
			if (_book == null) { return ""; }
			var state = new Dictionary<string, int>();
			foreach (IWorksheet sheet in _book.Worksheets)
			{
				foreach (IRange cell in sheet.UsedRange)
				{
					if (!cell.HasFormula) { continue; }
					var path = new List<IRange>();
					var cycle = findCycle(cell, state, path);
					if (cycle != null) { return describe(cycle); }
				}
			}
			return "";
		}

		private static string key(IRange cell) => cell.Worksheet.Name + "!" + cell.Address;

		/// <summary>Depth-first over formula precedents; state 1 = on the path, 2 = done.</summary>
		private static List<IRange> findCycle(IRange cell, Dictionary<string, int> state, List<IRange> path)
		{
			string k = key(cell);
			if (state.TryGetValue(k, out int s))
			{
				if (s == 2) { return null; }
				int start = path.FindIndex(c => key(c) == k);
				return path.Skip(start).ToList();
			}
			state[k] = 1;
			path.Add(cell);
			IRange precedents = null;
			try { precedents = cell.Precedents; } catch (System.Exception) { precedents = null; }
			if (precedents != null)
			{
				foreach (IRange p in precedents)
				{
					if (!p.HasFormula) { continue; }
					var cycle = findCycle(p, state, path);
					if (cycle != null) { return cycle; }
				}
			}
			path.RemoveAt(path.Count - 1);
			state[k] = 2;
			return null;
		}

		private string describe(List<IRange> cycle)
		{
			var cells = string.Join(", ", cycle.Select(key));
			var names = new List<string>();
			if (_variables != null)
			{
				string formulas = string.Join(" ", cycle.Select(c => c.Formula ?? ""));
				names = _variables.Values.Select(v => v.Name).Where(n => !string.IsNullOrEmpty(n) && formulas.Contains(n)).Distinct().Take(10).ToList();
			}
			return "The spreadsheet appears to be circular at " + cells
				+ (names.Any() ? " (involving " + string.Join(", ", names) + ")" : "")
				+ ". Please check the formulas of these items.";
		}
	}
}

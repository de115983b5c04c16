using System.Collections.Generic;
using System.Linq;
using FenbeRo;

namespace ModelMaker
{
	/// <summary>
	/// What a sum-of-above report line adds up: the lines above it in its report, back to the
	/// heading of its section or to the previous sum-of-above line (which is itself added when
	/// the line includes the previous total). Lines with their sign switched are subtracted.
	/// </summary>
	public static class SumOfAboveHandler
	{
		/// <summary>
		/// The lines the total adds, nearest first. Headings and lines with no item are skipped
		/// unless includeHeaders is set (they still end the section).
		/// </summary>
		public static List<IReportLine> GetItemsAbove(IReportLine total, bool includeHeaders)
		{
			var result = new List<IReportLine>();
			var lines = total?.ParentReport?.ReportLines;
			if (lines == null) { return result; }
			int index = lines.IndexOf(total);
			for (int i = index - 1; i >= 0; i--)
			{
				var line = lines[i];
				if (line == null) { continue; }
				if (isHeading(line))
				{
					if (includeHeaders) { result.Add(line); }
					break;
				}
				if (line.IsSumOfAbove)
				{
					if (total.SumOfAboveIncludesPreviousTotal) { result.Add(line); }
					break;
				}
				if (line.AssociatedSchematicNode != null || includeHeaders)
				{
					result.Add(line);
				}
			}
			return result;
		}

		/// <summary>
		/// The total as a formula, e.g. "[Sales]+[Other income]-[Costs]"; "0" when nothing is
		/// above it.
		/// </summary>
		public static string OBLText(IReportLine total)
		{
			var list = terms(total);
			if (!list.Any()) { return "0"; }
			string text = "";
			foreach (var term in list)
			{
				text += (term.negative ? "-" : (text.Length == 0 ? "" : "+")) + "[" + term.name + "]";
			}
			return text;
		}

		/// <summary>The total in words for a tool tip, e.g. "Sales + Other income - Costs".</summary>
		public static string ToolTipText(IReportLine total)
		{
			var list = terms(total);
			if (!list.Any()) { return "(nothing above to add)"; }
			string text = "";
			foreach (var term in list)
			{
				text += (term.negative ? (text.Length == 0 ? "-" : " - ") : (text.Length == 0 ? "" : " + ")) + term.name;
			}
			return text;
		}

		/// <summary>
		/// The names of the items the node's sum-of-above line adds (each once), top first; none
		/// when the node has no such line.
		/// </summary>
		public static List<string> UsedFunctionNames(IEquationNode node)
		{
			var total = node?.ReportLines?.FirstOrDefault(x => x != null && x.IsSumOfAbove);
			if (total == null) { return new List<string>(); }
			return terms(total).Select(t => t.name).Distinct().ToList();
		}

		private static List<(string name, bool negative)> terms(IReportLine total)
		{
			var result = new List<(string name, bool negative)>();
			var items = GetItemsAbove(total, false);
			for (int i = items.Count - 1; i >= 0; i--)
			{
				var line = items[i];
				var node = line.AssociatedSchematicNode;
				if (node == null) { continue; }
				result.Add((ReportBase.GetUnnegatedName(node.Name), line.SwitchSignForReport));
			}
			return result;
		}

		private static bool isHeading(IReportLine line)
		{
			var node = line.AssociatedSchematicNode;
			return line is IReportHeader || (node != null ? node.IsHeader : line.HeadingLevel > 0);
		}
	}
}

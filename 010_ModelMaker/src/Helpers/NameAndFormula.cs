using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace OpenboxBusinessLogic.extensions
{
	/// <summary>
	/// A formula line of a model blueprint, "Name {unit} = formula": the item's name, its unit,
	/// whether it is a constant, and the formula, in which an item may carry its unit in braces
	/// right after its name ("[Price]{$/unit}*[Volume]{units}"). Expression is the formula without
	/// those units.
	/// </summary>
	public class NameAndFormula
	{
		private static readonly Regex unitAfterItem = new Regex(@"\[([^\[\]]+)\]\s*\{([^{}]*)\}", RegexOptions.Compiled);

		private readonly string _formula;

		public NameAndFormula(string name, string formula, string unit, bool isConstant)
		{
			Name = name;
			_formula = formula ?? "";
			Unit = unit ?? "";
			IsConstant = isConstant;
		}

		public string Name { get; }
		public string Unit { get; }
		public bool IsConstant { get; }

		/// <summary>The formula, with the units after item names taken out.</summary>
		public string Expression => unitAfterItem.Replace(_formula, m => "[" + m.Groups[1].Value + "]").Trim();

		public bool HasUnitsInExpression => unitAfterItem.IsMatch(_formula);

		/// <summary>Each item named with a unit in the formula, and that unit (the first given).</summary>
		public Dictionary<string, string> PrecedentLabelsAndUnits()
		{
			var result = new Dictionary<string, string>();
			foreach (Match m in unitAfterItem.Matches(_formula))
			{
				string label = m.Groups[1].Value.Trim();
				if (!result.ContainsKey(label)) { result.Add(label, m.Groups[2].Value.Trim()); }
			}
			return result;
		}
	}
}

using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using FenbeRo;

namespace ModelMaker
{
	/// <summary>
	/// Items on one timeline seen from another: the copy of an item with a new formula, the
	/// formula that adds up (or, for a balance, takes the closing value of) an item over the
	/// periods of a finer timeline that fall in each period of a coarser one, and the items a
	/// formula names.
	/// </summary>
	public static class CompressedVariableHandler
	{
		/// <summary>A copy of the item (same calculation settings and names) with the formula given.</summary>
		public static ISourceModelVariable Copy(ISourceModelVariable item, string formula, string periodNumberName)
		{
			return item.Copy(formula);
		}

		public static void SetNewFormula(ISourceModelVariable item, string formula)
		{
			item.SourceFormula = formula;
		}

		/// <summary>
		/// The formula of an item compressed from fromAxis: the sum of the item's values in the
		/// periods whose compression factor (the pair's counter on the finer timeline) equals this
		/// period's number; for a balance (or a pair for balances) the value in the last of those
		/// periods. With otherAxis false the item and counter are read from fromAxis through
		/// PRIMARYAXIS/SECONDARYAXIS; with true they are on the same axis.
		/// </summary>
		public static string CompressionFormula(Dictionary<TimeCompressionFactorPair, ISourceModelVariable> timeCompressionVars,
			TimeCompressionFactorPair pair, ISourceModelVariable item, ISourceModelVariable periodNumber, TimeAxis fromAxis, bool sameAxis)
		{
			if (item.IsConstant) { return read(item.Name, fromAxis, sameAxis); }
			var counter = counterFor(timeCompressionVars, pair);
			if (counter == null) { return read(item.Name, fromAxis, sameAxis); }
			string values = "ALLVALUES(" + read(item.Name, fromAxis, sameAxis) + ")";
			string counts = "ALLVALUES(" + read(counter.Name, fromAxis, sameAxis) + ")";
			string period = "[" + periodNumber.Name + "]";
			if (pair.AsBalance || item.IsBalance)
			{
				return "INDEX(" + values + ",1,MATCH(" + period + "," + counts + ",1))";
			}
			return "SUMIFS(" + values + "," + counts + "," + period + ")";
		}

		private static ISourceModelVariable counterFor(Dictionary<TimeCompressionFactorPair, ISourceModelVariable> timeCompressionVars, TimeCompressionFactorPair pair)
		{
			if (timeCompressionVars == null || pair == null) { return null; }
			if (timeCompressionVars.TryGetValue(pair, out var counter)) { return counter; }
			return timeCompressionVars.FirstOrDefault(kv => kv.Key.Description == pair.Description).Value;
		}

		private static string read(string name, TimeAxis fromAxis, bool sameAxis)
		{
			string item = "[" + name + "]";
			if (sameAxis) { return item; }
			return (fromAxis == TimeAxis.Secondary ? "SECONDARYAXIS(" : "PRIMARYAXIS(") + item + ")";
		}

		/// <summary>
		/// The item as seen on the primary timeline (its primary equivalent): an item of the same
		/// name and units, whose formula compresses the item from the secondary timeline when
		/// the pair's counter exists already, and is the item's own formula until then (the
		/// parser sets the compression formula once the counters are made). The flags are those
		/// of a new model item: sign switched on reports, sum of the lines above, sub-total,
		/// used by other items, balance.
		/// </summary>
		public static ISourceModelVariable GenerateVarCompressed(Dictionary<TimeCompressionFactorPair, ISourceModelVariable> timeCompressionVars,
			SourceModelVariables tree, TimeCompressionFactorPair pair, ISourceModelVariable item,
			bool switchSignForReport, bool isSumOfAbove, bool isSubTotalNotSumOfAbove, bool hasDependents, bool isBalance)
		{
			return compressed(timeCompressionVars, tree, pair, item, item.Name, TimeAxis.Secondary, false,
				switchSignForReport, isSumOfAbove, isSubTotalNotSumOfAbove, hasDependents, isBalance);
		}

		/// <summary>
		/// The time header items (period start, end, number, ...) of reports more compressed than
		/// the primary timeline: one per header, named "header (compression)", reading the header
		/// over the periods that make up each report period (the value at the end of them with
		/// asBalance). They are added to the tree so the build places them.
		/// </summary>
		public static IEnumerable<ISourceModelVariable> GenerateCompressedVarsForReports(Dictionary<TimeCompressionFactorPair, ISourceModelVariable> timeCompressionVars,
			SourceModelVariables tree, TimeCompressionFactorPair pair, IEnumerable<ISourceModelVariable> headers, bool asBalance)
		{
			var result = new List<ISourceModelVariable>();
			foreach (var header in headers)
			{
				string name = header.Name + " (" + pair.Description + ")";
				var key = new VariableNameAndType(name, false, TimeAxis.Primary);
				if (tree.ContainsKey(key))
				{
					result.Add(tree[key]);
					continue;
				}
				var variable = compressed(timeCompressionVars, tree, pair, header, name, TimeAxis.Primary, true, false, false, false, true, asBalance || header.IsBalance);
				variable.MainAxis = TimeAxis.Primary;
				tree.Add(key, variable);
				result.Add(variable);
			}
			return result;
		}

		private static ISourceModelVariable compressed(Dictionary<TimeCompressionFactorPair, ISourceModelVariable> timeCompressionVars,
			SourceModelVariables tree, TimeCompressionFactorPair pair, ISourceModelVariable item, string name, TimeAxis fromAxis, bool sameAxis,
			bool switchSignForReport, bool isSumOfAbove, bool isSubTotalNotSumOfAbove, bool hasDependents, bool isBalance)
		{
			string periodNumberName = tree.StandardTimeVariableName(StandardNameEnum.PeriodNumber);
			var periodNumbers = tree.StandardTimeVariables(TimeAxis.Primary);
			string formula = item.SourceFormula;
			if (counterFor(timeCompressionVars, pair) != null && periodNumbers.ContainsKey(StandardNameEnum.PeriodNumber))
			{
				formula = CompressionFormula(timeCompressionVars, pair, item, periodNumbers[StandardNameEnum.PeriodNumber], fromAxis, sameAxis);
			}
			var variable = new NativeVariable(name, item.Units, formula, Parser.ParserCached.ParserTreeFor(formula ?? ""), item.Group, null,
				switchSignForReport, isSumOfAbove, isSubTotalNotSumOfAbove, hasDependents, isBalance, null, null, false,
				StandardNameEnum.None, periodNumberName, item.ProjectDimensions, "", null);
			return variable;
		}

		/// <summary>"SECONDARYAXIS([x])" (for the function named) becomes "[x]".</summary>
		public static string replaceAxisFunctionWithAxisVarName(string formula, string axisFunctionName)
		{
			if (string.IsNullOrEmpty(formula)) { return formula; }
			return Regex.Replace(formula, Regex.Escape(axisFunctionName) + @"\(\s*(\[[^\[\]]*\])\s*\)", "$1", RegexOptions.IgnoreCase);
		}

		/// <summary>The items of the tree that the formula names, on the axis given.</summary>
		public static SourceModelVariables varsInEquation(SourceModelVariables tree, string formula, TimeAxis axis)
		{
			var result = new SourceModelVariables();
			foreach (var name in EquationHelper.VariablesInEquation(formula, axis))
			{
				var item = tree.ItemByName(name.VariableName, axis);
				if (item != null && !result.ContainsKey(name)) { result.Add(name, item); }
			}
			return result;
		}
	}
}

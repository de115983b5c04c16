using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using FenbeRo;
using Parser;

namespace ModelMaker
{
	/// <summary>
	/// Reading the items a formula names: every [name] in it, each once, in the order they first
	/// appear.
	/// </summary>
	public static class EquationHelper
	{
		private static readonly Regex bracketed = new Regex(@"""(?:[^""]|"""")*""|\[([^\[\]]*)\]", RegexOptions.Compiled);

		/// <summary>
		/// The items the formula names, all on the given axis. Names keep their case; repeats
		/// (in any case) are listed once. An empty formula names none.
		/// </summary>
		public static ListOfVariableNamesAndTypes VariablesInEquation(string eqn, TimeAxis axis)
		{
			var result = new ListOfVariableNamesAndTypes();
			if (string.IsNullOrWhiteSpace(eqn)) { return result; }
			var names = new List<string>();
			ParseTree tree = null;
			try
			{
				tree = ParserCached.ParserTreeFor(eqn);
			}
			catch (Exception)
			{
				tree = null;
			}
			if (tree != null && !tree.Errors.Any())
			{
				collect(tree, names);
			}
			else
			{
				// A formula the parser rejects still names its bracketed items (text in quotes
				// is skipped).
				foreach (Match m in bracketed.Matches(eqn))
				{
					if (m.Groups[1].Success) { names.Add(m.Groups[1].Value); }
				}
			}
			var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
			foreach (string name in names.Select(n => n.Trim()))
			{
				if (name.Length > 0 && seen.Add(name))
				{
					result.Add(new VariableNameAndType(name, false, axis));
				}
			}
			return result;
		}

		private static void collect(ParseNode node, List<string> names)
		{
			if (node.Token != null && node.Token.Type == TokenType.VARIABLE && node.Nodes.Count == 0)
			{
				string text = (node.Token.Text ?? "").Trim();
				if (text.StartsWith("[")) { text = text.Substring(1); }
				if (text.EndsWith("]")) { text = text.Substring(0, text.Length - 1); }
				names.Add(text);
			}
			foreach (var child in node.Nodes)
			{
				collect(child, names);
			}
		}
	}
}

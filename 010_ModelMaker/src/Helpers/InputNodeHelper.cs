using System.Collections.Generic;
using System.Linq;
using FenbeRo;

namespace ModelMaker
{
	/// <summary>
	/// Following an item's precedents back to where they start.
	/// </summary>
	public static class InputNodeHelper
	{
		/// <summary>
		/// The items at the start of the item's precedent chains: those with no precedents of
		/// their own, and inputs, whose precedents are not followed (with inputsOnly, only the
		/// inputs). Each is listed once; the item
		/// itself is not, and circular references are followed only once.
		/// </summary>
		public static IEnumerable<IEquationNode> UltimateInputs(IEquationNode node, bool inputsOnly)
		{
			var result = new List<IEquationNode>();
			if (node == null) { return result; }
			var visited = new HashSet<IEquationNode> { node };
			var pending = new Stack<IEquationNode>((node.Precedents ?? new List<IEquationNode>()).Where(p => p != null).Reverse());
			while (pending.Count > 0)
			{
				var current = pending.Pop();
				if (!visited.Add(current)) { continue; }
				var precedents = (current.Precedents ?? new List<IEquationNode>()).Where(p => p != null).ToList();
				if (current.IsInput)
				{
					result.Add(current);
					continue;
				}
				if (!precedents.Any())
				{
					if (!inputsOnly) { result.Add(current); }
					continue;
				}
				for (int i = precedents.Count - 1; i >= 0; i--)
				{
					pending.Push(precedents[i]);
				}
			}
			return result;
		}
	}
}

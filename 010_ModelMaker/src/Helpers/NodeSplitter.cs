using System;
using FenbeRo;

namespace ModelMaker
{
	/// <summary>
	/// Splits an item in two: a new item placed next to it. For a calculation or input the new
	/// item takes over its formula and the item becomes a reference to the new one ([new]); a
	/// balance keeps its own formula and the new item refers to it. Items that use the original
	/// keep using it. The callers then rename the two and set the formulas they want.
	/// </summary>
	public class NodeSplitter
	{
		private readonly IDiagramValidator _validator;

		public NodeSplitter(IDiagramValidator validator)
		{
			_validator = validator ?? throw new ArgumentNullException(nameof(validator));
		}

		/// <summary>The new item, or null when the item cannot be split (built-in, or not in a model).</summary>
		public IEquationNode SplitNode(IEquationNode node)
		{
			if (node?.Parent == null || node.IsBuiltInTimeNode) { return null; }
			var project = node.Parent;
			UndoManager.Instance.PushComposite("Split " + node.Name);
			try
			{
				var split = project.AddNewVariable(node);
				split.Name = project.UnusedName(true, node.Name + " split");
				split.Units = node.Units;
				if (node.Dimensions != null) { split.Dimensions = node.Dimensions.Clone(); }
				split.Visible = true;
				if (node is IStockNode)
				{
					split.EquationOBXInternal = node.VarNameInEquationFormat;
				}
				else
				{
					split.EquationOBXInternal = node.EquationOBXInternal;
					node.EquationOBXInternal = split.VarNameInEquationFormat;
				}
				DiagramValidator.EquationConsistentWithDiagram(split);
				DiagramValidator.EquationConsistentWithDiagram(node);
				return split;
			}
			finally
			{
				UndoManager.Instance.PopComposite();
			}
		}
	}
}

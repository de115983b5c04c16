/*
 * Builds the chart explorer's tree. Each nested class is a node for one part of a chart (the chart
 * itself, axes, series, trendlines, page setup, and format pages such as fill, line and font), and
 * each fills its own children from its constructor. When the explorer asks a node for its command
 * node, the node reuses a listener of the right type already on the Command, or creates and
 * registers one, and then binds it to its own target in AssignUndoRedoCommandNodeEvents. ChartNode
 * chooses the top-level categories from the explorer's CategoryFlags and routes refresh calls down
 * to the axes and series nodes. Those nodes reconcile their children against the live chart by
 * object identity.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using RENNOTIA.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Charts;

/// <remarks>
/// This is the base tree node class used by all containers.
/// </remarks>
internal abstract partial class ContainerNode : ExplorerNode
{
	/// <summary>
	/// Every accessor below works through the Explorer stored by the base class, so a node is
	/// usable as soon as this constructor returns.
	/// </summary>
	internal ContainerNode(ExplorerBase explorer) : base(explorer)
	{
	}

	/// <summary>
	/// Containers offer no "add child" action by default; SeriesCollectionNode overrides this to
	/// return true.
	/// </summary>
	internal virtual bool AddChildEnabled { [MethodImpl(MethodImplOptions.AggressiveInlining)] get { return false; } }

	/// <summary>
	/// Defaults to false; SeriesCollectionNode overrides it with an editability check and a
	/// 255-series ceiling.
	/// </summary>
	internal virtual bool CanAddChild { [MethodImpl(MethodImplOptions.AggressiveInlining)] get { return false; } }

	/// <summary>
	/// Defaults to false; TrendlinesNode is the one override in this file that returns true.
	/// </summary>
	[MethodImpl(MethodImplOptions.AggressiveInlining)]
	internal virtual bool IsListNode()
	{
		return false;
	}

	/// <summary>
	/// Defaults to false; TrendlinesNode overrides it to return true only while its series has
	/// fewer than 255 trendlines.
	/// </summary>
	[MethodImpl(MethodImplOptions.AggressiveInlining)]
	internal virtual bool HasItemLimit()
	{
		return false;
	}

	/// <summary>
	/// Casts the explorer held by the base class, so a node whose explorer is not a ChartExplorer
	/// throws InvalidCastException here and in every helper built on it.
	/// </summary>
	[MethodImpl(MethodImplOptions.AggressiveInlining)]
	internal SpreadsheetGear.Windows.Forms.ChartExplorer ChartExplorer()
	{
		return (SpreadsheetGear.Windows.Forms.ChartExplorer)Explorer;
	}

	/// <summary>
	/// No resource check is made here; callers that must tolerate a missing chart test
	/// ChartResourceExists first, as PageSetup does.
	/// </summary>
	[MethodImpl(MethodImplOptions.AggressiveInlining)]
	internal IChart Chart()
	{
		return ChartSource().Chart();
	}

	[MethodImpl(MethodImplOptions.AggressiveInlining)]
	internal bool ExplorerIsEditable()
	{
		return ChartExplorer().IsEditable();
	}

	[MethodImpl(MethodImplOptions.AggressiveInlining)]
	internal bool ChartResourceExists()
	{
		return ChartSource().ResourceExists();
	}

	[MethodImpl(MethodImplOptions.AggressiveInlining)]
	internal IPageSetup PageSetup()
	{
		// Returns null instead of touching Chart() when the chart resource is absent;
		// PageSetupNode.GetChartObject passes that null straight on.
		if (!ChartResourceExists()) return null;
		return Chart().PageSetup;
	}

	/// <summary>
	/// No-op hooks; SeriesCollectionNode overrides the series one and TrendlinesNode overrides the
	/// trendline one, each queuing an add command.
	/// </summary>
	internal virtual void OnAddSeriesRequested2()
	{
	}

	internal virtual void OnAddTrendlineRequested()
	{
	}

	/// <summary>
	/// Default binding only clears the command node's events. AxesNode, ChartAreaNode,
	/// ChartDataNode, ChartTitleNode, LegendNode and RadarLabelsNode do not override it, so they
	/// get this on every GetChildCommandNode call.
	/// </summary>
	internal override void AssignUndoRedoCommandNodeEvents(CommandNode commandNode)
	{
		commandNode.ResetEvents();
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	internal partial class ChartNode : ContainerNode
	{
		/// <summary>
		/// Each of these fields is assigned only in Update when its category flag is set, and holds
		/// the same instance that was added to Nodes; for a filtered-out category it stays null.
		/// </summary>
		private ChartDataNode _ChartData;
		private ChartAreaNode _ChartArea;
		private LegendNode _Legend;
		private ChartTitleNode _ChartTitle;
		private AxesNode _Axes;
		private SeriesCollectionNode _SeriesCollection;
		private PageSetupNode _PageSetup;

		internal ChartNode(ExplorerBase explorer) : base(explorer)
		{
			// The chart-level chart-type source is built from CommandTarget here;
			// AssignUndoRedoCommandNodeEvents hands it to the ChartCommandNode.
			chartType = new ChartTypeTarget.Source.ChartSource(CommandTarget());
			// Update builds the category children and also adds this node to the TreeView root, so
			// constructing a ChartNode places it in the view.
			Update();
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "Chart";
		}

		internal override ExplorerNode GetChildNodeFromObject(object @object)
		{
			// Any IChart resolves to this node, whichever chart it is; every other object goes to
			// the base lookup.
			if (@object is IChart)
				return this;

			return base.GetChildNodeFromObject(@object);
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			// Command.Find returns a listener of this type that is already registered. A new
			// ChartCommandNode is created and added only when none exists, so repeated calls for
			// one Command reuse a single instance. The sibling classes below follow the same
			// pattern.
			CommandNode node = command.Find(typeof(ChartCommandNode));
			if (node == null)
			{
				node = new ChartCommandNode(CommandTarget(), Chart());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		internal override ExplorerNode GetDefaultNode()
		{
			// When the category filter hides something and at least one child exists, the first
			// child becomes the default. For example, flags of Axes|SeriesCollection select the
			// Axes node. With All flags, or with no children, the base class decides.
			if (!ContainsAll() && Nodes.Count > 0)
				return (ExplorerNode)FirstNode;

			return base.GetDefaultNode();
		}

		internal override void AssignUndoRedoCommandNodeEvents(CommandNode commandNode)
		{
			((ChartCommandNode)commandNode).AssignEvents(chartType);
		}

		internal void RefreshAxesNodes()
		{
			// Only the Axes flag guarantees an "Axes" child. Without this check GetAxesNode would
			// get null from the keyed lookup, and the call would throw.
			if ((ChartExplorer().CategoryFlags & SpreadsheetGear.Windows.Forms.ChartExplorerCategoryFlags.Axes) != 0)
				GetAxesNode().RefreshAxes();
		}

		internal void RefreshSeriesNodes()
		{
			if ((ChartExplorer().CategoryFlags & SpreadsheetGear.Windows.Forms.ChartExplorerCategoryFlags.SeriesCollection) != 0)
				GetSeriesCollectionNode().RefreshSeriesNodes();
		}

		internal void RefreshTrendlineNodes()
		{
			// Trendline nodes live under series containers, so the SeriesCollection flag gates
			// trendline refreshes as well.
			if ((ChartExplorer().CategoryFlags & SpreadsheetGear.Windows.Forms.ChartExplorerCategoryFlags.SeriesCollection) != 0)
				GetSeriesCollectionNode().RefreshTrendlineNodes();
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		bool ContainsAll()
		{
			// This is an exact equality test, so clearing any single bit of All makes it false.
			return ChartExplorer().CategoryFlags == SpreadsheetGear.Windows.Forms.ChartExplorerCategoryFlags.All;
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		AxesNode GetAxesNode()
		{
			// The keyed TreeNodeCollection lookup returns null when no child has the key; callers
			// check the category flag before using the result.
			return (AxesNode)Nodes["Axes"];
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		SeriesCollectionNode GetSeriesCollectionNode()
		{
			return (SeriesCollectionNode)Nodes["SeriesCollection"];
		}

		/// <summary>
		/// The order of the flag tests fixes the order shown: data source, chart area, plot area,
		/// legend, title, axes, series, page setup. Update is called only from the constructor.
		/// </summary>
		private void Update()
		{
			Text = "Chart";
			Nodes.Clear();

			SpreadsheetGear.Windows.Forms.ChartExplorerCategoryFlags flags = ChartExplorer().CategoryFlags;
			if ((flags & SpreadsheetGear.Windows.Forms.ChartExplorerCategoryFlags.ChartData) != 0)
				Nodes.Add(_ChartData = new ChartDataNode(Explorer));
			if ((flags & SpreadsheetGear.Windows.Forms.ChartExplorerCategoryFlags.ChartArea) != 0)
				Nodes.Add(_ChartArea = new ChartAreaNode(Explorer));
			if ((flags & SpreadsheetGear.Windows.Forms.ChartExplorerCategoryFlags.PlotArea) != 0)
				Nodes.Add(plotArea = new PlotAreaNode.PlotAreaLabelsNode(Explorer, new FillTarget.Source.ChartSource(Explorer.UIManager, ChartElement.PlotArea), new ArrowheadTables.Source.ChartSource(Explorer.UIManager, ChartElement.PlotArea)));
			if ((flags & SpreadsheetGear.Windows.Forms.ChartExplorerCategoryFlags.Legend) != 0)
				Nodes.Add(_Legend = new LegendNode(Explorer));
			if ((flags & SpreadsheetGear.Windows.Forms.ChartExplorerCategoryFlags.ChartTitle) != 0)
				Nodes.Add(_ChartTitle = new ChartTitleNode(Explorer));
			if ((flags & SpreadsheetGear.Windows.Forms.ChartExplorerCategoryFlags.Axes) != 0)
				Nodes.Add(_Axes = new AxesNode(Explorer));
			if ((flags & SpreadsheetGear.Windows.Forms.ChartExplorerCategoryFlags.SeriesCollection) != 0)
				Nodes.Add(_SeriesCollection = new SeriesCollectionNode(Explorer));
			if ((flags & SpreadsheetGear.Windows.Forms.ChartExplorerCategoryFlags.PageSetup) != 0)
				Nodes.Add(_PageSetup = new PageSetupNode(Explorer));

			Explorer.TreeView.Nodes.Add(this);
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private partial class AlignmentNode : ContainerNode
	{
		internal AlignmentNode(ExplorerBase explorer) : base(explorer)
		{
			Update();
		}

		/// <summary>
		/// Runs the base constructor first, which labels the node, then stores the source that
		/// AssignUndoRedoCommandNodeEvents gives to the AlignmentCommandNode.
		/// </summary>
		internal AlignmentNode(ExplorerBase explorer, AlignmentTarget.Source common) : this(explorer)
		{
			Common(common);
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "Alignment";
		}

		/// <summary>
		/// Alignment is a leaf page, so Update only sets the label and empties the children.
		/// </summary>
		internal void Update()
		{
			Text = "Alignment";
			Nodes.Clear();
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(AlignmentCommandNode));
			if (node == null)
			{
				node = new AlignmentCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		/// <summary>
		/// Binds the shared AlignmentCommandNode to this node's alignment source each time the node
		/// is asked for it.
		/// </summary>
		internal override void AssignUndoRedoCommandNodeEvents(CommandNode commandNode)
		{
			((AlignmentCommandNode)commandNode).AssignEvents(alignment);
		}

		internal void Common(AlignmentTarget.Source common)
		{
			alignment = common;
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private class AxesNode : ContainerNode
	{
		internal AxesNode(ExplorerBase explorer) : base(explorer)
		{
			Update();
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "Axes";
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(AxesCommandNode));
			if (node == null)
			{
				node = new AxesCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		/// <summary>
		/// Cheap path: when the axis count matches the child count and each position has the same
		/// AxisGroup and Type, each AxisNode only swaps in the new IAxis and relabels. Otherwise
		/// the whole list is rebuilt. For example, two children (primary category and primary
		/// value) against three axes after a secondary value axis appears gives a count mismatch
		/// and a rebuild.
		/// </summary>
		internal void RefreshAxes()
		{
			// Do a sync against the chart axes and the node children.
			List<IAxis> axes = ChartHelper.Axes(Chart());

			bool syncNeeded = axes.Count != Nodes.Count;

			if (!syncNeeded)
			{
				for (int i = 0; i < axes.Count; i++)
				{
					// Update adds only AxisNode children, which is why the position-by-position
					// cast is expected to succeed.
					AxisNode node = Nodes[i] as AxisNode;
					IAxis nodeAxis = node.Axis();
					IAxis axis = axes[i];
					if (nodeAxis.AxisGroup != axis.AxisGroup ||
						nodeAxis.Type != axis.Type)
					{
						syncNeeded = true;
						break;
					}
					// Matched, just update the node.
					node.Axis(axis);
				}
			}

			if (syncNeeded)
				Update(axes);
		}

		/// <summary>
		/// Reads the chart's axes through ChartHelper.Axes and builds one child per axis, in that
		/// list's order.
		/// </summary>
		private void Update()
		{
			Text = "Axes";
			List<IAxis> axes = ChartHelper.Axes(Chart());
			Update(axes);
		}

		/// <summary>
		/// A rebuild creates fresh AxisNode objects, so each axis's format subtree is rebuilt along
		/// with it.
		/// </summary>
		private void Update(List<IAxis> axes)
		{
			Nodes.Clear();

			for (int i = 0; i < axes.Count; i++)
			{
				IAxis axis = axes[i];
				Nodes.Add(new AxisNode(Explorer, axis));
			}
		}

		/// <summary>
		/// Compares by reference and returns false for an empty list.
		/// </summary>
		private bool ContainsAxis(List<IAxis> axes, IAxis axis)
		{
			for (int i = 0; i < axes.Count; i++)
			{
				if (axes[i] == axis)
					return true;
			}
			return false;
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private class AxisNode : ContainerNode
	{
		/// <summary>
		/// The axis this node edits. The child format nodes built in Update target this same
		/// reference.
		/// </summary>
		private IAxis _Axis;

		internal AxisNode(ExplorerBase explorer, IAxis axis) : base(explorer)
		{
			_Axis = axis;
			Update();
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "Axis";
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal IAxis Axis()
		{
			return _Axis;
		}

		/// <summary>
		/// Only the reference and the label change here; the children built in Update keep the
		/// targets they were created with.
		/// </summary>
		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal void Axis(IAxis axis)
		{
			_Axis = axis;
			Text = ChartHelper.DisplayName(_Axis);
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal AxisAdapter AsAxisAdapter()
		{
			// Assumes the IAxis is an AxisAdapter; any other implementation throws
			// InvalidCastException here and in GetAxisType.
			return (AxisAdapter)Axis();
		}

		/// <summary>
		/// Returns the axis, so object-to-node lookups in the explorer can land on this node.
		/// </summary>
		internal override object GetChartObject()
		{
			return _Axis;
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node;

			// The command node type follows the axis kind. Value and any unrecognised kind share
			// ValueAxisCommandNode.
			switch (GetAxisType())
			{
				case AxisKind.Category:
					node = command.Find(typeof(CategoryAxisCommandNode));
					if (node == null)
					{
						node = new CategoryAxisCommandNode(CommandTarget());
						command.AddListener(node);
					}
					break;
				case AxisKind.Series:
					node = command.Find(typeof(SeriesAxisCommandNode));
					if (node == null)
					{
						node = new SeriesAxisCommandNode(CommandTarget());
						command.AddListener(node);
					}
					break;
				case AxisKind.Value:
				default:
					node = command.Find(typeof(ValueAxisCommandNode));
					if (node == null)
					{
						node = new ValueAxisCommandNode(CommandTarget());
						command.AddListener(node);
					}
					break;
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		internal override void AssignUndoRedoCommandNodeEvents(CommandNode commandNode)
		{
			// This switch must match the one in GetChildCommandNode, so that each cast hits the
			// type created there.
			switch (GetAxisType())
			{
				case AxisKind.Category:
					((CategoryAxisCommandNode)commandNode).AssignEvents(_Axis);
					break;
				case AxisKind.Series:
					((SeriesAxisCommandNode)commandNode).AssignEvents(_Axis);
					break;
				case AxisKind.Value:
				default:
					((ValueAxisCommandNode)commandNode).AssignEvents(_Axis);
					break;
			}
		}

		/// <summary>
		/// Builds six fixed children: number format, alignment, font and line for the axis, then a
		/// LineWidthNode on the MajorGridlines target and a LineDashNode on the MinorGridlines
		/// target for the same axis.
		/// </summary>
		private void Update()
		{
			Text = ChartHelper.DisplayName(_Axis);
			Nodes.Clear();
			Nodes.Add(new NumberFormatNode(Explorer, new NumberFormatTarget.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.Axis, _Axis))));
			Nodes.Add(new AlignmentNode(Explorer, new AlignmentTarget.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.Axis, _Axis))));
			Nodes.Add(new FontContainer(Explorer, new FontTarget.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.Axis, _Axis))));
			Nodes.Add(new LineNode(Explorer, new ArrowheadTables.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.Axis, _Axis))));
			Nodes.Add(new LineNode.LineSpecNode.LineWidthNode(Explorer, new ArrowheadTables.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.MajorGridlines, _Axis))));
			Nodes.Add(new LineNode.LineSpecNode.LineDashNode(Explorer, new ArrowheadTables.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.MinorGridlines, _Axis))));
			// The title child exists only if the title is visible when the node is built. The
			// cheap path of RefreshAxes does not re-check this.
			if (AsAxisAdapter().Title().IsVisible())
				Nodes.Add(new AxisTitleNode(Explorer, _Axis));
		}

		/// <summary>
		/// Reads the kind through AxisAdapter; both command-node switches depend on it.
		/// </summary>
		private AxisKind GetAxisType()
		{
			return AsAxisAdapter().Kind();
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private class AxisTitleNode : ContainerNode
	{
		private IAxis _Axis;

		internal AxisTitleNode(ExplorerBase explorer, IAxis axis) : base(explorer)
		{
			_Axis = axis;
			Update();
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "AxisTitle";
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(AxisTitleCommandNode));
			if (node == null)
			{
				node = new AxisTitleCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		internal override void AssignUndoRedoCommandNodeEvents(CommandNode commandNode)
		{
			((AxisTitleCommandNode)commandNode).AssignEvents(_Axis);
		}

		/// <summary>
		/// All four children target ChartElement.AxisTitle for this axis: alignment, font, fill and
		/// line.
		/// </summary>
		private void Update()
		{
			Text = "Title";
			Nodes.Clear();
			Nodes.Add(new AlignmentNode(Explorer, new AlignmentTarget.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.AxisTitle, _Axis))));
			Nodes.Add(new FontContainer(Explorer, new FontTarget.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.AxisTitle, _Axis))));
			Nodes.Add(new FillNode(Explorer, new FillTarget.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.AxisTitle, _Axis))));
			Nodes.Add(new LineNode(Explorer, new ArrowheadTables.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.AxisTitle, _Axis))));
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private class ChartAreaNode : ContainerNode
	{
		internal ChartAreaNode(ExplorerBase explorer) : base(explorer)
		{
			Update();
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "ChartArea";
		}

		/// <summary>
		/// ChartAreaNode does not override AssignUndoRedoCommandNodeEvents, so the base ResetEvents
		/// binding applies to the ChartAreaCommandNode.
		/// </summary>
		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(ChartAreaCommandNode));
			if (node == null)
			{
				node = new ChartAreaCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		/// <summary>
		/// The children use ChartElement.ChartArea directly rather than a per-object ChartTarget,
		/// because there is one chart area per chart.
		/// </summary>
		private void Update()
		{
			Text = "Chart Area";
			Nodes.Clear();
			Nodes.Add(new FontContainer(Explorer, new FontTarget.Source.ChartSource(Explorer.UIManager, ChartElement.ChartArea)));
			Nodes.Add(new FillNode(Explorer, new FillTarget.Source.ChartSource(Explorer.UIManager, ChartElement.ChartArea)));
			Nodes.Add(new LineNode(Explorer, new ArrowheadTables.Source.ChartSource(Explorer.UIManager, ChartElement.ChartArea)));
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private class ChartDataNode : ContainerNode
	{
		internal ChartDataNode(ExplorerBase explorer) : base(explorer)
		{
			Update();
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "ChartData";
		}

		/// <summary>
		/// A leaf node whose ChartDataSourceCommandNode gets only the base ResetEvents binding.
		/// </summary>
		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(ChartDataSourceCommandNode));
			if (node == null)
			{
				node = new ChartDataSourceCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		private void Update()
		{
			Text = "Data Source";
			Nodes.Clear();
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private class ChartTitleNode : ContainerNode
	{
		internal ChartTitleNode(ExplorerBase explorer) : base(explorer)
		{
			Update();
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "ChartTitle";
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(ChartTitleCommandNode));
			if (node == null)
			{
				node = new ChartTitleCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		/// <summary>
		/// Title children: alignment, font, fill and line, all aimed at ChartElement.ChartTitle.
		/// </summary>
		private void Update()
		{
			Text = "Title";
			Nodes.Clear();
			Nodes.Add(new AlignmentNode(Explorer, new AlignmentTarget.Source.ChartSource(Explorer.UIManager, ChartElement.ChartTitle)));
			Nodes.Add(new FontContainer(Explorer, new FontTarget.Source.ChartSource(Explorer.UIManager, ChartElement.ChartTitle)));
			Nodes.Add(new FillNode(Explorer, new FillTarget.Source.ChartSource(Explorer.UIManager, ChartElement.ChartTitle)));
			Nodes.Add(new LineNode(Explorer, new ArrowheadTables.Source.ChartSource(Explorer.UIManager, ChartElement.ChartTitle)));
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private partial class FillNode : ContainerNode
	{
		internal FillNode(ExplorerBase explorer) : base(explorer)
		{
			Update();
		}

		/// <summary>
		/// The base constructor labels the node; Common then stores the fill source that is later
		/// bound to PicturesFillCommandNode.
		/// </summary>
		internal FillNode(ExplorerBase explorer, FillTarget.Source common) : this(explorer)
		{
			Common(common);
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "Fill";
		}

		internal void Update()
		{
			Text = "Fill";
			Nodes.Clear();
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(PicturesFillCommandNode));
			if (node == null)
			{
				node = new PicturesFillCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		/// <summary>
		/// Binds the shared PicturesFillCommandNode to this node's fill source.
		/// </summary>
		internal override void AssignUndoRedoCommandNodeEvents(CommandNode commandNode)
		{
			((PicturesFillCommandNode)commandNode).AssignEvents(fill);
		}

		internal void Common(FillTarget.Source common)
		{
			fill = common;
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private partial class FontContainer : ContainerNode
	{
		internal FontContainer(ExplorerBase explorer) : base(explorer)
		{
			Update();
		}

		/// <summary>
		/// Same two-step construction as FillNode, storing the font source for FontCommandNode.
		/// </summary>
		internal FontContainer(ExplorerBase explorer, FontTarget.Source common) : this(explorer)
		{
			Common(common);
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "Font";
		}

		internal void Update()
		{
			Text = "Font";
			Nodes.Clear();
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(FontCommandNode));
			if (node == null)
			{
				node = new FontCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		internal override void AssignUndoRedoCommandNodeEvents(CommandNode commandNode)
		{
			((FontCommandNode)commandNode).AssignEvents(font);
		}

		internal void Common(FontTarget.Source common)
		{
			font = common;
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private class LegendNode : ContainerNode
	{
		internal LegendNode(ExplorerBase explorer) : base(explorer)
		{
			Update();
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "Legend";
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(LegendCommandNode));
			if (node == null)
			{
				node = new LegendCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		/// <summary>
		/// Legend children are font, fill and line, all on ChartElement.Legend.
		/// </summary>
		private void Update()
		{
			Text = "Legend";
			Nodes.Clear();
			Nodes.Add(new FontContainer(Explorer, new FontTarget.Source.ChartSource(Explorer.UIManager, ChartElement.Legend)));
			Nodes.Add(new FillNode(Explorer, new FillTarget.Source.ChartSource(Explorer.UIManager, ChartElement.Legend)));
			Nodes.Add(new LineNode(Explorer, new ArrowheadTables.Source.ChartSource(Explorer.UIManager, ChartElement.Legend)));
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private partial class LineNode : ContainerNode
	{
		internal LineNode(ExplorerBase explorer) : base(explorer)
		{
			Update();
		}

		/// <summary>
		/// Stores the ArrowheadTables source that AssignUndoRedoCommandNodeEvents gives to
		/// LinePropertiesCommandNode.
		/// </summary>
		internal LineNode(ExplorerBase explorer, ArrowheadTables.Source common) : this(explorer)
		{
			Common(common);
		}

		/// <summary>
		/// Update calls this virtual from the constructor. An override in a derived line node
		/// therefore runs before that derived constructor's body, and must not rely on fields set
		/// there.
		/// </summary>
		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal virtual string LineNodeText()
		{
			return "Line";
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "Line";
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(LinePropertiesCommandNode));
			if (node == null)
			{
				node = new LinePropertiesCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		/// <summary>
		/// Binds the shared LinePropertiesCommandNode to this node's line source.
		/// </summary>
		internal override void AssignUndoRedoCommandNodeEvents(CommandNode commandNode)
		{
			((LinePropertiesCommandNode)commandNode).AssignEvents(line);
		}

		internal void Common(ArrowheadTables.Source common)
		{
			line = common;
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		void Update()
		{
			Text = LineNodeText();
			Nodes.Clear();
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private class NumberFormatNode : ContainerNode
	{
		/// <summary>
		/// The source handed to NumberFormatCommandNode; it stays null when the one-argument
		/// constructor is used alone.
		/// </summary>
		private NumberFormatTarget.Source numberFormat;

		internal NumberFormatNode(ExplorerBase explorer) : base(explorer)
		{
			Update();
		}

		internal NumberFormatNode(ExplorerBase explorer, NumberFormatTarget.Source common) : this(explorer)
		{
			Common(common);
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "NumberFormat";
		}

		internal void Update()
		{
			Text = "Number";
			Nodes.Clear();
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(NumberFormatCommandNode));
			if (node == null)
			{
				node = new NumberFormatCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		internal override void AssignUndoRedoCommandNodeEvents(CommandNode commandNode)
		{
			((NumberFormatCommandNode)commandNode).AssignEvents(numberFormat);
		}

		internal void Common(NumberFormatTarget.Source common)
		{
			numberFormat = common;
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private class PageSetupNode : ContainerNode
	{
		internal PageSetupNode(ExplorerBase explorer) : base(explorer)
		{
			Update();
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "PageSetup";
		}

		/// <summary>
		/// Returns null when the chart resource is missing, through ContainerNode.PageSetup.
		/// </summary>
		internal override object GetChartObject()
		{
			return PageSetup();
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(PageSetupCommandNode));
			if (node == null)
			{
				node = new PageSetupCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		/// <summary>
		/// Casts the chart to IPrintable; a chart that does not implement it throws
		/// InvalidCastException. The four page-setup children cast the same way.
		/// </summary>
		internal override void AssignUndoRedoCommandNodeEvents(CommandNode commandNode)
		{
			((PageSetupCommandNode)commandNode).AssignEvents((IPrintable)Chart());
		}

		/// <summary>
		/// The four children appear in the fixed order margins, header, footer, chart. Each of them
		/// binds to the same chart.
		/// </summary>
		internal void Update()
		{
			Text = "Page Setup";
			Nodes.Clear();
			Nodes.Add(new PageSetupMarginsNode(Explorer));
			Nodes.Add(new PageSetupHeaderNode(Explorer));
			Nodes.Add(new PageSetupFooterNode(Explorer));
			Nodes.Add(new PageSetupChartNode(Explorer));
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private class PageSetupMarginsNode : ContainerNode
	{
		internal PageSetupMarginsNode(ExplorerBase explorer) : base(explorer)
		{
			Update();
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "PageSetupMargins";
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(PageSetupMarginsCommandNode));

			if (node == null)
			{
				node = new PageSetupMarginsCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		/// <summary>
		/// Binds the margins command node to the whole chart as an IPrintable, not to a narrower
		/// target.
		/// </summary>
		internal override void AssignUndoRedoCommandNodeEvents(CommandNode commandNode)
		{
			((PageSetupMarginsCommandNode)commandNode).AssignEvents((IPrintable)Chart());
		}

		internal void Update()
		{
			Text = "Margins";
			Nodes.Clear();
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private class PageSetupHeaderNode : ContainerNode
	{
		internal PageSetupHeaderNode(ExplorerBase explorer) : base(explorer)
		{
			Update();
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "PageSetupHeader";
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(PageSetupHeaderCommandNode));
			if (node == null)
			{
				node = new PageSetupHeaderCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		internal override void AssignUndoRedoCommandNodeEvents(CommandNode commandNode)
		{
			((PageSetupHeaderCommandNode)commandNode).AssignEvents((IPrintable)Chart());
		}

		internal void Update()
		{
			Text = "Header";
			Nodes.Clear();
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private class PageSetupFooterNode : ContainerNode
	{
		internal PageSetupFooterNode(ExplorerBase explorer) : base(explorer)
		{
			Update();
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "PageSetupFooter";
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(PageSetupFooterCommandNode));
			if (node == null)
			{
				node = new PageSetupFooterCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		internal override void AssignUndoRedoCommandNodeEvents(CommandNode commandNode)
		{
			((PageSetupFooterCommandNode)commandNode).AssignEvents((IPrintable)Chart());
		}

		internal void Update()
		{
			Text = "Footer";
			Nodes.Clear();
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private class PageSetupChartNode : ContainerNode
	{
		internal PageSetupChartNode(ExplorerBase explorer) : base(explorer)
		{
			Update();
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "PageSetupChart";
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(PageSetupChartCommandNode));
			if (node == null)
			{
				node = new PageSetupChartCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		internal override void AssignUndoRedoCommandNodeEvents(CommandNode commandNode)
		{
			((PageSetupChartCommandNode)commandNode).AssignEvents((IPrintable)Chart());
		}

		internal void Update()
		{
			Text = "Chart";
			Nodes.Clear();
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private class RadarLabelsNode : ContainerNode
	{
		private ISeries _Series;

		internal RadarLabelsNode(ExplorerBase explorer, ISeries series) : base(explorer)
		{
			_Series = series;
			Update();
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "RadarAxisLabels";
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(RadarLabelsCommandNode));
			if (node == null)
			{
				node = new RadarLabelsCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		/// <summary>
		/// The three children target ChartElement.RadarAxisLabels for this series; the node itself
		/// gets the base ResetEvents binding.
		/// </summary>
		private void Update()
		{
			Text = "Radar Labels";
			Nodes.Clear();
			Nodes.Add(new NumberFormatNode(Explorer, new NumberFormatTarget.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.RadarAxisLabels, _Series))));
			Nodes.Add(new AlignmentNode(Explorer, new AlignmentTarget.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.RadarAxisLabels, _Series))));
			Nodes.Add(new FontContainer(Explorer, new FontTarget.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.RadarAxisLabels, _Series))));
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private partial class SeriesContainer : ContainerNode
	{
		/// <summary>
		/// The series this container shows, followed by a snapshot taken in SetSeries: index, chart
		/// group, line/marker style flags and error-bar directions. Series(ISeries) compares a
		/// fresh snapshot against it to decide between relabelling and rebuilding.
		/// </summary>
		private ISeries _Series;
		private TrendlinesNode _Trendlines;
		private int _SeriesIndex;
		private LineStyles _LineStyles;
		private MarkerStyles _MarkerStyles;
		private bool _HasXErrorBars;
		private bool _HasYErrorBars;

		internal SeriesContainer(ExplorerBase explorer, ISeries series) : base(explorer)
		{
			SetSeries(series);
		}

		/// <summary>
		/// Series nodes can be removed, and renamed only while the explorer is editable.
		/// </summary>
		internal override bool RemoveChildEnabled
		{
			[MethodImpl(MethodImplOptions.AggressiveInlining)]
			get { return true; }
		}

		internal override bool RenameSheetEnabled
		{
			[MethodImpl(MethodImplOptions.AggressiveInlining)]
			get { return ExplorerIsEditable(); }
		}

		/// <summary>
		/// Only queues a DeleteSeries command; no tree node is removed here. RefreshSeriesNodes
		/// removes containers whose series has left the collection.
		/// </summary>
		internal override void OnDeleteRequested()
		{
			AddCommand(new ChartCommands.DeleteSeries(Chart(), _Series));
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "Series";
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal ISeries Series()
		{
			return _Series;
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal void Series(ISeries series)
		{
			// Computes the same state SetSeries caches. For example, if Y error bars become
			// visible, _HasYErrorBars (false) differs from the new value (true), and SetSeries
			// rebuilds the children to add a Y error-bar node.
			int index = Index(series);
			ChartGroupType group = ChartGroup(series);
			LineStyles lineStyles;
			MarkerStyles markerStyles;
			bool hasXErrorBars;
			bool hasYErrorBars;
			GetUIState(series, out lineStyles, out markerStyles, out hasXErrorBars, out hasYErrorBars);
			// Update the series node. If we cannot simply update the node, rebuild
			// its children which adds or removes nodes where necessary.
			if (_SeriesIndex != index ||
				chartGroup != group ||
				_LineStyles != lineStyles ||
				_MarkerStyles != markerStyles ||
				_HasXErrorBars != hasXErrorBars ||
				_HasYErrorBars != hasYErrorBars)
			{
				SetSeries(series);
				return;
			}

			// Matched so far, update the text if changed.
			string text = series.Name;
			// Nothing structural changed, so at most the label follows a rename.
			if (!String.Equals(Text, text))
				Text = text;
			// The reference is stored only after the comparisons above, which read the cached
			// fields rather than _Series.
			_Series = series;
		}

		internal override object GetChartObject()
		{
			return _Series;
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(SeriesCommandNode));
			if (node == null)
			{
				node = new SeriesCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		internal override void AssignUndoRedoCommandNodeEvents(CommandNode commandNode)
		{
			((SeriesCommandNode)commandNode).AssignEvents(_Series);
		}

		internal void RefreshTrendlines()
		{
			// _Trendlines is null when the series showed no trendlines at the last SetSeries, so
			// this does nothing then.
			if (_Trendlines != null)
				_Trendlines.RefreshTrendlines();
		}

		/// <summary>
		/// The first call adds ChartTypeNode and SeriesDataNode. Later calls keep those two and
		/// strip everything after them, so those two keep the series given the first time.
		/// </summary>
		private void SetSeries(ISeries series)
		{
			_Series = series;
			_SeriesIndex = Index(_Series);
			chartGroup = ChartGroup(_Series);
			GetUIState(_Series, out _LineStyles, out _MarkerStyles, out _HasXErrorBars, out _HasYErrorBars);

			// Update children.
			Text = _Series.Name;

			if (Nodes.Count == 0)
			{
				Nodes.Add(new ChartTypeNode(Explorer, _Series));
				Nodes.Add(new SeriesDataNode(Explorer, _Series));
			}
			else
			{
				// Truncate to the original 2 items for ChartTypeNode / SeriesDataNode.
				int index = Nodes.Count;
				// Counts down from the end. With 6 children it removes indexes 5, 4, 3 and 2, then
				// stops when index reaches 2.
				while (index-- > 2)
					Nodes.RemoveAt(index);
			}

			// Every series gets a line node. A fill node is left out only for the Line and
			// XYScatter chart groups.
			bool showFillNode = true;
			bool showLineNode = true;
			if (chartGroup == ChartGroupType.Line || chartGroup == ChartGroupType.XYScatter)
				showFillNode = false;
			// These flags come from GetUIState, which has already cleared bits the series context
			// does not support.
			bool showDropLinesNode = (_LineStyles & LineStyles.HasDropLines) != 0;
			bool showHiLoLinesNode = (_LineStyles & LineStyles.HasHiLoLines) != 0;
			bool showUpDownBarsNode = (_LineStyles & LineStyles.HasUpDownBars) != 0;
			bool showTrendlinesNode = (_MarkerStyles & MarkerStyles.HasTrendlines) != 0;
			bool showErrorBarsNode = (_MarkerStyles & MarkerStyles.HasErrorBars) != 0;
			bool showRadarAxisLabelsNode = (_LineStyles & LineStyles.HasRadarAxisLabels) != 0;

			// The add order sets the child order: fill, line, drop lines, hi-lo lines, up/down
			// bars, trendlines, X then Y error bars, radar labels.
			if (showFillNode)
				Nodes.Add(new FillNode(Explorer, new FillTarget.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.Series, _Series))));

			if (showLineNode)
				Nodes.Add(new LineNode(Explorer, new ArrowheadTables.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.Series, _Series))));

			if (showDropLinesNode)
				Nodes.Add(new LineNode.LineDropLinesNode(Explorer, new ArrowheadTables.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.DropLines, _Series))));

			if (showHiLoLinesNode)
				Nodes.Add(new LineNode.LineHiLoLinesNode(Explorer, new ArrowheadTables.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.HiLoLines, _Series))));

			if (showUpDownBarsNode)
			{
				// Up/down bars produce two nodes: XValuesNode on the UpBars targets and
				// YValuesNode on the DownBars targets.
				Nodes.Add(new PlotAreaNode.XValuesNode(Explorer, new FillTarget.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.UpBars, _Series)), new ArrowheadTables.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.UpBars, _Series))));
				Nodes.Add(new PlotAreaNode.YValuesNode(Explorer, new FillTarget.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.DownBars, _Series)), new ArrowheadTables.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.DownBars, _Series))));
			}

			// Reset to null when not shown, so RefreshTrendlines never reaches a TrendlinesNode
			// that has been cut off by the truncation above.
			if (showTrendlinesNode)
				Nodes.Add(_Trendlines = new TrendlinesNode(Explorer, _Series));
			else
				_Trendlines = null;

			// Adds one node per visible direction. If neither direction is visible, no error-bar
			// node appears even though the HasErrorBars bit is set.
			if (showErrorBarsNode)
			{
				if (_HasXErrorBars)
					Nodes.Add(new SeriesErrorBarsNode(Explorer, _Series, ErrorBarDirection.X));
				if (_HasYErrorBars)
					Nodes.Add(new SeriesErrorBarsNode(Explorer, _Series, ErrorBarDirection.Y));
			}

			if (showRadarAxisLabelsNode)
				Nodes.Add(new RadarLabelsNode(Explorer, _Series));
		}

		/// <summary>
		/// Casts to SeriesImpl; any other ISeries throws InvalidCastException, here and in Index
		/// and GetUIState.
		/// </summary>
		private ChartGroupType ChartGroup(ISeries series)
		{
			return ((SeriesImpl)series).Context().GroupType();
		}

		private int Index(ISeries series)
		{
			return ((SeriesImpl)series).Index();
		}

		/// <summary>
		/// Starts from ChartHelper's style flags and clears any line-style bit the series context
		/// rejects. For example, HasDropLines set by the helper with context.HasDropLines false
		/// ends up cleared, so no drop-lines node is built. The scatter flag is read and discarded.
		/// </summary>
		private static void GetUIState(ISeries series, out LineStyles lineStyles, out MarkerStyles markerStyles, out bool hasXErrorBars, out bool hasYErrorBars)
		{
			bool xyScatterType;
			ChartHelper.GetUIState(series, out lineStyles, out markerStyles, out xyScatterType);
			SeriesChartContext context = ((SeriesImpl)series).Context();
			if (!context.HasDropLines) lineStyles &= ~LineStyles.HasDropLines;
			if (!context.HasHiLoLines) lineStyles &= ~LineStyles.HasHiLoLines;
			if (!context.HasUpDownBars) lineStyles &= ~LineStyles.HasUpDownBars;
			if (!context.HasRadarAxisLabels) lineStyles &= ~LineStyles.HasRadarAxisLabels;
			hasXErrorBars = hasYErrorBars = false;
			// Direction flags can become true only when the marker styles report error bars and
			// that direction is visible.
			if ((markerStyles & MarkerStyles.HasErrorBars) != 0)
			{
				if (context.ErrorBars().IsVisible(ErrorBarDirection.X))
					hasXErrorBars = true;
				if (context.ErrorBars().IsVisible(ErrorBarDirection.Y))
					hasYErrorBars = true;
			}
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private partial class ChartTypeNode : ContainerNode
	{
		internal ChartTypeNode(ExplorerBase explorer, ISeries series) : base(explorer)
		{
			// The chart-type source here is series-scoped, built from CommandTarget and this
			// series.
			chartType = new ChartTypeTarget.Source.SeriesSource(CommandTarget(), series);
			Update();
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "SeriesChartType";
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			// ChartNode also looks up ChartCommandNode, so on one Command the two share an
			// instance. Whichever asks first decides whether the series form (the true argument)
			// or the chart form was constructed.
			CommandNode node = command.Find(typeof(ChartCommandNode));
			if (node == null)
			{
				// For Series
				node = new ChartCommandNode(CommandTarget(), true);
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		internal override void AssignUndoRedoCommandNodeEvents(CommandNode commandNode)
		{
			((ChartCommandNode)commandNode).AssignEvents(chartType);
		}

		private void Update()
		{
			Text = "Chart Type";
			Nodes.Clear();
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private class SeriesDataNode : ContainerNode
	{
		private ISeries _Series;

		internal SeriesDataNode(ExplorerBase explorer, ISeries series) : base(explorer)
		{
			_Series = series;
			Update();
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "SeriesData";
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(SeriesDataCommandNode));
			if (node == null)
			{
				node = new SeriesDataCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		/// <summary>
		/// Binds the data command node to the series captured when the node was created.
		/// </summary>
		internal override void AssignUndoRedoCommandNodeEvents(CommandNode commandNode)
		{
			((SeriesDataCommandNode)commandNode).AssignEvents(_Series);
		}

		private void Update()
		{
			Text = "Data Source";
			Nodes.Clear();
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private class SeriesErrorBarsNode : ContainerNode
	{
		private ISeries _Series;
		private ErrorBarDirection _Direction;

		internal SeriesErrorBarsNode(ExplorerBase explorer, ISeries series, ErrorBarDirection direction) : base(explorer)
		{
			_Series = series;
			_Direction = direction;
			Update();
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "SeriesErrorBars";
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(SeriesErrorBarsCommandNode));
			if (node == null)
			{
				node = new SeriesErrorBarsCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		internal override void AssignUndoRedoCommandNodeEvents(CommandNode commandNode)
		{
			((SeriesErrorBarsCommandNode)commandNode).AssignEvents(_Series, _Direction);
		}

		private void Update()
		{
			string text;
			ChartElement container;
			// X maps to the X label and ErrorBarX element; any other direction is treated as Y.
			switch (_Direction)
			{
				case ErrorBarDirection.X:
					text = "X Error Bars";
					container = ChartElement.ErrorBarX;
					break;
				case ErrorBarDirection.Y:
				default:
					text = "Y Error Bars";
					container = ChartElement.ErrorBarY;
					break;
			}
			Text = text;
			Nodes.Clear();
			// The only child is a line node for the chosen error-bar element of this series.
			Nodes.Add(new LineNode(Explorer, new ArrowheadTables.Source.ChartSource(Explorer.UIManager, ChartTarget.For(container, _Series))));
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private class SeriesCollectionNode : ContainerNode
	{
		internal SeriesCollectionNode(ExplorerBase explorer) : base(explorer)
		{
			Update();
		}

		internal override bool AddChildEnabled
		{
			[MethodImpl(MethodImplOptions.AggressiveInlining)]
			get { return true; }
		}

		/// <summary>
		/// Adding requires an editable explorer and fewer than 255 series. With 254 series this is
		/// true; with 255 it is false. With no chart resource the count is 0.
		/// </summary>
		internal override bool CanAddChild
		{
			[MethodImpl(MethodImplOptions.AggressiveInlining)]
			get { return ExplorerIsEditable() && Count() < 255; }
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "SeriesCollection";
		}

		internal override void OnAddSeriesRequested2()
		{
			// Tag marks a pending add. When RefreshSeriesNodes creates a node while Tag is set, it
			// swaps the marker for that node so the caller can find it. If AddCommand returns
			// false, the marker is cleared so a later unrelated refresh does not claim a node.
			Tag = "AddSeries";
			ChartCommands.AddSeries command = new ChartCommands.AddSeries(Chart());
			if (!AddCommand(command))
				Tag = null;
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(SeriesCollectionCommandNode));
			if (node == null)
			{
				node = new SeriesCollectionCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		/// <summary>
		/// Works in two passes. First it removes containers whose series is gone; then it walks the
		/// collection in order, placing the matching container at each position. If the collection
		/// is null, every series container is removed and nothing is added.
		/// </summary>
		internal void RefreshSeriesNodes()
		{
			ISeriesCollection seriesCollection = SeriesCollection();

			// Remove anything that has been removed.
			int index = Nodes.Count;
			// Iterates backwards, so removing a node does not shift the indexes still to be
			// visited.
			while (index-- > 0)
			{
				SeriesContainer sc = Nodes[index] as SeriesContainer;
				if (sc != null)
				{
					ISeries series = sc.Series();
					if (!ContainsSeries(seriesCollection, series))
						Nodes.Remove(sc);
				}
			}

			// Iterate the series collection and update the nodes.
			if (seriesCollection != null)
			{
				// nodeIndex is the slot the next shown series should occupy. For example, children
				// [A,B,C] with collection [A,C,B]: slot 0 matches A; slot 1 holds B, so C is
				// found, removed and inserted at 1, giving [A,C,B]; slot 2 then matches B.
				int nodeIndex = 0;
				for (int i = 0; i < seriesCollection.Count; i++)
				{
					ISeries series = seriesCollection[i];
					if (ShowThisSeries(series))
					{
						SeriesContainer node = (nodeIndex < Nodes.Count ? Nodes[nodeIndex] : null) as SeriesContainer;
						if (node == null || node.Series() != series)
						{
							// If node was not found under its known node type (SeriesContainer), ask
							// if it is found under ExplorerNode.
							node = (SeriesContainer)GetNodeFromObject(series);

							// If existing node not found, create a new one instead. Also,
							// if Tag is not null, assign created node to it. Tag is assigned
							// to a CommandNode when it implicity creates a node.
							if (node == null)
							{
								node = new SeriesContainer(Explorer, series);
								// When several containers are created in one refresh while Tag is
								// set, the last one created ends up in Tag.
								if (Tag != null)
									Tag = node;
							}
							// Not null, that means we are moving it from
							// somewhere else, so we have to remove it first.
							else
							{
								Nodes.Remove(node);
							}
							Nodes.Insert(nodeIndex, node);
						}
						// Existing and moved containers are brought up to date here, which may
						// rebuild their children.
						node.Series(series);
						nodeIndex++;
					}
				}
				Sync(false, false);
			}
		}

		internal void RefreshTrendlineNodes()
		{
			// Visits only SeriesContainer children and lets each refresh its own trendlines node.
			int index = Nodes.Count;
			while (index-- > 0)
			{
				SeriesContainer sc = Nodes[index] as SeriesContainer;
				if (sc != null)
				{
					sc.RefreshTrendlines();
				}
			}
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		private ISeriesCollection SeriesCollection()
		{
			if (!ChartResourceExists()) return null;
			return Chart().SeriesCollection;
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		private int Count()
		{
			ISeriesCollection sc = SeriesCollection();
			return sc == null ? 0 : sc.Count;
		}

		/// <summary>
		/// Identity comparison against each series; a null collection counts as containing nothing.
		/// </summary>
		private bool ContainsSeries(ISeriesCollection seriesCollection, ISeries series)
		{
			if (seriesCollection != null)
			{
				for (int i = 0; i < seriesCollection.Count; i++)
				{
					if (seriesCollection[i] == series)
						return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Initial build: one container per shown series, in collection order.
		/// </summary>
		private void Update()
		{
			Text = "Series";
			Nodes.Clear();

			ISeriesCollection seriesCollection = SeriesCollection();
			if (seriesCollection != null)
			{
				for (int i = 0; i < seriesCollection.Count; i++)
				{
					ISeries series = seriesCollection[i];
					if (ShowThisSeries(series))
						Nodes.Add(new SeriesContainer(Explorer, series));
				}
			}
		}

		/// <summary>
		/// Both Update and RefreshSeriesNodes consult this, so they agree on which series get
		/// nodes.
		/// </summary>
		private bool ShowThisSeries(ISeries series)
		{
			return true;
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private class TrendlineNode : ContainerNode
	{
		/// <summary>
		/// The index cached at the last SetTrendline; Trendline(ITrendline) rebuilds only when it
		/// changes.
		/// </summary>
		private ITrendline _Trendline;
		private int _TrendlineIndex;

		internal TrendlineNode(ExplorerBase explorer, ITrendline trendline) : base(explorer)
		{
			SetTrendline(trendline);
		}

		internal override bool RemoveChildEnabled
		{
			[MethodImpl(MethodImplOptions.AggressiveInlining)]
			get { return true; }
		}

		internal override bool RenameSheetEnabled
		{
			[MethodImpl(MethodImplOptions.AggressiveInlining)]
			get { return ExplorerIsEditable(); }
		}

		/// <summary>
		/// Only queues a DeleteTrendline command; RefreshTrendlines later drops the node once the
		/// trendline is gone from the series.
		/// </summary>
		internal override void OnDeleteRequested()
		{
			AddCommand(new ChartCommands.DeleteTrendline(Chart(), _Trendline));
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "Trendline";
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal ITrendline Trendline()
		{
			return _Trendline;
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal void Trendline(ITrendline trendline)
		{
			// An index change, for example a trendline moving from 1 to 0 after an earlier one is
			// deleted, triggers a full SetTrendline. Otherwise only the label and the reference
			// are refreshed.
			int index = trendline.Index;
			if (_TrendlineIndex != index)
			{
				SetTrendline(trendline);
				return;
			}

			// Matched so far, update the text if changed.
			string text = ChartHelper.DisplayName(trendline);
			if (!String.Equals(Text, text))
				Text = text;

			// Again, must save this only after the above evaluations.
			_Trendline = trendline;
		}

		internal override object GetChartObject()
		{
			return _Trendline;
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(TrendlineCommandNode));
			if (node == null)
			{
				node = new TrendlineCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		internal override void AssignUndoRedoCommandNodeEvents(CommandNode commandNode)
		{
			((TrendlineCommandNode)commandNode).AssignEvents(_Trendline);
		}

		/// <summary>
		/// Rebuilds the single child, a line node on ChartElement.Trendline for this trendline.
		/// </summary>
		private void SetTrendline(ITrendline trendline)
		{
			_Trendline = trendline;
			_TrendlineIndex = trendline.Index;
			Text = ChartHelper.DisplayName(_Trendline);

			Nodes.Clear();
			Nodes.Add(new LineNode(Explorer, new ArrowheadTables.Source.ChartSource(Explorer.UIManager, ChartTarget.For(ChartElement.Trendline, _Trendline))));
		}
	}

	/// <summary>
	/// Child Node factory.
	/// </summary>
	private class TrendlinesNode : ContainerNode
	{
		private ISeries _Series;

		internal TrendlinesNode(ExplorerBase explorer, ISeries series) : base(explorer)
		{
			_Series = series;
			Update();
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override bool IsListNode()
		{
			return true;
		}

		/// <summary>
		/// True while the series has fewer than 255 trendlines, read live from the series each
		/// time.
		/// </summary>
		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override bool HasItemLimit()
		{
			return Count() < 255;
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		internal override string GetName()
		{
			return "Trendlines";
		}

		internal override void OnAddTrendlineRequested()
		{
			// Uses the same Tag handshake as adding a series: RefreshTrendlines replaces the
			// marker with the newly created TrendlineNode, and a failed AddCommand clears it.
			Tag = "AddTrendline";
			ChartCommands.AddTrendline command = new ChartCommands.AddTrendline(Chart(), _Series);
			if (!AddCommand(command))
				Tag = null;
		}

		internal override CommandNode GetChildCommandNode(Command command)
		{
			CommandNode node = command.Find(typeof(TrendlinesCommandNode));
			if (node == null)
			{
				node = new TrendlinesCommandNode(CommandTarget());
				command.AddListener(node);
			}
			AssignUndoRedoCommandNodeEvents(node);
			return node;
		}

		/// <summary>
		/// Uses the same two-pass reconcile as RefreshSeriesNodes: a backward removal of
		/// TrendlineNodes whose trendline is gone, then in-order placement, where count is the
		/// target slot for each trendline.
		/// </summary>
		internal void RefreshTrendlines()
		{
			// Remove anything that has been removed.
			ITrendlines trendlines = Trendlines();
			int index = Nodes.Count;
			while (index-- > 0)
			{
				TrendlineNode node = Nodes[index] as TrendlineNode;
				if (node != null)
				{
					ITrendline trendline = node.Trendline();
					if (!ContainsTrendline(trendlines, trendline))
						Nodes.Remove(node);
				}
			}

			// Iterate the trendlines and update the nodes.
			if (trendlines != null)
			{
				int count = 0;
				for (int i = 0; i < trendlines.Count; i++)
				{
					ITrendline trendline = trendlines[i];
					TrendlineNode node = (count < Nodes.Count ? Nodes[count] : null) as TrendlineNode;
					if (node == null || (node.Trendline() != trendline))
					{
						// if node was not found under its known node type (TrendlineNode), ask
						// if it is found under ExplorerNode.
						node = (TrendlineNode)GetNodeFromObject(trendline);

						// If existing node not found, create a new one instead. Also,
						// if Tag is not null, assign created node to it. Tag is assigned
						// to a CommandNode when it implicity creates a node.
						if (node == null)
						{
							node = new TrendlineNode(Explorer, trendline);
							if (Tag != null)
								Tag = node;
						}
						// Not null, that means we are moving it from
						// somewhere else, so we have to remove it first.
						else
						{
							Nodes.Remove(node);
						}
						Nodes.Insert(count, node);
					}
					node.Trendline(trendline);
					count++;
				}
				Sync(false, false);
			}
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		private ITrendlines Trendlines()
		{
			// Read from the series on every call, so counts and lookups always reflect the current
			// trendline list.
			return _Series.Trendlines;
		}

		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		private int Count()
		{
			return Trendlines().Count;
		}

		/// <summary>
		/// Identity comparison over the series' trendlines.
		/// </summary>
		private bool ContainsTrendline(ITrendlines trendlines, ITrendline trendline)
		{
			for (int i = 0; i < trendlines.Count; i++)
			{
				if (trendlines[i] == trendline)
					return true;
			}
			return false;
		}

		/// <summary>
		/// Initial build: one TrendlineNode per trendline, in the series' order.
		/// </summary>
		private void Update()
		{
			Text = "Trendlines";
			Nodes.Clear();

			ITrendlines trendlines = Trendlines();
			for (int i = 0; i < trendlines.Count; i++)
			{
				ITrendline trendline = trendlines[i];
				Nodes.Add(new TrendlineNode(Explorer, trendline));
			}
		}
	}
}

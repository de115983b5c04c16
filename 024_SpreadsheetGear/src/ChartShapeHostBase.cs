/*
 * Lets shapes inside charts be edited through the shape-host and validator interfaces, passing
 * most requests on to an IDocumentOperations object and the sheet view. Callers choose the current
 * shape by id through GetOverlay or the Load*Async methods; GetActiveChart then looks that id up,
 * and UpdateSelectionAsync and ResetPlacementAsync set it back to -1. Placement state records
 * whether a chart is being placed and turns the chart's editability off until placement ends.
 * Subclasses supply the overlay, renderer and controller factories: the overlay and renderer are
 * built once in the constructor, the controller only on first use. MoveShapes limits row and
 * column deltas to the chart's bounds before writing new point bounds to each shape.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using SpreadsheetGear.Shapes;

internal abstract class ChartShapeHostBase : IShapeHost, IShapeValidator
{
	internal abstract ShapeOverlay CreateOverlay();

	internal abstract ShapeRenderer CreateRenderer(RendererKind kind);

	internal abstract ShapeController CreateController();

	/// <summary>
	/// The constructor calls the abstract CreateOverlay and CreateRenderer, so subclass overrides
	/// run before the subclass constructor body and cannot rely on fields that body sets.
	/// </summary>
	internal ChartShapeHostBase(SheetView view, IDocumentOperations operations)
	{
		this.view = view;
		this.operations = operations;
		this.overlay = this.CreateOverlay();
		this.renderer = this.CreateRenderer(RendererKind.Default);
		this.placementState = PlacementState.None;
		this.placementMode = PlacementMode.Default;
	}

	internal IDocumentOperations GetOperations()
	{
		return this.operations;
	}

	internal CommandHost GetCommandHost()
	{
		return this.GetWorkbookView().GetCommandHost();
	}

	internal bool HasController()
	{
		return this.controller != null;
	}

	internal bool IsPlacing()
	{
		return this.placementState != PlacementState.None;
	}

	internal bool IsControllerModeActive()
	{
		return this.HasController() && this.GetController().IsModeActive();
	}

	internal WindowPane GetPane()
	{
		return this.GetWindow().GetPane();
	}

	internal WindowStateInfo GetWindowState()
	{
		return this.GetWindow().GetStateInfo();
	}

	/// <summary>
	/// Creates the controller lazily. When the operations object is itself a ShapeController, the
	/// new controller takes that parent's shared state, so nested and outer controllers work on the
	/// same state.
	/// </summary>
	internal ShapeController GetController()
	{
		if (this.controller == null)
		{
			this.controller = this.CreateController();
			ShapeController parent = this.operations as ShapeController;
			if (parent != null)
			{
				this.controller.SetSharedState(parent.GetSharedState());
			}
		}
		return this.controller;
	}

	internal SheetView GetView()
	{
		return this.view;
	}

	internal WorkbookView GetWorkbookView()
	{
		return this.GetView().GetWorkbookView();
	}

	internal SheetWindow GetWindow()
	{
		return this.GetView().GetWindow();
	}

	/// <summary>
	/// An existing controller takes precedence. The sheet editor is ended, discarding its changes,
	/// only when no controller has been created.
	/// </summary>
	internal void CancelEdit()
	{
		if (this.HasController())
		{
			this.GetController().Cancel();
			return;
		}
		if (this.GetView().GetEditor().IsActive())
		{
			this.GetView().GetEditor().End(EditEndMode.Discard);
		}
	}

	/// <summary>
	/// An id of -1 means no shape is current, and the method returns null without asking the
	/// operations object.
	/// </summary>
	internal ChartHost GetActiveChart(RenderContext context)
	{
		if (this.activeShapeId == -1)
		{
			return null;
		}
		return this.GetOperations().FindChart(context, this.activeShapeId);
	}

	internal ShapeResult GetShapeResult(RenderContext context)
	{
		ChartHost chart = this.GetActiveChart(context);
		if (chart == null)
		{
			return null;
		}
		return chart.GetResult();
	}

	/// <summary>
	/// As a side effect this makes shapeId current. The same overlay instance is returned for every
	/// id.
	/// </summary>
	internal ShapeOverlay GetOverlay(int shapeId)
	{
		this.activeShapeId = shapeId;
		return this.overlay;
	}

	/// <summary>
	/// Returns null when the chart is missing or not loaded, or when the controller yields no
	/// overlay. Unlike LoadResultAsync, it has no default to fall back on.
	/// </summary>
	internal async Task<ShapeOverlay> LoadStateAsync(RenderContext context, ChartHost chart, int shapeId)
	{
		this.activeShapeId = shapeId;
		if (chart != null && chart.IsLoaded())
		{
			ShapeOverlay loaded = await AsyncHelper.Track<ShapeOverlay>(context, this.GetController().LoadOverlayAsync(context, chart.GetClock()));
			if (loaded != null)
			{
				return loaded;
			}
		}
		return null;
	}

	/// <summary>
	/// Stores the offsets before calling ApplyOffset. They stay set for later ApplyOffset calls. If
	/// the controller cannot supply a renderer, the default renderer from the constructor is
	/// prepared for the shifted region instead, and null is returned only if that preparation
	/// fails.
	/// </summary>
	internal async Task<ShapeRenderer> LoadResultAsync(RenderContext context, ChartHost chart, int shapeId, DrawRegion region, int offsetX, int offsetY)
	{
		this.activeShapeId = shapeId;
		this.offsetX = offsetX;
		this.offsetY = offsetY;
		region = this.ApplyOffset(region);
		if (chart != null && chart.IsLoaded())
		{
			ShapeRenderer loaded = await AsyncHelper.Track<ShapeRenderer>(context, this.GetController().LoadRendererAsync(context, chart.GetClock(), region));
			if (loaded != null)
			{
				return loaded;
			}
		}
		if (await AsyncHelper.Track<bool>(context, this.renderer.PrepareAsync(context, region)))
		{
			return this.renderer;
		}
		return null;
	}

	/// <summary>
	/// Unlike LoadResultAsync there is no fallback. Null is returned when the chart is not loaded
	/// or the controller's drag renderer fails to prepare.
	/// </summary>
	internal async Task<ShapeRenderer> LoadShapeResultAsync(RenderContext context, ChartHost chart, int shapeId, ShapeDragInfo drag)
	{
		this.activeShapeId = shapeId;
		if (chart == null || !chart.IsLoaded())
		{
			return null;
		}
		DragRenderer dragRenderer = this.GetController().GetDragRenderer();
		if (await AsyncHelper.Track<bool>(context, dragRenderer.PrepareAsync(context, drag)))
		{
			return await AsyncHelper.FromResult<DragRenderer>(dragRenderer);
		}
		return null;
	}

	/// <summary>
	/// Prepares the controller's format renderer with the shape's format. Null is returned when the
	/// chart is not loaded or preparation fails.
	/// </summary>
	internal async Task<ShapeRenderer> LoadFormatAsync(RenderContext context, ChartHost chart, int shapeId, ShapeInfo info)
	{
		this.activeShapeId = shapeId;
		if (chart == null || !chart.IsLoaded())
		{
			return null;
		}
		FormatRenderer formatRenderer = this.GetController().GetFormatRenderer();
		if (await AsyncHelper.Track<bool>(context, formatRenderer.PrepareAsync(context, info.GetFormat(), true)))
		{
			return await AsyncHelper.FromResult<FormatRenderer>(formatRenderer);
		}
		return null;
	}

	/// <summary>
	/// A protected chart forces the Protected state. The state is stored first, which makes the
	/// chart non-editable during placement. In the normal path the shape is selected and the chart
	/// activated. In the protected path the chart's existing selection is reported and the sheet is
	/// activated. Settings are applied only if either step reported a change.
	/// </summary>
	internal async Task<bool> ApplyPlacementAsync(RenderContext context, ChartHost chart, int row, int column, PlacementState state, PlacementMode mode, PlacementSettings settings)
	{
		if (chart.GetChart().IsProtected())
		{
			state = PlacementState.Protected;
		}
		this.SetPlacement(chart, state, mode);
		bool changed;
		if (state != PlacementState.Protected)
		{
			changed = chart.Select(SelectKind.Shape, SelectionScope.None, row, column);
			changed |= await AsyncHelper.Track<bool>(context, this.operations.ActivateChartAsync(context, chart));
		}
		else
		{
			changed = chart.GetResult().IsSelected();
			changed |= await AsyncHelper.Track<bool>(context, this.operations.ActivateSheetAsync(context));
		}
		if (changed)
		{
			await AsyncHelper.Track(context, this.GetOperations().ApplySettingsAsync(context, settings));
		}
		return changed;
	}

	/// <summary>
	/// Clears the current shape id even when nothing is being placed, in which case it returns
	/// false.
	/// </summary>
	internal async Task<bool> UpdateSelectionAsync(RenderContext context, ChartHost chart)
	{
		this.activeShapeId = -1;
		if (!this.IsPlacing())
		{
			return false;
		}
		// Placement is completed before the state is reset to None, which makes the chart editable
		// again.
		await AsyncHelper.Track(context, this.operations.CompletePlacementAsync(context));
		this.SetPlacement(chart, PlacementState.None, PlacementMode.Default);
		ClientChart.SelectionState selection = chart.GetChart().GetSelectionState();
		SelectionScope current = selection.GetScope();
		// Protected selection forces scope None; otherwise the result's scope is used. The scope
		// is written only when it differs from the current one.
		SelectionScope wanted = chart.GetProtection().ProtectSelection ? SelectionScope.None : chart.GetResult().GetSelectionScope();
		if (current != wanted)
		{
			selection.SetScope(wanted);
		}
		return true;
	}

	/// <summary>
	/// The id is cleared whether or not a placement was cancelled.
	/// </summary>
	internal async Task ResetPlacementAsync(RenderContext context, ChartHost chart)
	{
		if (this.IsPlacing())
		{
			await AsyncHelper.Track(context, this.operations.CancelPlacementAsync(context));
			this.SetPlacement(chart, PlacementState.None, PlacementMode.Default);
		}
		this.activeShapeId = -1;
	}

	/// <summary>
	/// Example: with offsetX 5 and offsetY 0, a region with left 10 and right 50 becomes left 15
	/// and right 55, and all other fields are copied. With both offsets zero the same region is
	/// returned.
	/// </summary>
	internal DrawRegion ApplyOffset(DrawRegion region)
	{
		if (this.offsetX != 0 || this.offsetY != 0)
		{
			region = new DrawRegion(region.GetKind(), region.GetSheetIndex(), region.GetScaleX(), region.GetScaleY(), region.GetLeft() + this.offsetX, region.GetTop() + this.offsetY, region.GetRight() + this.offsetX, region.GetBottom() + this.offsetY, region.GetClip(), region.GetOrigin(), region.GetOptions(), region.GetFlags(), region.GetIsPrinting());
		}
		return region;
	}

	/// <summary>
	/// Only ShapeImpl instances with a ClientChart are resolved, by the id of the chart's owner
	/// shape. Anything else yields null.
	/// </summary>
	private ChartHost FindChart(RenderContext context, IShape shape)
	{
		ShapeModel.ShapeImpl shapeImpl = shape as ShapeModel.ShapeImpl;
		if (shapeImpl != null)
		{
			ClientChart clientChart = shapeImpl.ClientChart;
			if (clientChart != null)
			{
				return this.GetOperations().FindChart(context, clientChart.GetOwnerShape().ShapeID);
			}
		}
		return null;
	}

	/// <summary>
	/// The chart is editable only while the state is None. A null chart just updates the fields.
	/// </summary>
	private void SetPlacement(ChartHost chart, PlacementState state, PlacementMode mode)
	{
		this.placementState = state;
		this.placementMode = mode;
		if (chart != null)
		{
			chart.SetEditable(this.placementState == PlacementState.None);
		}
	}

	Task IShapeHost.RefreshAsync(RenderContext context)
	{
		return this.GetOperations().RefreshAsync(context);
	}

	/// <summary>
	/// Invalidation and redraw are no-ops here.
	/// </summary>
	Task IShapeHost.InvalidateAsync(RenderContext context, DrawRegion region)
	{
		return AsyncHelper.CompletedTask;
	}

	Task IShapeHost.RedrawAsync(RenderContext context, DrawRegion region)
	{
		return AsyncHelper.CompletedTask;
	}

	/// <summary>
	/// The layer part of the tuple is always null.
	/// </summary>
	async Task<Tuple<ShapeInfo, LayerInfo>> IShapeHost.GetShapeInfoAsync(RenderContext context, LayoutOptions options, IShape shape, bool includeLayer)
	{
		ShapeInfo info = await AsyncHelper.Track<ShapeInfo>(context, this.LayoutShapeAsync(context, options, shape));
		return new Tuple<ShapeInfo, LayerInfo>(info, null);
	}

	private async Task<ShapeInfo> LayoutShapeAsync(RenderContext context, LayoutOptions options, IShape shape)
	{
		ShapeInfo.Clock clock = await AsyncHelper.Track<ShapeInfo.Clock>(context, this.GetShapeFormatAsync(context, options, shape));
		if (clock != null)
		{
			return clock.GetShapeInfo(shape);
		}
		return null;
	}

	/// <summary>
	/// Null when the shape does not belong to a chart that the operations object can find.
	/// </summary>
	private async Task<ShapeInfo.Clock> GetShapeFormatAsync(RenderContext context, LayoutOptions options, IShape shape)
	{
		ChartHost chart = this.FindChart(context, shape);
		if (chart == null)
		{
			return null;
		}
		return await AsyncHelper.Track<ShapeInfo.Clock>(context, chart.GetClockAsync(context, options));
	}

	void IShapeHost.UpdateLayout()
	{
	}

	CoordinateMapper IShapeHost.BeginMeasure()
	{
		return this.GetOperations().BeginMeasure();
	}

	void IShapeHost.EndMeasure()
	{
		this.GetOperations().EndMeasure();
	}

	/// <summary>
	/// Always reports an empty rectangle and a zero offset.
	/// </summary>
	ShapeRectangle IShapeHost.GetShapeRectangle(IShape shape, int index, bool includeBorder, out int offset)
	{
		offset = 0;
		return ShapeRectangle.Empty;
	}

	/// <summary>
	/// Falls back to the chart that owns the shape when no chart is current. Coordinates are
	/// adjusted first by the chart's layout, then by a parent controller's host with index -1,
	/// mapping them outward one level.
	/// </summary>
	void IShapeHost.AdjustPosition(ShapeInfo info, int index, ref int x, ref int y)
	{
		ChartHost chart = this.GetActiveChart(null);
		if (chart == null)
		{
			chart = this.FindChart(null, info.GetShape());
		}
		if (chart != null)
		{
			chart.GetLayout().Adjust(index, ref x, ref y);
			ShapeController parent = this.operations as ShapeController;
			if (parent != null)
			{
				parent.GetShapeHost().AdjustPosition(info, -1, ref x, ref y);
			}
		}
	}

	/// <summary>
	/// BeginMeasure is paired with EndMeasure in the finally block. Every shape must be a
	/// ShapeImpl. Right and bottom come from left+width and top+height converted to column and row.
	/// </summary>
	List<ShapeAnchor> IShapeHost.MeasureShapes(IShapeRange shapes)
	{
		List<ShapeAnchor> anchors = new List<ShapeAnchor>(shapes.Count);
		CoordinateMapper mapper = this.GetOperations().BeginMeasure();
		try
		{
			for (int i = 0; i < shapes.Count; i++)
			{
				ShapeModel.ShapeImpl shapeImpl = shapes[i] as ShapeModel.ShapeImpl;
				double left = shapeImpl.Left;
				double top = shapeImpl.Top;
				double width = shapeImpl.Width;
				double height = shapeImpl.Height;
				int leftColumn = mapper.ToColumn(left);
				int topRow = mapper.ToRow(top);
				int rightColumn = mapper.ToColumn(left + width);
				int bottomRow = mapper.ToRow(top + height);
				anchors.Add(new ShapeAnchor(shapeImpl, leftColumn, topRow, rightColumn, bottomRow));
			}
			return anchors;
		}
		finally
		{
			this.GetOperations().EndMeasure();
		}
	}

	IShapeRange IShapeHost.GetSelectedShapes()
	{
		return this.GetOperations().GetSelectedShapes();
	}

	IShapes IShapeHost.GetShapes()
	{
		ChartHost chart = this.GetActiveChart(null);
		if (chart == null)
		{
			return null;
		}
		return chart.GetChart().Shapes;
	}

	ShapeInfo IShapeHost.GetShapeInfo(RenderContext context, int index)
	{
		ChartHost chart = this.GetActiveChart(context);
		if (chart == null || !chart.IsLoaded())
		{
			return null;
		}
		return chart.GetClock().GetShapeInfo(index);
	}

	/// <summary>
	/// Returns true for an empty list; one non-editable shape makes it false.
	/// </summary>
	bool IShapeValidator.CanEdit(List<IShape> shapes)
	{
		for (int i = 0; i < shapes.Count; i++)
		{
			if (!ShapeHelper.IsEditable(shapes[i]))
			{
				return false;
			}
		}
		return true;
	}

	/// <summary>
	/// Refuses to move a single chart shape whose formatting is protected, or any range whose
	/// parent chart is locked, and returns false before measuring.
	/// </summary>
	bool IShapeHost.MoveShapes(IShapeRange shapes, List<ShapeAnchor> anchors, int leftDelta, int topDelta, int rightDelta, int bottomDelta, ShapeDragInfo drag)
	{
		bool result = false;
		if (shapes.Count == 1 && shapes[0].HasChart && shapes[0].Chart.ProtectFormatting)
		{
			return false;
		}
		ClientChart parentChart = (shapes as IShapeRangeInternal).GetParentChart();
		if (parentChart != null && parentChart.IsLocked())
		{
			return false;
		}
		CoordinateMapper mapper = this.GetOperations().BeginMeasure();
		try
		{
			ShapeInfo.Clock bounds = this.GetActiveChart(null).GetClock();
			int minLeft;
			int maxLeft;
			int minTop;
			int maxTop;
			int minRight;
			int maxRight;
			int minBottom;
			int maxBottom;
			ShapeAnchor.GetBounds(anchors, out minLeft, out maxLeft, out minTop, out maxTop, out minRight, out maxRight, out minBottom, out maxBottom);
			int lowLeft = minLeft;
			int lowTop = minTop;
			int highRight = maxRight;
			int highBottom = maxBottom;
			int horizontal = leftDelta;
			int vertical = topDelta;
			// When resizing rather than moving, a nonzero left delta wins over the right delta on
			// each axis. Moving the left edge right is limited against maxLeft, and moving the
			// right edge left is limited against minRight, instead of the outer edges.
			if (!drag.IsMoving())
			{
				if (leftDelta != 0)
				{
					if (leftDelta > 0)
					{
						highRight = maxLeft;
					}
				}
				else if (rightDelta != 0)
				{
					horizontal = rightDelta;
					if (rightDelta < 0)
					{
						lowLeft = minRight;
					}
				}
				if (topDelta != 0)
				{
					if (topDelta > 0)
					{
						highBottom = maxTop;
					}
				}
				else if (bottomDelta != 0)
				{
					vertical = bottomDelta;
					if (bottomDelta < 0)
					{
						lowTop = minBottom;
					}
				}
			}
			// Clamps so that no edge leaves the chart bounds. Example: min column 0, lowLeft 3,
			// horizontal -5 gives max(-5, 0-3) = -3.
			if (horizontal < 0)
			{
				horizontal = Math.Max(horizontal, bounds.GetMinColumn() - lowLeft);
			}
			else if (horizontal > 0)
			{
				horizontal = Math.Min(horizontal, bounds.GetMaxColumn() - highRight);
			}
			if (vertical < 0)
			{
				vertical = Math.Max(vertical, bounds.GetMinRow() - lowTop);
			}
			else if (vertical > 0)
			{
				vertical = Math.Min(vertical, bounds.GetMaxRow() - highBottom);
			}
			// Only deltas that were nonzero receive the clamped value, so an edge that was not
			// dragged stays where it is.
			if (leftDelta != 0)
			{
				leftDelta = horizontal;
			}
			if (rightDelta != 0)
			{
				rightDelta = horizontal;
			}
			if (topDelta != 0)
			{
				topDelta = vertical;
			}
			if (bottomDelta != 0)
			{
				bottomDelta = vertical;
			}
			// Shapes and anchors are read in parallel by index, so they must have the same order.
			for (int i = 0; i < anchors.Count; i++)
			{
				ShapeModel.ShapeImpl shapeImpl = shapes[i] as ShapeModel.ShapeImpl;
				ShapeAnchor anchor = anchors[i];
				bool canFlip = ShapeHelper.CanFlip(shapeImpl);
				bool flipVertical = anchor.IsFlippedVertically();
				// A moved edge is recomputed from its row plus the delta. An edge that does not
				// move keeps the anchor's exact point position.
				double top = topDelta == 0 ? anchor.GetTop() : mapper.RowToPoints(anchor.GetTopRow() + topDelta);
				double bottom = bottomDelta == 0 ? anchor.GetBottom() : mapper.RowToPoints(anchor.GetBottomRow() + bottomDelta);
				// If the edges cross, they are swapped so the height stays positive. The vertical
				// flip is toggled only for shapes that can flip.
				if (bottom < top)
				{
					if (canFlip)
					{
						flipVertical = !flipVertical;
					}
					double swap = top;
					top = bottom;
					bottom = swap;
				}
				double height = bottom - top;
				bool flipHorizontal = anchor.IsFlippedHorizontally();
				double left = leftDelta == 0 ? anchor.GetLeft() : mapper.ColumnToPoints(anchor.GetLeftColumn() + leftDelta);
				double right = rightDelta == 0 ? anchor.GetRight() : mapper.ColumnToPoints(anchor.GetRightColumn() + rightDelta);
				// Same crossing rule horizontally: left and right are swapped, and the horizontal
				// flip is toggled when allowed.
				if (right < left)
				{
					if (canFlip)
					{
						flipHorizontal = !flipHorizontal;
					}
					double swap = left;
					left = right;
					right = swap;
				}
				double width = right - left;
				// The result keeps only the last shape's SetBounds return value. The final
				// argument is true only while resizing.
				result = shapeImpl.SetBounds(left, top, width, height, false, flipHorizontal, flipVertical, !drag.IsMoving());
			}
		}
		finally
		{
			this.GetOperations().EndMeasure();
		}
		return result;
	}

	void IShapeHost.SelectShapes(IShapeRange shapes)
	{
		this.GetOperations().SelectShapes(shapes);
	}

	Task IShapeHost.InvalidateShapeAsync(RenderContext context, IShape shape)
	{
		return AsyncHelper.CompletedTask;
	}

	DrawRegion IShapeHost.AdjustRegion(DrawRegion region)
	{
		return region;
	}

	Task IShapeHost.ApplySettingsAsync(RenderContext context, PlacementSettings settings)
	{
		return this.GetOperations().ApplySettingsAsync(context, settings);
	}

	bool IShapeHost.IsVisible(DrawRegion region)
	{
		return this.GetOperations().IsVisible(region);
	}

	private readonly IDocumentOperations operations;

	private readonly SheetView view;

	private ShapeController controller;

	private ShapeOverlay overlay;

	private ShapeRenderer renderer;

	/// <summary>
	/// Anything other than None means a placement is in progress, and the chart is kept
	/// non-editable.
	/// </summary>
	private PlacementState placementState;

	private PlacementMode placementMode;

	/// <summary>
	/// -1 means no current shape. GetActiveChart returns null while this holds.
	/// </summary>
	private int activeShapeId = -1;

	/// <summary>
	/// Set by LoadResultAsync and added to region edges by ApplyOffset.
	/// </summary>
	private int offsetX;

	private int offsetY;
}

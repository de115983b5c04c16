/*
 * Shows one chart page inside a sheet view: it places the chart at its page size plus a margin,
 * centres it when it fits and scrolls it when it does not, and paints and hit-tests it through a
 * ChartEditor. PerformLayout only places the chart while the viewport bounds are empty, so Scroll,
 * OnResize and Refresh first empty them with ResetViewport and mark layout as changed. Scroll
 * positions are kept in a ScrollState that PerformLayout and Scroll share. The viewport's top-left
 * offset converts between view and chart coordinates in painting, hit testing and the IChartView
 * members.
 */
using System;
using System.Threading.Tasks;

internal abstract class ChartSheetView : SheetView, IChartView, IDocumentOperations
{
	/// <summary>
	/// Holds the scroll position and scrollable range for each axis, where a position of -1 means
	/// none has been chosen yet. A default-initialized instance has position 0, so Has...Position
	/// reports true until Reset has run for that axis.
	/// </summary>
	internal struct ScrollState
	{
		private int horizontalPosition;

		private int horizontalRange;

		private int verticalPosition;

		private int verticalRange;

		[System.Runtime.CompilerServices.SpecialName]
		internal bool HasHorizontalPosition()
		{
			return horizontalPosition != -1;
		}

		[System.Runtime.CompilerServices.SpecialName]
		internal bool HasVerticalPosition()
		{
			return verticalPosition != -1;
		}

		[System.Runtime.CompilerServices.SpecialName]
		internal int HorizontalPosition()
		{
			return horizontalPosition;
		}

		[System.Runtime.CompilerServices.SpecialName]
		internal void SetHorizontalPosition(int value)
		{
			horizontalPosition = value;
		}

		[System.Runtime.CompilerServices.SpecialName]
		internal int HorizontalRange()
		{
			return horizontalRange;
		}

		[System.Runtime.CompilerServices.SpecialName]
		internal void SetHorizontalRange(int value)
		{
			horizontalRange = value;
		}

		[System.Runtime.CompilerServices.SpecialName]
		internal int VerticalPosition()
		{
			return verticalPosition;
		}

		[System.Runtime.CompilerServices.SpecialName]
		internal void SetVerticalPosition(int value)
		{
			verticalPosition = value;
		}

		[System.Runtime.CompilerServices.SpecialName]
		internal int VerticalRange()
		{
			return verticalRange;
		}

		[System.Runtime.CompilerServices.SpecialName]
		internal void SetVerticalRange(int value)
		{
			verticalRange = value;
		}

		/// <summary>
		/// Clears the chosen axes to "no position, no range", so the next layout picks a fresh
		/// starting position for them.
		/// </summary>
		internal void Reset(bool horizontal = true, bool vertical = true)
		{
			if (horizontal)
			{
				horizontalPosition = -1;
				horizontalRange = 0;
			}
			if (vertical)
			{
				verticalPosition = -1;
				verticalRange = 0;
			}
		}
	}

	private readonly ChartController controller;

	private readonly ChartViewport viewport;

	private ChartEditor editor;

	private BackgroundPainter backgroundPainter;

	private HitTarget chartHitTarget;

	private HitTarget defaultHitTarget;

	private ScrollState scrollState;

	private int lastZoom;

	private bool lastZoomToFit;

	/// <summary>
	/// Margin added on every side of the chart, converted to pixels per axis with the device
	/// context's twips conversion during layout.
	/// </summary>
	private const int MarginTwips = 480;

	internal abstract ChartController CreateController();

	internal abstract HitTarget CreateHitTarget();

	internal abstract ShapeView CreateShapeView(Clock clock, SpreadsheetGear.Shapes.IShape shape);

	internal abstract ShapeView CreateShapeEditView(Clock clock, SpreadsheetGear.Shapes.IShape shape);

	/// <summary>
	/// CreateController and CreateHitTarget are virtual calls made from this base constructor, so
	/// their overrides run before any derived constructor body and must not rely on state that body
	/// sets.
	/// </summary>
	internal ChartSheetView(WorkbookView view)
		: base(view)
	{
		backgroundPainter = new BackgroundPainter();
		viewport = new ChartViewport();
		controller = CreateController();
		this.chartHitTarget = CreateHitTarget();
		defaultHitTarget = new DefaultHitTarget(GetOwner(), false);
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal new ChartController LastColumn()
	{
		return controller;
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal override SpreadsheetGear.IWorksheetWindowInfo GetWindowInfo()
	{
		return GetChartWindow();
	}

	/// <summary>
	/// True when the viewport bounds are empty, which is the signal PerformLayout uses to place the
	/// chart again.
	/// </summary>
	[System.Runtime.CompilerServices.SpecialName]
	internal new bool RowOffset()
	{
		return GetViewportBounds().IsEmpty();
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal override bool NeedsLayout()
	{
		return GetEditor().GetUpdateResult().NeedsLayout();
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal new ScrollState ColumnOffset()
	{
		return scrollState;
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal override string SecondaryStatusText()
	{
		return "";
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal override string StatusText()
	{
		// A busy controller or an existing shape selection takes priority, and its text comes from
		// the view controller instead of any chart element.
		if (IsControllerBusy() || HasShapeSelection())
		{
			return SheetIndex().GetStatusText();
		}
		StatusInfo info;
		if (LastColumn().IsEditorActive() && editor != null)
		{
			info = editor.GetActiveElement().GetStatusInfo();
		}
		else
		{
			info = GetChartElement().GetStatusInfo();
		}
		return StatusFormatter.Format(info);
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal new ViewController SheetIndex()
	{
		return LastColumn().GetViewController();
	}

	internal override void PerformLayout(PaintArgs args)
	{
		// Placement runs only after the bounds were emptied, so a plain repaint keeps the current
		// position and scroll offsets.
		if (RowOffset())
		{
			DeviceContext dc = args.GetCanvas().GetDeviceContext();
			ChartImpl.ChartSize pageSize = GetChartImpl().GetPageSize();
			int chartWidth = dc.PointsToPixelsX(pageSize.Width());
			int chartHeight = dc.PointsToPixelsY(pageSize.Height());
			int viewWidth = LastRow();
			int viewHeight = base.LastColumn();
			int marginX = dc.TwipsToPixelsX(MarginTwips);
			int marginY = dc.TwipsToPixelsY(MarginTwips);
			// Example: a 600 px chart with a 32 px margin needs 664 px, so in a 500 px view the
			// range is 164 and the first centred position is 82.
			int totalWidth = chartWidth + marginX * 2;
			int totalHeight = chartHeight + marginY * 2;
			int x = FirstRow() + marginX;
			if (totalWidth > viewWidth)
			{
				scrollState.SetHorizontalRange(totalWidth - viewWidth);
				if (!scrollState.HasHorizontalPosition())
				{
					scrollState.SetHorizontalPosition(scrollState.HorizontalRange() / 2);
				}
				// A zoom or zoom-to-fit change since the last layout moves the position to the
				// margin, overriding the centred choice. lastZoom starts at 0, so unless Zoom is 0
				// the first layout also takes this branch.
				if (lastZoom != GetChartWindow().Zoom || lastZoomToFit != GetChartWindow().IsZoomToFit())
				{
					scrollState.SetHorizontalPosition(marginX);
				}
				// Keeps an old position valid after the range has shrunk, for example after a
				// resize or zoom.
				scrollState.SetHorizontalPosition(System.Math.Min(scrollState.HorizontalPosition(), scrollState.HorizontalRange()));
				x -= scrollState.HorizontalPosition();
			}
			else
			{
				scrollState.Reset(horizontal: true, vertical: false);
				// The chart fits, so the axis has no scrolling and the spare space is split; a 664
				// px total in an 800 px view adds 68 px on the left.
				x += (viewWidth - totalWidth) / 2;
			}
			int y = FirstColumn() + marginY;
			if (totalHeight > viewHeight)
			{
				scrollState.SetVerticalRange(totalHeight - viewHeight);
				if (!scrollState.HasVerticalPosition())
				{
					scrollState.SetVerticalPosition(scrollState.VerticalRange() / 2);
				}
				if (lastZoom != GetChartWindow().Zoom || lastZoomToFit != GetChartWindow().IsZoomToFit())
				{
					scrollState.SetVerticalPosition(marginY);
				}
				scrollState.SetVerticalPosition(System.Math.Min(scrollState.VerticalPosition(), scrollState.VerticalRange()));
				y -= scrollState.VerticalPosition();
			}
			else
			{
				scrollState.Reset(horizontal: false, vertical: true);
				y += (viewHeight - totalHeight) / 2;
			}
			// Remembered so the next layout can tell whether the zoom changed in between.
			lastZoom = GetChartWindow().Zoom;
			lastZoomToFit = GetChartWindow().IsZoomToFit();
			int right = x + chartWidth;
			int bottom = y + chartHeight;
			Rect bounds = Rect.FromLTRB(x, y, right, bottom);
			viewport.SetBounds(bounds);
			// The editor is sized to the chart rectangle itself, without the margins.
			GetEditor().SetSize(bounds.Width(), bounds.Height());
		}
		LastColumn().UpdateLayout();
		InvalidateStatus();
	}

	/// <summary>
	/// Moves the scroll position on one axis and returns true only when it actually changed.
	/// </summary>
	internal bool Scroll(bool vertical, Direction direction, bool page, int amount)
	{
		bool result = false;
		int position = (vertical ? scrollState.VerticalPosition() : scrollState.HorizontalPosition());
		int range = (vertical ? scrollState.VerticalRange() : scrollState.HorizontalRange());
		if (direction == Direction.Absolute)
		{
			// An absolute target becomes a relative move: at position 30, a target of 10 turns
			// into a backward move of 20, which becomes -20 below and lands on 10.
			if (amount < position)
			{
				direction = Direction.Backward;
				amount = position - amount;
			}
			else
			{
				amount -= position;
				direction = Direction.Forward;
			}
		}
		else
		{
			// Relative moves are scaled by 50 pixels per page or 10 per line; absolute targets
			// skip this scaling.
			amount = (page ? (amount * 50) : (amount * 10));
		}
		if (direction == Direction.Backward)
		{
			amount = -amount;
		}
		// With a range of 0 the axis cannot scroll, so nothing changes and false is returned.
		if (range > 0)
		{
			// The new position is kept between 0 and the axis range through Util.Clamp.
			int newPosition = Util.Clamp(0, position + amount, range);
			if (position != newPosition)
			{
				if (vertical)
				{
					scrollState.SetVerticalPosition(newPosition);
				}
				else
				{
					scrollState.SetHorizontalPosition(newPosition);
				}
				result = true;
			}
		}
		if (result)
		{
			// Emptying the viewport makes the next PerformLayout place the chart again using the
			// new scroll position.
			ResetViewport();
			GetInvalidator().MarkChanged(ChangeKind.Layout);
			Invalidate(InvalidateFlags.Layout | InvalidateFlags.Scroll);
			Update(UpdateSource.View, UpdateReason.Scrolled, UpdateScope.Default);
		}
		return result;
	}

	internal virtual void OnBeginEdit(object state)
	{
	}

	internal virtual void OnEndEdit(object state)
	{
	}

	/// <summary>
	/// Only detaches the canvas from an editor that was already created; no editor is created here.
	/// </summary>
	internal override void ReleaseResources()
	{
		if (editor != null)
		{
			editor.SetCanvas(null);
		}
	}

	/// <summary>
	/// The controller's result comes first; when it is null, the controller's default result for
	/// the same editor index is used instead.
	/// </summary>
	internal override async Task<FetchResult> FetchResultAsync(OperationContext context)
	{
		FetchResult result = await TaskHelper.TrackResult(context, LastColumn().FetchResultAsync(context, editor, GetEditorIndex()));
		if (result != null)
		{
			return result;
		}
		return await TaskHelper.FromResult(LastColumn().GetDefaultResult(GetEditorIndex()));
	}

	internal override async Task<HitTarget> HitTestAsync(OperationContext context, HitTestArgs args)
	{
		// Points outside the view skip the chart and go straight to the default target.
		if (args.IsOutside())
		{
			return defaultHitTarget;
		}
		// Passing the negated viewport top-left lets the controller test the point in chart
		// coordinates, the reverse of ToViewCoordinates.
		HitTarget target = await TaskHelper.TrackResult(context, LastColumn().HitTestAsync(context, editor, GetEditorIndex(), args, -GetViewportBounds().Left(), -GetViewportBounds().Top()));
		if (target != null)
		{
			return target;
		}
		// When no chart part is hit, the whole-chart target is the fallback, and null is returned
		// when even that does not contain the point.
		if (await TaskHelper.TrackResult(context, chartHitTarget.ContainsAsync(context, args)))
		{
			return chartHitTarget;
		}
		return null;
	}

	internal override void Invalidate(InvalidateFlags flags)
	{
		GetInvalidator().Invalidate(flags);
		// Any invalidation that leaves the invalidator needing a repaint also queues a repaint,
		// and status and cursor are refreshed every time.
		if (GetInvalidator().NeedsRepaint())
		{
			GetInvalidator().Invalidate(InvalidateFlags.Repaint);
		}
		InvalidateStatus();
	}

	internal override void OnResize(SizeChangeKind kind, Rect bounds)
	{
		base.OnResize(kind, bounds);
		GetInvalidator().MarkChanged(ChangeKind.Layout);
		Update(UpdateSource.View, UpdateReason.Resized, UpdateScope.All);
		// A resize deactivates the controller and drops any shape selection before layout starts
		// again.
		base.SheetIndex().SetActive(false);
		if (IsShapeMode())
		{
			SheetIndex().ClearSelection();
		}
		// Both axes lose their positions, so the next layout starts over from the centred or
		// margin position.
		scrollState.Reset();
		ResetViewport();
		UpdateZoomToFit();
	}

	internal override void Update(UpdateSource source, UpdateReason reason, UpdateScope scope)
	{
		// The reason and scope are folded into the editor's update result first, and the result
		// then decides which invalidation flags to raise.
		UpdateResult result = GetEditor().GetUpdateResult();
		result.Apply(scope, reason);
		if (result.NeedsLayout())
		{
			Invalidate(InvalidateFlags.Layout | InvalidateFlags.Scroll);
		}
		if (result.NeedsSelectionRepaint())
		{
			Invalidate(InvalidateFlags.Selection | InvalidateFlags.Repaint);
		}
	}

	internal override void Refresh()
	{
		ResetViewport();
		GetInvalidator().MarkChanged(ChangeKind.Layout);
		Invalidate(InvalidateFlags.Content);
		Invalidate(InvalidateFlags.Layout | InvalidateFlags.Scroll);
		Update(UpdateSource.View, UpdateReason.Scrolled, UpdateScope.Default);
		UpdateZoomToFit();
	}

	internal override void Deactivate()
	{
		((WorkbookWindowHost)GetHostWindow().GetWindowHost()).GetEditController().SetActive(false);
	}

	internal override void UpdateCommands()
	{
		ChartEditor chartEditor = GetEditor();
		// A modal tool in an active editor first gets a selection update, and the command state is
		// refreshed afterwards in every case.
		if (chartEditor.IsActive() && chartEditor.GetTool().IsModal())
		{
			Update(UpdateSource.View, UpdateReason.SelectionChanged, UpdateScope.Default);
		}
		Update(UpdateSource.View, UpdateReason.Refreshed, UpdateScope.Commands);
	}

	internal override Task CommitAsync(OperationContext context)
	{
		return base.SheetIndex().CommitAsync(context);
	}

	internal override void OnIdle()
	{
	}

	/// <summary>
	/// Painting runs synchronously for every phase; an overlay render task is tracked on the
	/// context and not awaited, so a completed task is returned.
	/// </summary>
	internal override Task PaintAsync(OperationContext context, PaintArgs args, bool immediate)
	{
		Canvas canvas = args.GetCanvas();
		canvas.AttachBackground(backgroundPainter);
		viewport.BeginPaint(canvas);
		if (args.GetPhase() == PaintPhase.Background)
		{
			Brush brush = canvas.GetSystemBrush(SystemColorKind.Background);
			// The window background covers the whole view area, margins included, before any
			// clipping to the chart.
			backgroundPainter.SetBounds(FirstRow(), FirstColumn(), LastRow(), base.LastColumn());
			backgroundPainter.Paint(canvas, brush, null);
		}
		viewport.ApplyClip(canvas, true);
		Rect bounds = GetViewportBounds();
		int offsetX = bounds.Left();
		int offsetY = bounds.Top();
		switch (args.GetPhase())
		{
		case PaintPhase.Background:
			// Each phase translates the canvas to the chart origin so the editor paints in chart
			// coordinates, then translates it back so later painting keeps view coordinates.
			canvas.Translate(offsetX, offsetY);
			GetEditor().PaintBackground(canvas);
			canvas.Translate(-offsetX, -offsetY);
			break;
		case PaintPhase.Content:
			canvas.Translate(offsetX, offsetY);
			GetEditor().PaintContent(canvas);
			canvas.Translate(-offsetX, -offsetY);
			break;
		case PaintPhase.Overlay:
		{
			ChartEditor chartEditor = GetEditor();
			// Tool overlays such as handles are drawn only while the editor is active.
			if (chartEditor.IsActive())
			{
				ShapeRenderer renderer = chartEditor.GetTool().GetRenderer();
				canvas.Translate(offsetX, offsetY);
				TaskHelper.Track(context, renderer.RenderAsync(context, canvas));
				canvas.Translate(-offsetX, -offsetY);
			}
			break;
		}
		}
		viewport.EndPaint(canvas, true);
		return TaskHelper.Completed;
	}

	[System.Runtime.CompilerServices.SpecialName]
	private SpreadsheetGear.Charts.IChart GetChart()
	{
		return GetChartSheet().Chart;
	}

	[System.Runtime.CompilerServices.SpecialName]
	private ChartImpl GetChartImpl()
	{
		return (ChartImpl)GetChart();
	}

	[System.Runtime.CompilerServices.SpecialName]
	private Rect GetViewportBounds()
	{
		return viewport.GetBounds();
	}

	[System.Runtime.CompilerServices.SpecialName]
	private SpreadsheetGear.IChartSheet GetChartSheet()
	{
		return GetHostWindow().GetChartSheet();
	}

	[System.Runtime.CompilerServices.SpecialName]
	private SpreadsheetGear.IChartSheetWindowInfo GetChartSheetWindowInfo()
	{
		return GetHostWindow().GetChartSheetWindowInfo();
	}

	[System.Runtime.CompilerServices.SpecialName]
	private SheetViewHost GetViewHost()
	{
		return GetChartSheetWindowInfo() as SheetViewHost;
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal bool IsShapeMode()
	{
		return LastColumn().IsShapeMode();
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal bool HasShapeSelection()
	{
		return GetShapeSelection() != null;
	}

	[System.Runtime.CompilerServices.SpecialName]
	private bool IsControllerBusy()
	{
		return LastColumn().IsBusy();
	}

	[System.Runtime.CompilerServices.SpecialName]
	private ChartImpl.ChartElement GetChartElement()
	{
		return GetChartImpl().GetChartElement();
	}

	[System.Runtime.CompilerServices.SpecialName]
	private int GetEditorIndex()
	{
		return 0;
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal SpreadsheetGear.Shapes.IShapeRange GetShapeSelection()
	{
		return GetChartSheetWindowInfo().ShapeSelection;
	}

	[System.Runtime.CompilerServices.SpecialName]
	private ColumnGroupSet GetChartWindow()
	{
		return GetViewHost().GetChartWindow();
	}

	private void InvalidateStatus()
	{
		GetInvalidator().Refresh(InvalidateFlags.Status | InvalidateFlags.Cursor);
	}

	/// <summary>
	/// Creates the editor on first use and reuses it; code that reads the field directly, such as
	/// IDocumentOperations.GetEditor, may still see null.
	/// </summary>
	private ChartEditor GetEditor()
	{
		if (editor == null)
		{
			editor = new ChartEditor(this);
		}
		return editor;
	}

	/// <summary>
	/// Picks the largest zoom that fits the whole page in the view and stores it only when it
	/// differs, so an unchanged zoom triggers no Zoomed update.
	/// </summary>
	private void UpdateZoomToFit()
	{
		if (GetChartWindow().IsZoomToFit() && LastRow() > 0 && base.LastColumn() > 0)
		{
			DeviceContext dc = AcquireDeviceContext();
			try
			{
				ChartImpl.ChartSize pageSize = GetChartImpl().GetPageSize();
				double width = pageSize.Width();
				double height = pageSize.Height();
				// Page sizes are in points and are converted to pixels at the device DPI, 72
				// points per inch; at 96 DPI a 360 point page is 480 px.
				double widthPixels = width * dc.DpiX() / 72.0;
				double heightPixels = height * dc.DpiY() / 72.0;
				double zoomX = Math.Round((double)LastRow() * 100.0 / widthPixels);
				double zoomY = Math.Round((double)base.LastColumn() * 100.0 / heightPixels);
				// The smaller axis ratio wins so both dimensions fit; a 960 by 400 px view over a
				// 480 by 400 px page gives 200 and 100, so the zoom is 100.
				ushort zoom = (ushort)Math.Min(zoomX, zoomY);
				if (zoom < 10)
				{
					zoom = 10;
				}
				if (zoom > 200)
				{
					zoom = 200;
				}
				if (GetChartWindow().ZoomPercent != zoom)
				{
					GetChartWindow().ZoomPercent = zoom;
					Update(UpdateSource.View, UpdateReason.Zoomed, UpdateScope.Zoom);
				}
			}
			finally
			{
				// The device context is released even if the page size or DPI calls throw.
				ReleaseDeviceContext();
			}
		}
	}

	private void ResetViewport()
	{
		// An empty viewport is what triggers the next full placement in PerformLayout.
		viewport.SetBounds(Rect.Empty);
	}

	[System.Runtime.CompilerServices.SpecialName]
	SpreadsheetGear.Charts.IChart IChartView.GetChart()
	{
		return GetChart();
	}

	[System.Runtime.CompilerServices.SpecialName]
	ChartImpl.ChartElement IChartView.GetChartElement()
	{
		return GetChartElement();
	}

	void IChartView.OnBeginEdit(object state)
	{
		OnBeginEdit(state);
	}

	void IChartView.OnEndEdit(object state)
	{
		OnEndEdit(state);
	}

	ShapeView IChartView.CreateShapeView(Clock clock, SpreadsheetGear.Shapes.IShape shape)
	{
		return CreateShapeView(clock, shape);
	}

	ShapeView IChartView.CreateShapeEditView(Clock clock, SpreadsheetGear.Shapes.IShape shape)
	{
		return CreateShapeEditView(clock, shape);
	}

	Rect IChartView.GetChartBounds()
	{
		// The chart's own rectangle starts at the origin; only its size comes from the viewport.
		return new Rect(0, 0, GetViewportBounds().Width(), GetViewportBounds().Height());
	}

	Rect IChartView.GetClipBounds(Rect bounds, ClipKind kind)
	{
		if (kind == ClipKind.Client || kind == ClipKind.Window || kind == ClipKind.Visible)
		{
			// For client, window and visible clips the view area is returned in chart coordinates
			// by subtracting the viewport offset; any other kind keeps the bounds passed in.
			return new Rect(FirstRow() - GetViewportBounds().Left(), FirstColumn() - GetViewportBounds().Top(), LastRow(), base.LastColumn());
		}
		return bounds;
	}

	SelectionState IChartView.GetSelectionState()
	{
		return LastColumn().GetViewController().GetRefreshedState();
	}

	DeviceContext IChartView.AcquireDeviceContext()
	{
		return AcquireDeviceContext();
	}

	void IChartView.ReleaseDeviceContext()
	{
		ReleaseDeviceContext();
	}

	void IChartView.ToViewCoordinates(int index, ref int x, ref int y)
	{
		// Adds the viewport top-left to turn chart coordinates into view coordinates; the index is
		// not used.
		x = x + GetViewportBounds().Left();
		y = y + GetViewportBounds().Top();
	}

	Task IDocumentOperations.OnEnterAsync(OperationContext context)
	{
		return TaskHelper.Completed;
	}

	Task<bool> IDocumentOperations.TryHandleAsync(OperationContext context)
	{
		return TaskHelper.FromResult(false);
	}

	Task IDocumentOperations.OnLeaveAsync(OperationContext context)
	{
		return TaskHelper.Completed;
	}

	Task IDocumentOperations.OnRefreshAsync(OperationContext context)
	{
		return TaskHelper.Completed;
	}

	Task<System.Tuple<bool, HitTarget>> IDocumentOperations.TryDropAsync(OperationContext context, ChartEditor target, HitTestArgs args, HitTarget hitTarget, bool copy)
	{
		return TaskHelper.FromResult(new System.Tuple<bool, HitTarget>(item1: false, null));
	}

	ChartEditor IDocumentOperations.GetEditor(OperationContext context, int index)
	{
		// A negative index means no editor; any other index returns the current field, which is
		// null until GetEditor has created it.
		if (index < 0)
		{
			return null;
		}
		return editor;
	}

	SpreadsheetGear.Shapes.IShapeRange IDocumentOperations.GetShapeSelection()
	{
		return this.GetShapeSelection();
	}

	void IDocumentOperations.SetShapeSelection(SpreadsheetGear.Shapes.IShapeRange range)
	{
		GetChartWindow().SetShapeSelection((ShapeRangeImpl)range);
	}

	DeviceContext IDocumentOperations.AcquireDeviceContext()
	{
		return AcquireDeviceContext();
	}

	void IDocumentOperations.ReleaseDeviceContext()
	{
		ReleaseDeviceContext();
	}

	HitTestArgs IDocumentOperations.AdjustHitTestArgs(HitTestArgs args)
	{
		return args;
	}

	async Task<bool> IDocumentOperations.ClearSelectionAsync(OperationContext context, ChartEditor target)
	{
		// Returns false without changing anything unless shape mode is on and the refreshed state
		// has a shape selection; otherwise it replaces the selection with none.
		if (!IsShapeMode() || !SheetIndex().GetRefreshedState().HasShapeSelection())
		{
			return false;
		}
		await TaskHelper.Track(context, SheetIndex().SelectShapesAsync(context, null, SelectMode.Replace));
		return true;
	}

	async Task IDocumentOperations.ApplyChangeAsync(OperationContext context, ChangeNotification notification)
	{
		// The document update is awaited before notifying, so listeners see the updated document
		// when the scroll and repaint flags arrive.
		await TaskHelper.Track(context, GetDocument().UpdateAsync(context));
		Notify(notification, InvalidateFlags.Scroll | InvalidateFlags.Repaint);
	}

	bool IDocumentOperations.IsActive(HitTestArgs args)
	{
		return IsOwnerActive();
	}
}

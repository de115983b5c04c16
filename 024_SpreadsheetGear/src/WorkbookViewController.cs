/*
 * Drives drawing of a workbook view by keeping one of three sheet renderers active (worksheet,
 * chart or empty) and turning workbook change events into invalidation flags on it.
 * OnWorkbookChanged maps each change category to a narrow Invalidate helper, and the helpers act
 * only when no sheet change is pending and the event concerns the sheet or workbook the active
 * renderer shows. Deferred work (queued row heights, full refresh, reset) is held in fields and
 * applied by ProcessPendingChanges, which then tells the host to redraw if anything still needs
 * painting. Before drawing, ApplyPendingReset and SelectRenderer pick the renderer, and
 * RenderAsync attaches it to the target, lays out the region and renders.
 */
using System;
using System.Threading.Tasks;
using SpreadsheetGear;
using SpreadsheetGear.Charts;
using SpreadsheetGear.Commands;
using SpreadsheetGear.Shapes;

/// <summary>
/// Subclasses supply the renderer factories, the render target and the drawing entry point; the
/// base class owns renderer selection, pending flags and change routing.
/// </summary>
internal abstract class WorkbookViewController
{
    private WorkbookViewHost host;
    /// <summary>
    /// Renderer chosen by SelectRenderer; while it is null, the Renderer property falls back to
    /// emptyRenderer.
    /// </summary>
    private SheetRenderer activeRenderer;
    private SheetRenderer worksheetRenderer;
    private SheetRenderer chartRenderer;
    private SheetRenderer emptyRenderer;
    /// <summary>
    /// Renderer that was active when a reset was applied; kept only until the next PrepareTarget,
    /// which detaches it from the target with DetachMode.Replaced and clears the field.
    /// </summary>
    private SheetRenderer previousRenderer;
    /// <summary>
    /// Accumulated invalidation state; besides cell, shape and chart flags it carries the
    /// SheetChanged flag that most methods here check so they skip work on a renderer that is about
    /// to be replaced.
    /// </summary>
    private RenderFlags pendingFlags;
    private ViewLayout layout;
    /// <summary>
    /// Row span of queued row-height updates; only meaningful while dirtyRowsPending is true, and
    /// its columns are always 0.
    /// </summary>
    private CellIndex dirtyRows;
    /// <summary>
    /// Set from the shape selection on a Shapes selection change; RefreshAsync does anything only
    /// while it is true.
    /// </summary>
    private bool shapePopupActive;
    /// <summary>
    /// Set by a Reset change, or by a repaint request that finds pending work; FlushRefresh
    /// rebuilds and updates the renderer and then clears it.
    /// </summary>
    private bool fullRefreshPending;
    private bool dirtyRowsPending;
    /// <summary>
    /// Set by RequestReset; ApplyPendingReset recreates all renderers and clears it.
    /// </summary>
    private bool resetPending;
    /// <summary>
    /// Set by RequestRepaint and consumed by the next FlushRefresh.
    /// </summary>
    private bool repaintRequested;

    internal abstract RenderTarget CreateRenderTarget();
    internal abstract Task DrawAsync(OperationContext context, RenderTarget target);
    /// <summary>
    /// Renderer factories called by CreateRenderers, once from the constructor and again on each
    /// applied reset.
    /// </summary>
    protected abstract SheetRenderer CreateChartRenderer();
    protected abstract SheetRenderer CreateEmptyRenderer();
    protected abstract SheetRenderer CreateWorksheetRenderer();

    /// <summary>
    /// Renderers are created before the layout; all cell, shape and chart flags plus the initial
    /// invalidate flag are set, so the first processing pass has every category pending.
    /// </summary>
    internal WorkbookViewController(WorkbookViewHost host)
    {
        this.host = host;
        CreateRenderers();
        layout = new ViewLayout(this);
        pendingFlags = new RenderFlags();
        pendingFlags.Set(CellFlags.All);
        pendingFlags.Set(InvalidateFlags.Initial);
        pendingFlags.Set(ShapeFlags.All);
        pendingFlags.Set(ChartFlags.All);
    }

    /// <summary>
    /// These view-state properties all read from Renderer, so before a renderer is selected they
    /// report the empty renderer's values.
    /// </summary>
    internal WorkbookViewState ViewState
    {
        get { return Renderer.GetViewState(); }
    }

    internal int SelectionRow
    {
        get { return Renderer.GetSelectionRow(); }
    }

    internal int SelectionColumn
    {
        get { return Renderer.GetSelectionColumn(); }
    }

    internal int VisibleRowCount
    {
        get { return Renderer.GetVisibleRowCount(); }
    }

    internal int VisibleColumnCount
    {
        get { return Renderer.GetVisibleColumnCount(); }
    }

    internal int ActiveSheetIndex
    {
        get { return Renderer.GetActiveSheetIndex(); }
    }

    internal int FirstTabIndex
    {
        get { return Renderer.GetFirstTabIndex(); }
    }

    /// <summary>
    /// Asks the renderer for a context and, if it has none, builds one from the host's workbook;
    /// the result is null when the renderer has no context and the host has no workbook.
    /// ReleaseContext runs in the finally block whether a context was found, created or an
    /// exception was thrown.
    /// </summary>
    internal RenderContext AcquireRenderContext()
    {
        RenderContext context = Renderer.AcquireContext();
        try
        {
            if (context == null)
            {
                IWorkbook workbook = Host.GetWorkbook();
                if (workbook != null)
                {
                    // The cast requires the host's workbook to be a WorkbookImpl; any other
                    // IWorkbook implementation throws InvalidCastException here.
                    WorkbookImpl workbookImpl = (WorkbookImpl)workbook;
                    context = workbookImpl.RenderContexts.Create(context, workbookImpl, false, 100);
                }
            }
            return context;
        }
        finally
        {
            Renderer.ReleaseContext();
        }
    }

    /// <summary>
    /// True when the pending flags hold changes or the renderer itself reports a pending paint;
    /// ProcessPendingChanges and FlushRefresh both decide on it.
    /// </summary>
    internal bool NeedsRepaint
    {
        get { return PendingFlags.HasChanges() || Renderer.HasPendingPaint(); }
    }

    internal bool IsShapePopupActive
    {
        get { return shapePopupActive; }
    }

    internal RenderFlags PendingFlags
    {
        get { return pendingFlags; }
    }

    /// <summary>
    /// Never null once the constructor has run, because the empty renderer stands in before
    /// selection.
    /// </summary>
    internal SheetRenderer Renderer
    {
        get
        {
            if (activeRenderer == null)
            {
                return emptyRenderer;
            }
            return activeRenderer;
        }
    }

    internal ViewResources Resources
    {
        get { return Host.GetResources(); }
    }

    internal WorkbookViewHost Host
    {
        get { return host; }
    }

    /// <summary>
    /// Typed views of Renderer that yield null when the active renderer is not of that kind.
    /// </summary>
    internal GridSheetRenderer GridRenderer
    {
        get { return Renderer as GridSheetRenderer; }
    }

    internal ShapeSheetRenderer ShapeRenderer
    {
        get { return Renderer as ShapeSheetRenderer; }
    }

    /// <summary>
    /// Only records the request; the next FlushRefresh turns it into a full rebuild, but only if
    /// NeedsRepaint holds at that time.
    /// </summary>
    internal void RequestRepaint()
    {
        repaintRequested = true;
    }

    /// <summary>
    /// Reports a reset requested either through RequestReset or recorded inside the pending flags.
    /// </summary>
    internal bool IsResetPending
    {
        get { return resetPending || PendingFlags.IsResetPending(); }
    }

    /// <summary>
    /// Must run before drawing: when a reset is pending it saves the outgoing renderer for
    /// PrepareTarget, resets and recreates all three renderers and marks the sheet as changed; in
    /// every case SelectRenderer then picks the renderer for the active sheet.
    /// </summary>
    internal void ApplyPendingReset()
    {
        if (resetPending)
        {
            // Captured before ResetRenderers so PrepareTarget can later detach this outgoing
            // instance from the render target.
            previousRenderer = Renderer;
            ResetRenderers();
            CreateRenderers();
            // The active renderer still refers to an old instance, so it is chosen again below.
            PendingFlags.Set(InvalidateFlags.SheetChanged);
            resetPending = false;
        }
        // Runs even when no reset is pending, so a SheetChanged flag set elsewhere is also acted
        // on here.
        SelectRenderer();
    }

    /// <summary>
    /// Does nothing unless a shape popup is active. With a shape renderer it reselects the first
    /// selected shape or clears the shape selection; with any other renderer only the popup flag is
    /// cleared, which happens in both cases.
    /// </summary>
    internal async Task RefreshAsync(OperationContext context)
    {
        if (!IsShapePopupActive)
        {
            return;
        }
        if (ShapeRenderer != null)
        {
            if (ShapeRenderer.HasSelectedShapes())
            {
                // Only the first entry of GetSelectedShapes is reselected.
                await TaskHelper.Track(context, ShapeRenderer.SelectShapeAsync(context, ShapeRenderer.GetSelectedShapes()[0], UpdateOptions.None));
            }
            else
            {
                await TaskHelper.Track(context, ShapeRenderer.ClearShapeSelectionAsync(context, UpdateOptions.None));
            }
        }
        ClearShapePopup();
    }

    /// <summary>
    /// Loads host resources only when the flags say a load is pending, and afterwards clears the
    /// Layout invalidate flag.
    /// </summary>
    internal async Task LoadPendingResourcesAsync(OperationContext context)
    {
        if (PendingFlags.IsLoadPending())
        {
            await TaskHelper.Track(context, Resources.LoadAsync(context));
            PendingFlags.Clear(InvalidateFlags.Layout);
        }
    }

    internal void ClearShapePopup()
    {
        shapePopupActive = false;
    }

    /// <summary>
    /// Virtual so subclasses can extend it; the base resets all three renderers, including
    /// whichever one is active.
    /// </summary>
    internal virtual void ResetRenderers()
    {
        chartRenderer.Reset();
        emptyRenderer.Reset();
        worksheetRenderer.Reset();
    }

    /// <summary>
    /// Runs the command through the host and returns its result unchanged; only a successful
    /// command with notify set leads to ProcessPendingChanges with Notify and Scroll.
    /// </summary>
    internal async Task<bool> ExecuteAsync(OperationContext context, Command command, bool notify)
    {
        bool executed = await TaskHelper.Track<bool>(context, Host.ExecuteCommandAsync(context, command));
        if (executed && notify)
        {
            ProcessPendingChanges(UpdateOptions.Notify | UpdateOptions.Scroll);
        }
        return executed;
    }

    internal void RequestReset()
    {
        resetPending = true;
    }

    /// <summary>
    /// Raises a Redraw view change carrying the current view state; Invalidate and
    /// ProcessPendingChanges both end here.
    /// </summary>
    internal void NotifyViewChanged(UpdateOptions options)
    {
        Host.RaiseViewChanged(ViewState, ViewChangeKind.Redraw, options);
    }

    /// <summary>
    /// Flags are recorded before RaiseViewChanged is called, so they are already pending when the
    /// host is notified.
    /// </summary>
    internal void Invalidate(UpdateOptions options, InvalidateFlags flags)
    {
        PendingFlags.Set(flags);
        NotifyViewChanged(options);
    }

    /// <summary>
    /// Brackets one render pass with the context's render tracker. PrepareTarget attaches the
    /// active renderer and begins painting, the layout is prepared for the region and handed to the
    /// renderer before the awaited render, then the layout is completed and painting ended; force
    /// goes straight to the renderer.
    /// </summary>
    protected async Task RenderAsync(OperationContext context, RenderTarget target, RenderRegion region, bool force)
    {
        context.GetRenderTracker().Begin();
        PrepareTarget(target);
        layout.Prepare(target, region);
        Renderer.SetLayout(layout);
        await TaskHelper.Track(context, Renderer.RenderAsync(context, layout, force));
        layout.Complete();
        FinishTarget(target);
        context.GetRenderTracker().End();
    }

    /// <summary>
    /// Applies a view state only when its row or column count differs from what the renderer shows;
    /// a state with equal counts is ignored even if it differs otherwise. For example, a renderer
    /// showing 20 rows by 10 columns given a 20 by 12 state calls SetViewState and
    /// OnViewSizeChanged.
    /// </summary>
    internal void ApplyViewState(WorkbookViewState state)
    {
        SheetRenderer renderer = Renderer;
        if (renderer.GetVisibleRowCount() != state.GetRowCount() || renderer.GetVisibleColumnCount() != state.GetColumnCount())
        {
            renderer.SetViewState(state);
            OnViewSizeChanged();
        }
    }

    /// <summary>
    /// Both index conversions delegate to the layout that RenderAsync prepares.
    /// </summary>
    internal int ToDisplayIndex(int index)
    {
        return layout.ToDisplayIndex(index);
    }

    internal int FromDisplayIndex(int index)
    {
        return layout.FromDisplayIndex(index);
    }

    /// <summary>
    /// Applies deferred work in a fixed order: layout, queued row heights, full refresh, then
    /// drawings. The host is told, with the caller's options, only if something still needs
    /// painting afterwards.
    /// </summary>
    protected void ProcessPendingChanges(UpdateOptions options)
    {
        FlushLayoutChanges();
        FlushRowHeights();
        FlushRefresh();
        FlushDrawingChanges();
        if (NeedsRepaint)
        {
            NotifyViewChanged(options);
        }
    }

    /// <summary>
    /// Virtual hook; the base only asks the renderer to update its size. Called from ApplyViewState
    /// and when a chart sheet becomes active.
    /// </summary>
    protected virtual void OnViewSizeChanged()
    {
        Renderer.UpdateViewSize();
    }

    /// <summary>
    /// Only flags the viewport; no notification is raised here.
    /// </summary>
    protected void MarkViewportChanged()
    {
        PendingFlags.Set(InvalidateFlags.Viewport);
    }

    /// <summary>
    /// Routes a change event to the narrowest invalidation that covers it. Reset marks a full
    /// refresh for the next flush, Recalc flushes at once and row-height changes are queued; the
    /// other handled cases set renderer flags immediately through the helpers below. Categories and
    /// kinds not listed fall through and are ignored.
    /// </summary>
    internal void OnWorkbookChanged(object sender, ViewChangeEventArgs e)
    {
        switch (e.GetCategory())
        {
            case ChangeCategory.Reset:
                // Deferred: FlushRefresh rebuilds the renderer on the next ProcessPendingChanges.
                fullRefreshPending = true;
                return;
            case ChangeCategory.Range:
                switch (e.GetRangeChange())
                {
                    case RangeChangeKind.Inserted:
                        // Arguments map in order to headers, overlays, cells, layout, selection,
                        // update, drawingContent and popups; an insert also invalidates drawing
                        // content, which a clear does not.
                        InvalidateSheet(e.GetRange().Worksheet, true, true, true, false, false, true, true, false);
                        return;
                    case RangeChangeKind.Cleared:
                        InvalidateSheet(e.GetRange().Worksheet, true, true, true, false, false, true, false, false);
                        return;
                    case RangeChangeKind.ValueChanged:
                        // A value change marks only the cells and lets rows autofit; format
                        // changes add selection, update and column autofit, and style changes also
                        // add layout.
                        InvalidateRange(e.GetRange(), false, false, false, true, false);
                        return;
                    case RangeChangeKind.FormatChanged:
                        InvalidateRange(e.GetRange(), false, true, true, true, true);
                        return;
                    case RangeChangeKind.StyleChanged:
                        InvalidateRange(e.GetRange(), true, true, true, true, true);
                        return;
                    // Size and visibility changes use the same arguments and are the range cases
                    // that also invalidate layout.
                    case RangeChangeKind.RowHeightChanged:
                    case RangeChangeKind.ColumnWidthChanged:
                        InvalidateSheet(e.GetRange().Worksheet, true, true, true, true, false, true, false, false);
                        return;
                    case RangeChangeKind.HiddenChanged:
                        InvalidateSheet(e.GetRange().Worksheet, true, true, true, true, false, true, false, false);
                        return;
                    case RangeChangeKind.Moved:
                        // A move invalidates headers, overlays and cells without calling Update.
                        InvalidateSheet(e.GetRange().Worksheet, true, true, true, false, false, false, false, false);
                        return;
                }
                return;
            case ChangeCategory.Recalc:
                // Recalculation flushes pending changes straight away and notifies the host if
                // anything needs painting.
                ProcessPendingChanges(UpdateOptions.Notify);
                return;
            case ChangeCategory.RowHeights:
                // Only the row span is queued; MarkRowsDirty merges it with earlier pending rows
                // until FlushRowHeights.
                CellIndex rows = e.GetCells();
                MarkRowsDirty(e.GetWorksheet(), rows.GetFirstRow(), rows.GetLastRow());
                return;
            case ChangeCategory.Shape:
                switch (e.GetShapeChange())
                {
                    case ShapeChangeKind.Added:
                    case ShapeChangeKind.Removed:
                        // Adding or removing a shape invalidates shape geometry only.
                        InvalidateShapes(e.GetShapes(), false, true, false, false);
                        return;
                    case ShapeChangeKind.Moved:
                    case ShapeChangeKind.Resized:
                        ShapeList shapes = e.GetShapes();
                        InvalidateShapes(shapes, false, true, false, false);
                        // A moved or resized shape also invalidates its anchor as a single-cell
                        // rectangle when the event supplies one; without an anchor only the shapes
                        // are invalidated.
                        CellAnchor anchor = e.GetAnchorCell();
                        if (anchor == null)
                        {
                            return;
                        }
                        int row = anchor.GetRow();
                        int column = anchor.GetColumn();
                        InvalidateCells(shapes.GetOwner(), row, column, row, column, false, false, false);
                        return;
                    case ShapeChangeKind.PictureChanged:
                        InvalidateShapes(e.GetShapes(), false, false, false, true);
                        return;
                    case ShapeChangeKind.TextChanged:
                        // Shape geometry is invalidated along with the content only if at least
                        // one changed shape auto-sizes its text; the scan stops at the first such
                        // shape.
                        bool autoSizeText = false;
                        ShapeList changedShapes = e.GetShapes();
                        for (int i = 0; i < changedShapes.Count; i++)
                        {
                            if (changedShapes.GetItem(i).IsCalcAutoSizeText)
                            {
                                autoSizeText = true;
                                break;
                            }
                        }
                        InvalidateShapes(e.GetShapes(), false, autoSizeText, true, false);
                        return;
                    case ShapeChangeKind.FormatChanged:
                        InvalidateShapes(e.GetShapes(), false, true, true, false);
                        return;
                    case ShapeChangeKind.VisibilityChanged:
                        // Visibility changes re-lay out the owning sheet instead of invalidating
                        // drawings.
                        InvalidateSheetLayout(e.GetShapes().GetOwner());
                        return;
                    case ShapeChangeKind.Regrouped:
                        // Regrouping invalidates drawing order only.
                        InvalidateShapes(e.GetShapes(), true, false, false, false);
                        return;
                }
                return;
            case ChangeCategory.Chart:
                switch (e.GetChartChange())
                {
                    // Each chart change maps to the chart parts it affects; for example a chart
                    // type change invalidates legend, plot and axes, while a replaced chart
                    // invalidates all parts.
                    case ChartChangeKind.PlotArea:
                    case ChartChangeKind.Walls:
                    case ChartChangeKind.Floor:
                    case ChartChangeKind.Gridlines:
                    case ChartChangeKind.Trendline:
                        InvalidateChart(e.GetChart(), ChartInvalidateFlags.Plot);
                        return;
                    case ChartChangeKind.AxisFormat:
                    case ChartChangeKind.AxisScale:
                        InvalidateChart(e.GetChart(), ChartInvalidateFlags.Plot | ChartInvalidateFlags.Axes);
                        return;
                    case ChartChangeKind.ChartType:
                        InvalidateChart(e.GetChart(), ChartInvalidateFlags.Legend | ChartInvalidateFlags.Plot | ChartInvalidateFlags.Axes);
                        return;
                    case ChartChangeKind.TitleText:
                    case ChartChangeKind.SeriesFormat:
                        InvalidateChart(e.GetChart(), ChartInvalidateFlags.Title | ChartInvalidateFlags.Series | ChartInvalidateFlags.Plot);
                        return;
                    case ChartChangeKind.DataChanged:
                    case ChartChangeKind.SourceChanged:
                        InvalidateChart(e.GetChart(), ChartInvalidateFlags.Data);
                        return;
                    case ChartChangeKind.LayoutChanged:
                        InvalidateChart(e.GetChart(), ChartInvalidateFlags.Layout);
                        return;
                    case ChartChangeKind.LabelsChanged:
                        InvalidateChart(e.GetChart(), ChartInvalidateFlags.Labels);
                        return;
                    case ChartChangeKind.LegendChanged:
                        InvalidateChart(e.GetChart(), ChartInvalidateFlags.Legend);
                        return;
                    case ChartChangeKind.StyleChanged:
                        InvalidateChart(e.GetChart(), ChartInvalidateFlags.Style);
                        return;
                    case ChartChangeKind.Replaced:
                        InvalidateChart(e.GetChart(), ChartInvalidateFlags.All);
                        return;
                }
                return;
            case ChangeCategory.Sheet:
                switch (e.GetSheetChange())
                {
                    case SheetChangeKind.TabChanged:
                        InvalidateSheetLayout(e.GetSheet());
                        return;
                    case SheetChangeKind.Recalculated:
                        // Same arguments as a range clear: headers, overlays, cells and an Update
                        // call.
                        InvalidateSheet(e.GetSheet(), true, true, true, false, false, true, false, false);
                        return;
                    case SheetChangeKind.ShapesChanged:
                        InvalidateShapes(e.GetSheet(), false, true, false, false);
                        return;
                }
                return;
            case ChangeCategory.Cells:
                {
                    CellIndex cells = e.GetCells();
                    // Cell changes invalidate the rectangle with layout, update and column
                    // autofit.
                    InvalidateCells(e.GetWorksheet(), cells.GetFirstRow(), cells.GetFirstColumn(), cells.GetLastRow(), cells.GetLastColumn(), true, true, true);
                    return;
                }
            case ChangeCategory.Workbook:
                switch (e.GetWorkbookChange())
                {
                    case WorkbookChangeKind.StyleChanged:
                        InvalidateWorkbookLayout(e.GetWorkbook());
                        return;
                    case WorkbookChangeKind.ThemeChanged:
                        // A theme change on the shown workbook invalidates only drawing order,
                        // through the workbook overload of InvalidateShapes.
                        InvalidateShapes(e.GetWorkbook(), true, false, false, false);
                        return;
                    case WorkbookChangeKind.Recalculated:
                    case WorkbookChangeKind.Reloaded:
                        InvalidateWorkbookAll(e.GetWorkbook());
                        return;
                }
                return;
            case ChangeCategory.Window:
                {
                    WindowChangeKind windowChange = e.GetWindowChange();
                    // Only activation and deactivation of a window matter; they invalidate the
                    // cells of the shown workbook.
                    if (windowChange != WindowChangeKind.Activated && windowChange != WindowChangeKind.Deactivated)
                    {
                        return;
                    }
                    InvalidateWorkbookCells(e.GetWindow().Workbook);
                    return;
                }
            case ChangeCategory.Selection:
                switch (e.GetSelectionChange())
                {
                    case SelectionChangeKind.ActiveCell:
                        InvalidateSelection(e.GetSelectionSource().Worksheet, false);
                        return;
                    case SelectionChangeKind.Panes:
                        InvalidateSheet(e.GetSelectionSource().Worksheet, true, true, true, true, false, false, false, false);
                        return;
                    case SelectionChangeKind.Range:
                        // With every switch false this still invalidates the outline overlay,
                        // because InvalidateSheet always starts from OverlayFlags.Outline.
                        InvalidateSheet(e.GetSelectionSource().Worksheet, false, false, false, false, false, false, false, false);
                        return;
                    case SelectionChangeKind.Scroll:
                        // Scrolling passes selection as true, which InvalidateSheet expands to
                        // both the Selection and Scroll flags.
                        InvalidateSheet(e.GetSelectionSource().Worksheet, true, true, true, false, true, false, false, false);
                        return;
                    case SelectionChangeKind.EditMode:
                        // Leaving or entering edit mode drops the shape popup state before
                        // invalidating overlays with popups and drawing content.
                        ClearShapePopup();
                        InvalidateSheet(e.GetSelectionSource().Worksheet, false, true, true, false, true, false, false, true);
                        return;
                    case SelectionChangeKind.Shapes:
                        ColumnGroupSet selectionSource = e.GetSelectionSource() as ColumnGroupSet;
                        ISheet selectedSheet = selectionSource.GetOwner().AsSheet();
                        // Shape selections on a sheet other than the one being rendered are
                        // ignored before the popup state is touched.
                        if (Renderer.GetSheet() != selectedSheet)
                        {
                            return;
                        }
                        IShapeRange shapeSelection = selectionSource.ShapeSelection;
                        if (shapeSelection != null)
                        {
                            // The popup counts as active only when exactly one shape is selected
                            // and its popped-up state is Open; with no selection object at all it
                            // is treated as active.
                            shapePopupActive = shapeSelection.Count == 1 && ((ShapeModel.ShapeImpl)shapeSelection[0]).PoppedUp == ShapeModel.ShapeImpl.PoppedUpState.Open;
                        }
                        else
                        {
                            shapePopupActive = true;
                        }
                        InvalidateSelection(selectedSheet, true);
                        return;
                    case SelectionChangeKind.ActiveSheet:
                        ISheet activeSheet = (e.GetSelectionSource() as ColumnGroupSet).GetOwner().AsSheet();
                        // Chart sheets take the chart path, which also resizes the view; other
                        // sheets invalidate headers, overlays, cells and drawing content.
                        if (activeSheet.Type == SheetType.Chart)
                        {
                            InvalidateChartSheet(activeSheet, true, true, true, true);
                            return;
                        }
                        InvalidateSheet(activeSheet, true, true, true, false, false, false, true, false);
                        return;
                }
                return;
            case ChangeCategory.ScrollChanged:
                // Scroll, zoom and display events from other views are ignored, so several views
                // of one workbook do not invalidate each other.
                if (Host != e.GetView())
                {
                    return;
                }
                MarkViewportChanged();
                return;
            case ChangeCategory.ZoomChanged:
                if (Host != e.GetView())
                {
                    return;
                }
                // Zoom invalidates selection and scroll state without layout; display changes
                // below add layout.
                InvalidateSelection(false);
                return;
            case ChangeCategory.DisplayChanged:
                if (Host != e.GetView())
                {
                    return;
                }
                InvalidateSelection(true);
                return;
            case ChangeCategory.DisplayOptionsChanged:
                if (Host == e.GetView())
                {
                    InvalidateSelection(true);
                }
                return;
        }
    }

    /// <summary>
    /// Invalidates each area of a possibly multi-area range on the active renderer, then sets Cells
    /// plus optional Layout and Selection once. Update runs whenever update is true, whether or not
    /// the range was on the shown sheet, and nothing happens while a sheet change is pending.
    /// </summary>
    private void InvalidateRange(IRange range, bool layout, bool selection, bool update, bool autoFitRows, bool autoFitColumns)
    {
        if (!PendingFlags.IsSheetChanged())
        {
            SheetRenderer renderer = Renderer;
            if (renderer.GetSheet() == range.Worksheet)
            {
                int areaCount = range.AreaCount;
                for (int i = 0; i < areaCount; i++)
                {
                    IRange area = range.GetArea(i);
                    // Areas become inclusive bounds: an area starting at row 4, column 2 with 3
                    // rows and 2 columns becomes rows 4 to 6 and columns 2 to 3.
                    renderer.InvalidateCells(area.Row, area.Column, area.Row + area.RowCount - 1, area.Column + area.ColumnCount - 1, autoFitRows, autoFitColumns);
                }
                InvalidateFlags flags = InvalidateFlags.Cells;
                if (layout)
                {
                    flags |= InvalidateFlags.Layout;
                }
                if (selection)
                {
                    flags |= InvalidateFlags.Selection;
                }
                renderer.Invalidate(flags);
            }
            if (update)
            {
                renderer.Update();
            }
        }
    }

    /// <summary>
    /// Single-rectangle form of InvalidateRange with inclusive bounds; rows are never autofit here,
    /// columns only when asked.
    /// </summary>
    private void InvalidateCells(IWorksheet worksheet, int firstRow, int firstColumn, int lastRow, int lastColumn, bool layout, bool update, bool autoFitColumns)
    {
        if (!PendingFlags.IsSheetChanged())
        {
            SheetRenderer renderer = Renderer;
            if (renderer.GetSheet() == worksheet)
            {
                renderer.InvalidateCells(firstRow, firstColumn, lastRow, lastColumn, false, autoFitColumns);
                InvalidateFlags flags = InvalidateFlags.Cells;
                if (layout)
                {
                    flags |= InvalidateFlags.Layout;
                }
                renderer.Invalidate(flags);
            }
            if (update)
            {
                renderer.Update();
            }
        }
    }

    /// <summary>
    /// Builds three flag sets from the switches and applies them when the renderer shows this
    /// sheet. For example headers, overlays, cells and selection true give Headers, Cells,
    /// Selection and Scroll, overlays Outline, Comments, Validation and Hyperlinks, and drawing
    /// Shapes.
    /// </summary>
    private void InvalidateSheet(ISheet sheet, bool headers, bool overlays, bool cells, bool layout, bool selection, bool update, bool drawingContent, bool popups)
    {
        if (!PendingFlags.IsSheetChanged())
        {
            SheetRenderer renderer = Renderer;
            if (renderer.GetSheet() == sheet)
            {
                InvalidateFlags flags = InvalidateFlags.None;
                // Outline is included from the start, so every call that reaches the renderer
                // invalidates it.
                OverlayFlags overlayFlags = OverlayFlags.Outline;
                DrawingFlags drawingFlags = DrawingFlags.None;
                // Stays None here; chart parts are handled by InvalidateChart and
                // InvalidateChartSheet.
                ChartInvalidateFlags chartFlags = ChartInvalidateFlags.None;
                if (headers)
                {
                    flags |= InvalidateFlags.Headers;
                }
                if (overlays)
                {
                    overlayFlags |= OverlayFlags.Comments | OverlayFlags.Validation | OverlayFlags.Hyperlinks;
                    drawingFlags |= DrawingFlags.Shapes;
                    // popups takes effect only when overlays is also true.
                    if (popups)
                    {
                        overlayFlags |= OverlayFlags.Popups;
                    }
                }
                if (cells)
                {
                    flags |= InvalidateFlags.Cells;
                }
                if (layout)
                {
                    flags |= InvalidateFlags.Layout;
                }
                if (selection)
                {
                    flags |= InvalidateFlags.Selection;
                    flags |= InvalidateFlags.Scroll;
                }
                if (drawingContent)
                {
                    drawingFlags |= DrawingFlags.Content;
                }
                renderer.Invalidate(flags);
                renderer.InvalidateParts(overlayFlags, drawingFlags, chartFlags);
            }
            if (update)
            {
                renderer.Update();
            }
        }
    }

    /// <summary>
    /// Marks cells and every overlay, drawing and chart part when the renderer shows this workbook;
    /// unlike the sheet helpers it never calls Update.
    /// </summary>
    private void InvalidateWorkbookAll(IWorkbook workbook)
    {
        if (!PendingFlags.IsSheetChanged())
        {
            SheetRenderer renderer = Renderer;
            if (renderer.GetWorkbook() == workbook)
            {
                InvalidateFlags flags = InvalidateFlags.Cells;
                OverlayFlags overlayFlags = OverlayFlags.All;
                DrawingFlags drawingFlags = DrawingFlags.All;
                ChartInvalidateFlags chartFlags = ChartInvalidateFlags.All;
                renderer.Invalidate(flags);
                renderer.InvalidateParts(overlayFlags, drawingFlags, chartFlags);
            }
        }
    }

    /// <summary>
    /// Queues rows instead of updating heights at once: the first call starts the span and later
    /// calls merge their rows in through Union until FlushRowHeights applies and empties the queue.
    /// </summary>
    private void MarkRowsDirty(IWorksheet worksheet, int firstRow, int lastRow)
    {
        if (!PendingFlags.IsSheetChanged() && Renderer.GetSheet() == worksheet)
        {
            if (dirtyRowsPending)
            {
                dirtyRows.Union(firstRow, 0, lastRow, 0);
                return;
            }
            dirtyRowsPending = true;
            dirtyRows = new CellIndex(firstRow, 0, lastRow, 0);
        }
    }

    /// <summary>
    /// The bool overload below skips the sheet and pending-change checks; zoom and display events
    /// reach it directly after their view check.
    /// </summary>
    private void InvalidateSelection(ISheet sheet, bool layout)
    {
        if (!PendingFlags.IsSheetChanged() && Renderer.GetSheet() == sheet)
        {
            InvalidateSelection(layout);
        }
    }

    internal void InvalidateSelection(bool layout)
    {
        InvalidateFlags flags = InvalidateFlags.Selection | InvalidateFlags.Scroll;
        if (layout)
        {
            flags |= InvalidateFlags.Layout;
        }
        Renderer.Invalidate(flags);
    }

    /// <summary>
    /// The three overloads differ only in how they confirm the change belongs to what is shown: the
    /// shape list's owning sheet, a sheet, or the workbook.
    /// </summary>
    private void InvalidateShapes(ShapeList shapes, bool order, bool shapeContent, bool content, bool pictures)
    {
        if (!PendingFlags.IsSheetChanged() && Renderer.GetSheet() == shapes.GetOwner().AsSheet())
        {
            InvalidateDrawings(order, shapeContent, content, pictures);
        }
    }

    private void InvalidateShapes(ISheet sheet, bool order, bool shapeContent, bool content, bool pictures)
    {
        if (!PendingFlags.IsSheetChanged() && Renderer.GetSheet() == sheet)
        {
            InvalidateDrawings(order, shapeContent, content, pictures);
        }
    }

    private void InvalidateShapes(IWorkbook workbook, bool order, bool shapeContent, bool content, bool pictures)
    {
        if (!PendingFlags.IsSheetChanged() && Renderer.GetWorkbook() == workbook)
        {
            InvalidateDrawings(order, shapeContent, content, pictures);
        }
    }

    /// <summary>
    /// Converts the four switches into drawing flags; overlays and chart parts are left untouched.
    /// </summary>
    private void InvalidateDrawings(bool order, bool shapeContent, bool content, bool pictures)
    {
        DrawingFlags flags = DrawingFlags.None;
        if (order)
        {
            flags |= DrawingFlags.Order;
        }
        if (shapeContent)
        {
            flags |= DrawingFlags.Shapes;
        }
        if (content)
        {
            flags |= DrawingFlags.Content;
        }
        if (pictures)
        {
            flags |= DrawingFlags.Pictures;
        }
        Renderer.InvalidateParts(OverlayFlags.None, flags, ChartInvalidateFlags.None);
    }

    /// <summary>
    /// Applies only when the chart's sheet is the one the renderer shows.
    /// </summary>
    private void InvalidateChart(IChart chart, ChartInvalidateFlags flags)
    {
        if (!PendingFlags.IsSheetChanged() && Renderer.GetSheet() == chart.Sheet)
        {
            InvalidateChart(flags);
        }
    }

    /// <summary>
    /// resize calls OnViewSizeChanged at once, before any flags are set on the renderer.
    /// </summary>
    private void InvalidateChartSheet(ISheet sheet, bool resize, bool cells, bool chartData, bool content)
    {
        if (!PendingFlags.IsSheetChanged())
        {
            SheetRenderer renderer = Renderer;
            if (renderer.GetSheet() == sheet)
            {
                InvalidateFlags flags = InvalidateFlags.None;
                DrawingFlags drawingFlags = DrawingFlags.None;
                ChartInvalidateFlags chartFlags = ChartInvalidateFlags.None;
                if (resize)
                {
                    OnViewSizeChanged();
                }
                if (cells)
                {
                    flags |= InvalidateFlags.Cells;
                }
                if (chartData)
                {
                    chartFlags |= ChartInvalidateFlags.Data;
                }
                if (content)
                {
                    drawingFlags |= DrawingFlags.Content;
                }
                renderer.Invalidate(flags);
                renderer.InvalidateParts(OverlayFlags.None, drawingFlags, chartFlags);
            }
        }
    }

    private void InvalidateChart(ChartInvalidateFlags flags)
    {
        Renderer.InvalidateParts(OverlayFlags.None, DrawingFlags.None, flags);
    }

    /// <summary>
    /// Invalidates cells only, for whatever sheet of that workbook is shown.
    /// </summary>
    private void InvalidateWorkbookCells(IWorkbook workbook)
    {
        if (!PendingFlags.IsSheetChanged())
        {
            SheetRenderer renderer = Renderer;
            if (renderer.GetWorkbook() == workbook)
            {
                renderer.Invalidate(InvalidateFlags.Cells);
            }
        }
    }

    private void InvalidateSheetLayout(ISheet sheet)
    {
        if (!PendingFlags.IsSheetChanged())
        {
            SheetRenderer renderer = Renderer;
            if (renderer.GetSheet() == sheet)
            {
                renderer.Invalidate(InvalidateFlags.Layout);
            }
        }
    }

    private void InvalidateWorkbookLayout(IWorkbook workbook)
    {
        if (!PendingFlags.IsSheetChanged())
        {
            SheetRenderer renderer = Renderer;
            if (renderer.GetWorkbook() == workbook)
            {
                renderer.Invalidate(InvalidateFlags.Layout);
            }
        }
    }

    /// <summary>
    /// The flush helpers leave renderer work undone while a sheet change is pending, since
    /// SelectRenderer will then activate a renderer for the new sheet.
    /// </summary>
    private void FlushLayoutChanges()
    {
        if (!PendingFlags.IsSheetChanged())
        {
            Renderer.FlushLayout();
        }
    }

    /// <summary>
    /// A repaint request becomes a full refresh only if NeedsRepaint holds, and the request is
    /// dropped either way. A full refresh rebuilds and updates the renderer unless a sheet change
    /// is pending, and its flag is cleared in both cases.
    /// </summary>
    private void FlushRefresh()
    {
        if (repaintRequested)
        {
            if (NeedsRepaint)
            {
                fullRefreshPending = true;
            }
            repaintRequested = false;
        }
        if (fullRefreshPending)
        {
            if (!PendingFlags.IsSheetChanged())
            {
                Renderer.Rebuild();
                Renderer.Update();
            }
            fullRefreshPending = false;
        }
    }

    private void FlushDrawingChanges()
    {
        if (!PendingFlags.IsSheetChanged())
        {
            Renderer.FlushDrawings();
        }
    }

    /// <summary>
    /// Applies queued row heights; when the renderer reports a change, cells are invalidated, and
    /// headers too if they were affected. The queue is emptied even when a pending sheet change
    /// skipped the update.
    /// </summary>
    private void FlushRowHeights()
    {
        if (dirtyRowsPending)
        {
            if (!PendingFlags.IsSheetChanged())
            {
                bool headersChanged;
                SheetRenderer renderer = Renderer;
                if (renderer.UpdateRowHeights(dirtyRows.GetFirstRow(), dirtyRows.GetLastRow(), out headersChanged))
                {
                    InvalidateFlags flags = InvalidateFlags.Cells;
                    if (headersChanged)
                    {
                        flags |= InvalidateFlags.Headers;
                    }
                    renderer.Invalidate(flags);
                }
            }
            dirtyRows.Set(0, 0, 0, 0);
            dirtyRowsPending = false;
        }
    }

    /// <summary>
    /// Acts only when SheetChanged is set. A worksheet with a window gets the worksheet renderer, a
    /// chart sheet the chart renderer, and anything else, including no active sheet, the empty
    /// renderer; the outgoing renderer is reset when it differs, then the flag is cleared.
    /// </summary>
    private void SelectRenderer()
    {
        if (PendingFlags.IsSheetChanged())
        {
            SheetRenderer previous = Renderer;
            // Read before activeRenderer changes, since ViewState goes through Renderer; the new
            // renderer is activated with the outgoing one's state.
            WorkbookViewState state = ViewState;
            activeRenderer = emptyRenderer;
            ActiveSheetInfo activeSheet = Host.GetActiveSheet();
            if (activeSheet != null)
            {
                switch (activeSheet.GetSheet().Type)
                {
                    case SheetType.Worksheet:
                        if (activeSheet.GetWindow() != null)
                        {
                            activeRenderer = worksheetRenderer;
                        }
                        break;
                    case SheetType.Chart:
                        activeRenderer = chartRenderer;
                        break;
                }
            }
            // activeSheet may be null here, in which case the empty renderer is activated with it.
            activeRenderer.Activate(activeSheet, state);
            if (previous != activeRenderer)
            {
                previous.Reset();
            }
            PendingFlags.Clear(InvalidateFlags.SheetChanged);
        }
    }

    /// <summary>
    /// Replaces all three renderer fields; the previous instances are not reset here,
    /// ApplyPendingReset does that first.
    /// </summary>
    private void CreateRenderers()
    {
        worksheetRenderer = CreateWorksheetRenderer();
        chartRenderer = CreateChartRenderer();
        emptyRenderer = CreateEmptyRenderer();
    }

    private void FinishTarget(RenderTarget target)
    {
        Renderer.EndPaint(target, true);
    }

    /// <summary>
    /// After a reset only the saved outgoing renderer is detached, as Replaced, and the saved
    /// reference is dropped; otherwise each renderer that is not active is detached as Inactive.
    /// The active renderer is then attached and begins painting, and FinishTarget ends it.
    /// </summary>
    private void PrepareTarget(RenderTarget target)
    {
        if (previousRenderer != null)
        {
            previousRenderer.Detach(target, DetachMode.Replaced);
            previousRenderer = null;
        }
        else
        {
            DetachInactive(target, worksheetRenderer);
            DetachInactive(target, chartRenderer);
            DetachInactive(target, emptyRenderer);
        }
        Renderer.Attach(target);
        Renderer.BeginPaint(target, true);
    }

    /// <summary>
    /// Compares with the active renderer so the one about to be attached is never detached.
    /// </summary>
    private void DetachInactive(RenderTarget target, SheetRenderer renderer)
    {
        if (Renderer != renderer)
        {
            renderer.Detach(target, DetachMode.Inactive);
        }
    }
}

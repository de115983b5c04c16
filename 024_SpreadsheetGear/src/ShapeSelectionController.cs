/*
 * Coordinates shape selection on a worksheet view. It keeps a pending SelectionState that is
 * re-synced from the shape layer's selection, routes pointer hits to adjust, rotate, group, chart
 * or selection-provided handlers, and drives dragging of the selected shapes. A selection change
 * goes through SelectShapeAsync, which records a mode and flags and updates the state.
 * ValidateSelectionAsync later compares that state with the layer, asks the application to
 * confirm, then commits or raises a cancel event and clears the mode. While a mode is pending,
 * RefreshState leaves the state untouched. A move needs BeginMove, any number of MoveShapes calls,
 * then EndMoveAsync.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using SpreadsheetGear.Commands;
using SpreadsheetGear.Shapes;
using ShapeEngine;

/// <summary>
/// Subclasses supply the selection, the default target and the handlers; the IDocumentOperations
/// members at the end are explicit and mostly forward to the shape layer or to the methods above.
/// </summary>
internal abstract class ShapeSelectionController : IDocumentOperations
{
    private readonly ShapeLayer shapeLayer;

    private readonly WorksheetView view;

    /// <summary>
    /// Created on first use by GetSelection; null means no selection object exists yet, which is
    /// exactly what HasSelection reports.
    /// </summary>
    private ShapeSelection selection;

    private SelectionTarget defaultTarget;

    private ShapeHandler defaultHandler;

    private ShapeHandler groupHandler;

    private ShapeHandler adjustHandler;

    private ShapeHandler chartHandler;

    private ShapeHandler rotateHandler;

    /// <summary>
    /// Holds the clock passed to the most recent ResolveHandlerAsync call; it stays null until that
    /// method has run.
    /// </summary>
    private ShapeModel.Clock clock;

    /// <summary>
    /// The pending selection, which can differ from the layer's selected shapes until
    /// ValidateSelectionAsync writes it back.
    /// </summary>
    private SelectionState state;

    /// <summary>
    /// While this is not None, IsModeActive is true and RefreshState will not overwrite the pending
    /// state from the layer.
    /// </summary>
    private SelectMode selectMode;

    private SelectFlags selectFlags;

    /// <summary>
    /// Bounds captured by BeginMove and reused as the base for every MoveShapes call; null outside
    /// a move.
    /// </summary>
    private List<ShapeBounds> movingBounds;

    /// <summary>
    /// Set only when a MoveShapes call reports that shapes actually moved; EndMoveAsync hands it to
    /// the collection.
    /// </summary>
    private IShapeRange movedShapes;

    internal abstract ShapeSelection CreateSelection();

    internal abstract SelectionTarget CreateDefaultTarget();

    internal abstract ShapeHandler CreateHandler(HandlerKind kind);

    /// <summary>
    /// The abstract factories run inside this base constructor, so an override runs before the
    /// subclass constructor body has assigned its own fields.
    /// </summary>
    internal ShapeSelectionController(WorksheetView view, ShapeLayer shapeLayer)
    {
        this.view = view;
        this.shapeLayer = shapeLayer;
        defaultTarget = CreateDefaultTarget();
        defaultHandler = CreateHandler(HandlerKind.Default);
        groupHandler = CreateHandler(HandlerKind.Group);
        adjustHandler = CreateHandler(HandlerKind.Adjust);
        chartHandler = CreateHandler(HandlerKind.Chart);
        rotateHandler = CreateHandler(HandlerKind.Rotate);
        state = new SelectionState();
        selectMode = SelectMode.None;
        selectFlags = SelectFlags.None;
    }

    internal ShapeSelection GetSelection()
    {
        if (selection == null)
        {
            selection = CreateSelection();
        }

        return selection;
    }

    internal SelectionState GetRefreshedState()
    {
        RefreshState();
        return state;
    }

    internal CommandManager GetCommandManager()
    {
        return GetWindow().GetCommandManager();
    }

    internal CommandHost GetHost()
    {
        return GetWindow().GetHost();
    }

    internal bool HasSelection()
    {
        return selection != null;
    }

    internal bool HasSelectAllFlag()
    {
        return (selectFlags & SelectFlags.SelectAll) != 0;
    }

    internal bool HasProtectFlag()
    {
        return (selectFlags & SelectFlags.Protect) != 0;
    }

    /// <summary>
    /// The selection object is consulted only if it already exists, so this check never creates one
    /// as a side effect.
    /// </summary>
    internal bool IsModeActive()
    {
        return selectMode != SelectMode.None || (HasSelection() && GetSelection().IsActive());
    }

    internal SheetInfo GetSheetInfo()
    {
        return GetApplication().GetSheetInfo();
    }

    internal SheetRangeInfo GetSheetRangeInfo()
    {
        return GetApplication().GetSheetRangeInfo();
    }

    internal ShapeHandler GetDefaultHandler()
    {
        return defaultHandler;
    }

    internal GroupHandler GetGroupHandler()
    {
        return groupHandler as GroupHandler;
    }

    internal ChartHandler GetChartHandler()
    {
        return (ChartHandler)chartHandler;
    }

    internal ShapeModel.Clock GetClock()
    {
        return clock;
    }

    internal string GetSelectionName()
    {
        // While text is being edited the selection has no shape name, so an empty name is returned
        // instead of the state's name.
        if (HasSelection() && GetSelection().IsEditingText())
        {
            return "";
        }

        return GetRefreshedState().GetName();
    }

    internal string GetSelectionDisplayName()
    {
        if (HasSelection() && GetSelection().IsEditingText())
        {
            // During text editing the display name is the formatted text of the current result;
            // with no result it falls back to the state's display name.
            ShapeResult result = GetSelection().GetResult(null);
            if (result != null)
            {
                return TextFormatter.Format(result.GetText());
            }
        }

        return GetRefreshedState().GetDisplayName();
    }

    internal SelectionState GetState()
    {
        return state;
    }

    internal void SetState(SelectionState value)
    {
        state = value;
    }

    internal ShapeLayer GetShapeLayer()
    {
        return shapeLayer;
    }

    internal IShapes GetShapes()
    {
        return GetShapeLayer().GetShapes();
    }

    internal ShapeImpl.ShapeCollection GetShapeCollection()
    {
        return GetShapes() as ShapeImpl.ShapeCollection;
    }

    internal IShapeRange GetSelectedShapes()
    {
        return GetShapeLayer().GetSelectedShapes();
    }

    internal WorksheetView GetView()
    {
        return view;
    }

    internal WindowContext GetWindow()
    {
        return GetView().GetWindow();
    }

    internal ApplicationObject GetApplication()
    {
        return GetView().GetApplication();
    }

    internal void RefreshState()
    {
        // Re-syncs only when the view has recorded changes. For example, with two shapes selected
        // on the layer and no pending mode, the state is cleared and both are selected again. With
        // a mode pending, the state is kept as is. The Shapes change kind is cleared either way,
        // so the next call does nothing until changes are marked again.
        if (GetView().GetChanges().IsDirty())
        {
            if (!IsModeActive())
            {
                state.SelectAll(false);
                IShapeRange shapeRange = GetSelectedShapes();
                if (shapeRange != null)
                {
                    state.SelectRange(shapeRange);
                }
            }

            GetView().GetChanges().ClearDirty(ChangeKind.Shapes);
        }
    }

    internal async Task<Tuple<ShapeModel, HitDetail>> FindShapeAsync(ActionContext context, IShape shape, bool deep)
    {
        // The hit-test scope is disposed only after the awaited search has finished, so it stays
        // open for the whole search.
        using (HitTestScope scope = GetView().BeginHitTest())
        {
            return await GetShapeLayer().FindShapeAsync(context, scope, shape, deep);
        }
    }

    internal void ResetMode()
    {
        selectMode = SelectMode.None;
        selectFlags = SelectFlags.None;
    }

    internal void GetAnchors(int sheetIndex, ShapeModel model, out Anchor topLeft, out Anchor bottomRight)
    {
        // Both corners are mapped through the layer for the given sheet index, and the converted
        // column and row are written back into the anchor objects that are returned.
        topLeft = model.GetTopLeft();
        bottomRight = model.GetGeometry().GetAnchor(AnchorKind.End);
        int column = topLeft.GetColumn();
        int row = topLeft.GetRow();
        GetShapeLayer().TransformPoint(model, sheetIndex, ref column, ref row);
        topLeft.SetColumn(column);
        topLeft.SetRow(row);
        column = bottomRight.GetColumn();
        row = bottomRight.GetRow();
        GetShapeLayer().TransformPoint(model, sheetIndex, ref column, ref row);
        bottomRight.SetColumn(column);
        bottomRight.SetRow(row);
    }

    internal ShapeSnapshot GetSnapshot()
    {
        return GetShapeLayer().GetSnapshot();
    }

    internal void Invalidate()
    {
        GetShapeLayer().Invalidate();
    }

    internal async Task<SelectionTarget> ResolveTargetAsync(ActionContext context, ShapeModel.Clock clock)
    {
        // Returns null when the state is not targetable. Otherwise it tries the chart behind the
        // clock's shape, then the single selected chart, and finally the default target. The clock
        // parameter shadows the field of the same name.
        if (!GetRefreshedState().IsTargetable())
        {
            return null;
        }

        ChartModel chart;
        ChartShape chartShape;
        // A chart whose selection resolves to no target falls through to the single-selection
        // search rather than returning null.
        if (TryGetChart(clock.GetShape(), out chart, out chartShape))
        {
            SelectionTarget target = await AsyncGuard.RunResult(context, GetSelection().ResolveTargetAsync(context, chart, chartShape.GetChartInfo()));
            if (target != null)
            {
                return target;
            }
        }

        ChartShape found = await AsyncGuard.RunResult(context, FindChartAsync(context));
        if (found != null)
        {
            return GetSelection().GetTarget(found.GetChartInfo());
        }

        return defaultTarget;
    }

    internal async Task<ShapeHandler> ResolveHandlerAsync(ActionContext context, ShapeModel.Clock clock, HitInfo hit)
    {
        // The clock is stored before any hit testing, so GetClock reflects this call even when no
        // handler is found.
        this.clock = clock;
        // A hit on a handle is offered only to the adjust handler and then the rotate handler; if
        // neither claims it, null is returned without trying the group or chart handlers.
        if (hit.IsOnHandle())
        {
            if (await AsyncGuard.RunResult(context, adjustHandler.HitTestAsync(context, hit)))
            {
                return adjustHandler;
            }

            if (await AsyncGuard.RunResult(context, rotateHandler.HitTestAsync(context, hit)))
            {
                return rotateHandler;
            }

            return null;
        }

        ChartModel chart;
        ChartShape chartShape;
        ShapeHandler handler;
        // Item1 tells whether a group member was hit. A hit member that belongs to a chart may get
        // a selection-specific handler; any other member hit goes to the group handler.
        Tuple<bool, ShapeModel> groupHit = await AsyncGuard.RunResult(context, GetGroupHandler().FindMemberAsync(context, hit));
        if (groupHit.Item1)
        {
            if (TryGetChart(groupHit.Item2, out chart, out chartShape))
            {
                handler = await AsyncGuard.RunResult(context, GetSelection().ResolveHandlerAsync(context, chart, chartShape.GetChartInfo(), GetGroupHandler().GetGroupShape()));
                if (handler != null)
                {
                    return handler;
                }
            }

            return groupHandler;
        }

        Tuple<bool, ShapeModel> chartHit = await AsyncGuard.RunResult(context, GetChartHandler().FindPartAsync(context, hit));
        // Nothing in a group and no chart part hit means no handler at all.
        if (!chartHit.Item1)
        {
            return null;
        }

        ShapeModel model = chartHit.Item2;
        // With a chart already active, the hit part's chart is resolved through the model.
        // Otherwise a hit on a chart shape is passed along with its offsets negated, shifting the
        // hit by the chart's position.
        if (GetChartHandler().IsChartActive())
        {
            if (TryGetChart(chartHit.Item2, out chart, out chartShape))
            {
                handler = await AsyncGuard.RunResult(context, GetSelection().ResolveHandlerAsync(context, chart, chartShape.GetChartInfo(), model));
                if (handler != null)
                {
                    return handler;
                }
            }
        }
        else
        {
            ChartShape hitChart = model as ChartShape;
            if (hitChart != null)
            {
                handler = await AsyncGuard.RunResult(context, GetSelection().ResolveHandlerAsync(context, hitChart.GetChart(), hitChart.GetChartInfo(), hit, -hitChart.GetOffsetX(), -hitChart.GetOffsetY()));
                if (handler != null)
                {
                    return handler;
                }
            }
        }

        // Any chart-part hit that no selection handler claims falls back to the chart handler.
        return chartHandler;
    }

    internal bool IsShapeSelected(IShape shape)
    {
        return GetRefreshedState().Contains(shape);
    }

    internal async Task SelectShapesAsync(ActionContext context, IShapeRange shapes, SelectMode mode)
    {
        if (shapes == null)
        {
            await AsyncGuard.RunResult(context, SelectShapeAsync(context, null, mode, SelectFlags.None, RefreshFlags.Layout | RefreshFlags.Repaint));
        }
        else
        {
            // With Replace, only the first shape replaces the selection and later shapes are
            // added. For three shapes: index 0 is Replace, indexes 1 and 2 are Add. Only index 2
            // carries SelectAll and Layout|Repaint, so the view scrolls and refreshes once, at the
            // last shape. A null range makes a single call with a null shape.
            bool replaceFirst = mode == SelectMode.Replace;
            int count = shapes.Count;
            for (int index = 0; index < count; index++)
            {
                IShape shape = shapes[index];
                if (replaceFirst && index > 0)
                {
                    mode = SelectMode.Add;
                }

                bool isLast = index == count - 1;
                SelectFlags flags = isLast ? SelectFlags.SelectAll : SelectFlags.None;
                RefreshFlags refresh = isLast ? RefreshFlags.Layout | RefreshFlags.Repaint : RefreshFlags.None;
                await AsyncGuard.RunResult(context, SelectShapeAsync(context, shape, mode, flags, refresh));
            }
        }

        // Commits or cancels the pending selection built by the loop above.
        await AsyncGuard.RunResult(context, ValidateSelectionAsync(context));
    }

    internal async Task<bool> SelectShapeAsync(ActionContext context, IShape shape, SelectMode mode, SelectFlags flags, RefreshFlags refresh)
    {
        if (shape != null)
        {
            // A chart that protects its selection, or a client chart that reports protection,
            // forces the Protected mode whatever mode was requested.
            bool locked = shape.HasChart && shape.Chart.ProtectSelection;
            if (!locked)
            {
                ClientChartState clientChart = (shape as ShapeImpl).ClientChart;
                locked = clientChart != null && clientChart.IsProtected();
            }

            if (locked)
            {
                mode = SelectMode.Protected;
            }
        }

        // Mode and flags are stored before the state changes, so the selection stays pending for
        // ValidateSelectionAsync. Replace, None and any other unlisted mode go through the default
        // Select branch.
        selectMode = mode;
        selectFlags = flags;
        bool selected;
        switch (mode)
        {
            case SelectMode.Add:
                GetRefreshedState().Add(shape);
                selected = true;
                break;
            case SelectMode.Protected:
                selected = GetRefreshedState().SelectLocked(shape, true);
                break;
            case SelectMode.All:
                selected = GetRefreshedState().SelectAll(true);
                break;
            default:
                selected = GetRefreshedState().Select(shape, true);
                break;
        }

        // Scrolling happens only for the call carrying SelectAll and a real shape. The Protect
        // flag skips the refresh here, and ValidateSelectionAsync then performs a full refresh.
        if (selected && shape != null && HasSelectAllFlag())
        {
            await AsyncGuard.Run(context, GetShapeLayer().ScrollIntoViewAsync(context, shape));
        }

        if (selected && !HasProtectFlag())
        {
            await AsyncGuard.Run(context, GetShapeLayer().RefreshAsync(context, refresh));
        }

        return selected;
    }

    internal async Task<bool> ValidateSelectionAsync(ActionContext context)
    {
        // With no pending mode there is nothing to commit, so false is returned. Otherwise the
        // result is true whether the change was confirmed, cancelled or unchanged.
        if (!IsModeActive())
        {
            return false;
        }

        // The Protect flag must be read before ResetMode clears the flags, because it decides the
        // refresh at the end.
        bool protect = HasProtectFlag();
        ResetMode();
        IShapeRange current = GetSelectedShapes();
        IShapeRange pending = GetStateShapes();
        // Equal ranges raise no event. A declined confirmation raises SelectionCancel and leaves
        // the layer's selection as it was.
        if (!ShapeRangeComparer.AreEqual(current, pending))
        {
            if (await AsyncGuard.RunResult(context, GetApplication().ConfirmSelectionAsync(context, pending)))
            {
                ((IApplicationObject)GetApplication()).SetEventMode(EventMode.Suppressed);
                // Events are suppressed only while the layer's selection is written, and a single
                // SelectionChange is raised afterwards.
                GetShapeLayer().SetSelectedShapes(pending);
                ((IApplicationObject)GetApplication()).SetEventMode(EventMode.Normal);
                await AsyncGuard.Run(context, ((IApplicationObject)GetApplication()).RaiseEventAsync(context, ShapeEvent.SelectionChange));
            }
            else
            {
                await AsyncGuard.Run(context, ((IApplicationObject)GetApplication()).RaiseEventAsync(context, ShapeEvent.SelectionCancel));
            }
        }

        if (protect)
        {
            await AsyncGuard.Run(context, GetShapeLayer().RefreshAsync(context, RefreshFlags.Layout | RefreshFlags.Repaint));
        }

        return true;
    }

    internal bool IsMoveInProgress()
    {
        if (movingBounds != null)
        {
            // True only while the bounds captured at BeginMove match the state's shape count, so a
            // selection that grows or shrinks mid-drag stops counting as a move.
            return movingBounds.Count == GetRefreshedState().GetCount();
        }

        return false;
    }

    internal bool IsSelectionValid()
    {
        return GetRefreshedState().IsValid((IShapeValidator)GetShapeLayer());
    }

    internal async Task NotifySelectionAsync(ActionContext context)
    {
        // Acts only when a mode is active and the layer is tracking. Marking Shapes dirty after
        // clearing the mode lets the next RefreshState reload the state from the layer.
        if (!IsModeActive() || !GetShapeLayer().IsTracking(null))
        {
            return;
        }

        // The action is always ended in the finally block, even if the refresh fails.
        await AsyncGuard.Run(context, context.BeginAction(ActionContext.ActionKind.Selection));
        try
        {
            ResetMode();
            GetView().GetChanges().MarkDirty(ChangeKind.Shapes);
            await AsyncGuard.Run(context, GetShapeLayer().RefreshAsync(context, RefreshFlags.Layout | RefreshFlags.Repaint));
        }
        finally
        {
            await AsyncGuard.Run(context, context.EndAction());
        }
    }

    internal void BeginMove()
    {
        // The bounds are captured from the pending state's shapes, not the layer's selection, and
        // the moved range is reset so that a drag that never moves commits nothing.
        IShapeRange shapesToMove = GetStateShapes();
        movingBounds = GetShapeLayer().CaptureBounds(shapesToMove);
        movedShapes = null;
        GetShapeCollection().BeginMove();
    }

    internal void MoveShapes(int startX, int startY, int endX, int endY, MoveOptions options)
    {
        IShapeRange shapeRange = GetStateShapes();
        // Each call moves from the captured start bounds by the start-to-end delta, so the
        // positions do not build up across calls.
        if (GetShapeLayer().MoveShapes(shapeRange, movingBounds, startX, startY, endX, endY, options))
        {
            movedShapes = shapeRange;
            GetApplication().Invalidate(Anchor.Default, InvalidateKind.Shapes, RefreshFlags.Repaint);
        }
    }

    internal async Task EndMoveAsync(ActionContext context)
    {
        await AsyncGuard.Run(context, context.BeginAction(ActionContext.ActionKind.Selection));
        try
        {
            ShapeImpl.ShapeCollection collection = GetShapeCollection();
            // The collection receives null when nothing moved during the drag, or when the moved
            // range is not a ShapeRangeImpl.
            collection?.EndMove(movedShapes as ShapeRangeImpl);
        }
        finally
        {
            // The move fields are cleared in finally, so IsMoveInProgress turns false even if
            // ending the move throws.
            movingBounds = null;
            movedShapes = null;
            await AsyncGuard.Run(context, context.EndAction());
        }
    }

    private async Task<ChartShape> FindChartAsync(ActionContext context)
    {
        SelectionState current = GetRefreshedState();
        // A chart is found only when exactly one shape is selected and its model is of chart type.
        if (current.HasSingleShape())
        {
            IShape shape = current.GetSingleShape();
            ShapeModel model = (await FindShapeAsync(context, shape, false)).Item1;
            if (model != null && model.GetShapeType() == ShapeType.Chart)
            {
                return (ChartShape)model;
            }
        }

        return null;
    }

    private bool TryGetChart(ShapeModel model, out ChartModel chart, out ChartShape chartShape)
    {
        // A null model, or a model that is not a ChartModel, yields false with both outputs null.
        chart = model?.GetModel() as ChartModel;
        chartShape = chart?.GetShape() as ChartShape;
        return chart != null && chartShape != null;
    }

    private IShapeRange GetStateShapes()
    {
        List<IShape> list = GetRefreshedState().GetShapes();
        // An empty state gives null rather than an empty range; callers such as
        // ValidateSelectionAsync compare against that null.
        if (list.Count > 0)
        {
            return GetShapes().GetShapeRange(list.ToArray());
        }

        return null;
    }

    Task IDocumentOperations.RefreshShapesAsync(ActionContext context)
    {
        return GetShapeLayer().RefreshAsync(context);
    }

    Task<bool> IDocumentOperations.SelectAllAsync(ActionContext context)
    {
        // Selects every shape under the Protect flag, so the refresh is skipped here and happens
        // in ValidateSelectionAsync.
        return SelectShapeAsync(context, null, SelectMode.All, SelectFlags.Protect, RefreshFlags.None);
    }

    Task IDocumentOperations.ValidateSelectionAsync(ActionContext context)
    {
        return AsyncGuard.RunResult(context, ValidateSelectionAsync(context));
    }

    Task IDocumentOperations.NotifySelectionAsync(ActionContext context)
    {
        return AsyncGuard.Run(context, NotifySelectionAsync(context));
    }

    async Task<Tuple<bool, ShapeHandler>> IDocumentOperations.TryResolveHandlerAsync(ActionContext context, ChartModel chart, HitInfo hit, ShapeHandler handler, bool editing)
    {
        // Item1 reports whether the hit was handled, and Item2 gives the handler to use, which may
        // be null.
        bool chartActive = chartHandler.IsActive();
        bool onTitle = hit.IsOnTitle();
        bool onLegend = hit.IsOnLegend();
        if (editing)
        {
            // Editing is refused off an active chart, on the title or legend, or when the chart's
            // formatting is not editable or is protected. Otherwise the default handler is
            // returned with the given handler as its delegate.
            if (!chartActive || onTitle || onLegend || !chart.GetFormat().IsEditable() || chart.GetProtection().ProtectFormatting)
            {
                return new Tuple<bool, ShapeHandler>(false, null);
            }

            GetDefaultHandler().SetDelegate(handler);
            return new Tuple<bool, ShapeHandler>(true, GetDefaultHandler());
        }

        if (chart.GetProtection().ProtectSelection)
        {
            return new Tuple<bool, ShapeHandler>(false, null);
        }

        ChartShape chartShape = chart.GetShape() as ChartShape;
        SelectionState current = GetRefreshedState();
        bool single = current.HasSingleShape();
        // An active chart with other than exactly one selected shape goes straight to the chart
        // handler.
        if (((IChartPart)chartShape).IsActive() && !single)
        {
            return new Tuple<bool, ShapeHandler>(true, chartHandler);
        }

        // The | operator binds tighter than &&, so this reads as (title or legend) and not a
        // single selection.
        if (onTitle | onLegend && !single)
        {
            current.SetEditing(false);
            return new Tuple<bool, ShapeHandler>(true, chartHandler);
        }

        // Editing is marked on the state first. An embedded chart counts as handled with no
        // handler; otherwise the result is handled exactly when the host's ConfirmEditAsync
        // returns false.
        current.SetEditing(true);
        bool handled = chartShape.IsEmbedded();
        if (!handled)
        {
            handled = !await AsyncGuard.RunResult(context, GetHost().ConfirmEditAsync(context));
        }

        if (handled)
        {
            return new Tuple<bool, ShapeHandler>(true, null);
        }

        return new Tuple<bool, ShapeHandler>(false, null);
    }

    ChartModel IDocumentOperations.GetChart(ActionContext context, int index)
    {
        ShapeModel model = GetShapeLayer().GetShape(context, index);
        // Non-chart shapes and missing indexes give null.
        if (model != null && model.GetShapeType() == ShapeType.Chart)
        {
            return (model as ChartShape).GetChart();
        }

        return null;
    }

    IShapeRange IDocumentOperations.GetSelectedShapes()
    {
        return GetSelectedShapes();
    }

    void IDocumentOperations.SetSelectedShapes(IShapeRange shapes)
    {
        GetShapeLayer().SetSelectedShapes(shapes);
    }

    ShapeSnapshot IDocumentOperations.GetSnapshot()
    {
        return GetSnapshot();
    }

    void IDocumentOperations.Invalidate()
    {
        Invalidate();
    }

    HitInfo IDocumentOperations.AdjustHitInfo(HitInfo hit)
    {
        return GetShapeLayer().AdjustHitInfo(hit);
    }

    async Task<bool> IDocumentOperations.CanEditChartAsync(ActionContext context, ChartModel chart)
    {
        await AsyncGuard.Run(context, GetShapeLayer().RefreshAsync(context));
        // Selects the owner shape with Replace and no refresh, then returns whether it was
        // selected; the Replace mode stays pending until validation runs.
        return await AsyncGuard.RunResult(context, SelectShapeAsync(context, (IShape)chart.GetOwner().GetShape(), SelectMode.Replace, SelectFlags.None, RefreshFlags.None));
    }

    Task IDocumentOperations.RefreshAsync(ActionContext context, RefreshFlags flags)
    {
        return GetShapeLayer().RefreshAsync(context, flags);
    }

    bool IDocumentOperations.IsTracking(HitInfo hit)
    {
        return GetShapeLayer().IsTracking(hit);
    }
}

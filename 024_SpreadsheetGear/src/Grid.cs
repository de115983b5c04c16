/*
 * Lays out a worksheet grid's panes, tracks its cell selection and maps between cells, pixels and
 * shapes on top of GridBase. LayoutPanes turns the window's freeze or split settings, header and
 * outline display and outline levels into pixel bounds for up to four panes, and most coordinate,
 * scrolling and shape methods call it first so they work on current geometry. A selection gesture
 * flows through SelectAsync into a SelectionData: the reference one while a ReferenceSelector is
 * attached, the window-mirrored one otherwise. CommitSelectionAsync and ApplySelectionAsync then
 * write it back to the window and raise grid events. Pending work is kept as update flags that
 * Invalidate widens and that LayoutPanes and GetSelectionData clear once they have done it.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using SpreadsheetGear;
using SpreadsheetGear.Shapes;

// Grid encapsulates the selection and edit data and states as well as provides
// methods for operations related to manipulating the selection/edit.
internal abstract class Grid : GridBase, ReferenceSelector.IOwner, IShapeLayoutHost, IShapeValidator
{
  /// <summary>
  /// Created by the subclass factory in the constructor and returned by this class's SheetIndex();
  /// calls written as base.SheetIndex() reach GridBase's member instead.
  /// </summary>
  private EditState editState;
  /// <summary>
  /// Sized by LayoutPanes to the window's pane count and returned by FirstColumn(); pane indexes 0
  /// to 3 follow the layout rules in LayoutPanes.
  /// </summary>
  private GridPane.CellGroup panes;
  private SplitterLayout splitterLayout;
  /// <summary>
  /// Non-null exactly while a selector is attached through ReferenceSelector.IOwner.Attach;
  /// IsReferenceSelecting tests it, and Detach sets it back to null.
  /// </summary>
  private ReferenceSelector referenceSelector;
  /// <summary>
  /// Mirror of the window's selection that GetSelectionData copies in when the Selection update
  /// flag is pending and no range selection is in progress.
  /// </summary>
  private SelectionData selectionData;
  /// <summary>
  /// Used instead of selectionData while a reference selector is attached; ReferenceSelection seeds
  /// it from the active cell when it is not valid.
  /// </summary>
  private SelectionData referenceSelectionData;
  /// <summary>
  /// Anything other than None means a range selection is in progress; GetSelectionData then stops
  /// overwriting the selection data from the window.
  /// </summary>
  private SelectMode selectMode;
  /// <summary>
  /// Stored by SelectAsync without the Transient bit and read by the Scrolls... and ShowsDimensions
  /// queries; ResetSelectMode clears it with the mode.
  /// </summary>
  private SelectFlags selectFlags;
  private GridCursor defaultCursor;
  /// <summary>
  /// Tools built by the subclass factory; HitTestAsync probes them in a fixed priority order and
  /// returns the first that reports a hit.
  /// </summary>
  private GridTool selectionTool;
  private GridTool hyperlinkTool;
  private GridTool columnHeaderTool;
  private GridTool rangeBorderTool;
  private GridTool rowHeaderTool;
  private GridTool commentTool;
  private GridTool selectAllTool;
  private GridTool fillHandleTool;
  private GridTool outlineTool;
  /// <summary>
  /// Fallback tool returned for a point inside the cells when no other cell-area tool reports a
  /// hit; it is constructed directly, not through CreateTool.
  /// </summary>
  private GridTool defaultTool;
  /// <summary>
  /// Reassigned on every HitTestAsync to the pane under the tested point, and set to null when that
  /// point lies outside every pane.
  /// </summary>
  private GridPane primaryPane;
  /// <summary>
  /// Set by TrackPane only while panes are frozen; when set, FocusPane prefers it over the primary
  /// pane.
  /// </summary>
  private GridPane trackedPane;
  /// <summary>
  /// Recomputed on every full LayoutPanes pass from either the frozen column/row counts or the
  /// split positions in points.
  /// </summary>
  protected bool hasVerticalSplit;
  protected bool hasHorizontalSplit;
  protected bool isFrozen;
  /// <summary>
  /// Pixel width of the row header for rowHeaderDigits, or zero when headings are hidden;
  /// LayoutPanes adds it to the x position of any vertical split.
  /// </summary>
  private int rowHeaderWidth;
  /// <summary>
  /// Widest row-number digit count across panes that show row headers; a change goes through
  /// SetRowHeaderDigits, which can trigger a new layout pass.
  /// </summary>
  private int rowHeaderDigits;

  #region Constructor
  /// <summary>
  /// The constructor calls these factory methods once each, so a subclass override runs before the
  /// subclass's own constructor body and must not rely on fields that body sets.
  /// </summary>
  internal abstract GridCursor CreateDefaultCursor();
  internal abstract GridTool CreateTool(ToolKind kind);
  internal abstract GridPane CreatePane();
  internal abstract EditState CreateEditState();

  /// <summary>
  /// Creates the edit state, the cursor and the tools before the pane group and splitter layout,
  /// and starts with empty selection data, no select mode and no flags.
  /// </summary>
  internal Grid(GridControl gridControl)
    : base(gridControl)
  {
    editState = CreateEditState();
    defaultCursor = CreateDefaultCursor();
    selectionTool = CreateTool(ToolKind.CellSelection);
    hyperlinkTool = CreateTool(ToolKind.Hyperlink);
    columnHeaderTool = CreateTool(ToolKind.ColumnHeader);
    rangeBorderTool = CreateTool(ToolKind.RangeBorder);
    rowHeaderTool = CreateTool(ToolKind.RowHeader);
    commentTool = CreateTool(ToolKind.Comment);
    selectAllTool = CreateTool(ToolKind.SelectAll);
    fillHandleTool = CreateTool(ToolKind.FillHandle);
    outlineTool = CreateTool(ToolKind.Outline);
    defaultTool = new DefaultTool(Owner(), true);
    panes = new GridPane.CellGroup(this);
    splitterLayout = new SplitterLayout(this);
    selectionData = new SelectionData();
    referenceSelectionData = new SelectionData();
    selectMode = SelectMode.None;
    selectFlags = SelectFlags.None;
  }
  #endregion

  #region Public Members
  internal IRange ActiveCell()
  { return Window().ActiveCell; }

  internal int SelectedAreaIndex()
  { return Window().ActiveCellAreaIndex; }

  internal int SelectedPaneIndex()
  { return Window().ActivePane.Index; }

  /// <summary>
  /// Goes through LayoutPanes so the pane geometry is current before looking up the active pane.
  /// </summary>
  internal GridPane SelectedPane()
  { return LayoutPanes().Find(PaneLookup.Active); }

  /// <summary>
  /// Every selection accessor below (area, area index, pane index, areas) goes through this method,
  /// so while a reference selector is attached they all read and write the reference data and leave
  /// the window-mirrored data alone.
  /// </summary>
  internal SelectionData CurrentSelection()
  {
    if (IsReferenceSelecting())
      return ReferenceSelection();
    return GetSelectionData();
  }

  /// <summary>
  /// SelectAsync ORs the result of Update on this state into its changed flag, so a refreshed edit
  /// state also counts as a selection change.
  /// </summary>
  internal SelectionState SelectionChange()
  { return SheetIndex().GetRefreshedState(); }

  internal CellIndex SelectionArea()
  { return CurrentSelection().ActiveArea(); }

  internal int SelectionAreaIndex()
  { return CurrentSelection().AreaIndex(); }

  internal void SetSelectionAreaIndex(int value)
  { CurrentSelection().SetAreaIndex(value); }

  internal int SelectionPaneIndex()
  { return CurrentSelection().PaneIndex(); }

  internal void SetSelectionPaneIndex(int value)
  { CurrentSelection().SetPaneIndex(value); }

  internal CellIndexList SelectionAreas()
  { return CurrentSelection().Areas(); }

  internal SplitterLayout GetSplitterLayout()
  { return splitterLayout; }

  internal override IWorksheetWindowInfo WindowInfo
  { get { return Window(); } }

  /// <summary>
  /// IsOwnerActive here returns hasVerticalSplit, so this is true only for a layout with a vertical
  /// split that is also frozen.
  /// </summary>
  internal bool IsVerticallyFrozen()
  { return IsOwnerActive() && IsFrozen(); }

  internal bool IsFrozen()
  { return isFrozen; }

  internal bool IsHorizontallyFrozen()
  { return HasHorizontalSplit() && IsFrozen(); }

  /// <summary>
  /// True as soon as one pane's state or its editor reports visible; with no panes the loop does
  /// not run and the result is false.
  /// </summary>
  internal override bool CanUseImages
  {
    get
    {
      for (int i = 0; i < FirstColumn().Count; i++)
      {
        PaneState state = FirstColumn()[i].State();
        if (state.IsVisible() || state.Editor().IsVisible())
          return true;
      }
      return false;
    }
  }

  /// <summary>
  /// Because &amp;&amp; binds tighter than ||, this reads as: a range selection is in progress, or
  /// else neither edit mode nor a shape selection is active.
  /// </summary>
  internal bool IsCellSelectionActive()
  { return IsSelectingRange() || !IsEditModeActive() && !HasShapeSelection(); }

  /// <summary>
  /// With no edit in progress the grid owns the selection. When editing belongs to this
  /// application, it owns it only if the edit's view is this grid's view; when editing belongs to
  /// another application, it owns it unless this application is focused and the edit holds focus.
  /// The object casts force reference identity comparisons.
  /// </summary>
  internal bool IsSelectionOwner()
  {
    bool result = true;
    if (base.SheetIndex().IsEditing())
    {
      if ((object)base.SheetIndex().EditApplication() == (object)Application())
        result = (object)base.SheetIndex().EditView() == (object)View();
      else
        result = !Application().IsFocused() || !base.SheetIndex().HasEditFocus();
    }
    return result;
  }

  internal bool ScrollsIfChanged()
  { return (selectFlags & SelectFlags.ScrollIfChanged) != 0; }

  internal bool ScrollsToEnd()
  { return (selectFlags & SelectFlags.ScrollToEnd) != 0; }

  /// <summary>
  /// Tests the combined ScrollToStartAndEnd bit, which SelectAreasAsync sets on the last area for
  /// Replace and Add modes.
  /// </summary>
  internal bool ScrollsToStart()
  { return (selectFlags & SelectFlags.ScrollToStartAndEnd) != 0; }

  internal bool ShowsDimensions()
  { return (selectFlags & SelectFlags.ShowDimensions) != 0; }

  internal bool IsSelectingRange()
  { return selectMode != SelectMode.None; }

  /// <summary>
  /// Mirrors the referenceSelector field, which only the IOwner Attach and Detach members change.
  /// </summary>
  internal bool IsReferenceSelecting()
  { return referenceSelector != null; }

  /// <summary>
  /// HasRange returns the window's shape selection, so any non-null shape selection counts.
  /// </summary>
  internal bool HasShapeSelection()
  { return HasRange() != null; }

  internal bool IsEditModeActive()
  { return SheetIndex().IsModeActive(); }

  /// <summary>
  /// Last column of the frozen block: first pane's scroll column plus the split column count minus
  /// one; for example scroll column 2 with 3 split columns gives 4.
  /// </summary>
  internal int LastFrozenColumn()
  {
    WorksheetImpl.ColumnGroupSet window = WindowImpl();
    return window.GetPane(0).ScrollColumn() + window.SplitColumnCount() - 1;
  }

  /// <summary>
  /// Same rule for rows: with scroll row 0 and 2 split rows the last frozen row is 1.
  /// </summary>
  internal int LastFrozenRow()
  {
    WorksheetImpl.ColumnGroupSet window = WindowImpl();
    return window.GetPane(0).ScrollRow() + window.SplitRowCount() - 1;
  }

  /// <summary>
  /// Zero-based last column of the used range; a used range starting at column 1 that spans 4
  /// columns ends at column 4.
  /// </summary>
  internal int UsedRangeLastColumn()
  {
    IRange usedRange = UsedRange();
    return usedRange.Column + usedRange.ColumnCount - 1;
  }

  internal int UsedRangeLastRow()
  {
    IRange usedRange = UsedRange();
    return usedRange.Row + usedRange.RowCount - 1;
  }

  internal GridPane PrimaryPane()
  { return GetPrimaryPane(); }

  internal SelectionTool GetSelectionTool()
  { return (SelectionTool)selectionTool; }

  internal SelectionTool.ModalHyperlinkTool GetHyperlinkTool()
  { return (SelectionTool.ModalHyperlinkTool)hyperlinkTool; }

  /// <summary>
  /// The pane tracked under the pointer (set only while frozen) takes precedence over the pane
  /// found by the last hit test.
  /// </summary>
  internal GridPane FocusPane()
  {
    if (trackedPane != null)
      return trackedPane;
    return GetPrimaryPane();
  }

  internal GridPane GetPrimaryPane()
  { return primaryPane; }

  /// <summary>
  /// Supplies the pane AutoScrollAsync uses for horizontal scrolling: the focus pane if it reports
  /// frozen columns, else the primary pane if that one does, else null, which turns horizontal
  /// auto-scroll off.
  /// </summary>
  internal new GridPane Selection()
  {
    if (FocusPane().HasFrozenColumns())
      return FocusPane();
    if (GetPrimaryPane().HasFrozenColumns())
      return GetPrimaryPane();
    return null;
  }

  /// <summary>
  /// Vertical counterpart of Selection(): picks the focus or primary pane that reports frozen rows,
  /// or null to turn vertical auto-scroll off.
  /// </summary>
  internal GridPane GetVerticalSplitPane()
  {
    if (FocusPane().HasFrozenRows())
      return FocusPane();
    if (GetPrimaryPane().HasFrozenRows())
      return GetPrimaryPane();
    return null;
  }

  internal new GridPane.CellGroup FirstColumn()
  { return panes; }

  internal new IRange LastRow()
  { return Window().RangeSelection; }

  internal new ReferenceSelector LastColumn()
  { return referenceSelector; }

  /// <summary>
  /// The edit state's text wins during edit mode or shape selection; during a range selection the
  /// anchor of the active area is shown; otherwise the active cell address. Both addresses are
  /// built with the flag set to true.
  /// </summary>
  internal override string NameBoxText()
  {
    if (IsEditModeActive() || HasShapeSelection())
      return SheetIndex().NameText();
    if (IsSelectingRange())
    {
      CellPosition anchor = SelectionArea().Anchor;
      return RangeUtil.CellAddress(Worksheet(), anchor.Row(), anchor.Column(), true);
    }
    return RangeUtil.Address(ActiveCell(), true);
  }

  /// <summary>
  /// Rejects null and hidden names; a sheet-local name is accepted only when it belongs to the
  /// worksheet of the window's range selection.
  /// </summary>
  internal bool IsDisplayableName(IName name)
  {
    return name != null && name.Visible && (!RangeUtil.IsLocalName(name) || RangeUtil.IsNameOnSheet(name, LastRow().Worksheet));
  }

  /// <summary>
  /// Order of precedence: edit mode, an in-progress range selection, a shape selection, a
  /// displayable name on the selection, a displayable name on the top-left cell of a merged
  /// selection, then the active cell address.
  /// </summary>
  internal override string ReferenceText()
  {
    if (IsEditModeActive())
      return SheetIndex().ReferenceText();
    if (IsSelectingRange())
    {
      // Dimension text comes from the last area: 3 entire rows give "3R", 4 entire columns give
      // "4C", and a partial 3-by-2 block gives "3R x 2C". An area that is both entire rows and
      // entire columns falls through to the combined form.
      if (ShowsDimensions())
      {
        CellIndex area = SelectionAreas().Last();
        int rows = area.RowCount();
        int columns = area.ColumnCount();
        bool entireColumns = area.IsEntireColumns();
        bool entireRows = area.IsEntireRows();
        if (entireRows && !entireColumns)
          return string.Concat(rows.ToString(), "R");
        if (entireColumns && !entireRows)
          return string.Concat(columns.ToString(), "C");
        return string.Concat(rows.ToString(), "R x ", columns.ToString(), "C");
      }
      return RangeUtil.DisplayAddress(RangeUtil.CellAt(Worksheet(), SelectionArea().Anchor));
    }
    if (HasShapeSelection())
      return SheetIndex().ReferenceText();
    IName name = LastRow().Name;
    if (IsDisplayableName(name))
      return RangeUtil.NameText(name);
    // For a merged selection the name may sit on the first cell rather than on the selection as a
    // whole, so that cell's name is tried next.
    if (LastRow().MergeCells)
    {
      name = LastRow()[0, 0].Name;
      if (IsDisplayableName(name))
        return RangeUtil.NameText(name);
    }
    return RangeUtil.DisplayAddress(ActiveCell());
  }

  internal new SelectionData RowOffset()
  { return referenceSelectionData; }

  internal new SelectionData ColumnOffset()
  { return selectionData; }

  internal new EditState SheetIndex()
  { return editState; }

  internal new IShapeRange HasRange()
  { return Window().ShapeSelection; }

  /// <summary>
  /// Returns hasVerticalSplit; calls written as base.IsOwnerActive(), as in CanTrack and
  /// EndSelectAsync, reach GridBase's member instead.
  /// </summary>
  internal new bool IsOwnerActive()
  { return hasVerticalSplit; }

  internal bool HasHorizontalSplit()
  { return hasHorizontalSplit; }

  internal IWorksheet Worksheet()
  { return View().Worksheet(); }

  internal WorksheetImpl GetWorksheetImpl()
  { return (WorksheetImpl)Worksheet(); }

  internal WorksheetImpl ViewWorksheet()
  { return View().WorksheetImpl(); }

  /// <summary>
  /// Casts the window info to the implementation type; the cast throws InvalidCastException if the
  /// view supplies another implementation.
  /// </summary>
  internal WorksheetImpl.ColumnGroupSet WindowImpl()
  { return (WorksheetImpl.ColumnGroupSet)View().WindowInfo(); }

  internal IWorksheetWindowInfo Window()
  { return View().WindowInfo(); }
  #endregion

  #region Implementation
  /// <summary>
  /// Only frozen layouts track the pane under the pointer. When the point misses every pane, the
  /// previously tracked pane is kept; an unfrozen layout clears tracking so FocusPane falls back to
  /// the primary pane.
  /// </summary>
  internal void TrackPane(GridPoint point)
  {
    if (IsFrozen())
    {
      GridPane pane = LayoutPanes().PaneAt(point.X(), point.Y(), true, false, false);
      if (pane != null)
        trackedPane = pane;
    }
    else
    {
      trackedPane = null;
    }
  }

  /// <summary>
  /// Runs TrackPane through the UI dispatcher for the context, so the pane fields change on the
  /// dispatcher.
  /// </summary>
  internal Task TrackPaneAsync(OperationContext context, GridPoint point)
  {
    return UiDispatch.For(context).Invoke(new Action(() => TrackPane(point)));
  }

  /// <summary>
  /// Scrolls at most one step per axis per call: backward when the point is left of or above the
  /// pane view's bounds, forward when it is beyond them. The scroller's auto-scroll setting is
  /// turned off for these explicit steps and restored in the finally block even if a scroll faults
  /// or is cancelled. Repainting happens only if some step reported movement.
  /// </summary>
  internal async Task AutoScrollAsync(OperationContext context, GridPoint point, bool horizontal, bool vertical)
  {
    bool scrolled = false;
    bool autoScroll = Scroller().IsAutoScroll();
    Scroller().SetAutoScroll(false);
    try
    {
      // Horizontal stepping needs the pane chosen by Selection(); when that is null (no pane with
      // frozen columns), the horizontal request is ignored.
      if (horizontal && Selection() != null)
      {
        PaneView view = Selection().View();
        if (point.X() < view.LeftBound())
          scrolled |= await TaskGuard.Guard(context, Scroller().ScrollAsync(context, false, Direction.Backward, false, 1, true));
        else if (point.X() > view.RightBound())
          scrolled |= await TaskGuard.Guard(context, Scroller().ScrollAsync(context, false, Direction.Forward, false, 1, true));
      }
      if (vertical && GetVerticalSplitPane() != null)
      {
        PaneView view = GetVerticalSplitPane().View();
        if (point.Y() < view.TopBound())
          scrolled |= await TaskGuard.Guard(context, Scroller().ScrollAsync(context, true, Direction.Backward, false, 1, true));
        else if (point.Y() > view.BottomBound())
          scrolled |= await TaskGuard.Guard(context, Scroller().ScrollAsync(context, true, Direction.Forward, false, 1, true));
      }
    }
    finally
    {
      Scroller().SetAutoScroll(autoScroll);
    }
    if (scrolled)
      Refresh(RefreshFlags.Repaint);
  }

  internal void ClearTrackedPane()
  {
    trackedPane = null;
  }

  /// <summary>
  /// Order matters: pane geometry is laid out first, then the selection data is pulled from the
  /// window, then the edit state is synchronized against both.
  /// </summary>
  internal override void Synchronize(LayoutRequest request)
  {
    LayoutPanes();
    GetSelectionData();
    SheetIndex().Synchronize();
  }

  /// <summary>
  /// Recomputes pane geometry only when the Layout update flag is pending. Otherwise it refreshes
  /// the row header digit count by waiting on the async helper with a null context, which never
  /// enters a layout action. The pane group is returned in both cases.
  /// </summary>
  internal GridPane.CellGroup LayoutPanes()
  {
    if (Updates().NeedsLayout())
    {
      Measurer measurer = AcquireMeasurer();
      try
      {
        WorksheetImpl worksheet = GetWorksheetImpl();
        IWorksheetWindowInfo window = Window();
        // The pane group is resized to the window's pane count before any pane is arranged, so the
        // index loop below can address every pane.
        int paneCount = window.Panes.Count;
        FirstColumn().SetCount(paneCount);
        isFrozen = window.FreezePanes;
        bool rowHeaders = window.DisplayHeadings;
        bool columnHeaders = rowHeaders;
        bool rowOutline = window.DisplayOutline;
        bool columnOutline = rowOutline;
        // Splitter thickness in pixels comes from the measurer's scaling of a fixed base value; it
        // is only added as a gap between panes for unfrozen splits.
        int splitterSize = measurer.Scale(75);
        // The content origin, the maximum pane size and the right and bottom edges used to size
        // trailing panes all come from GridBase members.
        int originX = FirstRow();
        int originY = base.FirstColumn();
        int maxWidth = base.LastRow();
        int maxHeight = base.LastColumn();
        int rightEdge = base.ColumnOffset();
        int bottomEdge = base.RowOffset();
        int splitX = 0;
        int splitY = 0;
        int rightPaneX = 0;
        int bottomPaneY = 0;
        int frozenWidth = 0;
        int frozenHeight = 0;
        // For frozen panes the frozen block's size is measured from the first pane's scroll
        // position. For example scroll column 3 with 2 split columns measures columns 3 to 4, but
        // never starting before the view's minimum column.
        if (isFrozen)
        {
          IPane firstPane = window.Panes[0];
          int splitColumns = window.SplitColumns;
          int splitRows = window.SplitRows;
          hasVerticalSplit = splitColumns > 0;
          if (hasVerticalSplit)
          {
            int minColumn = View().MinColumn();
            int scrollColumn = firstPane.ScrollColumn;
            int firstColumn = Math.Max(minColumn, scrollColumn);
            int lastColumn = scrollColumn + splitColumns - 1;
            frozenWidth = worksheet.ColumnSpanWidth(measurer, firstColumn, lastColumn);
          }
          hasHorizontalSplit = splitRows > 0;
          if (hasHorizontalSplit)
          {
            int minRow = View().MinRow();
            int scrollRow = firstPane.ScrollRow;
            int firstRow = Math.Max(minRow, scrollRow);
            int lastRow = scrollRow + splitRows - 1;
            frozenHeight = worksheet.RowSpanHeight(measurer, firstRow, lastRow);
          }
        }
        else
        {
          double splitHorizontal = window.SplitHorizontal;
          double splitVertical = window.SplitVertical;
          hasVerticalSplit = splitHorizontal > 0d;
          if (hasVerticalSplit)
            frozenWidth = measurer.PointsToWidth(splitHorizontal);
          hasHorizontalSplit = splitVertical > 0d;
          if (hasHorizontalSplit)
            frozenHeight = measurer.PointsToHeight(splitVertical);
        }
        // Uses the digit count from the previous pass; if the digit count changes at the end of
        // this pass, SetRowHeaderDigits runs another layout with the new width.
        rowHeaderWidth = rowHeaders ? measurer.RowHeaderWidth(rowHeaderDigits) : 0;
        int columnHeaderHeight = columnHeaders ? measurer.ColumnHeaderHeight() : 0;
        int levelSize = LayoutMath.OutlineLevelSize(measurer);
        int outlineMargin = LayoutMath.OutlineMargin(measurer);
        int rowOutlineWidth = 0;
        // An outline band is reserved only when there is more than one level. Its size is
        // levelSize times the number of levels plus two margins; for example 3 levels of 16 pixels
        // with a 4-pixel margin give 56.
        if (rowOutline)
        {
          int levels = worksheet.RowOutlineLevels();
          if (levels > 1)
            rowOutlineWidth = levelSize * levels + outlineMargin * 2;
        }
        int columnOutlineHeight = 0;
        if (columnOutline)
        {
          int levels = worksheet.ColumnOutlineLevels();
          if (levels > 1)
            columnOutlineHeight = levelSize * levels + outlineMargin * 2;
        }
        // Cells begin after the outline bands; row headers and frozen sizes are then added on top
        // of this origin.
        int cellsX = originX + rowOutlineWidth;
        int cellsY = originY + columnOutlineHeight;
        // The split sits after the row header and the frozen width. An unfrozen split also leaves
        // room for the splitter, so with cellsX 0, header 40, frozen 200 and splitter 5 the split
        // is at 240 and the right pane starts at 245; when frozen both are 240.
        if (hasVerticalSplit)
        {
          splitX = rightPaneX = cellsX + rowHeaderWidth + frozenWidth;
          if (!isFrozen)
            rightPaneX += splitterSize;
        }
        if (hasHorizontalSplit)
        {
          splitY = bottomPaneY = cellsY + columnHeaderHeight + frozenHeight;
          if (!isFrozen)
            bottomPaneY += splitterSize;
        }
        GetSplitterLayout().Arrange(hasVerticalSplit, hasHorizontalSplit, splitX, splitY, splitterSize);
        int maxDigits = 0;
        // Pane index layout: 0 is top-left; 1 is the right pane when there is a vertical split,
        // otherwise the bottom pane; 2 is bottom-left; 3 is bottom-right. Panes away from the left
        // edge hide row headers and row outlines, and panes away from the top hide column headers
        // and column outlines.
        for (int i = 0; i < paneCount; i++)
        {
          bool showRowHeader = rowHeaders;
          bool showColumnHeader = columnHeaders;
          bool showRowOutline = rowOutline;
          bool showColumnOutline = columnOutline;
          int x, y, width, height;
          switch (i)
          {
            case 1:
              if (hasVerticalSplit)
              {
                x = rightPaneX;
                y = originY;
                width = rightEdge - x;
                height = hasHorizontalSplit ? splitY - y : maxHeight;
                showRowHeader = false;
                showRowOutline = false;
              }
              else
              {
                x = originX;
                y = bottomPaneY;
                width = maxWidth;
                height = bottomEdge - y;
                showColumnHeader = false;
                showColumnOutline = false;
              }
              break;
            case 2:
              x = originX;
              y = bottomPaneY;
              width = splitX - x;
              height = bottomEdge - y;
              showColumnHeader = false;
              showColumnOutline = false;
              break;
            case 3:
              x = rightPaneX;
              y = bottomPaneY;
              width = rightEdge - x;
              height = bottomEdge - y;
              showRowHeader = showColumnHeader = false;
              showRowOutline = showColumnOutline = false;
              break;
            default:
              x = originX;
              y = originY;
              width = hasVerticalSplit ? splitX - x : maxWidth;
              height = hasHorizontalSplit ? splitY - y : maxHeight;
              break;
          }
          // Positions are converted to screen coordinates, and the sizes are passed through
          // GridUtil.Clamp with zero and the maximum size before the bounds are built.
          x = ToScreenX(x);
          y = ToScreenY(y);
          width = GridUtil.Clamp(0, width, maxWidth);
          height = GridUtil.Clamp(0, height, maxHeight);
          GridPane pane = FirstColumn()[i];
          PixelRect bounds = new PixelRect(x, y, width, height);
          pane.Arrange(i, bounds, showRowHeader ? rowHeaderWidth : 0, showColumnHeader ? columnHeaderHeight : 0, showRowOutline ? rowOutlineWidth : 0, showColumnOutline ? columnOutlineHeight : 0);
          // Only panes that show row headers contribute to the digit count, and their headers are
          // updated first so the count reflects the rows now visible.
          if (showRowHeader)
          {
            pane.UpdateHeaders();
            int digits = pane.Layout().MaxRowDigits();
            if (digits > maxDigits)
              maxDigits = digits;
          }
        }
        // The Layout flag is cleared before SetRowHeaderDigits, which re-adds it and calls
        // LayoutPanes again when the header width changes. The nested pass finds the same digit
        // count and stops recursing.
        Updates().Remove(UpdateFlags.Layout);
        if (maxDigits != rowHeaderDigits)
          SetRowHeaderDigits(maxDigits);
      }
      finally
      {
        ReleaseMeasurer();
      }
    }
    else
    {
      TaskGuard.Wait(UpdateRowHeaderWidthAsync(null));
    }
    return FirstColumn();
  }

  /// <summary>
  /// Counts visible columns from the first pane and adds the last pane's columns only when the last
  /// pane lies in a different column band; rows work the same way. For example a top-left pane
  /// showing 5 columns and a bottom-right pane showing 12 gives 17, while a single pane is counted
  /// once.
  /// </summary>
  internal CellCount VisibleCellCount()
  {
    GridPane.CellGroup group = LayoutPanes();
    GridPane first = group[0];
    PaneLayout firstLayout = first.EnsuredLayout();
    GridPane last = group[group.Count - 1];
    PaneLayout lastLayout = last.EnsuredLayout();
    int columns = firstLayout.ColumnExtent();
    if (last.ColumnBand() != first.ColumnBand())
      columns += lastLayout.ColumnExtent();
    int rows = firstLayout.RowExtent();
    if (last.RowBand() != first.RowBand())
      rows += lastLayout.RowExtent();
    return new CellCount(columns, rows);
  }

  /// <summary>
  /// Runs each pane's task in index order, awaiting one before starting the next.
  /// </summary>
  internal async Task RunPaneTasksAsync(OperationContext context, GridContext gridContext, TaskFilter<GridPane.PaneTask> filter, PaneTaskOptions options)
  {
    GridPane.CellGroup group = FirstColumn();
    for (int i = 0; i < group.Count; i++)
      await TaskGuard.Guard(context, group[i].RunAsync(context, gridContext, filter, options));
  }

  /// <summary>
  /// Async form of LayoutPanes: a full layout runs inside a Layout action on the context, exited in
  /// finally; otherwise the row header width is refreshed with the context, so that action is
  /// entered only if headers actually need work.
  /// </summary>
  internal async Task<GridPane.CellGroup> LayoutPanesAsync(OperationContext context)
  {
    if (Updates().NeedsLayout())
    {
      await TaskGuard.Guard(context, context.EnterAsync(OperationContext.ActionKind.Layout));
      try
      {
        LayoutPanes();
      }
      finally
      {
        await TaskGuard.Guard(context, context.ExitAsync());
      }
    }
    else
    {
      await TaskGuard.Guard(context, UpdateRowHeaderWidthAsync(context));
    }
    return panes;
  }

  /// <summary>
  /// Seeds invalid reference data lazily as a one-cell selection at the active cell in the active
  /// pane, so reference selection starts from where the window's cursor is.
  /// </summary>
  internal SelectionData ReferenceSelection()
  {
    if (!referenceSelectionData.IsValid())
    {
      CellIndex active = RangeUtil.ToCellIndex(ActiveCell());
      referenceSelectionData.SetEnd(active);
      referenceSelectionData.SetStart(active);
      referenceSelectionData.SetPaneIndex(SelectedPaneIndex());
    }
    return referenceSelectionData;
  }

  /// <summary>
  /// Copies the window's active cell and selection only when a selection update is pending and no
  /// range selection is in progress; during a range selection the in-progress data is left alone,
  /// but the flag is still cleared.
  /// </summary>
  internal SelectionData GetSelectionData()
  {
    bool updateMessage = false;
    if (Updates().NeedsSelection())
    {
      if (!IsSelectingRange())
      {
        updateMessage = true;
        selectionData.SetActiveCell(View().ActiveCellIndex());
        selectionData.CopyFrom(Window());
      }
      // The flag is removed before UpdateInputMessage runs, because that method reads
      // SelectionArea, which comes back here through CurrentSelection; with the flag cleared the
      // nested call returns the data without copying it again.
      Updates().Remove(UpdateFlags.Selection);
    }
    if (updateMessage)
      UpdateInputMessage(true);
    return selectionData;
  }

  /// <summary>
  /// Does nothing at all while an edit is in progress. Otherwise it shows the validation input
  /// message of the active area's top-left cell, or hides any message already shown when the
  /// conditions are not met, including when show is false.
  /// </summary>
  internal void UpdateInputMessage(bool show)
  {
    if (base.SheetIndex().IsEditing())
      return;
    bool shown = false;
    if (show && IsCellSelectionActive() && Application().IsFocused() && ((IChangeNotifier)Application()).ShowsInputMessages())
    {
      CellIndex area = SelectionArea();
      IRange cell = Worksheet().Cells[area.Row(), area.Column()];
      if (cell.HasValidation)
      {
        IValidation validation = cell.Validation;
        if (validation.ShowInputMessage)
        {
          string message = validation.InputMessage;
          if (message.Length > 0)
          {
            // The tooltip is centered under the cell and placed 5 pixels below it; a cell rect
            // with left 100, right 164 and bottom 40 gives x 132 and y 45. An empty rect (cell not
            // laid out in the pane) shows nothing.
            PixelRect rect = LayoutPanes().PaneForCell(cell.Row, cell.Column, PaneLookup.Active, true).Layout().GetCellRect(area, false, PaneLayout.Orientation.Full);
            if (!rect.IsEmpty())
            {
              string title = validation.InputTitle;
              int x = (rect.Left() + rect.Right()) / 2;
              int y = rect.Bottom() + 5;
              Application().ToolTips().Show(ToolTipKind.InputMessage, ToolTipIcon.None, title, message, x, y, 1000000, false);
              shown = true;
            }
          }
        }
      }
    }
    if (!shown)
      Application().ToolTips().Hide(ToolTipKind.InputMessage);
  }

  /// <summary>
  /// Clears both the flags and the mode, which ends the in-progress state that stops
  /// GetSelectionData from copying from the window.
  /// </summary>
  internal void ResetSelectMode()
  {
    selectFlags = SelectFlags.None;
    selectMode = SelectMode.None;
  }

  internal override void InvalidateLayout()
  {
    panes.Invalidate();
  }

  /// <summary>
  /// Each neighbor helper offsets by one and hands the result to the matching Snap method. That
  /// method returns the LayoutMath search result when the search succeeds, and the offset value
  /// otherwise.
  /// </summary>
  internal int ColumnBefore(int column)
  { return SnapColumnUp(column - 1); }

  internal int RowBefore(int row)
  { return SnapRowUp(row - 1); }

  internal int ColumnAfter(int column)
  { return SnapColumnDown(column + 1); }

  internal int RowAfter(int row)
  { return SnapRowDown(row + 1); }

  /// <summary>
  /// The search starts one column past the given index and is limited by the view's maximum column,
  /// so ColumnBefore(5) passes 4 and the search starts at 5.
  /// </summary>
  internal int SnapColumnUp(int column)
  {
    Measurer measurer = AcquireMeasurer();
    try
    {
      WorksheetImpl worksheet = GetWorksheetImpl();
      int start = column + 1;
      int limit = View().MaxColumn();
      int found, count;
      if (LayoutMath.FindColumnUp(measurer, worksheet, start, limit, out found, out count))
        column = found;
      return column;
    }
    finally
    {
      ReleaseMeasurer();
    }
  }

  /// <summary>
  /// Row counterpart of SnapColumnUp: starts one row past the given index and uses the view's
  /// maximum row as the limit.
  /// </summary>
  internal int SnapRowUp(int row)
  {
    Measurer measurer = AcquireMeasurer();
    try
    {
      WorksheetImpl worksheet = GetWorksheetImpl();
      int start = row + 1;
      int limit = View().MaxRow();
      int found, count;
      if (LayoutMath.FindRowUp(measurer, worksheet, start, limit, out found, out count))
        row = found;
      return row;
    }
    finally
    {
      ReleaseMeasurer();
    }
  }

  /// <summary>
  /// Starts one column before the given index and uses the view's minimum column as the limit, so
  /// ColumnAfter(5) passes 6 and the search starts at 5.
  /// </summary>
  internal int SnapColumnDown(int column)
  {
    Measurer measurer = AcquireMeasurer();
    try
    {
      WorksheetImpl worksheet = GetWorksheetImpl();
      int start = column - 1;
      int limit = View().MinColumn();
      int found, count;
      if (LayoutMath.FindColumnDown(measurer, worksheet, start, limit, out found, out count))
        column = found;
      return column;
    }
    finally
    {
      ReleaseMeasurer();
    }
  }

  /// <summary>
  /// Row counterpart of SnapColumnDown, limited by the view's minimum row.
  /// </summary>
  internal int SnapRowDown(int row)
  {
    Measurer measurer = AcquireMeasurer();
    try
    {
      WorksheetImpl worksheet = GetWorksheetImpl();
      int start = row - 1;
      int limit = View().MinRow();
      int found, count;
      if (LayoutMath.FindRowDown(measurer, worksheet, start, limit, out found, out count))
        row = found;
      return row;
    }
    finally
    {
      ReleaseMeasurer();
    }
  }

  /// <summary>
  /// Depends only on GridBase's IsOwnerActive, not on the split-based member this class declares
  /// with the same name.
  /// </summary>
  internal bool CanTrack(GridPoint point)
  {
    return base.IsOwnerActive();
  }

  /// <summary>
  /// Outside a range selection this is true; during one it compares the current selection data
  /// against the window.
  /// </summary>
  internal bool IsSelectionInSync()
  {
    return !IsSelectingRange() || CurrentSelection().Matches(Window());
  }

  /// <summary>
  /// Returns early unless GridBase reports the owner active and a range selection is in progress.
  /// The mode is reset before the Selection flag is added, so the next GetSelectionData copies from
  /// the window instead of keeping the gesture's data. Both steps run inside a Layout action that
  /// is exited in finally.
  /// </summary>
  internal async Task EndSelectAsync(OperationContext context)
  {
    if (!base.IsOwnerActive() || !IsSelectingRange())
      return;
    await TaskGuard.Guard(context, context.EnterAsync(OperationContext.ActionKind.Layout));
    try
    {
      ResetSelectMode();
      Updates().Add(UpdateFlags.Selection);
      await TaskGuard.Guard(context, ReselectAsync(context, RefreshFlags.Repaint | RefreshFlags.Notify));
    }
    finally
    {
      await TaskGuard.Guard(context, context.ExitAsync());
    }
  }

  /// <summary>
  /// Applies the gesture's selection to the window before resetting the mode. While the mode is
  /// still set, GetSelectionData cannot replace the gesture's data with the window's. A reference
  /// selection is never written to the window, and the surface refresh is skipped for it or when
  /// the caller asks.
  /// </summary>
  internal async Task CommitSelectionAsync(OperationContext context, bool skipRefresh)
  {
    if (!IsSelectingRange())
      return;
    bool referencing = IsReferenceSelecting();
    if (!referencing)
      await TaskGuard.Guard(context, ApplySelectionAsync(context, CurrentSelection(), true));
    ResetSelectMode();
    if (!referencing && !skipRefresh)
      await TaskGuard.Guard(context, Surface().RefreshAsync(context));
  }

  /// <summary>
  /// Compares the window's current selection, active cell, area index and pane with the candidate.
  /// A pane change counts only for unfrozen layouts. Direct window changes run with event
  /// suppression set, and the grid raises its own events afterwards when notify is true.
  /// </summary>
  private async Task ApplySelectionAsync(OperationContext context, SelectionData selection, bool notify)
  {
    IRange oldSelection = LastRow();
    IRange newSelection = RangeUtil.ToRange(Worksheet(), selection.Areas());
    IRange oldActiveCell = ActiveCell();
    IRange newActiveCell = RangeUtil.CellAt(Worksheet(), selection.ActiveArea().Anchor);
    int oldAreaIndex = SelectedAreaIndex();
    int newAreaIndex = selection.AreaIndex();
    int oldPaneIndex = SelectedPaneIndex();
    int newPaneIndex = selection.PaneIndex();
    bool paneChanged = oldPaneIndex != newPaneIndex && !IsFrozen();
    if (paneChanged)
    {
      ((IApplicationObject)Application()).SetEventSuppression(EventSuppression.Suppressed);
      Window().Panes[newPaneIndex].Activate();
      ((IApplicationObject)Application()).SetEventSuppression(EventSuppression.None);
      // Without notification the window-mirrored data is re-copied after the pane is activated, so
      // it reflects the window's state after activation.
      if (notify)
        await TaskGuard.Guard(context, ((IApplicationObject)Application()).RaiseEventAsync(context, GridEvent.ActivePaneChanged));
      else
        ColumnOffset().CopyFrom(Window());
    }
    bool selectionChanged = !oldSelection.Equals(newSelection) || !oldActiveCell.Equals(newActiveCell) || oldAreaIndex != newAreaIndex;
    if (selectionChanged || paneChanged)
    {
      // Confirmation is requested only when an event will be raised. A refusal leaves the window
      // unchanged and raises SelectionCanceled instead.
      bool raise = notify && selectionChanged;
      bool accepted = !raise || await TaskGuard.Guard(context, Application().ConfirmSelectionAsync(context, newSelection));
      if (accepted)
      {
        ((IApplicationObject)Application()).SetEventSuppression(EventSuppression.Suppressed);
        ((WorksheetImpl.ColumnGroupSet)Window()).SetSelection(newSelection, newActiveCell, newAreaIndex, false);
        ((IApplicationObject)Application()).SetEventSuppression(EventSuppression.None);
        if (raise)
          await TaskGuard.Guard(context, ((IApplicationObject)Application()).RaiseEventAsync(context, GridEvent.SelectionChanged));
      }
      else
      {
        await TaskGuard.Guard(context, ((IApplicationObject)Application()).RaiseEventAsync(context, GridEvent.SelectionCanceled));
      }
    }
    else if (notify && HasShapeSelection())
    {
      ((IApplicationObject)Application()).SetEventSuppression(EventSuppression.Suppressed);
      Window().SetSelection((IShapeRange)null, true);
      ((IApplicationObject)Application()).SetEventSuppression(EventSuppression.None);
      await TaskGuard.Guard(context, ((IApplicationObject)Application()).RaiseEventAsync(context, GridEvent.ShapeSelectionCleared));
    }
  }

  /// <summary>
  /// A cursor from the edit state for the selected pane takes precedence; otherwise the default
  /// cursor made in the constructor is used.
  /// </summary>
  internal override async Task<GridCursor> GetCursorAsync(OperationContext context)
  {
    GridCursor cursor = await TaskGuard.Guard(context, SheetIndex().GetCursorAsync(context, SelectedPane().Clock()));
    if (cursor != null)
      return cursor;
    return defaultCursor;
  }

  /// <summary>
  /// Lays out the panes, records the pane under the point as primary and converts the point to pane
  /// coordinates. A point outside every pane yields no tool.
  /// </summary>
  internal override async Task<GridTool> HitTestAsync(OperationContext context, GridPoint point)
  {
    GridPane.CellGroup group = await TaskGuard.Guard(context, LayoutPanesAsync(context));
    primaryPane = group.PaneAt(point.X(), point.Y(), false, true, false);
    if (primaryPane == null)
      return null;
    point = GridUtil.ToPanePoint(primaryPane.View(), point);
    // Inside the cells the priority is: an open hyperlink, the edit state, fill handle, range
    // border, comment, hyperlink (now without requiring it open), then the default tool. The
    // hyperlink tool is therefore probed twice.
    if (point.IsInCells())
    {
      if (await TaskGuard.Guard(context, hyperlinkTool.HitAsync(context, point)) && GetHyperlinkTool().IsOpen())
        return hyperlinkTool;
      GridTool tool = await TaskGuard.Guard(context, SheetIndex().HitTestAsync(context, primaryPane.Clock(), point));
      if (tool != null)
        return tool;
      if (await TaskGuard.Guard(context, fillHandleTool.HitAsync(context, point)))
        return fillHandleTool;
      if (await TaskGuard.Guard(context, rangeBorderTool.HitAsync(context, point)))
        return rangeBorderTool;
      if (await TaskGuard.Guard(context, commentTool.HitAsync(context, point)))
        return commentTool;
      if (await TaskGuard.Guard(context, hyperlinkTool.HitAsync(context, point)))
        return hyperlinkTool;
      return defaultTool;
    }
    // Outside the cells (headers, corner, outline area) the priority is: the edit state,
    // select-all, column header, row header, outline, selection tool; if none reports a hit the
    // result is null.
    GridTool editTool = await TaskGuard.Guard(context, SheetIndex().HitTestAsync(context, primaryPane.Clock(), point));
    if (editTool != null)
      return editTool;
    if (await TaskGuard.Guard(context, selectAllTool.HitAsync(context, point)))
      return selectAllTool;
    if (await TaskGuard.Guard(context, columnHeaderTool.HitAsync(context, point)))
      return columnHeaderTool;
    if (await TaskGuard.Guard(context, rowHeaderTool.HitAsync(context, point)))
      return rowHeaderTool;
    if (await TaskGuard.Guard(context, outlineTool.HitAsync(context, point)))
      return outlineTool;
    if (await TaskGuard.Guard(context, selectionTool.HitAsync(context, point)))
      return selectionTool;
    return null;
  }

  /// <summary>
  /// Areas covering entire rows or entire columns are returned unchanged; any other area is passed
  /// through RangeUtil.ExpandMerged.
  /// </summary>
  internal CellIndex NormalizeArea(CellIndex area)
  {
    bool entireColumns = View().IsEntireColumns(area);
    bool entireRows = View().IsEntireRows(area);
    if (!entireColumns && !entireRows)
      area = RangeUtil.ExpandMerged(Worksheet(), area);
    return area;
  }

  /// <summary>
  /// If the active cell is fully visible in the selected pane, it is the anchor and the
  /// entire-rows/columns flags come from the range selection. Otherwise the anchor is the cell at
  /// the pane's center, no earlier than the window's scroll row and column, and both flags are
  /// false. For a layout at 0,0 of 800 by 400 the center is 400,200.
  /// </summary>
  internal override IRange GetViewAnchor(out bool entireRows, out bool entireColumns)
  {
    PaneLayout layout = SelectedPane().EnsuredLayout();
    IRange anchor = ActiveCell();
    if (layout.Contains(anchor, PaneLayout.Orientation.Full))
    {
      IRange selection = LastRow();
      entireRows = selection.IsEntireRows;
      entireColumns = selection.IsEntireColumns;
    }
    else
    {
      int x = layout.Left() + layout.Width() / 2;
      int y = layout.Top() + layout.Height() / 2;
      CellPosition position = layout.CellAt(x, y);
      position.SetRow(Math.Max(Window().ScrollRow, position.Row()));
      position.SetColumn(Math.Max(Window().ScrollColumn, position.Column()));
      anchor = RangeUtil.CellAt(Worksheet(), position);
      entireRows = entireColumns = false;
    }
    return anchor;
  }

  /// <summary>
  /// Fills a default area from the selected pane's visible area for the requested orientation and
  /// converts it to a range.
  /// </summary>
  internal override IRange GetVisibleRange(PaneLayout.Orientation orientation)
  {
    PaneLayout layout = SelectedPane().EnsuredLayout();
    CellIndex area = default(CellIndex);
    layout.GetVisibleArea(ref area, orientation);
    return RangeUtil.ToRange(Worksheet(), area);
  }

  /// <summary>
  /// True only for a vertically frozen layout and a column at or before the last frozen column.
  /// </summary>
  internal bool IsFrozenColumn(int column)
  {
    return IsVerticallyFrozen() && column <= LastFrozenColumn();
  }

  internal bool IsFrozenRow(int row)
  {
    return IsHorizontallyFrozen() && row <= LastFrozenRow();
  }

  /// <summary>
  /// Marks everything changed and invalid, turns editing off and re-syncs the reference selector
  /// with a reset, then clears select mode and resets the edit state, panes and selection tool, so
  /// a fresh layout starts with no gesture state.
  /// </summary>
  internal override void Initialize(LayoutArgs args, PixelRect bounds)
  {
    base.Initialize(args, bounds);
    Updates().MarkChanged(ChangeKind.All);
    Invalidate(UpdateFlags.Layout | UpdateFlags.Selection | UpdateFlags.Cells);
    InvalidatePanes(RenderInvalidation.Full, LayoutInvalidation.Full, ContentInvalidation.Full);
    base.SheetIndex().SetEditing(false);
    SyncReferenceSelector(true);
    ResetSelectMode();
    SheetIndex().Reset();
    FirstColumn().Reset();
    GetSelectionTool().Reset();
  }

  /// <summary>
  /// Widens the requested flags in a fixed order: Layout adds Render, Selection adds
  /// SelectionRender and Status, and a pending render then adds Scrollbars. Because Render is added
  /// before the render check, invalidating Layout also adds Scrollbars.
  /// </summary>
  internal override void Invalidate(UpdateFlags flags)
  {
    PendingUpdates updates = Updates();
    updates.Add(flags);
    if (updates.NeedsLayout())
      updates.Add(UpdateFlags.Render);
    if (updates.NeedsSelection())
      updates.Add(UpdateFlags.SelectionRender | UpdateFlags.Status);
    if (updates.NeedsRender())
      updates.Add(UpdateFlags.Scrollbars);
  }

  /// <summary>
  /// Applies the invalidation to each pane's state and then promotes what that state reports as
  /// changed into grid update flags. A changed editor is also reset.
  /// </summary>
  internal override void InvalidatePanes(RenderInvalidation render, LayoutInvalidation layout, ContentInvalidation content)
  {
    for (int i = 0; i < panes.Count; i++)
    {
      GridPane pane = panes[i];
      PaneState state = pane.State();
      state.Invalidate(render, layout, content);
      if (state.EditorChanged())
        state.Editor().Reset();
      if (state.ContentChanged())
        Invalidate(UpdateFlags.Content);
      if (state.LayoutChanged())
        Invalidate(UpdateFlags.Panes | UpdateFlags.Scrollbars);
      // A timing change needs a pane update only when the pane's clock also reports a content
      // change.
      if (state.TimingChanged() && pane.Clock().ContentChanged())
        Invalidate(UpdateFlags.Panes);
    }
  }

  /// <summary>
  /// Invalidates layout and headers, with a full render and partial layout invalidation for every
  /// pane and no content invalidation.
  /// </summary>
  internal override void InvalidateAll()
  {
    Invalidate(UpdateFlags.Layout | UpdateFlags.Headers);
    InvalidatePanes(RenderInvalidation.Full, LayoutInvalidation.Partial, ContentInvalidation.None);
  }

  /// <summary>
  /// Polls each pane clock: a layout change becomes a scroll invalidation and a content change a
  /// Changed invalidation, and either adds the Panes flag.
  /// </summary>
  internal override void CheckClocks()
  {
    for (int i = 0; i < panes.Count; i++)
    {
      GridPane pane = panes[i];
      PaneFrame.Clock clock = pane.Clock();
      if (clock.LayoutChanged())
      {
        pane.State().Invalidate(LayoutInvalidation.Scroll);
        Invalidate(UpdateFlags.Panes);
      }
      if (clock.ContentChanged())
      {
        pane.State().Invalidate(ContentInvalidation.Changed);
        Invalidate(UpdateFlags.Panes);
      }
    }
  }

  internal override void ClearDirtyFlags()
  {
    WorksheetImpl worksheet = ViewWorksheet();
    worksheet.SetRowsDirty(false);
    worksheet.SetColumnsDirty(false);
  }

  /// <summary>
  /// Skipped with no panes or when formulas are displayed, and zero-sized panes are skipped. A
  /// renderer context is created only when the first invalid cache needs refreshing, shared by
  /// later panes and disposed after the loop. Valid caches are only touched.
  /// </summary>
  internal override void RefreshCaches()
  {
    int count = panes.Count;
    if (count > 0 && !Window().DisplayFormulas)
    {
      GridContext context = null;
      for (int i = 0; i < count; i++)
      {
        GridPane pane = panes[i];
        if (pane.Width() > 0 && pane.Height() > 0)
        {
          PaneView view = pane.View();
          CellCache cache = view.Cache();
          if (!cache.IsValid())
          {
            if (context == null)
              context = Renderer().CreateContext();
            if (view.Refresh(context))
            {
              view.State().Invalidate(RenderInvalidation.Partial);
              Invalidate(UpdateFlags.Content);
            }
          }
          else
          {
            cache.Touch();
          }
        }
      }
      if (context != null)
        context.Dispose();
    }
  }

  /// <summary>
  /// Does no refreshing itself; it only marks for a partial render those panes whose cache is
  /// invalid and stale and whose view is dirty.
  /// </summary>
  internal override void RefreshStaleCaches()
  {
    for (int i = 0; i < panes.Count; i++)
    {
      PaneView view = panes[i].View();
      CellCache cache = view.Cache();
      if (!cache.IsValid() && cache.IsStale() && view.IsDirty())
      {
        view.State().Invalidate(RenderInvalidation.Partial);
        Invalidate(UpdateFlags.Content);
      }
    }
  }

  /// <summary>
  /// The area is mapped into each pane's own coordinates by its mapper before invalidating, and
  /// only panes with a valid cache take part. If range invalidation reports nothing to redraw, the
  /// rows can still be invalidated when the caller asks.
  /// </summary>
  internal override void InvalidateCells(int firstRow, int firstColumn, int lastRow, int lastColumn, bool force, bool invalidateRows)
  {
    for (int i = 0; i < panes.Count; i++)
    {
      PaneView view = panes[i].View();
      CellCache cache = view.Cache();
      if (cache.IsValid())
      {
        PaneLayout layout = view.Layout();
        CellIndex area = new CellIndex(firstRow, firstColumn, lastRow, lastColumn);
        view.Mapper().Map(ref area);
        if (layout.InvalidateRange(cache, area.Row(), area.Column(), area.LastRow(), area.LastColumn(), force))
        {
          view.State().Invalidate(RenderInvalidation.Partial);
          Invalidate(UpdateFlags.Content);
        }
        else if (invalidateRows)
        {
          layout.InvalidateRows(cache, area.Row(), area.LastRow());
        }
      }
    }
  }

  /// <summary>
  /// Runs auto-fit in the first pane whose headers are unchanged and whose layout contains the
  /// point, and stops at the first success. After a success every pane is invalidated and its cache
  /// reset. rowsFrozen reports whether the layout was horizontally frozen at that moment.
  /// </summary>
  internal override bool UpdateAutoFit(int x, int y, out bool rowsFrozen)
  {
    bool updated = false;
    rowsFrozen = false;
    for (int i = 0; i < panes.Count; i++)
    {
      PaneView view = panes[i].View();
      if (!view.State().HeadersChanged())
      {
        PaneLayout layout = view.Layout();
        if (layout.ContainsPoint(x, y, PaneLayout.Orientation.Partial))
        {
          Measurer measurer = AcquireMeasurer();
          try
          {
            if (layout.UpdateAutoFit(measurer))
            {
              updated = true;
              rowsFrozen = IsHorizontallyFrozen();
              break;
            }
          }
          finally
          {
            ReleaseMeasurer();
          }
        }
      }
    }
    if (updated)
    {
      for (int i = 0; i < panes.Count; i++)
      {
        PaneView view = panes[i].View();
        view.State().Invalidate(RenderInvalidation.Full, LayoutInvalidation.Partial, ContentInvalidation.None);
        view.Cache().Reset();
      }
      Invalidate(UpdateFlags.Render);
    }
    return updated;
  }

  /// <summary>
  /// The input message is refreshed only when the edit state's validation returns true.
  /// </summary>
  internal override async Task ValidateInputAsync(OperationContext context)
  {
    if (await TaskGuard.Guard(context, base.SheetIndex().ValidateAsync(context)))
      UpdateInputMessage(true);
  }

  internal override void HideInputMessage()
  {
    UpdateInputMessage(false);
  }

  /// <summary>
  /// Defers surface refresh while the shape is added and then restores the previous setting. For
  /// shape requests the UI element is attached to the panes and the splitter layout before the add,
  /// and the splitter layout completes the request afterwards.
  /// </summary>
  internal override async Task AddShapeAsync(OperationContext context, LayoutRequest request, bool select)
  {
    bool deferRefresh = Surface().DeferRefresh;
    Surface().DeferRefresh = true;
    if (request.Kind() == RequestKind.Shape)
    {
      GridContext element = request.Context();
      FirstColumn().AddUIElement(element);
      GetSplitterLayout().Attach(element);
    }
    await TaskGuard.Guard(context, FirstColumn().AddAsync(context, request, select));
    GetSplitterLayout().Complete(request);
    Surface().DeferRefresh = deferRefresh;
  }

  /// <summary>
  /// Returns null when the point is outside every pane; otherwise the pane resolves the cell found
  /// at the point with the selection tool before it is converted to a range.
  /// </summary>
  internal override IRange RangeAtPoint(int x, int y)
  {
    GridPane pane = LayoutPanes().PaneAt(x, y, true, false, true);
    if (pane != null)
    {
      PaneLayout layout = pane.Layout();
      PaneView view = pane.View();
      int localX = view.ToLocalX(x);
      int localY = view.ToLocalY(y);
      CellPosition position = layout.CellAt(x, y);
      CellIndex cell = new CellIndex(position.Row(), position.Column());
      pane.ResolveCell(GetSelectionTool(), ref cell, localX, localY);
      return RangeUtil.ToRange(Worksheet(), cell);
    }
    return null;
  }

  /// <summary>
  /// Returns fractional row and column positions. Sentinels mark non-cell hits: -1 for a header or
  /// outline bar, -2 for outline level buttons or the outline corner. The pane comes from the low
  /// two bits of flags, so flags with value 2 in those bits pick pane 2.
  /// </summary>
  internal override void GetCellLocation(double x, double y, out double row, out double column, SpreadsheetGear.Controls.RangeLocationFlags flags)
  {
    GridPane pane;
    bool headers, outlines;
    ResolvePane(flags, out pane, out headers, out outlines);
    Measurer measurer = AcquireMeasurer();
    try
    {
      WorksheetImpl worksheet = GetWorksheetImpl();
      PaneLayout layout = pane.Layout();
      PaneView view = pane.View();
      int localX = view.ToLocalX((int)x);
      int localY = view.ToLocalY((int)y);
      int firstRow = layout.FirstRowSelectionOrEnd();
      int firstColumn = layout.FirstVisibleColumn();
      row = measurer.RowFromPixels(worksheet, firstRow, y - layout.Top() + layout.OffsetY());
      column = measurer.ColumnFromPixels(worksheet, firstColumn, x - layout.Left() + layout.OffsetX());
      // A hit on the corner or row header sets column to -1; a hit on the corner or column header
      // sets row to -1.
      if (headers)
      {
        bool inRowHeader, inColumnHeader, inCorner;
        pane.HitHeaders(GetSelectionTool(), localX, localY, out inRowHeader, out inColumnHeader, out inCorner);
        if (inCorner | inRowHeader)
          column = -1d;
        if (inCorner | inColumnHeader)
          row = -1d;
      }
      // Row-outline hits set column to -2, and a column bar alone sets it to -1. Column levels, a
      // column bar or the corner set row to -2 and return at once; otherwise a row bar sets row to
      // -1. For example a point on the row outline bar returns column -2 and row -1.
      if (outlines)
      {
        bool rowLevels, rowBar, columnLevels, columnBar, corner;
        pane.HitOutlines(localX, localY, out rowLevels, out rowBar, out columnLevels, out columnBar, out corner);
        if (corner | rowLevels | rowBar)
          column = -2d;
        else if (columnBar)
          column = -1d;
        if (corner | columnLevels | columnBar)
        {
          row = -2d;
          return;
        }
        if (rowBar)
          row = -1d;
      }
    }
    finally
    {
      ReleaseMeasurer();
    }
  }

  /// <summary>
  /// Inverse of GetCellLocation: -1 and -2 are read as header and outline requests only when the
  /// matching flag is set. Other values are range-checked as rows and columns. Asking for a header
  /// or outline that is not visible throws InvalidOperationException.
  /// </summary>
  internal override void GetPointLocation(double row, double column, out double x, out double y, SpreadsheetGear.Controls.RangeLocationFlags flags)
  {
    GridPane pane;
    bool headers, outlines;
    ResolvePane(flags, out pane, out headers, out outlines);
    bool inColumnHeader = headers && row == -1d;
    bool inRowHeader = headers && column == -1d;
    bool inColumnOutline = outlines && row == -2d;
    bool inRowOutline = outlines && column == -2d;
    if (!inColumnHeader && !inColumnOutline)
      ArgumentCheck.CheckRow((int)row);
    if (!inRowHeader && !inRowOutline)
      ArgumentCheck.CheckColumn((int)column);
    Measurer measurer = AcquireMeasurer();
    try
    {
      WorksheetImpl worksheet = GetWorksheetImpl();
      PaneLayout layout = pane.Layout();
      HeaderView header = pane.Header();
      OutlineView outline = pane.Outline();
      if (inColumnHeader)
      {
        if (!header.IsColumnHeaderVisible())
          throw new InvalidOperationException("Column header must be visible.");
        y = header.ColumnHeaderTop();
      }
      else if (inColumnOutline)
      {
        if (!outline.IsColumnOutlineVisible())
          throw new InvalidOperationException("Column outline must be visible.");
        y = outline.ColumnOutlineTop();
      }
      else
      {
        int firstRow = layout.FirstRowSelectionOrEnd();
        y = measurer.RowToPixels(worksheet, firstRow, row) + layout.Top() + layout.OffsetY();
      }
      if (inRowHeader)
      {
        if (!header.IsRowHeaderVisible())
          throw new InvalidOperationException("Row header must be visible.");
        x = header.RowHeaderLeft();
        return;
      }
      if (inRowOutline)
      {
        if (!outline.IsRowOutlineVisible())
          throw new InvalidOperationException("Row outline must be visible.");
        x = outline.RowOutlineLeft();
        return;
      }
      int firstColumn = layout.FirstVisibleColumn();
      x = measurer.ColumnToPixels(worksheet, firstColumn, column) + layout.Left() + layout.OffsetX();
    }
    finally
    {
      ReleaseMeasurer();
    }
  }

  /// <summary>
  /// Stores the mode and flags (minus Transient), normalizes both corners and clamps them to the
  /// view. The mode then picks which part of the current selection changes. A protected start area
  /// (or end area for MoveEnd) returns false when CheckProtection is set. The result is true when
  /// the selection data or the edit state reported a change.
  /// </summary>
  internal async Task<bool> SelectAsync(OperationContext context, CellIndex start, CellIndex end, SelectMode mode, SelectFlags flags, RefreshFlags refresh)
  {
    selectMode = mode;
    selectFlags = flags & ~SelectFlags.Transient;
    bool checkProtection = (flags & SelectFlags.CheckProtection) != 0;
    start.Normalize();
    end.Normalize();
    start = View().Clamp(start);
    end = View().Clamp(end);
    bool changed;
    switch (mode)
    {
      // Add appends the start area, moves the end and makes the new last area active.
      case SelectMode.Add:
        start = NormalizeArea(start);
        if (checkProtection && GetWorksheetImpl().IsProtectedRange(start.Row(), start.Column(), start.LastRow(), start.LastColumn()))
          return false;
        end = NormalizeArea(end);
        CurrentSelection().AddArea(start);
        CurrentSelection().SetEnd(end);
        CurrentSelection().SetAreaIndex(CurrentSelection().AreaCount() - 1);
        changed = true;
        break;
      // Extend modes ignore the passed start and take the active area or the last area as the area
      // to extend.
      case SelectMode.ExtendActive:
        start.Assign(SelectionArea());
        start = NormalizeArea(start);
        if (checkProtection && GetWorksheetImpl().IsProtectedRange(start.Row(), start.Column(), start.LastRow(), start.LastColumn()))
          return false;
        changed = CurrentSelection().ExtendActiveArea(start);
        break;
      case SelectMode.ExtendLast:
        start.Assign(SelectionAreas().Last());
        start = NormalizeArea(start);
        if (checkProtection && GetWorksheetImpl().IsProtectedRange(start.Row(), start.Column(), start.LastRow(), start.LastColumn()))
          return false;
        changed = CurrentSelection().ExtendLastArea(start);
        break;
      case SelectMode.MoveEnd:
        end = NormalizeArea(end);
        if (checkProtection && GetWorksheetImpl().IsProtectedRange(end.Row(), end.Column(), end.LastRow(), end.LastColumn()))
          return false;
        changed = CurrentSelection().SetEnd(end);
        break;
      // Replace, and any unrecognized mode, restarts the selection at start and end and makes area
      // 0 active.
      case SelectMode.Replace:
      default:
        start = NormalizeArea(start);
        if (checkProtection && GetWorksheetImpl().IsProtectedRange(start.Row(), start.Column(), start.LastRow(), start.LastColumn()))
          return false;
        end = NormalizeArea(end);
        changed = CurrentSelection().SetStart(start);
        changed |= CurrentSelection().SetEnd(end);
        CurrentSelection().SetAreaIndex(0);
        break;
    }
    changed |= SelectionChange().Update(true);
    bool scrollOnChange = changed && ScrollsIfChanged();
    bool scrollToEnd = ScrollsToEnd();
    bool scrollToStart = ScrollsToStart();
    // Scrolling aims at the end cell. For extend modes over entire columns the row comes from the
    // active area instead, and over entire rows the column does, unless scrolling on that axis is
    // locked. ScrollToStart first brings the start area's last cell into view.
    if (scrollOnChange | scrollToEnd | scrollToStart)
    {
      int row = end.Row();
      int column = end.Column();
      if (mode == SelectMode.ExtendActive || mode == SelectMode.ExtendLast)
      {
        bool entireColumns = !View().IsRowScrollLocked() && View().IsEntireColumns(start);
        bool entireRows = !View().IsColumnScrollLocked() && View().IsEntireRows(start);
        if (entireColumns)
          row = CurrentSelection().ActiveArea().Row();
        if (entireRows)
          column = CurrentSelection().ActiveArea().Column();
      }
      if (scrollToStart)
        await TaskGuard.Guard(context, ScrollToCellAsync(context, start.LastRow(), start.LastColumn(), RefreshFlags.None));
      await TaskGuard.Guard(context, ScrollToCellAsync(context, row, column, RefreshFlags.None));
    }
    if (changed)
      await TaskGuard.Guard(context, ReselectAsync(context, refresh));
    return changed;
  }

  /// <summary>
  /// Synchronizes first so the current selection reflects the window before the range's areas are
  /// applied.
  /// </summary>
  internal Task SelectRangeAsync(OperationContext context, IRange range, SelectMode mode, bool skipRefresh)
  {
    Synchronize(null);
    CellIndexList areas = new CellIndexList(1);
    RangeUtil.AppendAreas(range, areas);
    return TaskGuard.Guard(context, SelectAreasAsync(context, areas, mode, skipRefresh));
  }

  /// <summary>
  /// An empty area list returns without committing. For Replace only the first area replaces the
  /// selection and later ones are added. Only the last area scrolls and refreshes: three areas give
  /// Replace, Add, then Add with ScrollToStartAndEnd and Repaint plus Notify, followed by a commit.
  /// </summary>
  private async Task SelectAreasAsync(OperationContext context, CellIndexList areas, SelectMode mode, bool skipRefresh)
  {
    bool replace = mode == SelectMode.Replace;
    int count = areas.Count();
    if (count <= 0)
      return;
    for (int i = 0; i < count; i++)
    {
      CellIndex area = areas.Get(i);
      bool first = i == 0;
      bool last = i == count - 1;
      if (replace && !first)
        mode = SelectMode.Add;
      SelectFlags flags;
      RefreshFlags refresh;
      if (last)
      {
        if (mode == SelectMode.Replace || mode == SelectMode.Add)
          flags = SelectFlags.ScrollToStartAndEnd;
        else
          flags = SelectFlags.ScrollToEnd;
        refresh = RefreshFlags.Repaint | RefreshFlags.Notify;
      }
      else
      {
        flags = SelectFlags.None;
        refresh = RefreshFlags.None;
      }
      await TaskGuard.Guard(context, SelectAsync(context, area, mode, flags, refresh));
    }
    await TaskGuard.Guard(context, CommitSelectionAsync(context, skipRefresh));
  }

  /// <summary>
  /// Single-area form: the end corner is set to the area's top-left cell.
  /// </summary>
  internal Task<bool> SelectAsync(OperationContext context, CellIndex area, SelectMode mode, SelectFlags flags, RefreshFlags refresh)
  {
    return TaskGuard.Guard(context, SelectAsync(context, area, new CellIndex(area.Row(), area.Column()), mode, flags, refresh));
  }

  internal Task ScrollToActiveCellAsync(OperationContext context, RefreshFlags refresh)
  {
    return TaskGuard.Guard(context, ScrollToRangeAsync(context, ActiveCell(), refresh));
  }

  internal Task ScrollToRangeAsync(OperationContext context, IRange range, RefreshFlags refresh)
  {
    return TaskGuard.Guard(context, ScrollToCellAsync(context, range.Row, range.Column, refresh));
  }

  /// <summary>
  /// Does nothing while the application is busy. Otherwise it scrolls the active pane holding the
  /// cell so the row and then the column are fully shown, with auto-scroll off until the finally
  /// block, and refreshes only if something moved.
  /// </summary>
  internal async Task ScrollToCellAsync(OperationContext context, int row, int column, RefreshFlags refresh)
  {
    if (Application().IsBusy())
      return;
    bool scrolled = false;
    bool autoScroll = Scroller().IsAutoScroll();
    Scroller().SetAutoScroll(false);
    try
    {
      GridPane pane = LayoutPanes().PaneForCell(row, column, PaneLookup.Active, true);
      PaneLayout layout = pane.Layout();
      int firstRow = layout.FindRowRunStart();
      // A layout that finds no row run start is first scrolled back one step by the split
      // scroller, and the layout is re-read before use.
      if (firstRow == -1)
      {
        scrolled |= await TaskGuard.Guard(context, SplitScroller().ScrollAsync(context, true, Direction.Backward, true, 1));
        layout = pane.Layout();
        firstRow = layout.FindRowRunStart();
      }
      // Scrolls back by the difference: with the run starting at row 10 and a target of row 4 it
      // scrolls back 6. Past the last fully shown row it scrolls forward by the rows needed to
      // reveal the target minus the run start, if that is positive.
      if (row < firstRow)
      {
        scrolled |= await TaskGuard.Guard(context, Scroller().ScrollAsync(context, true, Direction.Backward, false, firstRow - row, true));
      }
      else if (row > layout.LastFullRow())
      {
        Measurer measurer = AcquireMeasurer();
        try
        {
          int count = layout.RowsToReveal(measurer, row) - firstRow;
          if (count > 0)
            scrolled |= await TaskGuard.Guard(context, Scroller().ScrollAsync(context, true, Direction.Forward, false, count, true));
        }
        finally
        {
          ReleaseMeasurer();
        }
      }
      // Column counterpart of the row steps above, using the column run start and the last fully
      // shown column.
      int firstColumn = layout.FindColumnRunStart();
      if (firstColumn == -1)
      {
        scrolled |= await TaskGuard.Guard(context, SplitScroller().ScrollAsync(context, false, Direction.Backward, true, 1));
        layout = pane.Layout();
        firstColumn = layout.FindColumnRunStart();
      }
      if (column < firstColumn)
      {
        scrolled |= await TaskGuard.Guard(context, Scroller().ScrollAsync(context, false, Direction.Backward, false, firstColumn - column, true));
      }
      else if (column > layout.LastFullColumn())
      {
        Measurer measurer = AcquireMeasurer();
        try
        {
          int count = layout.ColumnsToReveal(measurer, column) - firstColumn;
          if (count > 0)
            scrolled |= await TaskGuard.Guard(context, Scroller().ScrollAsync(context, false, Direction.Forward, false, count, true));
        }
        finally
        {
          ReleaseMeasurer();
        }
      }
    }
    finally
    {
      Scroller().SetAutoScroll(autoScroll);
    }
    if (scrolled)
      Refresh(refresh);
  }

  /// <summary>
  /// A shape that straddles the frozen boundary has its far edge pulled to one past the last frozen
  /// row or column. With last frozen row 3, a shape spanning rows 2 to 20 scrolls to row 4. The
  /// top-left cell is scrolled to first, then the bottom-right.
  /// </summary>
  internal async Task ScrollToShapeAsync(OperationContext context, IShape shape, RefreshFlags refresh)
  {
    IRange topLeft = shape.TopLeftCell;
    IRange bottomRight = shape.BottomRightCell;
    int top = topLeft.Row;
    int left = topLeft.Column;
    int bottom = bottomRight.Row;
    int right = bottomRight.Column;
    if (IsHorizontallyFrozen())
    {
      int lastFrozenRow = LastFrozenRow();
      if (top <= lastFrozenRow && bottom > lastFrozenRow)
        bottom = lastFrozenRow + 1;
    }
    if (IsVerticallyFrozen())
    {
      int lastFrozenColumn = LastFrozenColumn();
      if (left <= lastFrozenColumn && right > lastFrozenColumn)
        right = lastFrozenColumn + 1;
    }
    await TaskGuard.Guard(context, ScrollToCellAsync(context, top, left, refresh));
    await TaskGuard.Guard(context, ScrollToCellAsync(context, bottom, right, refresh));
  }

  /// <summary>
  /// The reference selector is reset only for Replace mode; the surface refresh is awaited before
  /// the selection render flags are refreshed and the input message is updated.
  /// </summary>
  internal async Task ReselectAsync(OperationContext context, RefreshFlags refresh)
  {
    SyncReferenceSelector(selectMode == SelectMode.Replace);
    await TaskGuard.Guard(context, Surface().RefreshAsync(context));
    Refresh(refresh, UpdateFlags.SelectionRender | UpdateFlags.Scrollbars | UpdateFlags.Status);
    UpdateInputMessage(true);
  }

  private IRange UsedRange()
  {
    return Worksheet().UsedRange;
  }

  /// <summary>
  /// Enters the Layout action lazily, the first time a header update or digit change needs it, and
  /// only when a context is given; the finally block exits only if it entered. With a null context,
  /// as from LayoutPanes, the same work runs without any action.
  /// </summary>
  private async Task UpdateRowHeaderWidthAsync(OperationContext context)
  {
    bool entered = false;
    try
    {
      int maxDigits = 0;
      for (int i = 0; i < panes.Count; i++)
      {
        GridPane pane = panes[i];
        if (pane.Header().IsRowHeaderVisible())
        {
          if (pane.State().HeadersChanged())
          {
            if (!entered && context != null)
            {
              await TaskGuard.Guard(context, context.EnterAsync(OperationContext.ActionKind.Layout));
              entered = true;
            }
            pane.UpdateHeaders();
          }
          int digits = pane.Layout().MaxRowDigits();
          if (digits > maxDigits)
            maxDigits = digits;
        }
      }
      if (maxDigits != rowHeaderDigits)
      {
        if (!entered && context != null)
        {
          await TaskGuard.Guard(context, context.EnterAsync(OperationContext.ActionKind.Layout));
          entered = true;
        }
        SetRowHeaderDigits(maxDigits);
      }
    }
    finally
    {
      if (entered)
        await TaskGuard.Guard(context, context.ExitAsync());
    }
  }

  /// <summary>
  /// Stores the digit count and passes it to the window. When the measurer's width for the new
  /// count differs from the current width, every pane is invalidated, its editor reset and its row
  /// cache cleared, and layout is rerun at once.
  /// </summary>
  private void SetRowHeaderDigits(int digits)
  {
    rowHeaderDigits = digits;
    ((WorksheetImpl.ColumnGroupSet)Window()).SetRowHeaderDigits(digits);
    Measurer measurer = AcquireMeasurer();
    try
    {
      if (rowHeaderWidth != measurer.RowHeaderWidth(digits))
      {
        Updates().Add(UpdateFlags.Layout);
        for (int i = 0; i < panes.Count; i++)
        {
          GridPane pane = panes[i];
          PaneState state = pane.State();
          state.Invalidate(RenderInvalidation.Full, LayoutInvalidation.Partial, ContentInvalidation.None);
          state.Editor().Reset();
          pane.Layout().Rows().Clear();
        }
        LayoutPanes();
      }
    }
    finally
    {
      ReleaseMeasurer();
    }
  }

  /// <summary>
  /// The pane index is the low two bits of flags; an index the current pane group does not have,
  /// such as 3 with a single pane, throws ArgumentOutOfRangeException. The pane's layout is ensured
  /// before the header and outline bits are read.
  /// </summary>
  private void ResolvePane(SpreadsheetGear.Controls.RangeLocationFlags flags, out GridPane pane, out bool headers, out bool outlines)
  {
    int index = (int)flags & 3;
    GridPane.CellGroup group = LayoutPanes();
    if (index < 0 || index >= group.Count)
      throw new ArgumentOutOfRangeException("Invalid pane index.");
    pane = group[index];
    pane.EnsuredLayout();
    headers = (flags & SpreadsheetGear.Controls.RangeLocationFlags.Headers) != 0;
    outlines = (flags & SpreadsheetGear.Controls.RangeLocationFlags.Outlines) != 0;
  }

  /// <summary>
  /// Only acts while a selector is attached. The selector is marked as selecting when focus lies
  /// elsewhere, and activated when focus matches but the target differs. A reset also sets its new
  /// and append state. Multi-cell areas that are a defined merged range are reduced to their
  /// top-left cell, so B2:C3 merged becomes B2.
  /// </summary>
  private void SyncReferenceSelector(bool reset)
  {
    if (IsReferenceSelecting())
    {
      bool sameTarget = (object)Target() == (object)base.SheetIndex().ActiveTarget();
      bool otherFocus = !((object)Focus() == (object)base.SheetIndex().FocusTarget());
      LastColumn().SetSelecting(otherFocus);
      if (!otherFocus && !sameTarget)
        LastColumn().SetActive(true);
      if (reset)
      {
        LastColumn().SetNew(otherFocus);
        LastColumn().SetAppend(otherFocus);
      }
      CellIndexList areas = RowOffset().Areas();
      CellIndexList adjusted = new CellIndexList(areas.Count());
      for (int i = 0; i < areas.Count(); i++)
      {
        CellIndex area = areas.Get(i);
        if (!area.IsSingleCell())
        {
          IRange range = RangeUtil.ToRange(Worksheet(), area);
          if (range.MergeCells && range.MergeCellsDefined)
            area.Set(area.Row(), area.Column(), area.Row(), area.Column());
        }
        adjusted.Add(area);
      }
      LastColumn().SetAreas(adjusted);
    }
  }
  #endregion

  #region ReferenceSelector.IOwner members
  IWorksheet ReferenceSelector.IOwner.GetWorksheet()
  {
    return Worksheet();
  }

  /// <summary>
  /// Clearing the selector also clears the reference data, so the next ReferenceSelection reseeds
  /// it from the active cell; the selection render and status are then repainted.
  /// </summary>
  void ReferenceSelector.IOwner.Detach()
  {
    if (IsReferenceSelecting())
    {
      referenceSelector = null;
      RowOffset().Clear();
      Refresh(RefreshFlags.Repaint, UpdateFlags.SelectionRender | UpdateFlags.Status);
    }
  }

  /// <summary>
  /// Re-attaching the same selector is a no-op; a different one replaces it and starts from empty
  /// reference data.
  /// </summary>
  void ReferenceSelector.IOwner.Attach(ReferenceSelector selector)
  {
    if ((object)referenceSelector != (object)selector)
    {
      referenceSelector = selector;
      RowOffset().Clear();
      Refresh(RefreshFlags.Repaint, UpdateFlags.SelectionRender | UpdateFlags.Status);
    }
  }
  #endregion

  #region IShapeLayoutHost members
  /// <summary>
  /// Restores the primary pane's saved selection into the current selection data and applies it to
  /// the window without raising selection events.
  /// </summary>
  Task IShapeLayoutHost.RestoreSelectionAsync(OperationContext context)
  {
    SelectionData selection = CurrentSelection();
    selection.Restore(GetPrimaryPane().SavedSelection());
    return ApplySelectionAsync(context, selection, false);
  }

  Task IShapeLayoutHost.TrackPaneAsync(OperationContext context, GridPoint point)
  {
    return TrackPaneAsync(context, point);
  }

  Task IShapeLayoutHost.AutoScrollAsync(OperationContext context, GridPoint point)
  {
    return TaskGuard.Guard(context, AutoScrollAsync(context, point, true, true));
  }

  Task<Tuple<PaneFrame, GridPane>> IShapeLayoutHost.FindShapeAsync(OperationContext context, GridContext gridContext, IShape shape, bool select)
  {
    return TaskGuard.Guard(context, LayoutPanes().FindShapeAsync(context, gridContext, shape, select));
  }

  void IShapeLayoutHost.ClearTrackedPane()
  {
    ClearTrackedPane();
  }

  Measurer IShapeLayoutHost.AcquireMeasurer()
  {
    return AcquireMeasurer();
  }

  void IShapeLayoutHost.ReleaseMeasurer()
  {
    ReleaseMeasurer();
  }

  /// <summary>
  /// Uses the selected pane when paneIndex is -1. useScrollOrigin picks between the layout's
  /// scroll-based origin and its content origin. The rect spans the anchor cell's columns but only
  /// the first row's height. For active-cell placement the merge area is used and the right edge is
  /// clipped to the pane: right 500, offset 10 and extent 480 give an overflow of 30 and right 470.
  /// </summary>
  PixelRect IShapeLayoutHost.GetShapeRect(IShape shape, int paneIndex, bool useScrollOrigin, out int offset)
  {
    Measurer measurer = AcquireMeasurer();
    try
    {
      WorksheetImpl worksheet = GetWorksheetImpl();
      GridPane pane;
      if (paneIndex != -1)
        pane = LayoutPanes()[paneIndex];
      else
        pane = SelectedPane();
      ShapeAnchor.Placement placement = ShapeUtil.GetPlacement(shape);
      PaneLayout layout = pane.Layout();
      IRange cell;
      if (placement == ShapeAnchor.Placement.ActiveCell)
      {
        IRange active = ActiveCell();
        cell = active.MergeArea;
        offset = worksheet.ShapeOffset(measurer, active.Row, active.Column, true);
      }
      else
      {
        cell = shape.TopLeftCell;
        offset = worksheet.ShapeOffset(measurer, cell.Row, cell.Column, false);
      }
      int row = cell.Row;
      int column = cell.Column;
      int lastColumn = column + cell.ColumnCount - 1;
      int firstRow = useScrollOrigin ? layout.FirstRowRunStartOrEnd() : layout.FirstRowSelectionOrEnd();
      int firstColumn = useScrollOrigin ? layout.ScrollColumnStart() : layout.FirstVisibleColumn();
      double left = measurer.ColumnToPixels(worksheet, firstColumn, (double)column) + (useScrollOrigin ? layout.Left() : layout.ContentLeft());
      double right = left + worksheet.ColumnSpanWidth(measurer, column, lastColumn);
      if (placement == ShapeAnchor.Placement.ActiveCell)
      {
        double overflow = right + offset - (useScrollOrigin ? layout.FullColumnExtent() : layout.ColumnExtent());
        if (overflow > 0d)
          right -= overflow;
      }
      double top = measurer.RowToPixels(worksheet, firstRow, (double)row) + (useScrollOrigin ? layout.Top() : layout.ContentTop());
      double bottom = top + worksheet.RowHeight(measurer, row);
      return new PixelRect((int)left, (int)top, (int)(right - left), (int)(bottom - top));
    }
    finally
    {
      ReleaseMeasurer();
    }
  }

  /// <summary>
  /// Uses the selected pane when paneIndex is -1 and converts both coordinates to that pane's view
  /// space.
  /// </summary>
  void IShapeLayoutHost.ToPaneCoordinates(PaneFrame frame, int paneIndex, ref int x, ref int y)
  {
    GridPane pane;
    if (paneIndex != -1)
      pane = LayoutPanes()[paneIndex];
    else
      pane = SelectedPane();
    PaneView view = pane.View();
    x = view.ToViewX(x);
    y = view.ToViewY(y);
  }

  /// <summary>
  /// Converts each shape's point bounds to fractional rows and columns through the window, then to
  /// pixels measured from the selected pane's first row and column, shifted by that pane's clock
  /// origin.
  /// </summary>
  List<ShapeBounds> IShapeLayoutHost.GetShapeBounds(IShapeRange shapes)
  {
    List<ShapeBounds> result = new List<ShapeBounds>(shapes.Count);
    Measurer measurer = AcquireMeasurer();
    try
    {
      WorksheetImpl worksheet = GetWorksheetImpl();
      WorksheetImpl.ColumnGroupSet window = (WorksheetImpl.ColumnGroupSet)Window();
      GridPane pane = SelectedPane();
      PaneLayout layout = pane.Layout();
      PaneFrame.Clock clock = pane.Clock();
      int firstRow = layout.FirstRowSelectionOrEnd();
      int firstColumn = layout.FirstVisibleColumn();
      for (int i = 0; i < shapes.Count; i++)
      {
        ShapeModel.ShapeImpl shape = shapes[i] as ShapeModel.ShapeImpl;
        double top = shape.Top;
        double height = shape.Height;
        double left = shape.Left;
        double width = shape.Width;
        double topRow = window.PointsToRow(top);
        double bottomRow = window.PointsToRow(top + height);
        double leftColumn = window.PointsToColumn(left);
        double rightColumn = window.PointsToColumn(left + width);
        int topPixel, bottomPixel;
        measurer.RowSpanToPixels(worksheet, firstRow, topRow, bottomRow, out topPixel, out bottomPixel);
        int leftPixel, rightPixel;
        measurer.ColumnSpanToPixels(worksheet, firstColumn, leftColumn, rightColumn, out leftPixel, out rightPixel);
        topPixel += clock.RowOrigin();
        bottomPixel += clock.RowOrigin();
        leftPixel += clock.ColumnOrigin();
        rightPixel += clock.ColumnOrigin();
        result.Add(new ShapeBounds(shape, leftPixel, topPixel, rightPixel, bottomPixel));
      }
      return result;
    }
    finally
    {
      ReleaseMeasurer();
    }
  }

  IShapeRange IShapeLayoutHost.GetShapeSelection()
  {
    return HasRange();
  }

  IShapes IShapeLayoutHost.GetShapes()
  {
    return Worksheet().Shapes;
  }

  PaneFrame IShapeLayoutHost.GetPaneFrame(OperationContext context, int paneIndex)
  {
    return FirstColumn().FrameAt(paneIndex);
  }

  /// <summary>
  /// Returns false at the first shape that is not selectable; an empty list is selectable.
  /// </summary>
  bool IShapeValidator.AreSelectable(List<IShape> shapes)
  {
    for (int i = 0; i < shapes.Count; i++)
    {
      if (!ShapeUtil.IsSelectable(shapes[i]))
        return false;
    }
    return true;
  }

  /// <summary>
  /// Refuses to move a single chart with protected formatting or a locked shape range. Otherwise
  /// each shape's edges are moved by the pixel deltas in the selected pane and written back as
  /// points.
  /// </summary>
  bool IShapeLayoutHost.MoveShapes(IShapeRange shapes, List<ShapeBounds> bounds, int dx, int dy, int dxEnd, int dyEnd, MoveOptions options)
  {
    bool moved = false;
    if (shapes.Count == 1 && shapes[0].HasChart && shapes[0].Chart.ProtectFormatting)
      return false;
    ShapeProtection protection = (shapes as ShapeRangeImpl).Protection();
    if (protection != null && protection.IsLocked())
      return false;
    Measurer measurer = AcquireMeasurer();
    try
    {
      WorksheetImpl worksheet = GetWorksheetImpl();
      WorksheetImpl.ColumnGroupSet window = (WorksheetImpl.ColumnGroupSet)Window();
      GridPane pane = SelectedPane();
      PaneLayout layout = pane.Layout();
      PaneFrame.Clock clock = pane.Clock();
      bool keepInPane = options.KeepInPane();
      int firstRow = layout.FirstRowSelectionOrEnd();
      int firstColumn = layout.FirstVisibleColumn();
      // Keeping shapes in the pane lowers the minimum top by the height of rows before the first
      // shown row. Then every delta that would push a shape past that minimum is reduced. For
      // example dy -50 on a shape at top 20 with minimum 0 gives top -30 and a shift of 30, so dy
      // and dyEnd become -20.
      if (keepInPane)
      {
        int minTop = clock.RowOrigin();
        if (firstRow > 0)
        {
          int minRow = View().MinRow();
          int hiddenHeight = worksheet.RowSpanHeight(measurer, minRow, firstRow - 1);
          minTop -= hiddenHeight;
        }
        int minLeft = clock.ColumnOrigin();
        if (firstColumn > 0)
        {
          int minColumn = View().MinColumn();
          int hiddenWidth = worksheet.ColumnSpanWidth(measurer, minColumn, firstColumn - 1);
          minLeft -= hiddenWidth;
        }
        for (int i = 0; i < shapes.Count; i++)
        {
          ShapeBounds shapeBounds = bounds[i];
          int top = shapeBounds.Top() + dy;
          if (top < minTop)
          {
            int shift = minTop - top;
            dy = dyEnd = Math.Max(dy, dy + shift);
          }
          int left = shapeBounds.Left() + dx;
          if (left < minLeft)
          {
            int shift = minLeft - left;
            dx = dxEnd = Math.Max(dx, dx + shift);
          }
        }
      }
      for (int i = 0; i < shapes.Count; i++)
      {
        ShapeModel.ShapeImpl shape = shapes[i] as ShapeModel.ShapeImpl;
        ShapeBounds shapeBounds = bounds[i];
        bool isLine = ShapeUtil.IsLine(shape);
        // An edge whose delta is zero keeps its original point position; a moved edge is converted
        // back from pixels relative to the first row or column and the clock origin.
        double topRow = dy == 0 ? window.PointsToRow(shapeBounds.TopPoints()) : measurer.RowFromPixels(worksheet, firstRow, (double)(shapeBounds.Top() + dy - clock.RowOrigin()));
        double bottomRow = dyEnd == 0 ? window.PointsToRow(shapeBounds.BottomPoints()) : measurer.RowFromPixels(worksheet, firstRow, (double)(shapeBounds.Bottom() + dyEnd - clock.RowOrigin()));
        bool flipVertical = shapeBounds.FlipVertical();
        // An edge dragged past its opposite edge swaps the two; lines also toggle their flip so
        // their ends stay where they were dragged, while other shapes swap without flipping.
        if (bottomRow < topRow)
        {
          if (isLine)
            flipVertical = !flipVertical;
          double swap = topRow;
          topRow = bottomRow;
          bottomRow = swap;
        }
        double top = window.RowToPoints(topRow);
        double height = window.RowToPoints(bottomRow) - top;
        double leftColumn = dx == 0 ? window.PointsToColumn(shapeBounds.LeftPoints()) : measurer.ColumnFromPixels(worksheet, firstColumn, (double)(shapeBounds.Left() + dx - clock.ColumnOrigin()));
        double rightColumn = dxEnd == 0 ? window.PointsToColumn(shapeBounds.RightPoints()) : measurer.ColumnFromPixels(worksheet, firstColumn, (double)(shapeBounds.Right() + dxEnd - clock.ColumnOrigin()));
        bool flipHorizontal = shapeBounds.FlipHorizontal();
        if (rightColumn < leftColumn)
        {
          if (isLine)
            flipHorizontal = !flipHorizontal;
          double swap = leftColumn;
          leftColumn = rightColumn;
          rightColumn = swap;
        }
        double left = window.ColumnToPoints(leftColumn);
        double width = window.ColumnToPoints(rightColumn) - left;
        moved = shape.SetBounds(left, top, width, height, false, flipHorizontal, flipVertical, !options.KeepInPane());
      }
    }
    finally
    {
      ReleaseMeasurer();
    }
    return moved;
  }

  void IShapeLayoutHost.SelectShapes(IShapeRange shapes)
  {
    // Casts to the implementation range type and passes the shapes to the window's SelectShapes.
    WindowImpl().SelectShapes((ShapeRangeImpl)shapes);
  }

  Task IShapeLayoutHost.ScrollToShapeAsync(OperationContext context, IShape shape)
  {
    return TaskGuard.Guard(context, ScrollToShapeAsync(context, shape, RefreshFlags.None));
  }

  GridPoint IShapeLayoutHost.ToPanePoint(GridPoint point)
  {
    return GridUtil.ToPanePoint(GetPrimaryPane().View(), point);
  }

  Task IShapeLayoutHost.ReselectAsync(OperationContext context, RefreshFlags refresh)
  {
    return ReselectAsync(context, refresh);
  }

  bool IShapeLayoutHost.CanTrack(GridPoint point)
  {
    return CanTrack(point);
  }
  #endregion
}

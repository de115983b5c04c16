/*
 * Caches a snapshot of the current workbook view (workbook, active sheet, cell selection, selected
 * shapes, chart, window and protection settings) and answers whether commands are available. The
 * constructor and Invalidate only set a dirty flag. Any query that calls EnsureUpdated, or a call
 * to RefreshAsync, reloads the whole snapshot from the context's application object before fields
 * are read, so Invalidate must be called whenever the view changes. Update fills the fields in a
 * fixed order because later steps read earlier results. Most Can* predicates combine cached flags
 * with a live IsEditing check that is never cached.
 */
using System;
using System.Diagnostics;
using System.Threading.Tasks;
using SpreadsheetGear;
using SpreadsheetGear.Charts;
using SpreadsheetGear.Printing;
using SpreadsheetGear.Shapes;

class CommandState {
	private WorkbookViewContext context;
	private IWorkbook workbook;
	private IWorksheet worksheet;
	private ISheet activeSheet;
	private ISheet hiddenSheet;
	private IWorksheetWindowInfo windowInfo;
	private IRange selection;
	/// <summary>
	/// True when the selection is locked or its lock state is mixed (LockedDefined false); only
	/// meaningful while a cell selection exists.
	/// </summary>
	private bool selectionLocked;
	private IRange activeCell;
	private bool activeCellLocked;
	private IAutoFilter autoFilter;
	private IComment activeCellComment;
	private IShapeRange selectedShapes;
	private IChart chart;
	private IChartSheet chartSheet;
	private IChartSheetWindowInfo chartSheetWindowInfo;
	private DisplayDrawingObjects displayDrawingObjects;
	private ShapeSelectionKind shapeSelectionKind;
	private SheetType sheetType;
	private int activeRow;
	private int activeColumn;
	private int areaCount;
	private int sheetCount;
	private int splitColumns;
	private int splitRows;
	private int shapeCount;
	private bool filterActive;
	private bool secondSelectionFlag;
	private bool firstSelectionFlag;
	private bool freezePanes;
	private bool activeCellHasHyperlink;
	private bool activeCellHasValidation;
	private bool contentsProtected;
	private bool structureProtected;
	private bool shapesProtected;
	private bool entireRows;
	private bool entireColumns;
	private bool entireSheet;
	/// <summary>
	/// Set by Invalidate and cleared at the start of Update; while true, the next EnsureUpdated or
	/// RefreshAsync rebuilds every cached field.
	/// </summary>
	private bool dirty;
	/// <summary>
	/// The three selection flags below, with selectionLocked, feed IsSelectionUsable; without sheet
	/// protection Update sets both of these to true.
	/// </summary>
	private bool unrestrictedSelection;
	private bool selectionAllowed;
	private bool allowFormattingCells;
	private bool allowFormattingColumns;
	private bool allowFormattingRows;
	private bool allowInsertingColumns;
	private bool allowInsertingRows;
	private bool allowInsertingHyperlinks;
	private bool allowDeletingColumns;
	private bool allowDeletingRows;
	private bool allowSorting;
	private bool allowFiltering;
	private bool drawingObjectsProtected;
	private bool chartSizeLocked;
	private bool chartMoveLocked;
	private bool shapesLocked;
	internal CommandState(WorkbookViewContext owner)
	{
		context = owner;
		// Marks the snapshot dirty instead of loading it here, so the first query performs the
		// load under the context lock.
		Invalidate();
	}
	internal IRange ActiveCell()
	{
		EnsureUpdated();
		return activeCell;
	}
	internal IComment ActiveCellComment()
	{
		EnsureUpdated();
		return activeCellComment;
	}
	internal bool CanEditStructure()
	{
		EnsureUpdated();
		return IsStructureEditable() && !IsEditing();
	}
	internal bool CanEditStructureWithSelection()
	{
		EnsureUpdated();
		return IsStructureEditable() && HasSelection() && !IsEditing();
	}
	internal IAutoFilter AutoFilter()
	{
		EnsureUpdated();
		return autoFilter;
	}
	internal IRange AutoFilterRange()
	{
		// The null-conditional operator yields null when there is no auto filter.
		return ((DataValidationWriter)(object)AutoFilter())?.GetRange();
	}
	internal bool HasAutoFilter()
	{
		EnsureUpdated();
		return autoFilter != null;
	}
	internal bool IsFilterActive()
	{
		EnsureUpdated();
		return filterActive;
	}
	private bool IsSelectionUsable()
	{
		// The & operator binds tighter than |, so this reads unrestrictedSelection |
		// (selectionAllowed & !selectionLocked). For example, with restricted selection on a
		// locked selection, false | (true & false) gives false.
		return unrestrictedSelection | selectionAllowed & !selectionLocked;
	}
	internal IChart Chart()
	{
		EnsureUpdated();
		return chart;
	}
	internal IChartSheet ChartSheet()
	{
		EnsureUpdated();
		return chartSheet;
	}
	internal IChartSheetWindowInfo ChartSheetWindowInfo()
	{
		EnsureUpdated();
		Validate(chartSheetWindowInfo);
		return chartSheetWindowInfo;
	}
	internal bool CanEditWorksheet()
	{
		EnsureUpdated();
		return HasWorksheet() && !contentsProtected && !IsEditing();
	}
	internal bool CanDeleteSelection()
	{
		// Checks run in priority order: in-cell editing defers to the editor's selection info, a
		// shape selection is judged by shape rules, and only otherwise is the cell range checked.
		// SelectedShapes triggers EnsureUpdated, so no explicit call is needed here.
		if (IsEditing())
			return GetSelectionInfo().CanDelete();
		IShapeRange r = SelectedShapes();
		if (r != null)
			return !shapesProtected && SelectionCommands.CanDeleteShapes(r);
		return IsSelectionUsable() && SelectionCommands.CanDeleteRange(GetActiveSelection(), Selection());
	}
	internal bool CanCutSelection()
	{
		if (IsEditing())
			return GetSelectionInfo().CanCut();
		IShapeRange r = SelectedShapes();
		if (r != null)
			return !shapesProtected && SelectionCommands.CanCutShapes(r);
		return IsSelectionUsable() && SelectionCommands.CanCutRange(GetActiveSelection(), Selection());
	}
	/// <summary>
	/// Blocks the caller until the asynchronous check completes.
	/// </summary>
	internal bool CanDeleteSelectionNow() => TaskRunner.Run<bool>(CanDeleteSelectionAsync());
	internal async System.Threading.Tasks.Task<bool> CanDeleteSelectionAsync()
	{
		ICommandPrintHost s = GetActiveSelection();
		bool result = false;
		// Without a command host there is nothing to check, so the result stays false and Enter is
		// never called.
		if (s == null)
			return result;
		// Enter is paired with Exit in the finally block, so early returns from the editing and
		// shape branches still release the host.
		s.Enter();
		try
		{
			if (IsEditing())
				return GetSelectionInfo().CanDeleteDeferred();
			IShapeRange r = SelectedShapes();
			if (r != null)
				return !shapesProtected && SelectionCommands.CanDeleteShapesDeferred(r);
			if (IsSelectionUsable())
				result = await TaskRunner.Run<bool>(s.GetSynchronizer(), SelectionCommands.CanChangeRangeAsync(s, Selection()));
		}
		finally
		{
			s.Exit();
		}
		return result;
	}
	internal bool CanMoveSelectionNow() => TaskRunner.Run<bool>(CanMoveSelectionAsync());
	internal async System.Threading.Tasks.Task<bool> CanMoveSelectionAsync()
	{
		// The guard clauses run before Enter, so no Exit is owed when they return false.
		if (IsEditing())
			return false;
		if (SelectedShapes() != null)
			return false;
		ICommandPrintHost s = GetActiveSelection();
		if (s == null || !IsSelectionUsable())
			return false;
		s.Enter();
		try
		{
			return await TaskRunner.Run<bool>(s.GetSynchronizer(), SelectionCommands.CanChangeRangeAsync(s, Selection()));
		}
		finally
		{
			s.Exit();
		}
	}
	internal ICommandPrintHost GetActiveSelection() => GetContext().GetCommandPrintHost();
	internal bool CanEditWorkbook()
	{
		EnsureUpdated();
		return IsStructureEditable() && !IsEditing();
	}
	internal bool CanEditChart()
	{
		EnsureUpdated();
		return HasChart() && !contentsProtected && !IsEditing();
	}
	internal bool CanResizeChart()
	{
		EnsureUpdated();
		return CanEditChart() && !chartSizeLocked;
	}
	internal bool CanMoveChart()
	{
		EnsureUpdated();
		return CanEditChart() && !chartMoveLocked;
	}
	internal bool CanSelectCells()
	{
		return HasEditableSelection() && !IsEditing();
	}
	internal bool CanSortSelection()
	{
		EnsureUpdated();
		return HasSelection() && IsSingleArea() && allowSorting && !IsEditing();
	}
	internal bool CanSelectUnfiltered()
	{
		EnsureUpdated();
		return CanSelectCells() && !HasAutoFilter();
	}
	internal bool CanFilterSelection()
	{
		EnsureUpdated();
		return HasAutoFilter() && allowFiltering && !IsEditing();
	}
	internal bool CanSelectFiltered()
	{
		EnsureUpdated();
		return CanSelectCells() && HasAutoFilter();
	}
	internal bool CanSelectActiveFilter()
	{
		EnsureUpdated();
		return CanSelectCells() && IsFilterActive();
	}
	internal bool IsCellSelectionAllowed()
	{
		EnsureUpdated();
		return CanSelectCells();
	}
	internal bool CanSelectRange()
	{
		EnsureUpdated();
		return HasSelection() && !IsEditing();
	}
	internal bool CanActivateCells()
	{
		EnsureUpdated();
		return CanSelectCells();
	}
	internal bool CanModifyCells()
	{
		EnsureUpdated();
		return HasEditableSelection() && !IsEditing();
	}
	internal bool CanInsertCells()
	{
		EnsureUpdated();
		return HasEditableSelection() && !entireSheet && !IsEditing();
	}
	internal bool CanSelectWithoutRows()
	{
		EnsureUpdated();
		return HasEditableSelection() && !entireRows && !IsEditing() && !IsFilterActive();
	}
	internal bool CanSelectWithoutColumns()
	{
		EnsureUpdated();
		return HasEditableSelection() && !entireColumns && !IsEditing() && !IsFilterActive();
	}
	internal bool CanDeleteColumns()
	{
		EnsureUpdated();
		return HasSelection() && allowDeletingColumns && !entireRows && !IsEditing();
	}
	internal bool CanDeleteRows()
	{
		EnsureUpdated();
		return HasSelection() && allowDeletingRows && !entireColumns && !IsEditing();
	}
	internal bool CanRefreshWorkbook()
	{
		EnsureUpdated();
		return IsStructureEditable() && !IsEditing();
	}
	internal bool IsDrawingObjectsVisible()
	{
		EnsureUpdated();
		return displayDrawingObjects != DisplayDrawingObjects.Hide;
	}
	internal bool CanClearSelection()
	{
		EnsureUpdated();
		return HasSelection() && !IsEditing();
	}
	internal bool CanEditShapes()
	{
		EnsureUpdated();
		return HasSelectedShapes() && !IsEditing();
	}
	internal ISheet HiddenSheet()
	{
		EnsureUpdated();
		return hiddenSheet;
	}
	internal bool CanInsertShapes()
	{
		EnsureUpdated();
		return HasWorksheet() && !contentsProtected && !IsEditing();
	}
	internal bool CanFormatCells()
	{
		EnsureUpdated();
		return HasSelection() && allowFormattingCells && !IsEditing();
	}
	internal bool CanFormatCellsWhileEditing() => IsEditing() && HasSelection() && allowFormattingCells && GetSelectionInfo().CanFormat();
	internal bool CanModifyShapes()
	{
		EnsureUpdated();
		return HasEditableShapes() && !shapesLocked && !IsEditing();
	}
	internal bool CanFormatShapesWhileEditing() => IsEditing() && HasSelectedShapes() && GetSelectionInfo().CanFormat();
	internal bool CanChangeWindow()
	{
		EnsureUpdated();
		return HasWindowInfo() && !IsEditing();
	}
	internal bool CanFreezePanes()
	{
		EnsureUpdated();
		// Reports only that panes are not already frozen; it does not consult IsEditing.
		return !freezePanes;
	}
	internal bool CanUseWorksheet()
	{
		EnsureUpdated();
		return HasWorksheet() && !IsEditing();
	}
	internal string GroupCommandText()
	{
		// Both flags equal covers a plain cell block (both false) and a whole-sheet selection
		// (both true); those get the "..." label, while a pure row or pure column selection gets
		// the plain label.
		if (IsEntireColumns() == IsEntireRows())
			return "&Group...";
		return "&Group";
	}
	internal string UngroupCommandText()
	{
		if (IsEntireColumns() == IsEntireRows())
			return "&Ungroup...";
		return "&Ungroup";
	}
	internal bool HasActiveCell()
	{
		EnsureUpdated();
		return ActiveCell() != null && IsSelectionUsable();
	}
	internal bool HasActiveCellComment()
	{
		EnsureUpdated();
		return ActiveCellComment() != null;
	}
	internal bool HasChart()
	{
		EnsureUpdated();
		return Chart() != null;
	}
	internal bool HasChartSheet()
	{
		EnsureUpdated();
		return ChartSheet() != null;
	}
	internal bool HasAnySelectionFlag()
	{
		EnsureUpdated();
		return secondSelectionFlag || firstSelectionFlag;
	}
	internal bool HasSecondSelectionFlag()
	{
		EnsureUpdated();
		return secondSelectionFlag;
	}
	internal bool HasFirstSelectionFlag()
	{
		EnsureUpdated();
		return firstSelectionFlag;
	}
	internal bool HasSelection()
	{
		EnsureUpdated();
		return Selection() != null && IsSelectionUsable();
	}
	internal bool HasEditableSelection()
	{
		EnsureUpdated();
		return HasSelection() && !contentsProtected;
	}
	internal bool HasSelectedShapes()
	{
		EnsureUpdated();
		return SelectedShapes() != null;
	}
	internal bool CanGroupShapes()
	{
		if (HasSelectedShapes())
		{
			ShapeRangeImpl e = ImplAccess.Of(SelectedShapes());
			// Grouping needs at least two shapes, none protected, and a selection that is not
			// already exactly one group.
			return e.Count > 1 && !e.IsProtected() && !e.IsSingleGroup();
		}
		return false;
	}
	internal bool CanUngroupShapes()
	{
		if (HasSelectedShapes())
		{
			ShapeRangeImpl e = ImplAccess.Of(SelectedShapes());
			return e.HasGroups() && !e.IsProtected();
		}
		return false;
	}
	internal bool HasWorksheet()
	{
		EnsureUpdated();
		return Worksheet() != null;
	}
	internal bool CanEditSheets()
	{
		EnsureUpdated();
		return IsStructureEditable() && !IsEditing();
	}
	internal bool CanDeleteCells()
	{
		EnsureUpdated();
		return HasEditableSelection() && !entireSheet && !IsEditing();
	}
	internal bool CanInsertCellsDown()
	{
		EnsureUpdated();
		return HasEditableSelection() && !entireColumns && !IsEditing() && !IsFilterActive();
	}
	internal bool CanInsertCellsRight()
	{
		EnsureUpdated();
		return HasEditableSelection() && !entireRows && !IsEditing() && !IsFilterActive();
	}
	internal bool CanInsertColumns()
	{
		EnsureUpdated();
		return HasSelection() && allowInsertingColumns && !entireRows && !IsEditing();
	}
	internal bool CanInsertRows()
	{
		EnsureUpdated();
		return HasSelection() && allowInsertingRows && !entireColumns && !IsEditing();
	}
	internal bool CanInsertHyperlink()
	{
		EnsureUpdated();
		return HasSelection() && allowInsertingHyperlinks && !IsEditing();
	}
	internal bool CanFreezeAtActiveCell()
	{
		EnsureUpdated();
		if (HasActiveCell())
		{
			// Row and column are zero-based here, so the active cell at row 0, column 0 has
			// nothing above or to the left to freeze and yields false; row 3, column 0 passes.
			if (activeRow > 0 || activeColumn > 0)
				return !IsEditing();
		}
		return false;
	}
	internal bool HasPlainActiveCell()
	{
		EnsureUpdated();
		return !activeCellHasHyperlink && !activeCellHasValidation;
	}
	internal bool IsEntireColumns()
	{
		EnsureUpdated();
		return entireColumns;
	}
	internal bool IsEntireRows()
	{
		EnsureUpdated();
		return entireRows;
	}
	internal bool IsDrawingObjectsProtected()
	{
		EnsureUpdated();
		return drawingObjectsProtected;
	}
	internal bool IsSingleArea()
	{
		EnsureUpdated();
		return areaCount == 1;
	}
	internal bool IsSingleShape()
	{
		EnsureUpdated();
		return shapeCount == 1;
	}
	internal bool IsDirty()
	{
		// Reads the flag directly without triggering an update.
		return dirty;
	}
	internal bool CanViewWorksheet()
	{
		EnsureUpdated();
		return HasWorksheet() && !IsEditing();
	}
	internal bool CanViewWorkbook()
	{
		EnsureUpdated();
		return HasWorkbook() && !IsEditing();
	}
	internal IRange Selection()
	{
		EnsureUpdated();
		return selection;
	}
	internal bool HasEditableActiveCell()
	{
		EnsureUpdated();
		// True when the active cell carries a hyperlink or a validation, since HasPlainActiveCell
		// is false in exactly those cases.
		return !HasPlainActiveCell() && !IsEditing();
	}
	internal bool IsWindowSplit()
	{
		EnsureUpdated();
		return !IsNotSplit() && !IsEditing();
	}
	internal bool CanUseWorkbook()
	{
		EnsureUpdated();
		return IsStructureEditable() && !IsEditing();
	}
	internal bool CanFormatRows()
	{
		EnsureUpdated();
		return HasSelection() && allowFormattingRows && !IsEditing();
	}
	internal bool CanFormatColumns()
	{
		EnsureUpdated();
		return HasSelection() && allowFormattingColumns && !IsEditing();
	}
	internal bool CanUseSelection()
	{
		EnsureUpdated();
		return HasSelection() && !IsEditing();
	}
	internal bool CanSelectNoEntireColumns()
	{
		EnsureUpdated();
		return HasEditableSelection() && !IsEditing() && !entireColumns;
	}
	internal bool CanSelectNoEntireRows()
	{
		EnsureUpdated();
		return HasEditableSelection() && !IsEditing() && !entireRows;
	}
	internal ShapeSelectionKind CurrentShapeSelectionKind()
	{
		EnsureUpdated();
		return shapeSelectionKind;
	}
	internal IShapeRange SelectedShapes()
	{
		EnsureUpdated();
		return selectedShapes;
	}
	internal ISheet ActiveSheet()
	{
		EnsureUpdated();
		return activeSheet;
	}
	internal bool CanUseWindow()
	{
		EnsureUpdated();
		return HasWindowInfo() && !IsEditing();
	}
	internal bool IsNotSplit()
	{
		EnsureUpdated();
		return splitColumns == 0 && splitRows == 0;
	}
	internal bool CanUnfreezePanes()
	{
		EnsureUpdated();
		// Available only when panes are already frozen, the inverse of CanFreezePanes.
		return !CanFreezePanes() && !IsEditing();
	}
	internal bool CanUnhideSheet()
	{
		EnsureUpdated();
		// hiddenSheet holds the first hidden sheet found by Update, so a non-null value means at
		// least one sheet can be unhidden.
		return hiddenSheet != null && !IsEditing() && IsStructureEditable();
	}
	internal IWorkbook Workbook()
	{
		EnsureUpdated();
		return workbook;
	}
	internal IColors Colors()
	{
		if (!HasWorkbook())
			return null;
		// HasWorkbook refreshes the snapshot first, so Workbook() is non-null here.
		return Workbook().Colors;
	}
	internal IWorksheet Worksheet()
	{
		EnsureUpdated();
		return worksheet;
	}
	internal IWorksheetWindowInfo WindowInfo()
	{
		EnsureUpdated();
		return windowInfo;
	}
	internal bool CanPrintSheet()
	{
		EnsureUpdated();
		return (HasWorksheet() || HasChartSheet()) && !IsEditing();
	}
	internal void Invalidate()
	{
		dirty = true;
	}
	internal bool CanPrint(PrintWhat A_0)
	{
		EnsureUpdated();
		if (IsEditing())
			return false;
		switch (A_0)
		{
		case PrintWhat.Selection:
			// Printing a selection needs a usable cell selection on a worksheet; sheet and
			// workbook printing accept either a worksheet or a chart sheet, and any other
			// PrintWhat value is refused.
			if (!IsSelectionUsable())
				return false;
			return HasWorksheet();
		case PrintWhat.Sheet:
		case PrintWhat.Workbook:
			return HasWorksheet() || HasChartSheet();
		default:
			return false;
		}
	}
	private WorkbookViewContext GetContext()
	{
		return context;
	}
	private SelectionInfo GetSelectionInfo()
	{
		return GetContext().GetSelectionInfo();
	}
	private bool HasChartSheetWindowInfo()
	{
		EnsureUpdated();
		return ChartSheetWindowInfo() != null;
	}
	private bool IsStructureEditable()
	{
		EnsureUpdated();
		return HasWorkbook() && !structureProtected;
	}
	private bool IsEditing()
	{
		return ((IWorkbookViewContext)GetContext()).IsEditing();
	}
	private bool HasWindowInfo()
	{
		EnsureUpdated();
		return WindowInfo() != null;
	}
	private bool HasWorkbook()
	{
		EnsureUpdated();
		return Workbook() != null;
	}
	private bool HasActiveSheet()
	{
		EnsureUpdated();
		return ActiveSheet() != null;
	}
	private bool HasEditableShapes()
	{
		EnsureUpdated();
		return HasSelectedShapes() && !shapesProtected;
	}
	private void EnsureUpdated()
	{
		// Cheap exit when the snapshot is current; only dirty state takes the lock.
		if (!dirty)
			return;
		WorkbookViewContext c = GetContext();
		((IWorkbookViewContext)c).Lock();
		try
		{
			IApplicationObject b = ((IWorkbookViewContext)c).GetApplicationObject();
			if (b != null)
				b.Refresh();
			// Update runs even when the application object is null, which clears every cached
			// reference.
			Update(b);
		}
		finally
		{
			((IWorkbookViewContext)GetContext()).Unlock();
		}
	}
	internal async System.Threading.Tasks.Task<CommandState> RefreshAsync(AsyncCommandScope A_0)
	{
		WorkbookViewContext d = GetContext();
		if (dirty)
		{
			// The refresh is bracketed by Begin(ActionKind.Update) and End on the scope, with End
			// awaited in finally so the scope closes on failure too.
			await TaskRunner.RunInContext(A_0, A_0.Begin(ActionKind.Update));
			try
			{
				IApplicationObject b = ((IWorkbookViewContext)d).GetApplicationObject();
				if (b != null)
					await TaskRunner.RunInContext(A_0, b.RefreshAsync(A_0));
				Update(b);
			}
			finally
			{
				await TaskRunner.RunInContext(A_0, A_0.End());
			}
		}
		// Returns this so callers can await the refresh and then query the state.
		return this;
	}
	private void Update(IApplicationObject A_0)
	{
		if (!dirty)
			return;
		// Cleared first, so a nested EnsureUpdated triggered by queries inside this method returns
		// at once instead of recursing.
		dirty = false;
		if (A_0 != null)
		{
			workbook = A_0.GetWorkbook();
			activeSheet = A_0.GetActiveSheet();
			chartSheet = A_0.GetActiveChartSheet();
			chartSheetWindowInfo = A_0.GetChartSheetWindowInfo();
			worksheet = A_0.GetActiveWorksheet();
			windowInfo = A_0.GetWindowInfo();
			selectedShapes = A_0.GetSelectedShapes();
			// A cell selection and active cell are loaded only when neither shapes are selected
			// nor a chart sheet is active; otherwise they are nulled so range-based commands
			// report unavailable.
			if (selectedShapes == null & chartSheet == null)
			{
				selection = A_0.GetSelection();
				// Mixed lock state (LockedDefined false) counts as locked, so a range containing
				// any locked cell is treated as locked.
				selectionLocked = selection != null && (selection.Locked || !selection.LockedDefined);
				activeCell = A_0.GetActiveCell();
			}
			else
			{
				selection = null;
				selectionLocked = false;
				activeCell = null;
			}
		}
		else
		{
			workbook = null;
			worksheet = null;
			windowInfo = null;
			activeSheet = null;
			chartSheet = null;
			chartSheetWindowInfo = null;
			chart = null;
			selectedShapes = null;
			selection = null;
			selectionLocked = false;
			activeCell = null;
		}
		if (activeCell != null)
		{
			activeRow = activeCell.Row;
			activeColumn = activeCell.Column;
			activeCellLocked = activeCell.Locked;
			activeCellComment = activeCell.Comment;
			activeCellHasHyperlink = CellFeatures.GetHyperlink(activeCell) != null;
			activeCellHasValidation = CellFeatures.GetValidation(activeCell) != null;
		}
		else
		{
			// Zeroing row and column makes CanFreezeAtActiveCell fail when there is no active
			// cell.
			activeRow = (activeColumn = 0);
			activeCellLocked = false;
			activeCellComment = null;
			activeCellHasHyperlink = (activeCellHasValidation = false);
		}
		IProtection protection;
		if (workbook != null)
		{
			structureProtected = workbook.ProtectStructure;
			displayDrawingObjects = workbook.DisplayDrawingObjects;
			ISheets sheets = workbook.Sheets;
			sheetCount = sheets.Count;
			hiddenSheet = null;
			// Stops at the first hidden sheet, because only whether one exists (and which one to
			// offer) matters.
			for (int i = 0; i < sheetCount; i++)
			{
				ISheet sheet = sheets[i];
				if (sheet.Visible == SheetVisibility.Hidden)
				{
					hiddenSheet = sheet;
					break;
				}
			}
		}
		else
		{
			displayDrawingObjects = DisplayDrawingObjects.Hide;
			sheetCount = 0;
			structureProtected = false;
			hiddenSheet = null;
		}
		if (activeSheet != null)
			sheetType = activeSheet.Type;
		else
			sheetType = SheetType.VisualBasicModule;
		// Reset before the chart sheet and worksheet branches so stale protection from the
		// previous snapshot cannot survive; when both a chart sheet and a worksheet are present,
		// the worksheet values assigned later win.
		contentsProtected = false;
		drawingObjectsProtected = false;
		shapesLocked = false;
		if (chartSheet != null)
		{
			IChart sheetChart = chartSheet.Chart;
			if (selectedShapes == null)
			{
				// A chart sheet's chart is exposed only when no shapes on it are selected; a
				// single selected chart shape may set chart again further down.
				chart = sheetChart;
			}
			else
			{
				chart = null;
			}
			shapesProtected = sheetChart.ProtectSelection;
			contentsProtected = chartSheet.ProtectContents;
			drawingObjectsProtected = chartSheet.ProtectDrawingObjects;
			// On a chart sheet, move, size and shape locks all follow content protection.
			chartMoveLocked = (chartSizeLocked = (shapesLocked = contentsProtected));
		}
		else
		{
			chart = null;
			// Without a chart sheet the chart starts locked; the single-chart-shape branch below
			// recomputes these from the chart's own locks.
			chartMoveLocked = (chartSizeLocked = true);
		}
		if (worksheet != null)
		{
			autoFilter = worksheet.AutoFilter;
			filterActive = false;
			if (autoFilter != null)
			{
				IFilters filters = autoFilter.Filters;
				int count = filters.Count;
				// The filter counts as active as soon as any column filter is on.
				for (int j = 0; j < count; j++)
				{
					if (filters[j].On)
					{
						filterActive = true;
						break;
					}
				}
			}
			contentsProtected = worksheet.ProtectContents;
			drawingObjectsProtected = worksheet.ProtectDrawingObjects;
			// Protection options are read only when contents are protected; otherwise every Allow*
			// flag below defaults to true.
			protection = contentsProtected ? worksheet.Protection : null;
		}
		else
		{
			autoFilter = null;
			filterActive = false;
			protection = null;
		}
		if (protection != null)
		{
			// These selection flags must be set before the selection metrics step further down,
			// which calls IsSelectionUsable.
			unrestrictedSelection = worksheet.EnableSelection == EnableSelection.NoRestrictions;
			selectionAllowed = !(worksheet.EnableSelection == EnableSelection.NoSelection);
			// Formatting cells stays allowed under protection if either the protection permits it
			// or the selection is not locked.
			allowFormattingCells = protection.AllowFormattingCells | !selectionLocked;
			allowFormattingColumns = protection.AllowFormattingColumns;
			allowFormattingRows = protection.AllowFormattingRows;
			allowInsertingColumns = protection.AllowInsertingColumns;
			allowInsertingRows = protection.AllowInsertingRows;
			allowInsertingHyperlinks = protection.AllowInsertingHyperlinks;
			allowDeletingColumns = protection.AllowDeletingColumns;
			allowDeletingRows = protection.AllowDeletingRows;
			allowSorting = protection.AllowSorting;
			allowFiltering = protection.AllowFiltering;
		}
		else
		{
			unrestrictedSelection = true;
			selectionAllowed = true;
			allowFormattingCells = true;
			allowFormattingColumns = true;
			allowFormattingRows = true;
			allowInsertingColumns = true;
			allowInsertingRows = true;
			allowInsertingHyperlinks = true;
			allowDeletingColumns = true;
			allowDeletingRows = true;
			allowSorting = true;
			allowFiltering = true;
		}
		if (windowInfo != null)
		{
			freezePanes = windowInfo.FreezePanes;
			splitColumns = windowInfo.SplitColumns;
			splitRows = windowInfo.SplitRows;
		}
		else
		{
			splitRows = (splitColumns = 0);
			freezePanes = false;
		}
		// Area and entire-row/column facts are taken only for a usable selection; otherwise they
		// are zeroed so range commands stay disabled.
		if (selection != null && IsSelectionUsable())
		{
			areaCount = selection.AreaCount;
			entireColumns = selection.IsEntireColumns;
			entireRows = selection.IsEntireRows;
			// A selection that is both entire columns and entire rows covers the whole sheet;
			// CanInsertCells and CanDeleteCells reject it.
			entireSheet = entireColumns & entireRows;
			ImplAccess.Of(selection).GetSelectionFlags(out firstSelectionFlag, out secondSelectionFlag);
		}
		else
		{
			areaCount = 0;
			entireColumns = (entireRows = false);
			entireSheet = false;
			secondSelectionFlag = (firstSelectionFlag = false);
		}
		if (selectedShapes != null)
		{
			shapeCount = selectedShapes.Count;
			// Shapes count as protected only when drawing objects are protected and the shapes are
			// locked or of mixed lock state.
			shapesProtected = drawingObjectsProtected && (selectedShapes.Locked || !selectedShapes.LockedDefined);
			shapeSelectionKind = ShapeSelectionClassifier.Classify(selectedShapes);
			shapesLocked = shapesProtected;
			ChartImpl j;
			// A single selected chart shape gets special handling: selection protection marks the
			// shapes protected, and otherwise the chart becomes the current chart only if its
			// parent object is active.
			if (shapeCount == 1 && selectedShapes[0].HasChart)
			{
				j = selectedShapes[0].Chart as ChartImpl;
				if (j.IsSelectionProtected())
				{
					shapesProtected = true;
				}
				else if (j.GetParentObject().IsActive())
				{
					chart = j;
				}
				// Outside a chart sheet the chart's own position and size locks apply, and content
				// protection locks both.
				if (chartSheet == null)
				{
					chartMoveLocked = contentsProtected || j.IsPositionLocked();
					chartSizeLocked = contentsProtected || j.IsSizeLocked();
				}
				// A move-locked chart also locks the shape, so CanModifyShapes reports false.
				shapesLocked = shapesProtected || chartMoveLocked;
			}
			else if ((j = ((ShapeRangeImpl)selectedShapes).GetFirstChart()) != null)
			{
				// With several shapes, only the first chart among them is checked for selection
				// protection.
				shapesProtected = shapesProtected || j.IsSelectionProtected();
			}
		}
		else
		{
			shapeCount = 0;
			shapesProtected = (shapesLocked = false);
			shapeSelectionKind = ShapeSelectionKind.None;
		}
	}
	[Conditional("DEBUG")]
	private void Validate()
	{
		Validate(chartSheetWindowInfo);
	}
	[Conditional("DEBUG")]
	private void Validate(IChart value)
	{
		WorkbookViewContext c = GetContext();
		c.BeginCheck();
		try
		{
		}
		finally
		{
			c.EndCheck();
		}
	}
	private void Validate(IChartSheetWindowInfo value)
	{
		WorkbookViewContext c = GetContext();
		c.BeginCheck();
		try
		{
		}
		finally
		{
			c.EndCheck();
		}
	}
	[Conditional("DEBUG")]
	private void Validate(IRange value)
	{
		WorkbookViewContext c = GetContext();
		c.BeginCheck();
		try
		{
		}
		finally
		{
			c.EndCheck();
		}
	}
	[Conditional("DEBUG")]
	private void Validate(IShapeRange value)
	{
		WorkbookViewContext c = GetContext();
		c.BeginCheck();
		try
		{
		}
		finally
		{
			c.EndCheck();
		}
	}
	[Conditional("DEBUG")]
	private void Validate(ISheet value)
	{
		WorkbookViewContext c = GetContext();
		c.BeginCheck();
		try
		{
		}
		finally
		{
			c.EndCheck();
		}
	}
	[Conditional("DEBUG")]
	private void Validate(IWorkbook value)
	{
		WorkbookViewContext c = GetContext();
		c.BeginCheck();
		try
		{
		}
		finally
		{
			c.EndCheck();
		}
	}
	[Conditional("DEBUG")]
	private void Validate(IWorksheet value)
	{
		WorkbookViewContext c = GetContext();
		c.BeginCheck();
		try
		{
		}
		finally
		{
			c.EndCheck();
		}
	}
	[Conditional("DEBUG")]
	private void Validate(IWorksheetWindowInfo value)
	{
		WorkbookViewContext c = GetContext();
		c.BeginCheck();
		try
		{
		}
		finally
		{
			c.EndCheck();
		}
	}
}

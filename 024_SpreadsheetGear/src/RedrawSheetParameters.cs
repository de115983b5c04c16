/*
 * Holds the drawing state that one SheetRenderer reuses across sheets, rows and layers. SetWindow
 * binds the host's current worksheet and the given window, then UpdateLayout reads the column span
 * and text angle. BeginRow resets the per-row offsets and the ordinal counter, and Extend grows
 * those offsets as spans are measured. BeginLayer and EndLayer must be called in pairs, because
 * EndLayer only leaves a layer that BeginLayer entered. The scratch CellInfo, TextInfo and
 * BorderInfo objects are handed out cleared, so a caller still holding one loses its contents on
 * the next request.
 */
using System;
using SpreadsheetGear;
using SpreadsheetGear.Advanced.Cells;

internal class RedrawSheetParameters
{
	private readonly SheetRenderer host;

	private readonly EvaluationSettings evalSettings;

	private readonly RenderCache cache;

	private readonly BorderInfo borderInfo;

	private CellInfo cellInfo;

	private TextInfo textInfo;

	private DisplayUnits units;

	private SheetWindow window;

	private WorksheetCore worksheet;

	private IRange cells;

	private IValues values;

	private SheetLayer layer;

	private LayerState state;

	private bool needsRecalc;

	private bool layerEntered;

	private bool usesRowLimit;

	private bool usesColumnLimit;

	private bool hasColumns;

	private bool isAngled;

	private bool isReadOnly;

	private int position;

	private int height;

	private int width;

	private int firstColumn;

	private int lastColumn;

	private int backwardOffset;

	private int forwardOffset;

	/// <summary>
	/// Tangent of the normalized layout angle. UpdateLayout only refreshes it when isAngled is
	/// true, and BeginRow only reads it under that same condition.
	/// </summary>
	private double slope;

	private int startIndex;

	private int endIndex;

	private int ordinal;

	internal DisplayUnits GetUnits()
	{
		return units;
	}

	internal SheetWindow GetWindow()
	{
		return window;
	}

	internal LayerState GetState()
	{
		return state;
	}

	internal bool HasWindow()
	{
		return window != null;
	}

	internal bool HasColumns()
	{
		return hasColumns;
	}

	internal bool IsAngled()
	{
		return isAngled;
	}

	internal bool UsesRowLimit()
	{
		return usesRowLimit;
	}

	internal bool UsesColumnLimit()
	{
		return usesColumnLimit;
	}

	internal bool IsReadOnly()
	{
		return isReadOnly;
	}

	internal bool NeedsRecalc()
	{
		return needsRecalc;
	}

	internal CalcSettings GetSettings()
	{
		return GetEvalContext().GetSettings();
	}

	internal EvaluationSettings GetEvalSettings()
	{
		return evalSettings;
	}

	internal int GetPosition()
	{
		return position;
	}

	internal void SetPosition(int value)
	{
		position = value;
	}

	internal int GetHeight()
	{
		return height;
	}

	internal int GetWidth()
	{
		return width;
	}

	internal SheetRenderer GetHost()
	{
		return host;
	}

	internal EvaluationContext GetEvalContext()
	{
		return GetEvalSettings().GetEvalContext();
	}

	internal WorkbookView GetWorkbookView()
	{
		return GetHost().GetWorkbookView();
	}

	internal int GetStartIndex()
	{
		return startIndex;
	}

	internal int GetEndIndex()
	{
		return endIndex;
	}

	/// <summary>
	/// Post-increment counter: after BeginRow the first call returns 0, the next returns 1, and so
	/// on.
	/// </summary>
	internal int NextOrdinal()
	{
		int result = ordinal;
		ordinal = result + 1;
		return result;
	}

	internal int GetLastColumn()
	{
		return lastColumn;
	}

	internal int GetFirstColumn()
	{
		return firstColumn;
	}

	internal RenderCache GetCache()
	{
		return cache;
	}

	internal int GetForwardOffset()
	{
		return forwardOffset;
	}

	internal int GetBackwardOffset()
	{
		return backwardOffset;
	}

	internal IValues GetValues()
	{
		return values;
	}

	internal SheetLayout GetLayout()
	{
		return GetWorksheet().GetLayout();
	}

	internal WorksheetCore GetWorksheet()
	{
		return worksheet;
	}

	internal IRange GetCells()
	{
		return cells;
	}

	internal RedrawSheetParameters(SheetRenderer renderer)
	{
		host = renderer;
		evalSettings = new EvaluationSettings();
		evalSettings.Initialize(ScaleMode.Default, UnitKind.Points, LayoutMode.Normal);
		cache = new RenderCache();
		borderInfo = new BorderInfo();
	}

	/// <summary>
	/// Leaves the cache and the per-row and per-layer values alone; Reset also empties the cache.
	/// </summary>
	internal void Clear()
	{
		worksheet = null;
		window = null;
		units = null;
		cells = null;
		values = null;
	}

	internal void Reset()
	{
		Clear();
		cache.Clear();
	}

	/// <summary>
	/// Unlike Clear, this keeps the worksheet bound.
	/// </summary>
	internal void ClearWindow()
	{
		window = null;
		units = null;
		cells = null;
		values = null;
	}

	internal int MeasureColumn(int column)
	{
		return GetWorksheet().GetColumnPixels(GetUnits(), column);
	}

	internal int MeasureColumns(int first, int last)
	{
		return GetWorksheet().GetColumnsPixels(GetUnits(), first, last);
	}

	/// <summary>
	/// The budget is the width or height minus the offset already used in that direction. For
	/// example, width 100 and forwardOffset 30 leave 70 pixels for the worksheet's Extend. When the
	/// returned index moves, the reported distance is added to that offset, so repeated calls
	/// shrink the budget until it reaches zero and start comes back unchanged.
	/// </summary>
	internal int Extend(int index, int start, int direction, bool useWidth)
	{
		int num = start;
		int num2 = useWidth ? GetWidth() : GetHeight();
		num2 -= ((direction >= 0) ? forwardOffset : backwardOffset);
		if (num2 > 0)
		{
			int value;
			num = GetWorksheet().Extend(GetUnits(), index, start, direction, num2, out value);
			if (num != start)
			{
				if (direction >= 0)
				{
					forwardOffset += value;
				}
				else
				{
					backwardOffset += value;
				}
			}
		}
		return num;
	}

	/// <summary>
	/// Created lazily and then reused; every call clears and prepares the same instance.
	/// </summary>
	internal CellInfo GetCellInfo()
	{
		if (cellInfo == null)
		{
			cellInfo = new CellInfo();
		}
		cellInfo.Clear();
		cellInfo.Prepare();
		return cellInfo;
	}

	internal TextInfo GetTextInfo()
	{
		if (textInfo == null)
		{
			textInfo = new TextInfo();
		}
		textInfo.Clear();
		textInfo.Prepare();
		return textInfo;
	}

	/// <summary>
	/// Always exists from construction, so only a clear is needed.
	/// </summary>
	internal BorderInfo GetBorderInfo()
	{
		borderInfo.Clear();
		return borderInfo;
	}

	/// <summary>
	/// Drops the instance, so the next GetCellInfo builds a new one.
	/// </summary>
	internal void ReleaseCellInfo()
	{
		cellInfo = null;
	}

	internal void ReleaseTextInfo()
	{
		textInfo = null;
	}

	internal IRange AdjustRange(IRange range)
	{
		return GetWorksheet().AdjustRange(range);
	}

	/// <summary>
	/// This is the only adjust method that tolerates an unbound worksheet; in that case row and
	/// column stay unchanged.
	/// </summary>
	internal void AdjustCell(ref int row, ref int column)
	{
		if (worksheet != null)
		{
			GetWorksheet().AdjustCell(ref row, ref column);
		}
	}

	internal void AdjustCell(ref CellIndex cell)
	{
		GetWorksheet().AdjustCell(ref cell);
	}

	internal bool IsCellHidden(int row, int column)
	{
		return GetWorksheet().IsCellHidden(row, column);
	}

	internal bool RowsHaveContent()
	{
		RunList runs = GetWorkbookView().RowRuns();
		// Checks content from the first to the last row run, across columns 0 through the fixed
		// upper column bound.
		return GetWorksheet().HasContent(runs.GetFirst(), 0, runs.GetLast(), 16383);
	}

	internal void SetWindow(SheetWindow sheetWindow)
	{
		window = sheetWindow;
		if (window != null)
		{
			units = window.GetUnits();
			state = window.GetState(GetHost().GetActiveLayer());
			// The sheet counts as read-only if either selecting or editing is disallowed.
			isReadOnly = (!window.CanSelect() || !window.CanEdit());
		}
		else
		{
			isReadOnly = false;
			state = LayerState.None;
		}
		// The worksheet is bound from the host even when no window is given.
		worksheet = GetHost().GetWorksheet();
		cells = worksheet.Cells;
		values = worksheet;
		usesRowLimit = GetHost().GetOptions().LimitsRows();
		usesColumnLimit = GetHost().GetOptions().LimitsColumns();
		// The cache is cleared before it takes the new state.
		cache.Clear();
		cache.SetState(state);
	}

	internal void UpdateLayout()
	{
		RunList runs = GetWorkbookView().ColumnRuns();
		int angle = GetLayout().GetAngle();
		firstColumn = runs.GetFirst();
		lastColumn = runs.GetLast();
		hasColumns = !runs.IsEmpty();
		// Only angles strictly between -90 and 90, excluding 0, count as angled: 45 does, while 0
		// and 90 do not.
		isAngled = (angle != 0 && angle > -90 && angle < 90);
		if (isAngled)
		{
			double radians = AngleMath.ToRadians(Angles.Normalize(angle));
			slope = Math.Tan(radians);
		}
		if (HasWindow())
		{
			height = units.ToPixels(5400.0);
		}
		else
		{
			// Without a window the height is 0, so a height-based Extend has no budget and returns
			// its start.
			height = 0;
		}
	}

	internal void BeginRow(int start, int end, int extent)
	{
		if (IsAngled())
		{
			// For example, a slope of 0.5 with extent 100 gives a width of 200.
			width = (int)((double)extent / slope);
		}
		else
		{
			width = 0;
		}
		// Zeroing both offsets gives each row a full Extend budget in both directions.
		backwardOffset = (forwardOffset = 0);
		startIndex = start;
		endIndex = end;
		ordinal = 0;
	}

	internal void BeginLayer(SheetLayer sheetLayer)
	{
		layer = sheetLayer;
		state = GetWindow().GetState(layer);
		cache.SetState(state);
		// A recalc is needed when it is forced or when this layer's key is dirty; the layer is
		// entered for a recalc or when its state is Active.
		needsRecalc = (GetEvalContext().ForcesRecalc() || GetSettings().IsDirty(layer.GetKey()));
		layerEntered = (needsRecalc || state == LayerState.Active);
		if (layerEntered)
		{
			layer.Enter(GetWindow(), true);
		}
	}

	/// <summary>
	/// Leaves the layer only if BeginLayer entered it, then clears all per-layer values.
	/// </summary>
	internal void EndLayer()
	{
		if (layerEntered)
		{
			layer.Leave(GetWindow(), true);
		}
		layer = null;
		state = LayerState.None;
		needsRecalc = false;
		layerEntered = false;
	}
}

/*
 * Lays out one grid pane as two run lists, one for rows and one for columns, where each run pairs
 * a cell index with its pixel size, and maps between cell indexes and pixel rectangles in
 * scroll-area and pane coordinates. Scrolling happens in two phases. RequestScroll records a
 * pending request on the owner's ScrollRequest. ApplyScroll later consumes it under a sheet lock:
 * it rebuilds the runs through BuildRuns, updates the scroll area and visible sizes, records
 * changed regions in PaneChanges and writes the new top row or left column back to the GridView.
 * Hit testing, bounds and visibility queries read the runs left by the last applied scroll.
 */
using System;
using SpreadsheetGear;
internal class PaneLayout
{
	internal enum Orientation
	{
		Content,
		Pane
	}
	/// <summary>
	/// Pixel width of the cell area actually shown. BuildRuns sets it to the built extent or caps
	/// it at the available width, and a column Reset zeroes it.
	/// </summary>
	private int visibleWidth;
	private int visibleHeight;
	/// <summary>
	/// Rows currently laid out, in display order. A run's pixel offset is the sum of the sizes of
	/// the runs before it, which is how the lookups below walk this list.
	/// </summary>
	private CellRun.RunList rowRuns;
	private CellRun.RunList columnRuns;
	/// <summary>
	/// Gathers the invalidated rectangles and the per-axis shift, start, count and index range that
	/// BuildRuns produces. RequestScroll clears it before recording a new request.
	/// </summary>
	private PaneChanges changes;
	private const int DefaultExtent = 10;
	/// <summary>
	/// Supplies the pane origin, available and reserved sizes, client-to-pane conversion, cell
	/// bounds and the shared pending scroll request.
	/// </summary>
	internal readonly GridPaneHost owner;
	/// <summary>
	/// X and Y are the scroll origin of the cell area. Width and Height hold the full extent of the
	/// built runs, which can exceed the visible size when the last cell is only partly shown.
	/// </summary>
	private GridRect scrollArea = GridRect.Empty;
	internal PaneLayout(GridPaneHost owner)
	{
		this.owner = owner;
		// Both run lists start empty, created with 0 as their index argument. The boolean selects
		// the row list.
		this.rowRuns = new CellRun.RunList(this, 0, true);
		this.columnRuns = new CellRun.RunList(this, 0, false);
		this.changes = new PaneChanges(this);
	}
	internal GridRect ScrollArea()
	{
		return scrollArea;
	}
	internal int ScrollLeft()
	{
		return scrollArea.X();
	}
	internal int ScrollTop()
	{
		return scrollArea.Y();
	}
	internal int VisibleWidth()
	{
		return visibleWidth;
	}
	internal int ScrollWidth()
	{
		return scrollArea.Width();
	}
	internal int VisibleHeight()
	{
		return visibleHeight;
	}
	internal int ScrollHeight()
	{
		return scrollArea.Height();
	}
	/// <summary>
	/// Visible edges add the shown size to the scroll origin, while the Scroll edges below add the
	/// full built extent. The two differ only when BuildRuns capped the visible size.
	/// </summary>
	internal int VisibleBottom()
	{
		return scrollArea.Y() + this.VisibleHeight();
	}
	internal int VisibleRight()
	{
		return scrollArea.X() + this.VisibleWidth();
	}
	internal int ScrollBottom()
	{
		return scrollArea.Y() + this.ScrollHeight();
	}
	internal int ScrollRight()
	{
		return scrollArea.X() + this.ScrollWidth();
	}
	internal GridRect PaneBounds()
	{
		return new GridRect(this.OriginX(), this.OriginY(), this.PaneWidth(), this.PaneHeight());
	}
	internal int OriginX()
	{
		return owner.OriginX();
	}
	internal int OriginY()
	{
		return owner.OriginY();
	}
	internal int HeaderWidth()
	{
		return this.View().HeaderWidth();
	}
	internal int HeaderHeight()
	{
		return this.View().HeaderHeight();
	}
	/// <summary>
	/// Pane sizes include the header strip on top of the shown cell size.
	/// </summary>
	internal int PaneWidth()
	{
		return this.VisibleWidth() + this.HeaderWidth();
	}
	internal int PaneHeight()
	{
		return this.VisibleHeight() + this.HeaderHeight();
	}
	internal int PaneBottom()
	{
		return this.OriginY() + this.PaneHeight();
	}
	internal int PaneRight()
	{
		return this.OriginX() + this.PaneWidth();
	}
	/// <summary>
	/// Content sizes add the header to the full built extent rather than to the visible one.
	/// </summary>
	internal int ContentHeight()
	{
		return this.ScrollHeight() + this.HeaderHeight();
	}
	internal int ContentWidth()
	{
		return this.ScrollWidth() + this.HeaderWidth();
	}
	internal int ContentBottom()
	{
		return this.OriginY() + this.ContentHeight();
	}
	internal int ContentRight()
	{
		return this.OriginX() + this.ContentWidth();
	}
	/// <summary>
	/// Half-open test in scroll coordinates, bounded by the visible extent, not the full one.
	/// </summary>
	internal bool ContainsScrollPoint(int x, int y)
	{
		return y >= this.ScrollTop() && y < this.VisibleBottom() && x >= this.ScrollLeft() && x < this.VisibleRight();
	}
	internal bool ContainsPanePoint(int x, int y)
	{
		return y >= this.OriginY() && y < this.PaneBottom() && x >= this.OriginX() && x < this.PaneRight();
	}
	internal CellRun.RunList ColumnRuns()
	{
		return this.columnRuns;
	}
	internal CellRun.RunList RowRuns()
	{
		return this.rowRuns;
	}
	/// <summary>
	/// Index of the first row held by the run list. The OrEnd helpers treat a negative result as
	/// absent and fall back to the view's TopRow.
	/// </summary>
	internal int RowRunTotal()
	{
		return this.rowRuns.FirstIndex();
	}
	internal bool HasAnyRuns()
	{
		return this.rowRuns.IsEmpty() || this.columnRuns.IsEmpty();
	}
	/// <summary>
	/// Starts the offset at the header height and tests it before adding each run's size. It
	/// returns the first run reached while the offset is nonnegative, or -1 when the list is empty
	/// or the offset never becomes nonnegative.
	/// </summary>
	internal int FindRowRunStart()
	{
		int offset = this.HeaderHeight();
		CellRun.RunList runs = this.rowRuns;
		for (int i = 0; i < runs.Count(); i++)
		{
			CellRun run = runs.ItemAt(i);
			int index = run.Index();
			int size = run.Size();
			if (offset >= 0)
			{
				return index;
			}
			offset += size;
		}
		return -1;
	}
	/// <summary>
	/// Adds each run's size before testing, so it returns the first run whose far edge lies past
	/// zero. It returns -1 when no run does, for example when the list is empty.
	/// </summary>
	internal int FindRowRunEnd()
	{
		int offset = this.HeaderHeight();
		CellRun.RunList runs = this.rowRuns;
		for (int i = 0; i < runs.Count(); i++)
		{
			CellRun run = runs.ItemAt(i);
			int index = run.Index();
			int size = run.Size();
			offset += size;
			if (offset > 0)
			{
				return index;
			}
		}
		return -1;
	}
	internal int FirstRowSelectionOrEnd()
	{
		int index = this.RowRunTotal();
		if (index >= 0)
		{
			return index;
		}
		return this.View().TopRow();
	}
	internal int FirstRowRunStartOrEnd()
	{
		int index = this.FindRowRunStart();
		if (index >= 0)
		{
			return index;
		}
		return this.View().TopRow();
	}
	internal int ColumnRunTotal()
	{
		return this.columnRuns.FirstIndex();
	}
	internal int FindColumnRunStart()
	{
		int offset = this.HeaderWidth();
		CellRun.RunList runs = this.columnRuns;
		for (int i = 0; i < runs.Count(); i++)
		{
			CellRun run = runs.ItemAt(i);
			int index = run.Index();
			int size = run.Size();
			if (offset >= 0)
			{
				return index;
			}
			offset += size;
		}
		return -1;
	}
	internal int FindColumnRunEnd()
	{
		int offset = this.HeaderWidth();
		CellRun.RunList runs = this.columnRuns;
		for (int i = 0; i < runs.Count(); i++)
		{
			CellRun run = runs.ItemAt(i);
			int index = run.Index();
			int size = run.Size();
			offset += size;
			if (offset > 0)
			{
				return index;
			}
		}
		return -1;
	}
	internal int FirstColumnSelectionOrEnd()
	{
		int index = this.ColumnRunTotal();
		if (index >= 0)
		{
			return index;
		}
		return this.View().LeftColumn();
	}
	internal int FirstColumnRunStartOrEnd()
	{
		int index = this.FindColumnRunStart();
		if (index >= 0)
		{
			return index;
		}
		return this.View().LeftColumn();
	}
	internal int LastRowIndex()
	{
		return this.rowRuns.LastIndex();
	}
	internal int LastRowOrTop()
	{
		int index = this.LastRowIndex();
		if (index >= 0)
		{
			return index;
		}
		return this.View().TopRow();
	}
	internal int LastFullRowIndex()
	{
		return this.rowRuns.LastFullIndex();
	}
	internal int LastRowRunEndOrTop()
	{
		int index = this.FindLastRowRunEnd();
		if (index >= 0)
		{
			return index;
		}
		return this.View().TopRow();
	}
	/// <summary>
	/// Walks from the last run backward, starting from content height minus the owner's reserved
	/// height, and tests before subtracting. With 90 remaining and trailing sizes 40, 40, 40, 40
	/// the remainder goes 50, 10, -30, and the fourth run from the end is returned. It returns -1
	/// if the runs never use up the remainder.
	/// </summary>
	internal int FindLastRowRunStart()
	{
		int result = -1;
		int remaining = this.ContentHeight() - this.owner.ReservedHeight();
		for (int i = this.rowRuns.Count(); i-- != 0;)
		{
			CellRun run = this.rowRuns.ItemAt(i);
			int index = run.Index();
			int size = run.Size();
			if (remaining <= 0)
			{
				result = index;
				break;
			}
			remaining -= size;
		}
		return result;
	}
	/// <summary>
	/// Same backward walk, but it subtracts before testing and needs a strictly negative remainder.
	/// With 90 remaining and trailing sizes 40, 40, 40 it stops at the third run from the end, one
	/// run later than FindLastRowRunStart would.
	/// </summary>
	internal int FindLastRowRunEnd()
	{
		int result = -1;
		int remaining = this.ContentHeight() - this.owner.ReservedHeight();
		for (int i = this.rowRuns.Count(); i-- != 0;)
		{
			CellRun run = this.rowRuns.ItemAt(i);
			int index = run.Index();
			int size = run.Size();
			remaining -= size;
			if (remaining < 0)
			{
				result = index;
				break;
			}
		}
		return result;
	}
	internal int LastRowRunStartOrTop()
	{
		int index = this.FindLastRowRunStart();
		if (index >= 0)
		{
			return index;
		}
		return this.View().TopRow();
	}
	internal int LastColumnIndex()
	{
		return this.columnRuns.LastIndex();
	}
	internal int LastColumnOrLeft()
	{
		int index = this.LastColumnIndex();
		if (index >= 0)
		{
			return index;
		}
		return this.View().LeftColumn();
	}
	internal int LastFullColumnIndex()
	{
		return this.columnRuns.LastFullIndex();
	}
	/// <summary>
	/// Column counterpart of FindLastRowRunStart, using content width minus the owner's reserved
	/// width.
	/// </summary>
	internal int FindLastColumnRunStart()
	{
		int result = -1;
		int remaining = this.ContentWidth() - this.owner.ReservedWidth();
		for (int i = this.columnRuns.Count(); i-- != 0;)
		{
			CellRun run = this.columnRuns.ItemAt(i);
			int index = run.Index();
			int size = run.Size();
			if (remaining <= 0)
			{
				result = index;
				break;
			}
			remaining -= size;
		}
		return result;
	}
	/// <summary>
	/// Column counterpart of FindLastRowRunEnd.
	/// </summary>
	internal int FindLastColumnRunEnd()
	{
		int result = -1;
		int remaining = this.ContentWidth() - this.owner.ReservedWidth();
		for (int i = this.columnRuns.Count(); i-- != 0;)
		{
			CellRun run = this.columnRuns.ItemAt(i);
			int index = run.Index();
			int size = run.Size();
			remaining -= size;
			if (remaining < 0)
			{
				result = index;
				break;
			}
		}
		return result;
	}
	internal int LastColumnRunEndOrLeft()
	{
		int index = this.FindLastColumnRunEnd();
		if (index >= 0)
		{
			return index;
		}
		return this.View().LeftColumn();
	}
	internal int LastColumnRunStartOrLeft()
	{
		int index = this.FindLastColumnRunStart();
		if (index >= 0)
		{
			return index;
		}
		return this.View().LeftColumn();
	}
	internal ScrollRequest PendingScroll()
	{
		return this.owner.PendingScroll();
	}
	internal PaneChanges Changes()
	{
		return this.changes;
	}
	internal GridView View()
	{
		return this.owner.View();
	}
	internal IWorksheet Worksheet()
	{
		return this.View().Worksheet();
	}
	internal SheetModel Model()
	{
		return (SheetModel)this.Worksheet();
	}
	/// <summary>
	/// Fills cells only when both lists hold runs and reports false otherwise, leaving cells
	/// untouched. Pane orientation uses the header- and reserve-adjusted searches, while Content
	/// uses the raw first and last run indexes.
	/// </summary>
	internal bool GetVisibleCells(ref CellIndex cells, PaneLayout.Orientation orientation)
	{
		if (!this.columnRuns.IsEmpty() && !this.rowRuns.IsEmpty())
		{
			if (orientation == PaneLayout.Orientation.Pane)
			{
				cells.SetFirstRow(this.FindRowRunEnd());
				cells.SetFirstColumn(this.FindColumnRunEnd());
				cells.SetLastRow(this.FindLastRowRunEnd());
				cells.SetLastColumn(this.FindLastColumnRunEnd());
			}
			else
			{
				cells.SetFirstRow(this.RowRunTotal());
				cells.SetFirstColumn(this.ColumnRunTotal());
				cells.SetLastRow(this.LastRowIndex());
				cells.SetLastColumn(this.LastColumnIndex());
			}
			return true;
		}
		return false;
	}
	/// <summary>
	/// Converts counts to inclusive ends: a range at row 4 with 3 rows covers rows 4 to 6.
	/// </summary>
	internal GridRect GetBounds(IRange range, bool measure, PaneLayout.Orientation orientation)
	{
		return this.GetBounds(range.Row, range.Column, range.Row + range.RowCount - 1, range.Column + range.ColumnCount - 1, measure, orientation);
	}
	internal GridRect GetBounds(CellIndex cells, bool measure, PaneLayout.Orientation orientation)
	{
		return this.GetBounds(cells.FirstRow(), cells.FirstColumn(), cells.LastRow(), cells.LastColumn(), measure, orientation);
	}
	internal GridRect GetBounds(CellRef cell, bool measure, PaneLayout.Orientation orientation)
	{
		return this.GetBounds(cell.Row(), cell.Column(), cell.Row(), cell.Column(), measure, orientation);
	}
	/// <summary>
	/// Returns the pixel rectangle of an inclusive cell block by walking the runs and accumulating
	/// offsets from the scroll origin (Content) or from below the pane header (Pane). Parts outside
	/// the runs are sized from the model when measure is set, otherwise with a fixed 10-pixel
	/// estimate. Example: top 20 and runs row 5 = 20, row 6 = 20; for row 6 the first run pushes
	/// top to 40, and the second sets top 40 and bottom 60, giving height 20.
	/// </summary>
	internal GridRect GetBounds(int firstRow, int firstColumn, int lastRow, int lastColumn, bool measure, PaneLayout.Orientation orientation)
	{
		// Without measuring, a block outside the built runs gets an empty rectangle rather than an
		// estimate.
		if (!measure && (!this.RowsVisible(firstRow, lastRow, orientation) || !this.ColumnsVisible(firstColumn, lastColumn, orientation)))
		{
			return GridRect.Empty;
		}
		// The view lock is taken only when the model will be queried, and the finally block
		// releases it only in that case.
		SheetLock sheetLock = measure ? this.View().EnterLock() : null;
		GridRect result;
		try
		{
			int left = this.ScrollLeft();
			int top = this.ScrollTop();
			if (orientation == PaneLayout.Orientation.Pane)
			{
				left = this.OriginX() + this.HeaderWidth();
				top = this.OriginY() + this.HeaderHeight();
			}
			int right = left;
			int columnOffset = left;
			int bottom = top;
			int rowOffset = top;
			int firstRunRow = this.RowRunTotal();
			int lastRunRow = this.LastRowIndex();
			// Rows above the first run are placed above the start by their measured total height,
			// or by 10 pixels.
			if (firstRow < firstRunRow)
			{
				if (measure)
				{
					top -= this.Model().RowsHeight(sheetLock, firstRow, firstRunRow - 1);
				}
				else
				{
					top -= 10;
				}
			}
			// When measuring a block that ends before the runs, its height comes straight from the
			// model and the run walk is skipped.
			if (lastRow < firstRunRow && measure)
			{
				bottom = top + this.Model().RowsHeight(sheetLock, firstRow, lastRow);
			}
			else
			{
				// Default bottom if the walk never meets lastRow: the full built extent's bottom.
				bottom = ((orientation == PaneLayout.Orientation.Content) ? this.ScrollBottom() : this.ContentBottom());
				for (int i = 0; i < this.rowRuns.Count(); i++)
				{
					CellRun run = this.rowRuns.ItemAt(i);
					int index = run.Index();
					int size = run.Size();
					int runEnd = rowOffset + size;
					// A run before firstRow moves top to that run's end. The run equal to firstRow
					// sets top to its start. Reaching lastRow, or passing it, fixes bottom and
					// stops.
					if (firstRow == index)
					{
						top = rowOffset;
					}
					else if (firstRow > index)
					{
						top = runEnd;
					}
					if (lastRow == index)
					{
						bottom = runEnd;
						break;
					}
					if (lastRow < index)
					{
						bottom = rowOffset;
						break;
					}
					rowOffset += size;
				}
				// A block starting more than one row past the last run is measured from rowOffset,
				// which is then the end of all runs, across the gap rows and then the block
				// itself.
				if (firstRow > lastRunRow + 1 && measure)
				{
					top = rowOffset + this.Model().RowsHeight(sheetLock, lastRunRow + 1, firstRow - 1);
					bottom = top + this.Model().RowsHeight(sheetLock, firstRow, lastRow);
				}
				else if (lastRow > lastRunRow)
				{
					if (measure)
					{
						bottom = rowOffset + this.Model().RowsHeight(sheetLock, lastRunRow + 1, lastRow);
					}
					else
					{
						bottom = rowOffset + 10;
					}
				}
			}
			// Columns repeat the row logic along the horizontal axis.
			int firstRunColumn = this.ColumnRunTotal();
			int lastRunColumn = this.LastColumnIndex();
			if (firstColumn < firstRunColumn)
			{
				if (measure)
				{
					left = left - this.Model().ColumnsWidth(sheetLock, firstColumn, firstRunColumn - 1);
				}
				else
				{
					left -= 10;
				}
			}
			if (lastColumn < firstRunColumn && measure)
			{
				right = left + this.Model().ColumnsWidth(sheetLock, firstColumn, lastColumn);
			}
			else
			{
				right = ((orientation == PaneLayout.Orientation.Content) ? this.ScrollRight() : this.ContentRight());
				for (int j = 0; j < this.columnRuns.Count(); j++)
				{
					CellRun run = this.columnRuns.ItemAt(j);
					int index = run.Index();
					int size = run.Size();
					int runEnd = columnOffset + size;
					if (firstColumn == index)
					{
						left = columnOffset;
					}
					else if (firstColumn > index)
					{
						left = runEnd;
					}
					if (lastColumn == index)
					{
						right = runEnd;
						break;
					}
					if (lastColumn < index)
					{
						right = columnOffset;
						break;
					}
					columnOffset += size;
				}
				if (firstColumn > lastRunColumn + 1 && measure)
				{
					left = columnOffset + this.Model().ColumnsWidth(sheetLock, lastRunColumn + 1, firstColumn - 1);
					right = left + this.Model().ColumnsWidth(sheetLock, firstColumn, lastColumn);
				}
				else if (lastColumn > lastRunColumn)
				{
					if (measure)
					{
						right = columnOffset + this.Model().ColumnsWidth(sheetLock, lastRunColumn + 1, lastColumn);
					}
					else
					{
						right = columnOffset + 10;
					}
				}
			}
			// Width and height come from the edges, so an estimated or clipped edge can yield a
			// zero or negative size.
			result = new GridRect(left, top, right - left, bottom - top);
		}
		finally
		{
			if (sheetLock != null)
			{
				this.View().ExitLock();
			}
		}
		return result;
	}
	internal bool IsVisible(IRange range, PaneLayout.Orientation orientation)
	{
		return this.IsVisible(range.Row, range.Column, range.Row + range.RowCount - 1, range.Column + range.ColumnCount - 1, orientation);
	}
	internal bool IsVisible(int firstRow, int firstColumn, int lastRow, int lastColumn, PaneLayout.Orientation orientation)
	{
		return this.RowsVisible(firstRow, lastRow, orientation) && this.ColumnsVisible(firstColumn, lastColumn, orientation);
	}
	/// <summary>
	/// Interval overlap test: the block and the run span share at least one index. Pane orientation
	/// uses the adjusted first and last runs.
	/// </summary>
	internal bool RowsVisible(int firstRow, int lastRow, PaneLayout.Orientation orientation)
	{
		if (orientation == PaneLayout.Orientation.Content)
		{
			return this.RowRunTotal() <= lastRow && this.LastRowIndex() >= firstRow;
		}
		return this.FindRowRunEnd() <= lastRow && this.FindLastRowRunEnd() >= firstRow;
	}
	internal bool ColumnsVisible(int firstColumn, int lastColumn, PaneLayout.Orientation orientation)
	{
		if (orientation == PaneLayout.Orientation.Content)
		{
			return this.ColumnRunTotal() <= lastColumn && this.LastColumnIndex() >= firstColumn;
		}
		return this.FindColumnRunEnd() <= lastColumn && this.FindLastColumnRunEnd() >= firstColumn;
	}
	/// <summary>
	/// expand widens the rows by one on each side, clamped to 0 and 1048575. On overlap, rows are
	/// clipped to the run span and the columns are replaced by the whole column run span before
	/// being added.
	/// </summary>
	internal bool CollectVisibleRange(RangeCollector ranges, int firstRow, int firstColumn, int lastRow, int lastColumn, bool expand)
	{
		if (expand)
		{
			firstRow = Math.Max(0, firstRow - 1);
			lastRow = Math.Min(1048575, lastRow + 1);
		}
		if (this.IsVisible(firstRow, firstColumn, lastRow, lastColumn, PaneLayout.Orientation.Content))
		{
			firstRow = Math.Max(firstRow, this.RowRunTotal());
			lastRow = Math.Min(lastRow, this.LastRowIndex());
			firstColumn = this.ColumnRunTotal();
			lastColumn = this.LastColumnIndex();
			ranges.Add(firstRow, firstColumn, lastRow, lastColumn);
			return true;
		}
		return false;
	}
	/// <summary>
	/// Adds the overlapping rows across columns 0 to 16383. It requires at least one column run.
	/// </summary>
	internal void CollectVisibleRows(RangeCollector ranges, int firstRow, int lastRow)
	{
		if (!this.ColumnRuns().IsEmpty() && this.RowsVisible(firstRow, lastRow, PaneLayout.Orientation.Content))
		{
			firstRow = Math.Max(firstRow, this.RowRunTotal());
			lastRow = Math.Min(lastRow, this.LastRowIndex());
			ranges.AddRows(firstRow, 0, lastRow, 16383);
		}
	}
	/// <summary>
	/// Compares each built run's size with the model's current row height and returns true at the
	/// first mismatch. It returns false when there are no runs.
	/// </summary>
	internal bool RowSizesChanged(SheetLock sheetLock)
	{
		SheetModel model = this.Model();
		for (int i = 0; i < this.rowRuns.Count(); i++)
		{
			CellRun run = this.rowRuns.ItemAt(i);
			int index = run.Index();
			int size = run.Size();
			if (model.RowHeight(sheetLock, index) != size)
			{
				return true;
			}
		}
		return false;
	}
	internal CellRef CellAtPanePoint(int x, int y)
	{
		GridRect cell;
		return this.CellAtPanePoint(x, y, out cell);
	}
	/// <summary>
	/// Hit-tests in pane coordinates, then shifts the found rectangle back by the conversion offset
	/// so it is in client coordinates.
	/// </summary>
	internal CellRef CellAtClientPoint(int x, int y, out GridRect cell)
	{
		int paneX = this.owner.ToPaneX(x);
		int paneY = this.owner.ToPaneY(y);
		CellRef result = this.CellAtPanePoint(paneX, paneY, out cell);
		cell.SetX(cell.X() - (paneX - x));
		cell.SetY(cell.Y() - (paneY - y));
		return result;
	}
	internal CellRef CellAtClientPoint(int x, int y)
	{
		GridRect cell;
		return this.CellAtClientPoint(x, y, out cell);
	}
	/// <summary>
	/// Outside the pane's top or left, it falls back to the first run helpers. Otherwise it walks
	/// the runs from below the header with inclusive bounds, so a point on a shared edge belongs to
	/// the earlier run. When no run matches, the trailing-run fallback is used and that axis of
	/// cell stays as GridRect.Empty set it.
	/// </summary>
	internal CellRef CellAtPanePoint(int x, int y, out GridRect cell)
	{
		cell = GridRect.Empty;
		int top = this.OriginY();
		int row;
		if (y < top)
		{
			row = this.FirstRowRunStartOrEnd();
		}
		else
		{
			top += this.HeaderHeight();
			row = this.LastRowRunEndOrTop();
			for (int j = 0; j < this.rowRuns.Count(); j++)
			{
				CellRun run = this.rowRuns.ItemAt(j);
				int size = run.Size();
				int bottom = top + size;
				if (y >= top && y <= bottom)
				{
					row = run.Index();
					cell.SetY(top);
					cell.SetHeight(size);
					break;
				}
				top += size;
			}
		}
		int left = this.OriginX();
		int column;
		if (x < left)
		{
			column = this.FirstColumnRunStartOrEnd();
		}
		else
		{
			left += this.HeaderWidth();
			column = this.LastColumnRunEndOrLeft();
			for (int k = 0; k < this.columnRuns.Count(); k++)
			{
				CellRun run = this.columnRuns.ItemAt(k);
				int size = run.Size();
				int right = left + size;
				if (x >= left && x <= right)
				{
					column = run.Index();
					cell.SetX(left);
					cell.SetWidth(size);
					break;
				}
				left += size;
			}
		}
		return new CellRef(row, column);
	}
	/// <summary>
	/// Turns a scroll intent into a pending request without changing layout. partial picks the
	/// header-adjusted first run instead of the raw first run as the current position. Rows are
	/// handled when there are runs or available height. Columns are handled only when rows is
	/// false.
	/// </summary>
	internal void RequestScroll(bool rows, Direction direction, bool toEnd, int amount, bool partial)
	{
		// Any changes from an earlier request are discarded before the new request is recorded.
		this.changes.Clear();
		if (rows)
		{
			if (!this.rowRuns.IsEmpty() || this.owner.AvailableHeight() > 0)
			{
				int current = partial ? this.FirstRowRunStartOrEnd() : this.FirstRowSelectionOrEnd();
				int last = this.LastRowOrTop();
				// Absolute targets become relative moves. With current 10 and amount 4 the result
				// is Backward by 6. With amount 15 it is Forward by 5.
				if (direction == Direction.Absolute)
				{
					if (amount < current)
					{
						direction = Direction.Backward;
						amount = current - amount;
					}
					else
					{
						amount -= current;
						direction = Direction.Forward;
					}
				}
				if (direction == Direction.Forward)
				{
					int maxRow = this.View().MaxRow();
					if (current < maxRow)
					{
						int target = current + amount;
						// A target past the last built row cannot be reached by shifting runs, so
						// it becomes a JumpTo. toEnd jumps to the last built row.
						if (target > last)
						{
							this.PendingScroll().Request(this, ScrollKind.JumpTo, true, target, partial);
						}
						else if (toEnd)
						{
							this.PendingScroll().Request(this, ScrollKind.JumpTo, true, last, partial);
						}
						else
						{
							this.PendingScroll().Request(this, ScrollKind.Forward, true, target, partial);
						}
					}
				}
				else if (direction == Direction.Backward)
				{
					int minRow = this.View().MinRow();
					if (current > minRow)
					{
						// Searches for a visible row before start. With current 10 and amount 3,
						// start is 8 and the search begins at row 7. The minRow + 1 floor keeps
						// the search at or above minRow.
						int start = Math.Max(current - amount + 1, minRow + 1);
						SheetLock sheetLock = this.View().EnterLock();
						try
						{
							CellRun run = this.PreviousRowRun(sheetLock, start);
							// If nothing visible lies before start, the first visible row after
							// minRow is used, but only if it is still before the current row.
							if (run == null)
							{
								CellRun next = this.NextRowRun(sheetLock, minRow);
								if (next != null && next.Index() < current)
								{
									run = next;
								}
							}
							if (run != null)
							{
								int index = run.Index();
								if (index >= minRow)
								{
									// toEnd backs up from the found row as far as rows still fit
									// in the available height, so that row ends up last in the
									// pane.
									if (toEnd)
									{
										int firstRow = this.FirstRowFitting(sheetLock, index);
										this.PendingScroll().Request(this, ScrollKind.JumpTo, true, firstRow, partial);
									}
									else if (current == last)
									{
										this.PendingScroll().Request(this, ScrollKind.JumpTo, true, index, partial);
									}
									else
									{
										this.PendingScroll().Request(this, ScrollKind.Backward, true, index, partial);
									}
								}
							}
						}
						finally
						{
							this.View().ExitLock();
						}
					}
				}
				else
				{
					// Any other direction asks for a Reset, or else a full Rebuild, from index 0.
					this.PendingScroll().Request(this, (direction == Direction.Reset) ? ScrollKind.Reset : ScrollKind.Rebuild, true, 0, partial);
				}
			}
		}
		if (!rows && (!this.columnRuns.IsEmpty() || this.owner.AvailableWidth() > 0))
		{
			int current = partial ? this.FirstColumnRunStartOrEnd() : this.FirstColumnSelectionOrEnd();
			int last = this.LastColumnOrLeft();
			if (direction == Direction.Absolute)
			{
				if (amount < current)
				{
					direction = Direction.Backward;
					amount = current - amount;
				}
				else
				{
					amount -= current;
					direction = Direction.Forward;
				}
			}
			if (direction == Direction.Forward)
			{
				int maxColumn = this.View().MaxColumn();
				if (current < maxColumn)
				{
					int target = current + amount;
					if (target > last)
					{
						this.PendingScroll().Request(this, ScrollKind.JumpTo, false, target, partial);
					}
					else if (toEnd)
					{
						this.PendingScroll().Request(this, ScrollKind.JumpTo, false, last, partial);
					}
					else
					{
						this.PendingScroll().Request(this, ScrollKind.Forward, false, target, partial);
					}
				}
			}
			else if (direction == Direction.Backward)
			{
				int minColumn = this.View().MinColumn();
				if (current > minColumn)
				{
					int start = Math.Max(current - amount + 1, minColumn + 1);
					SheetLock sheetLock = this.View().EnterLock();
					try
					{
						CellRun run = this.PreviousColumnRun(sheetLock, start);
						if (run == null)
						{
							CellRun next = this.NextColumnRun(sheetLock, minColumn);
							if (next != null && next.Index() < current)
							{
								run = next;
							}
						}
						if (run != null)
						{
							int index = run.Index();
							if (index >= minColumn)
							{
								if (toEnd)
								{
									int col = this.FirstColumnFitting(sheetLock, index);
									this.PendingScroll().Request(this, ScrollKind.JumpTo, false, col, partial);
								}
								else if (current == last)
								{
									this.PendingScroll().Request(this, ScrollKind.JumpTo, false, index, partial);
								}
								else
								{
									this.PendingScroll().Request(this, ScrollKind.Backward, false, index, partial);
								}
							}
						}
					}
					finally
					{
						this.View().ExitLock();
					}
				}
			}
			else
			{
				this.PendingScroll().Request(this, (direction == Direction.Reset) ? ScrollKind.Reset : ScrollKind.Rebuild, false, 0, partial);
			}
		}
	}
	/// <summary>
	/// Rows are applied before columns, then one notification covers both axes.
	/// </summary>
	internal void ApplyScroll(SheetLock sheetLock)
	{
		this.ApplyRowScroll(sheetLock);
		this.ApplyColumnScroll(sheetLock);
		this.PendingScroll().Raise(PaneChange.Rows | PaneChange.Columns);
	}
	internal void ApplyRowScroll(SheetLock sheetLock)
	{
		if (!this.PendingScroll().RowsPending())
		{
			return;
		}
		// Reset moves the scroll origin below the header, restores the full available height and
		// restarts from the view's TopRow, before BuildRuns reads the pending kind and index.
		if (this.PendingScroll().RowKind() == ScrollKind.Reset)
		{
			this.scrollArea.SetY(this.owner.CellBounds().HeaderBottom());
			this.scrollArea.SetHeight(this.owner.AvailableHeight());
			this.visibleHeight = 0;
			this.PendingScroll().SetRowIndex(this.View().TopRow());
		}
		int topRow = this.BuildRuns(sheetLock, true);
		this.PendingScroll().CompleteRows();
		// A negative result means nothing was built and no limit was available, so TopRow is left
		// unchanged.
		if (topRow >= 0)
		{
			this.View().SetTopRow(topRow);
		}
	}
	internal void ApplyColumnScroll(SheetLock sheetLock)
	{
		if (!this.PendingScroll().ColumnsPending())
		{
			return;
		}
		if (this.PendingScroll().ColumnKind() == ScrollKind.Reset)
		{
			this.scrollArea.SetX(this.owner.CellBounds().HeaderRight());
			this.scrollArea.SetWidth(this.owner.AvailableWidth());
			this.visibleWidth = 0;
			this.PendingScroll().SetColumnIndex(this.View().LeftColumn());
		}
		int leftColumn = this.BuildRuns(sheetLock, false);
		this.PendingScroll().CompleteColumns();
		if (leftColumn >= 0)
		{
			this.View().SetLeftColumn(leftColumn);
		}
	}
	/// <summary>
	/// Rebuilds one axis's runs from the pending scroll kind and index and returns the new first
	/// index. Forward keeps runs past the new start and appends after them. Backward and Rebuild
	/// build new leading runs and merge them with the existing ones. Extend appends to the current
	/// runs. Other kinds start over. Cells are added until the extent reaches the available limit.
	/// </summary>
	private int BuildRuns(SheetLock sheetLock, bool rows)
	{
		SheetModel model = this.Model();
		ScrollMode mode = this.View().CellScrollMode();
		int extent = 0;
		ScrollKind kind;
		int index;
		int last;
		int limit;
		CellRun.RunList runs;
		PaneChanges.ChangeScope scope;
		if (rows)
		{
			kind = this.PendingScroll().RowKind();
			index = this.PendingScroll().RowIndex();
			// Stale sizes are refreshed in the view before any size is read.
			if (this.PendingScroll().RowSizesDirty())
			{
				this.View().UpdateRowSizes();
			}
			last = this.View().MaxRow();
			limit = this.owner.AvailableHeight();
			runs = this.rowRuns;
			scope = this.changes.RowScope();
		}
		else
		{
			kind = this.PendingScroll().ColumnKind();
			index = this.PendingScroll().ColumnIndex();
			if (this.PendingScroll().ColumnSizesDirty())
			{
				this.View().UpdateColumnSizes();
			}
			last = this.View().MaxColumn();
			limit = this.owner.AvailableWidth();
			runs = this.columnRuns;
			scope = this.changes.ColumnScope();
		}
		if (kind == ScrollKind.Forward)
		{
			int shift;
			int start;
			int count;
			// ShiftTo drops the runs before index and reports the pixel shift, the surviving range
			// and the extent they already cover, so the fill continues from that extent.
			runs.ShiftTo(index, out shift, out start, out count, out extent);
			if (rows)
			{
				int left = this.owner.CellBounds().Left();
				int headerBottom = this.owner.CellBounds().HeaderBottom() + 1;
				int width = this.owner.CellBounds().Width() + this.VisibleWidth();
				int visibleBottom = this.VisibleBottom();
				// The invalidated strip starts shift pixels above the first cell line and is
				// capped at the visible bottom, so its height is never negative.
				int top = Math.Min(visibleBottom, headerBottom - shift);
				int height = visibleBottom - top;
				this.changes.Invalidate(new GridRect(left, top, width, height));
			}
			else
			{
				int headerRight = this.owner.CellBounds().HeaderRight() + 1;
				int top = this.owner.CellBounds().Top();
				int visibleRight = this.VisibleRight();
				int height = this.owner.CellBounds().Height() + this.VisibleHeight();
				int left = Math.Min(visibleRight, headerRight - shift);
				int width = visibleRight - left;
				this.changes.Invalidate(new GridRect(left, top, width, height));
			}
			scope.SetShift(shift);
			scope.SetStart(start);
			scope.Count = count;
			index = runs.NextIndex();
		}
		else if (kind == ScrollKind.Backward || kind == ScrollKind.Rebuild)
		{
			if (kind == ScrollKind.Rebuild)
			{
				index = runs.FirstIndex();
			}
			// last is set one before the old head run, so the fill only produces cells that come
			// before the existing runs.
			last = runs.HeadItem().Index() - 1;
			runs.BeginInsert();
			runs.Truncate(0);
		}
		else if (kind == ScrollKind.Extend)
		{
			// Extend keeps all runs, starts from the current full extent and invalidates the whole
			// cell area.
			extent = (rows ? this.ScrollHeight() : this.ScrollWidth());
			int left = this.owner.CellBounds().Left();
			int top = this.owner.CellBounds().Top();
			int width = this.owner.CellBounds().Width() + this.VisibleWidth();
			int height = this.owner.CellBounds().Height() + this.VisibleHeight();
			this.changes.Invalidate(new GridRect(left, top, width, height));
			scope.Count = runs.Count();
			index = runs.NextIndex();
		}
		else
		{
			runs.Truncate(0);
		}
		// Example with limit 100 and sizes 40, 40, 40: extents 40 and 80 are added. In WholeCells
		// mode the third cell (120) is skipped. Otherwise it is added and the loop ends at 120.
		// The first cell is always added, even if it alone exceeds the limit.
		while (extent < limit)
		{
			int size;
			bool found;
			if (rows)
			{
				found = VisibleCells.NextRow(sheetLock, model, index, last, out index, out size);
			}
			else
			{
				found = VisibleCells.NextColumn(sheetLock, model, index, last, out index, out size);
			}
			if (!found)
			{
				// Running out of visible cells marks index past last, which tells the code below
				// the fill reached the end.
				index = last + 1;
				break;
			}
			int next = extent + size;
			if (next > limit && extent != 0 && mode == ScrollMode.WholeCells)
			{
				break;
			}
			runs.Appender().Add(index, size);
			extent = next;
			index++;
		}
		// The extent of the new cells is recorded as the shift, and the count from before the
		// merge is recorded as the start of the inserted range.
		if (kind == ScrollKind.Backward || kind == ScrollKind.Rebuild)
		{
			int addedExtent = extent;
			int previousCount = runs.Count();
			scope.SetShift(addedExtent);
			scope.SetStart(previousCount);
			// Merge combines the new leading runs with the saved ones up to the limit. Its return
			// value sizes the invalidated strip for Backward.
			int mergedExtent = runs.Merge(ref extent, limit, mode);
			scope.Count = runs.Count() - previousCount;
			if (rows)
			{
				int left = this.owner.CellBounds().Left();
				int width = this.owner.CellBounds().Width() + this.VisibleWidth();
				int top;
				int height;
				if (kind == ScrollKind.Backward)
				{
					top = this.owner.CellBounds().HeaderBottom() + 1;
					height = mergedExtent;
				}
				else
				{
					top = this.owner.CellBounds().Top();
					height = this.owner.CellBounds().Height() + this.VisibleHeight();
				}
				this.changes.Invalidate(new GridRect(left, top, width, height));
			}
			else
			{
				int left;
				int width;
				if (kind == ScrollKind.Backward)
				{
					left = this.owner.CellBounds().HeaderRight() + 1;
					width = mergedExtent;
				}
				else
				{
					left = this.owner.CellBounds().Left();
					width = this.owner.CellBounds().Width() + this.VisibleWidth();
				}
				int top = this.owner.CellBounds().Top();
				int height = this.owner.CellBounds().Height() + this.VisibleHeight();
				this.changes.Invalidate(new GridRect(left, top, width, height));
			}
			index = runs.NextIndex();
			last = (rows ? this.View().MaxRow() : this.View().MaxColumn());
			// If the merged runs still fall short of the limit, the sheet's end was reached.
			if (extent < limit)
			{
				index = last + 1;
			}
		}
		runs.Complete(index);
		int firstIndex = runs.FirstIndex();
		scope.SetFirst(firstIndex);
		scope.SetLast(runs.LastIndex());
		// One extra pixel is added to the extent when the fill reached past last, in WholeCells
		// mode or when the cells did not fill the limit.
		if (mode == ScrollMode.WholeCells || extent < limit)
		{
			if (index > last)
			{
				extent++;
			}
		}
		int result = -1;
		if (rows)
		{
			this.scrollArea.SetHeight(extent);
			// Partial-cell mode caps the shown size at the limit. With extent 120 and limit 100 it
			// is 100, while the scroll height stays 120.
			this.visibleHeight = ((extent <= limit || mode == ScrollMode.WholeCells) ? extent : limit);
			// With no runs but a positive limit, the axis's last index is reported. With no room
			// at all the result is -1.
			if (firstIndex >= 0)
			{
				result = firstIndex;
			}
			else if (limit > 0)
			{
				result = last;
			}
		}
		else
		{
			this.scrollArea.SetWidth(extent);
			this.visibleWidth = ((extent <= limit || mode == ScrollMode.WholeCells) ? extent : limit);
			if (firstIndex >= 0)
			{
				result = firstIndex;
			}
			else if (limit > 0)
			{
				result = last;
			}
		}
		return result;
	}
	/// <summary>
	/// Steps to the index just before and returns a zero-size run only when that index is within
	/// the minimum and its row height or column width is 0. Otherwise it returns null.
	/// </summary>
	internal CellRun HiddenRunBefore(SheetLock sheetLock, int index, bool rows)
	{
		index--;
		if (index >= (rows ? this.View().MinRow() : this.View().MinColumn()))
		{
			int size = rows ? this.Model().RowHeight(sheetLock, index) : this.Model().ColumnWidth(sheetLock, index);
			if (size == 0)
			{
				CellRun run = new CellRun();
				run.Set(index, size);
				return run;
			}
		}
		return null;
	}
	/// <summary>
	/// Finds the nearest visible column starting one before column, down to MinColumn, and wraps it
	/// in a new run. It returns null when none is found.
	/// </summary>
	internal CellRun PreviousColumnRun(SheetLock sheetLock, int column)
	{
		SheetModel model = this.Model();
		int minColumn = this.View().MinColumn();
		int previous = column - 1;
		column = previous;
		int size;
		if (!VisibleCells.PreviousColumn(sheetLock, model, previous, minColumn, out column, out size))
		{
			return null;
		}
		CellRun run = new CellRun();
		run.Set(column, size);
		return run;
	}
	/// <summary>
	/// Searches upward from column + 1 to MaxColumn.
	/// </summary>
	internal CellRun NextColumnRun(SheetLock sheetLock, int column)
	{
		SheetModel model = this.Model();
		int maxColumn = this.View().MaxColumn();
		int next = column + 1;
		column = next;
		int size;
		if (!VisibleCells.NextColumn(sheetLock, model, next, maxColumn, out column, out size))
		{
			return null;
		}
		CellRun run = new CellRun();
		run.Set(column, size);
		return run;
	}
	internal CellRun PreviousRowRun(SheetLock sheetLock, int row)
	{
		SheetModel model = this.Model();
		int minRow = this.View().MinRow();
		int previous = row - 1;
		row = previous;
		int size;
		if (!VisibleCells.PreviousRow(sheetLock, model, previous, minRow, out row, out size))
		{
			return null;
		}
		CellRun run = new CellRun();
		run.Set(row, size);
		return run;
	}
	internal CellRun NextRowRun(SheetLock sheetLock, int row)
	{
		SheetModel model = this.Model();
		int maxRow = this.View().MaxRow();
		int next = row + 1;
		row = next;
		int size;
		if (!VisibleCells.NextRow(sheetLock, model, next, maxRow, out row, out size))
		{
			return null;
		}
		CellRun run = new CellRun();
		run.Set(row, size);
		return run;
	}
	internal int FirstColumnFitting(SheetLock sheetLock, int column)
	{
		return this.FirstColumnFitting(sheetLock, column, this.owner.AvailableWidth());
	}
	/// <summary>
	/// Walks visible columns backward from column, summing widths until the next one would exceed
	/// limit, then steps forward to the last column that fit. Example with limit 100 and widths of
	/// 40 for columns 10, 9 and 8: totals reach 40 and 80, column 8 would make 120, so 9 is
	/// returned. If the starting column alone is too wide, total stays 0 and that column is
	/// returned.
	/// </summary>
	internal int FirstColumnFitting(SheetLock sheetLock, int column, int limit)
	{
		SheetModel model = this.Model();
		int minColumn = this.View().MinColumn();
		int total = 0;
		while (true)
		{
			int size;
			if (!VisibleCells.PreviousColumn(sheetLock, model, column, minColumn, out column, out size))
			{
				return Math.Max(minColumn, column);
			}
			int next = total + size;
			if (next > limit)
			{
				break;
			}
			total = next;
			column--;
		}
		if (total > 0)
		{
			column++;
		}
		return Math.Max(minColumn, column);
	}
	internal int FirstRowFitting(SheetLock sheetLock, int row)
	{
		return this.FirstRowFitting(sheetLock, row, this.owner.AvailableHeight());
	}
	/// <summary>
	/// Row counterpart of FirstColumnFitting, using available height by default.
	/// </summary>
	internal int FirstRowFitting(SheetLock sheetLock, int row, int limit)
	{
		SheetModel model = this.Model();
		int minRow = this.View().MinRow();
		int total = 0;
		while (true)
		{
			int size;
			if (!VisibleCells.PreviousRow(sheetLock, model, row, minRow, out row, out size))
			{
				return Math.Max(minRow, row);
			}
			int next = total + size;
			if (next > limit)
			{
				break;
			}
			total = next;
			row--;
		}
		if (total > 0)
		{
			row++;
		}
		return Math.Max(minRow, row);
	}
	internal int ClampColumn(int column)
	{
		return PaneLayout.Clamp(this.View().MinColumn(), column, this.View().MaxColumn());
	}
	internal int ClampRow(int row)
	{
		return PaneLayout.Clamp(this.View().MinRow(), row, this.View().MaxRow());
	}
	/// <summary>
	/// Returns value limited to the inclusive range from min to max. Values below min give min and
	/// values above max give max.
	/// </summary>
	private static int Clamp(int min, int value, int max)
	{
		if (value < min)
		{
			return min;
		}
		if (value <= max)
		{
			return value;
		}
		return max;
	}
}

/// <summary>
/// Lays out and draws the row and column headings of a grid from the view's run layout. It works
/// either as live cell text elements or, in block rendering mode, as prebuilt SheetBlock objects.
/// UpdateLayout does work only while a heading invalidation is pending: it refreshes the kind,
/// matches the item lists to the current mode, arranges the corner, lays out rows then columns, and
/// clears the Headings invalidation. Render and RenderHighlight both go through RenderHeadings,
/// which lays out first and then walks row items, column items and the corner with the brushes, pen
/// and selection mask it was given. SetBounds fixes the row strip's width (primarySpan) and the
/// column strip's height (secondSpan), and the Find methods turn laid-out items into screen
/// rectangles.
/// </summary>
internal class HeadingsRenderer : UIElement.IRenderer
{
	private readonly GridView view;

	/// <summary>
	/// Row heading items. Their concrete list type follows the mode chosen in SetBlockMode: block
	/// lists in block mode, cell layout lists otherwise.
	/// </summary>
	private HeadingsRenderer.IGridItemList primaryItems;

	private HeadingsRenderer.IGridItemList secondaryItems;

	/// <summary>
	/// Corner item. Its runtime type, SheetBlock or CellTextLayout, is what SetBlockMode checks to
	/// tell which mode is current.
	/// </summary>
	private HeadingsRenderer.SearchSegment corner;

	/// <summary>
	/// Reused in block mode to format each heading before it is turned into a block. It is null
	/// outside block mode.
	/// </summary>
	private CellTextLayout scratchCell;

	/// <summary>
	/// Shared by block-mode layout (AddBlock) and block drawing; it is null outside block mode.
	/// </summary>
	private BlockDrawContext drawContext;

	private ElementKind kind;

	/// <summary>
	/// Left edge of the row heading strip, relative to the view; it is set only by SetBounds.
	/// </summary>
	private int offsetX;

	/// <summary>
	/// Width of the row heading strip; zero means there are no row headings.
	/// </summary>
	private int primarySpan;

	private int offsetY;

	/// <summary>
	/// Height of the column heading strip; zero means there are no column headings.
	/// </summary>
	private int secondSpan;

	[System.Runtime.CompilerServices.SpecialName]
	internal HeadingsRenderer.IGridItemList SecondaryItems()
	{
		return secondaryItems;
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal HeadingsRenderer.IGridItemList PrimaryItems()
	{
		return primaryItems;
	}

	/// <summary>
	/// Bottom edge of the column heading strip relative to the view: for example, offsetY 0 and
	/// secondSpan 20 give 20.
	/// </summary>
	[System.Runtime.CompilerServices.SpecialName]
	internal int TotalSpan()
	{
		return offsetY + secondSpan;
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal int SecondSpan()
	{
		return secondSpan;
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal int MaxColumns()
	{
		return this.GetRunLayout().GetWidth();
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal int ContentWidth()
	{
		return view.GetLeft() + this.GetRunLayout().GetContentWidth();
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal bool HasSecondaryItems()
	{
		return secondSpan > 0;
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal int OffsetY()
	{
		return offsetY;
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal int ScreenOffsetY()
	{
		return view.GetTop() + offsetY;
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal int HeaderAreaHeight()
	{
		return this.GetRunLayout().GetHeight();
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal int ContentHeight()
	{
		return view.GetTop() + this.GetRunLayout().GetContentHeight();
	}

	/// <summary>
	/// Horizontal placement comes from offsetX and the row strip's width, and vertical placement
	/// from the layout's area.
	/// </summary>
	[System.Runtime.CompilerServices.SpecialName]
	internal Rect RowHeaderArea()
	{
		GridRunLayout layout = this.GetRunLayout();
		return new Rect(layout.GetAreaLeft() + this.OffsetX(), layout.GetAreaTop(), this.PrimarySpan(), layout.GetAreaHeight());
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal int TotalWidth()
	{
		return offsetX + primarySpan;
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal bool HasPrimaryItems()
	{
		return primarySpan > 0;
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal int PrimarySpan()
	{
		return primarySpan;
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal int OffsetX()
	{
		return offsetX;
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal int ScreenOffsetX()
	{
		return view.GetLeft() + offsetX;
	}

	/// <summary>
	/// The corner is where the two strips cross: as wide as the row strip and as tall as the column
	/// strip, placed at both offsets.
	/// </summary>
	[System.Runtime.CompilerServices.SpecialName]
	internal Rect CornerBounds()
	{
		return new Rect(offsetX, offsetY, primarySpan, secondSpan);
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal bool HasCorner()
	{
		return this.HasPrimaryItems() && this.HasSecondaryItems();
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal override ElementKind GetKind()
	{
		return kind;
	}

	/// <summary>
	/// The kind is refreshed first, so GetKind already reflects the current options while base
	/// initialization runs.
	/// </summary>
	internal override void Initialize(RenderContext context)
	{
		this.UpdateKind(context);
		base.Initialize(context);
	}

	internal HeadingsRenderer(GridView view)
	{
		this.view = view;
	}

	/// <summary>
	/// A switch happens only when the corner's type does not match the requested mode, so repeated
	/// calls keep the existing lists and their items. Entering cell mode drops the block-only
	/// scratch cell and draw context and tags the new corner cell with the Corner kind.
	/// </summary>
	internal void SetBlockMode(bool blockMode)
	{
		if (blockMode)
		{
			if (!(corner is SheetBlock))
			{
				scratchCell = new CellTextLayout();
				drawContext = new BlockDrawContext();
				primaryItems = new SheetBlock.SheetBlockList();
				secondaryItems = new SheetBlock.SheetBlockList();
				corner = new SheetBlock();
			}
		}
		else if (!(corner is CellTextLayout))
		{
			scratchCell = null;
			drawContext = null;
			primaryItems = new CellTextLayout.CellTextLayoutList();
			secondaryItems = new CellTextLayout.CellTextLayoutList();
			corner = new CellTextLayout();
			corner.GetCell().SetKind(ElementKind.Corner);
		}
	}

	/// <summary>
	/// The mode must be set before the corner is arranged and the strips are laid out, because
	/// those steps fill the lists that SetBlockMode may replace.
	/// </summary>
	internal void UpdateLayout(RenderContext context)
	{
		if (view.GetInvalidation().IsPending())
		{
			this.UpdateKind(context);
			this.BeginUpdate(context, false);
			this.SetBlockMode(context.IsBlockRendering());
			if (this.HasCorner())
			{
				corner.Arrange(this.CornerBounds());
			}
			else if (!context.IsBlockRendering())
			{
				corner.GetCell().RemoveFromView(context, RemovalMode.Dispose);
			}
			this.LayoutRowHeaders(context);
			this.LayoutColumnHeaders(context);
			this.EndUpdate(context, false);
			view.GetInvalidation().Clear(InvalidationKind.Headings);
		}
	}

	/// <summary>
	/// Searches the laid-out column items from the last one back. It offsets the match by the
	/// view's left and top to give screen coordinates, and returns Rect.Empty when no item has that
	/// column.
	/// </summary>
	internal Rect FindColumnHeader(int column)
	{
		int index = secondaryItems.GetCount();
		while (index-- > 0)
		{
			HeadingsRenderer.SearchSegment item = secondaryItems.GetItem(index);
			if (item.ColumnIndex() == column)
			{
				Rect result = item.Bounds();
				result.Offset(view.GetLeft(), view.GetTop());
				return result;
			}
		}
		return Rect.Empty;
	}

	/// <summary>
	/// Same search over row items, matching on row index.
	/// </summary>
	internal Rect FindRowHeader(int row)
	{
		int index = primaryItems.GetCount();
		while (index-- > 0)
		{
			HeadingsRenderer.SearchSegment item = primaryItems.GetItem(index);
			if (item.RowIndex() == row)
			{
				Rect result = item.Bounds();
				result.Offset(view.GetLeft(), view.GetTop());
				return result;
			}
		}
		return Rect.Empty;
	}

	/// <summary>
	/// Normal pass: plain heading brushes and pen, the selection state's heading mask, the corner
	/// always flagged, and no scroll offsets.
	/// </summary>
	internal override void Render(RenderContext context)
	{
		Brush columnBrush = context.GetBrush(BrushKind.ColumnHeader);
		Brush rowBrush = context.GetBrush(BrushKind.RowHeader);
		Pen pen = context.GetPen(PenKind.Normal);
		this.RenderHeadings(context, columnBrush, rowBrush, pen, view.GetSelectionState().GetHeadingMask(), true, false);
	}

	/// <summary>
	/// Highlight pass: selected brushes and pen. When the highlight is inactive the mask is null,
	/// so no heading counts as selected, and the corner counts only when it is marked as
	/// highlighted.
	/// </summary>
	internal void RenderHighlight(RenderContext context)
	{
		HeadingHighlight highlight = GetSheetWindow().GetHighlight();
		Brush columnBrush = context.GetBrush(BrushKind.SelectedColumnHeader);
		Brush rowBrush = context.GetBrush(BrushKind.SelectedRowHeader);
		Pen pen = context.GetPen(PenKind.Selected);
		bool active = highlight.IsActive();
		SelectionMask selection = (active ? highlight.GetSelection() : null);
		bool drawCorner = active && highlight.IsCornerHighlighted();
		this.RenderHeadings(context, columnBrush, rowBrush, pen, selection, drawCorner, true);
	}

	internal void SetBounds(int x, int y, int width, int height)
	{
		offsetX = x;
		offsetY = y;
		primarySpan = width;
		secondSpan = height;
	}

	/// <summary>
	/// Only the highlight pass applies the view's scroll offsets. Rows shift left by scrollX,
	/// columns shift up by scrollY, and the corner shifts by both. Each translation and clip is
	/// undone before the next group, so the groups do not affect one another.
	/// </summary>
	private void RenderHeadings(RenderContext context, Brush columnBrush, Brush rowBrush, Pen pen, SelectionMask selection, bool drawCorner, bool highlight)
	{
		this.UpdateLayout(context);
		this.BeginUpdate(context, true);
		int scrollX = 0;
		int scrollY = 0;
		bool scrolled = false;
		if (highlight)
		{
			scrollX = view.GetScrollX();
			scrollY = view.GetScrollY();
			// The bitwise OR is nonzero exactly when either offset is nonzero.
			scrolled = (scrollX | scrollY) != 0;
		}
		if (this.HasPrimaryItems())
		{
			if (scrolled)
			{
				context.Translate(-scrollX, 0.0);
				// The clip rectangle starts scrollY above the rows band and grows by the same
				// amount, so its bottom stays put. For example, rowsTop 20, rowsHeight 100 and
				// scrollY 5 give a clip from 15 with height 105, still ending at 120.
				context.PushClip(new Rect(0, this.GetRunLayout().GetRowsTop() - scrollY, this.GetRunLayout().GetWidth(), this.GetRunLayout().GetRowsHeight() + scrollY));
			}
			// In block mode only selected headings are drawn, and the draw context must first
			// point at this list's blocks.
			if (context.IsBlockRendering())
			{
				drawContext.SetBlocks(primaryItems.GetBlocks());
			}
			int rowIndex = primaryItems.GetCount();
			while (rowIndex-- > 0)
			{
				HeadingsRenderer.SearchSegment item = primaryItems.GetItem(rowIndex);
				bool selected = selection != null && selection.ContainsRow(item.RowIndex());
				if (context.IsBlockRendering())
				{
					if (selected)
					{
						item.GetBlock().Draw(context, drawContext, rowBrush, pen);
					}
				}
				else
				{
					this.RenderItem(context, item, rowBrush, pen, selected, highlight);
				}
			}
			if (scrolled)
			{
				context.PopClip();
				context.Translate(scrollX, 0.0);
			}
		}
		if (this.HasSecondaryItems())
		{
			if (scrolled)
			{
				context.Translate(0.0, -scrollY);
				// Mirrors the row clip: it starts scrollX left of the columns band and widens by
				// scrollX, so its right edge is unchanged.
				context.PushClip(new Rect(this.GetRunLayout().GetColumnsLeft() - scrollX, 0, this.GetRunLayout().GetColumnsWidth() + scrollX, this.GetRunLayout().GetHeight()));
			}
			if (context.IsBlockRendering())
			{
				drawContext.SetBlocks(secondaryItems.GetBlocks());
			}
			int columnIndex = secondaryItems.GetCount();
			while (columnIndex-- > 0)
			{
				HeadingsRenderer.SearchSegment item2 = secondaryItems.GetItem(columnIndex);
				bool selected2 = selection != null && selection.ContainsColumn(item2.ColumnIndex());
				if (context.IsBlockRendering())
				{
					if (selected2)
					{
						item2.GetBlock().Draw(context, drawContext, columnBrush, pen);
					}
				}
				else
				{
					this.RenderItem(context, item2, columnBrush, pen, selected2, highlight);
				}
			}
			if (scrolled)
			{
				context.PopClip();
				context.Translate(0.0, scrollY);
			}
		}
		if (this.HasCorner())
		{
			if (scrolled)
			{
				context.Translate(-scrollX, -scrollY);
			}
			if (context.IsBlockRendering())
			{
				if (drawCorner)
				{
					// The corner block is drawn with the column brush and no draw context.
					corner.GetBlock().Draw(context, null, columnBrush, pen);
				}
			}
			else
			{
				this.RenderItem(context, corner, columnBrush, pen, drawCorner, highlight);
			}
			if (scrolled)
			{
				context.Translate(scrollX, scrollY);
			}
		}
		this.EndUpdate(context, true);
	}

	/// <summary>
	/// Decides per item whether to set or clear the highlighted flag and whether to draw. A
	/// selected item is always drawn. The highlight pass marks it highlighted, while the normal
	/// pass clears the flag unless the cell's update state is Invalid. An unselected item draws
	/// nothing in the normal pass; the highlight pass clears its flag and redraws it only when
	/// invalid.
	/// </summary>
	private void RenderItem(RenderContext context, HeadingsRenderer.SearchSegment item, Brush brush, Pen pen, bool selected, bool highlight)
	{
		CellTextLayout cell = item.GetCell();
		bool invalid = context.GetUpdateState(cell) == UpdateState.Invalid;
		if (selected)
		{
			if (highlight)
			{
				((UIElement)cell).SetHighlighted(true);
			}
			else if (!invalid)
			{
				((UIElement)cell).SetHighlighted(false);
			}
			cell.Draw(context, brush, pen);
		}
		else if (highlight)
		{
			((UIElement)cell).SetHighlighted(false);
			if (invalid)
			{
				cell.Draw(context, brush, pen);
			}
		}
	}

	/// <summary>
	/// Walks the column runs left to right from the layout's columns left edge, using each run's
	/// size as the heading width. For example, left 40 and widths 64 and 64 place the headings at x
	/// 40 and 104. Every heading spans the full column strip height at offsetY. Row -1 in the
	/// address marks it as a column heading.
	/// </summary>
	private void LayoutColumnHeaders(RenderContext context)
	{
		if (this.HasSecondaryItems())
		{
			SpreadsheetGear.IWorkbookSet workbookSet = view.GetWorkbookSet();
			Run.RunList runs = this.GetColumnRuns();
			int x = this.GetRunLayout().GetColumnsLeft();
			int count = runs.GetCount();
			secondaryItems.Reset(count);
			this.GetHeaderFont(context, out var fontName, out var fontSize, out var colour);
			for (int i = 0; i < count; i++)
			{
				Run run = runs.GetRun(i);
				int column = run.GetIndex();
				int width = run.GetSize();
				CellTextLayout cell;
				// In block mode the one scratch cell is reset and reused for every heading,
				// because AddBlock copies what it needs into a new block.
				if (context.IsBlockRendering())
				{
					cell = scratchCell;
					cell.ResetState();
				}
				else
				{
					cell = secondaryItems.GetCells().Add();
				}
				cell.SetKind(ElementKind.ColumnHeader);
				cell.SetBounds(x, this.offsetY, width, this.secondSpan);
				cell.SetAddress(-1, column);
				cell.SetText(HeadingsFormat.GetColumnName(workbookSet, column));
				cell.SetFontName(fontName);
				cell.SetFontSize(fontSize);
				cell.SetColor(colour);
				cell.SetBold(false);
				cell.SetItalic(false);
				if (context.IsBlockRendering())
				{
					this.AddBlock(context, secondaryItems, cell);
				}
				x += width;
			}
			// Runs once, after every heading has been added, and uses Recycle rather than the
			// Dispose used when the strip is empty.
			if (!context.IsBlockRendering())
			{
				secondaryItems.GetCells().RemoveUIElements(context, RemovalMode.Recycle);
			}
		}
		else if (context.IsBlockRendering())
		{
			secondaryItems.GetBlocks().Clear();
		}
		else
		{
			secondaryItems.GetCells().Clear(context, RemovalMode.Dispose);
		}
	}

	/// <summary>
	/// Same walk as the column layout, but vertical. Rows start at the layout's rows top and stack
	/// by run height, each spanning the row strip width at offsetX. Column -1 in the address marks
	/// a row heading, labels are 1-based and text is bottom-aligned.
	/// </summary>
	private void LayoutRowHeaders(RenderContext context)
	{
		if (this.HasPrimaryItems())
		{
			Run.RunList runs = this.GetRowRuns();
			int y = this.GetRunLayout().GetRowsTop();
			int count = runs.GetCount();
			primaryItems.Reset(count);
			this.GetHeaderFont(context, out var fontName, out var fontSize, out var colour);
			for (int i = 0; i < count; i++)
			{
				Run run = runs.GetRun(i);
				int row = run.GetIndex();
				int height = run.GetSize();
				CellTextLayout cell;
				if (context.IsBlockRendering())
				{
					cell = scratchCell;
					cell.ResetState();
				}
				else
				{
					cell = primaryItems.GetCells().Add();
				}
				cell.SetKind(ElementKind.RowHeader);
				cell.SetBounds(offsetX, y, this.primarySpan, height);
				cell.SetAddress(row, -1);
				cell.SetText(this.GetRowLabel(row));
				cell.SetFontName(fontName);
				cell.SetFontSize(fontSize);
				cell.SetColor(colour);
				cell.SetBold(false);
				cell.SetItalic(false);
				cell.SetVerticalAlignment(SpreadsheetGear.VAlign.Bottom);
				if (context.IsBlockRendering())
				{
					this.AddBlock(context, primaryItems, cell);
				}
				y += height;
			}
			if (!context.IsBlockRendering())
			{
				primaryItems.GetCells().RemoveUIElements(context, RemovalMode.Recycle);
			}
		}
		else if (context.IsBlockRendering())
		{
			primaryItems.GetBlocks().Clear();
		}
		else
		{
			primaryItems.GetCells().Clear(context, RemovalMode.Dispose);
		}
	}

	/// <summary>
	/// The draw context is pointed at the target block list before BuildBlock runs. The block
	/// copies the cell's address and bounds, so later lookups by row, column and bounds work on
	/// blocks too, and it is appended only after it is built.
	/// </summary>
	private void AddBlock(RenderContext context, HeadingsRenderer.IGridItemList items, CellTextLayout cell)
	{
		SheetBlock.SheetBlockList blocks = items.GetBlocks();
		SheetBlock block = new SheetBlock();
		drawContext.SetBlocks(blocks);
		block.SetAddress(cell.Row(), cell.Column());
		block.SetBounds(cell.GetBounds());
		cell.BuildBlock(context, drawContext, block);
		blocks.Add(block);
	}

	/// <summary>
	/// Font name and size come from the view's workbook and the colour is the fixed heading text
	/// colour. It is called once per layout pass, not once per heading.
	/// </summary>
	private void GetHeaderFont(RenderContext context, out string fontName, out float fontSize, out SpreadsheetGear.Color colour)
	{
		SpreadsheetGear.IWorkbook workbook = view.GetWindowInfo().Workbook;
		fontName = HeadingsFormat.GetFontName(workbook);
		fontSize = HeadingsFormat.GetFontSize(workbook);
		colour = HeadingsFormat.TextColor;
	}

	/// <summary>
	/// The alternate kind is used only for a display context with UseAltHeadings set; every other
	/// context gets the standard kind.
	/// </summary>
	private void UpdateKind(RenderContext context)
	{
		if (context.IsDisplay() && context.GetOptions().UseAltHeadings)
		{
			kind = ElementKind.HeadingsAlt;
		}
		else
		{
			kind = ElementKind.Headings;
		}
	}

	[System.Runtime.CompilerServices.SpecialName]
	private Run.RunList GetColumnRuns()
	{
		return this.GetRunLayout().ColumnRuns();
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal SheetWindow GetSheetWindow()
	{
		return view.GetSheetWindow();
	}

	[System.Runtime.CompilerServices.SpecialName]
	private Run.RunList GetRowRuns()
	{
		return this.GetRunLayout().RowRuns();
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal GridRunLayout GetRunLayout()
	{
		return view.GetRunLayout();
	}

	/// <summary>
	/// Row indexes are zero-based and labels one-based, so row 0 is shown as "1".
	/// </summary>
	private string GetRowLabel(int row)
	{
		row++;
		return row.ToString();
	}

	/// <summary>
	/// A laid-out heading item: it exposes its address and bounds, plus either the block or the
	/// cell form, depending on the mode.
	/// </summary>
	internal interface SearchSegment
	{
		void Arrange(Rect bounds);

		[System.Runtime.CompilerServices.SpecialName]
		int ColumnIndex();

		[System.Runtime.CompilerServices.SpecialName]
		int RowIndex();

		[System.Runtime.CompilerServices.SpecialName]
		Rect Bounds();

		[System.Runtime.CompilerServices.SpecialName]
		int Left();

		[System.Runtime.CompilerServices.SpecialName]
		int Top();

		[System.Runtime.CompilerServices.SpecialName]
		int Width();

		[System.Runtime.CompilerServices.SpecialName]
		int Height();

		[System.Runtime.CompilerServices.SpecialName]
		SheetBlock GetBlock();

		[System.Runtime.CompilerServices.SpecialName]
		CellTextLayout GetCell();
	}

	internal interface IGridItemList
	{
		[System.Runtime.CompilerServices.SpecialName]
		int GetCount();

		[System.Runtime.CompilerServices.SpecialName]
		HeadingsRenderer.SearchSegment GetItem(int index);

		/// <summary>
		/// Called with the run count before each layout pass refills the list.
		/// </summary>
		void Reset(int capacity);

		[System.Runtime.CompilerServices.SpecialName]
		SheetBlock.SheetBlockList GetBlocks();

		[System.Runtime.CompilerServices.SpecialName]
		CellTextLayout.CellTextLayoutList GetCells();
	}
}

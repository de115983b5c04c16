/*
 * Draws the selection layer of a worksheet view: the shaded or outlined current selection, the
 * copy marquee, row and column header highlights, and the view's overlay. Render clips to Limits
 * and decides from the window's protection and display flags whether to show and highlight the
 * selection, then records that decision on the selection. Shading gathers every selected area into
 * one reused cell set and fills all of its cell rectangles through a single path. Cell rectangles
 * come from the view's layout, optionally inflated by display options.
 */
using SpreadsheetGear;

internal class ReportCanvas : IRenderer
{
	internal ReportCanvas(WorksheetView worksheetView)
	{
		this.ivWorksheetView = worksheetView;
		this.ivObjectColumnHeadersCollection = new ObjectColumnHeaders(this);
		this.ivObjectRowHeadersCollection    = new ObjectRowHeaders(this);
		// Created once and cleared at the start of each shading pass in DrawSelection, so the same
		// set is reused across renders.
		this.ivSelectedCells = new CellIndexSet(16383, 1048575);
	}

	#region Internal Properties

	internal ObjectColumnHeaders ObjectColumnHeaders 
	{ 
		get 
		{ 
			return this.ivObjectColumnHeadersCollection; 
		} 
	}

	internal ObjectRowHeaders ObjectRowHeaders 
	{ 
		get 
		{ 
			return this.ivObjectRowHeadersCollection; 
		} 
	}

	internal IGRectangle Limits  
	{
		get 
		{
			// Starts from the whole view, shifted so the origin sits just past the headers, then
			// keeps only the part covered by the layout.
			IGRectangle limits = new IGRectangle(-this.View.HeadersWidth, -this.View.HeadersHeight, this.View.Width, this.View.Height);
			IGRectangle layoutBounds = this.Layout.Bounds;

			layoutBounds.Offset(-this.View.HeadersWidth, -this.View.HeadersHeight);
			limits.Intersect(layoutBounds);

			// Moves the left and top edges in by one while keeping the right and bottom edges in
			// place: with HeadersWidth 40 and Width 500, X goes from -40 to -39 and Width from 500
			// to 499, so the right edge stays at 460.
			limits.X += 1;
			limits.Y += 1;
			limits.Width -= 1;
			limits.Height -= 1;

			return limits;
		}
	}

	internal ViewOverlay Overlay
	{
		get
		{
			return this.View.Overlay;
		}
	}

	internal WorksheetView View
	{
		get
		{
			return this.ivWorksheetView;
		}
	}

	internal GridLayout Layout
	{
		get
		{
			return this.View.Layout;
		}
	}

	internal SelectionDisplayOptions Options
	{
		get
		{
			return ((WorksheetWindowModel) this.Window).DisplayOptions;
		}
	}

	internal WindowModel Window
	{
		get
		{
			return this.View.Window;
		}
	}

	#endregion Internal Properties

	#region Internal Methods

	internal IGRectangle GetCellBounds(CellIndex cell, bool inflate)
	{
		IGRectangle bounds = this.Layout.GetBounds(cell, false, GridLayout.Orientation.Horizontal);

		// Empty bounds are never inflated, so cells with no visible area stay empty and callers
		// skip them.
		if(inflate && this.Options.InflateSelectionBorder && !bounds.IsEmpty)
		{
			bounds.Inflate(5, 5);
		}

		return bounds;
	}

	internal void DrawRowHeaderHighlights(RenderContext context)
	{
		if(this.Window.DisplaySelection)
		{
			this.ObjectRowHeaders.Draw(context);
		}
	}

	#endregion Internal Methods

	#region Overridden Methods

	internal override void Render(RenderContext context)
	{
		this.BeginRender(context, true);
		context.ResetClip();
		this.ObjectColumnHeaders.Reset();

		GridSelection selection = this.Window.Selection;
		// The copy marquee depends only on showSelection, so it is drawn even when highlighting is
		// off.
		bool showSelection = this.Window.DisplaySelection && this.CanSelect(this.Window.Protection, this.Window.WindowInfo);
		bool showHighlight = showSelection && this.Window.HighlightSelection;

		if(showSelection)
		{
			context.PushClip(this.Limits);

			if(showHighlight)
			{
				this.DrawSelection(context, selection);
				this.ObjectColumnHeaders.Draw(context);
			}

			this.DrawCopyMarquee(context);
			context.PopClip();
		}

		// Stored even when nothing was drawn, so the selection always reflects the latest render.
		selection.Highlighted = showHighlight;

		// The overlay is drawn after the selection clip is popped, so it may cover the header area
		// as well.
		context.PushIntersectClip(new IGRectangle(-this.View.HeadersWidth, -this.View.HeadersHeight, this.View.Width, this.View.Height));
		this.Overlay.Draw(context);
		context.PopClip();
		this.EndRender(context, true);
	}

	#endregion Overriden Methods

	#region Private Methods

	private bool CanSelect(SheetProtection protection, IWorksheetWindowInfo windowInfo)
	{
		EnableSelection enableSelection;

		// Selection is allowed if the sheet is unprotected or unrestricted, and refused under
		// NoSelection. In any other mode it depends on whether the window's current range
		// selection is locked.
		if(!protection.IsProtected || (enableSelection = protection.EnableSelection) == EnableSelection.NoRestrictions)
		{
			return true;
		}

		if(enableSelection == EnableSelection.NoSelection)
		{
			return false;
		}

		return !windowInfo.RangeSelection.Locked;
	}

	/// <summary>
	/// With highlight, each area gets the selection pen around bounds that may be inflated. Without
	/// it, each area gets a two-brush marquee on plain bounds.
	/// </summary>
	private void DrawSelectionOutlines(RenderContext context, GridSelection selection, bool highlight)
	{
		CellIndexList areas = selection.Areas;

		for(int index = 0; index < selection.Count; index++)
		{
			CellIndex cell = areas[index];
			IGRectangle bounds = this.GetCellBounds(cell, highlight);

			if(!bounds.IsEmpty)
			{
				if(highlight)
				{
					context.DrawRectangle(bounds, context.GetPen(PenKind.Selection));
				}
				else
				{
					context.DrawRectangle(bounds, context.GetBrush(BrushKind.MarqueeForeground), context.GetBrush(BrushKind.MarqueeBackground));
				}
			}
		}
	}

	private void DrawCopyMarquee(RenderContext context)
	{
		GridSelection copySelection = this.Window.CopySelection;
		this.DrawSelectionOutlines(context, copySelection, false);
	}

	private void DrawSelection(RenderContext context, GridSelection selection)
	{
		if(this.Options.OutlineSelectionOnly)
		{
			this.DrawSelectionOutlines(context, selection, true);
			return;
		}

		CellIndexList areas = selection.Areas;
		CellIndex activeCell = selection.ActiveCell;
		bool excludeActiveCell = this.View.ExcludeActiveCellFromShading;
		int areaCount = areas.Count;

		this.ivSelectedCells.Clear();

		for(int index = 0; index < areaCount; index++)
		{
			this.ivSelectedCells.Add(areas[index]);
		}

		if(excludeActiveCell)
		{
			this.ivSelectedCells.Remove(activeCell);
		}

		RenderPath path = context.CreatePath();

		try
		{
			path.Reset();
			CellIndexSet.Enumerator enumerator = new CellIndexSet.Enumerator(this.ivSelectedCells);
			Brush brush;

			while(enumerator.MoveNext())
			{
				CellIndex cell;
				enumerator.GetCurrent(out cell);
				IGRectangle bounds = this.GetCellBounds(cell, false);

				if(!bounds.IsEmpty)
				{
					// Each rectangle grows by one to the right and down before it joins the path.
					bounds.Width += 1;
					bounds.Height += 1;
					path.AddRectangle(bounds);
				}
			}

			brush = context.GetBrush(BrushKind.SelectionFill);
			context.FillPath(brush, path);
		}
		finally
		{
			// Released in finally so the path is freed even if filling throws.
			path.Release();
		}

		// One area gets a full outline. With several areas only the active cell gets a focus
		// rectangle, inset by 2 on each side. With no areas nothing more is drawn.
		if(areaCount == 1)
		{
			this.DrawSelectionOutlines(context, selection, true);
			return;
		}

		if(areaCount > 1)
		{
			IGRectangle activeBounds = this.GetCellBounds(activeCell, false);

			if(!activeBounds.IsEmpty)
			{
				activeBounds.Inflate(-2, -2);
				context.DrawFocusRectangle(context.GetSolidPen(SystemColors.WindowText), activeBounds);
			}
		}
	}

	#endregion Private Methods

	#region Instance Varaibles

	private WorksheetView ivWorksheetView;
	private ObjectColumnHeaders ivObjectColumnHeadersCollection;
	private ObjectRowHeaders ivObjectRowHeadersCollection;
	private CellIndexSet ivSelectedCells;

	#endregion Instance Varaibles
}

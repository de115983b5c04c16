/*
 * Holds one cell's row, column, flag word and an optional spill object, and turns a range's value
 * and formatting into measured display text. Callers set the location and bounds first, then call
 * ApplyAlignment, which settles alignment, orientation, wrapping and whether text may run past the
 * cell, then PrepareContent, which reads those flags to format, pad, shrink or repeat the text and
 * measures it after each change. PrepareBorder and PrepareFont fold border and font overrides from
 * the sheet's style source into the cell, and either may mark rows dirty. The nested list owns a
 * row's cells: it shifts or recycles them on column changes and re-lays out those that need it.
 */
using System;
using SpreadsheetGear;
using SpreadsheetGear.Advanced.Cells;

internal class WorkingCell : WorkingTile, CellSpill.IOwner, IWorkingTile, GridSearch.SearchSegment
{
	/// <summary>
	/// Ordered list of one row's cells. GetFirstColumn and GetLastColumn read the first and last
	/// items, and both return -1 when the list is empty.
	/// </summary>
	internal class CellTextLayoutList : UIElement.UIList<WorkingCell>, GridSearch.IGridItemList, IWorkingTiles
	{
		internal int GetFirstColumn()
		{
			if (Count <= 0)
			{
				return -1;
			}
			return First.Column();
		}

		internal int GetLastColumn()
		{
			if (Count <= 0)
			{
				return -1;
			}
			return Last.Column();
		}

		int GridSearch.IGridItemList.GetCount()
		{
			return Count;
		}

		GridSearch.SearchSegment GridSearch.IGridItemList.GetItem(int index)
		{
			return this[index];
		}

		int IWorkingTiles.GetFirstColumn()
		{
			return GetFirstColumn();
		}

		int IWorkingTiles.GetLastColumn()
		{
			return GetLastColumn();
		}

		IWorkingTile IWorkingTiles.GetLast()
		{
			return Last;
		}

		int IWorkingTiles.GetCount()
		{
			return Count;
		}

		IWorkingTile IWorkingTiles.GetItem(int index)
		{
			return this[index];
		}

		/// <summary>
		/// Does nothing unless the pending change scope is active. A negative delta keeps cells at
		/// or right of start and packs them to the front. Any other delta keeps cells at or left of
		/// end. Example with start 5, delta -2 and cells at columns 3, 5, 8: the cell at 3 is
		/// recycled, and the cells at 5 and 8 move to slots 0 and 1, so the count becomes 2.
		/// </summary>
		internal void ApplyColumnChange(IWorkingSheet sheet)
		{
			ChangeTracker.ChangeScope scope = sheet.GetWorkbookView().GetPendingChange().GetScope();
			if (!scope.IsActive())
			{
				return;
			}
			int start = scope.GetStart();
			int end = scope.GetEnd();
			int delta = scope.GetDelta();
			if (delta < 0)
			{
				int kept = 0;
				for (int i = 0; i < Count; i++)
				{
					WorkingCell cell = this[i];
					if (cell.Column() >= start)
					{
						// kept never exceeds i, so writing to slot target never overwrites a cell
						// that has not been visited yet.
						int target = kept++;
						WorkingCell moved = this[target];
						// When target equals i the cell is already in place and its slot must not
						// be cleared.
						if (moved != cell)
						{
							moved = cell;
							this[target] = cell;
							this[i] = null;
						}
						// delta is passed as the first Offset argument.
						moved.Offset(delta, 0);
					}
					else
					{
						AddRecyclable(cell);
						this[i] = null;
					}
				}
				SetCount(kept);
				return;
			}
			// Walks backwards, so lowering Count drops entries from the tail without moving the
			// entries still to be visited.
			for (int i = Count - 1; i >= 0; i--)
			{
				WorkingCell cell = this[i];
				if (cell.Column() <= end)
				{
					cell.Offset(delta, 0);
				}
				else
				{
					AddRecyclable(cell);
					this[i] = null;
					SetCount(Count - 1);
				}
			}
		}

		internal void Complete()
		{
		}

		internal override UIElement CreateUIElement()
		{
			return new WorkingCell();
		}

		/// <summary>
		/// Inserts at the sheet's insert index when the column lies below its insert limit;
		/// otherwise appends to the end of the row.
		/// </summary>
		internal WorkingCell AddCell(IWorkingSheet sheet, int column)
		{
			if (column < sheet.GetInsertLimit())
			{
				int index = sheet.GetInsertIndex();
				return Insert(index);
			}
			return Add();
		}

		/// <summary>
		/// Ignores the column and row arguments. It returns true as soon as any cell reports a
		/// change.
		/// </summary>
		internal bool HasConditionalChange(IWorkingSheet sheet, int firstColumn, int lastColumn, int rowIndex)
		{
			for (int i = 0; i < Count; i++)
			{
				if (this[i].HasConditionalChange(sheet))
				{
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// In print and print preview every cell is re-laid out on recalc. On screen, a cell
		/// without an extension is re-laid out only when the settings report its position as
		/// overflow-affected. A cell that extends left or right is always passed to the auto-fit
		/// tracker, whether or not a recalc is pending.
		/// </summary>
		internal void Relayout(IWorkingSheet sheet, int firstColumn, int lastColumn)
		{
			RenderContext context = sheet.GetRenderContext();
			RenderOptions options = sheet.GetRenderOptions();
			AutoFitTracker autoFit = sheet.GetHost().GetAutoFitTracker();
			SheetSettings settings = sheet.GetSettings();
			bool recalc = sheet.NeedsRecalc();
			RenderMode mode = sheet.GetRenderMode();
			bool relayoutAll = false;
			if (mode == RenderMode.Print || mode == RenderMode.PrintPreview)
			{
				relayoutAll = true;
			}
			for (int i = 0; i < Count; i++)
			{
				WorkingCell cell = this[i];
				if (cell.HasExtension())
				{
					if (recalc)
					{
						cell.Relayout(context, options);
					}
					autoFit.Include(sheet, cell.GetCellStyle());
				}
				else if (recalc)
				{
					if (relayoutAll || settings.IsOverflowAffected(cell.Row(), cell.Column()))
					{
						cell.Relayout(context, options);
					}
				}
			}
		}

		void GridSearch.IGridItemList.Reset(int count)
		{
			Reset(count);
		}

		SheetBlock.SheetBlockList GridSearch.IGridItemList.GetBlocks()
		{
			return null;
		}

		CellTextLayoutList GridSearch.IGridItemList.GetCells()
		{
			return this;
		}

		void IWorkingTiles.Reset(int count)
		{
			Reset(count);
		}

		void IWorkingTiles.ApplyColumnChange(IWorkingSheet sheet)
		{
			ApplyColumnChange(sheet);
		}

		void IWorkingTiles.Complete()
		{
			Complete();
		}

		WorkingCell IWorkingTiles.AddCell(IWorkingSheet sheet, int column)
		{
			return AddCell(sheet, column);
		}

		CellTextLayoutList IWorkingTiles.GetCells()
		{
			return this;
		}

		OverlayBlock.List IWorkingTiles.GetOverlays()
		{
			return null;
		}

		void IWorkingTiles.Offset(int rows, int columns)
		{
			Offset(rows, columns);
		}

		bool IWorkingTiles.HasConditionalChange(IWorkingSheet sheet, int firstColumn, int lastColumn, int rowIndex)
		{
			return HasConditionalChange(sheet, firstColumn, lastColumn, rowIndex);
		}

		void IWorkingTiles.Relayout(IWorkingSheet sheet, int firstColumn, int lastColumn)
		{
			Relayout(sheet, firstColumn, lastColumn);
		}
	}

	/// <summary>
	/// Format type that makes a General-aligned, unrotated value align left, just like text.
	/// </summary>
	private const int TextFormatType = 49;

	/// <summary>
	/// Orientation value for stacked vertical text. It turns off wrapping and overflow and centres
	/// General alignment.
	/// </summary>
	private const int VerticalTextOrientation = 255;

	/// <summary>
	/// Upper bound on the text length that RepeatFill builds.
	/// </summary>
	private const int MaxTextLength = 65535;

	/// <summary>
	/// The only font style bits that per-cell overrides may replace; underline is handled on its
	/// own.
	/// </summary>
	private const FontStyleFlags OverridableStyles = FontStyleFlags.Bold | FontStyleFlags.Italic | FontStyleFlags.Strikeout;

	private int row;

	private int column;

	/// <summary>
	/// Bit set read and written by the Is/Set pairs below. Reset clears it and CopyFrom copies it.
	/// </summary>
	private CellFlags flags;

	/// <summary>
	/// Created lazily by EnsureSpill for borders and indent, and kept when the cell is reset, so a
	/// cell that had a spill keeps it for reuse.
	/// </summary>
	private CellSpill spill;

	/// <summary>
	/// Defaults to Normal. Reset does not touch it. GetPadding tests it to decide whether to drop
	/// the top padding in print modes.
	/// </summary>
	private OverflowKind overflowKind = OverflowKind.Normal;

	CellSpill.OwnerFlags CellSpill.IOwner.GetFlags()
	{
		CellSpill.OwnerFlags ownerFlags = CellSpill.OwnerFlags.Default;
		if (IsPlaceholder())
		{
			ownerFlags |= CellSpill.OwnerFlags.Placeholder;
		}
		return ownerFlags;
	}

	CellStyle CellSpill.IOwner.GetStyle()
	{
		return GetCellStyle();
	}

	/// <summary>
	/// Simple text always reports Left to the spill, whatever alignment is stored on the cell.
	/// </summary>
	HAlign CellSpill.IOwner.GetEffectiveHorizontalAlignment()
	{
		if (!IsSimpleText())
		{
			return GetHorizontalAlignment();
		}
		return HAlign.Left;
	}

	VAlign CellSpill.IOwner.GetEffectiveVerticalAlignment()
	{
		return GetVerticalAlignment();
	}

	int IWorkingTile.GetColumn()
	{
		return Column();
	}

	bool IWorkingTile.IsFormulaShown()
	{
		return IsFormulaShown();
	}

	bool IWorkingTile.HasExtension()
	{
		return HasExtension();
	}

	CellStyle IWorkingTile.GetStyle(int rowIndex, int columnIndex)
	{
		return GetStyle(rowIndex, columnIndex);
	}

	bool IWorkingTile.HasConditionalChange(IWorkingSheet sheet, int firstColumn, int lastColumn, int rowIndex)
	{
		return HasConditionalChange(sheet);
	}

	void IWorkingTile.Offset(int rows, int columns)
	{
		Offset(rows, columns);
	}

	void IWorkingTile.Relayout(RenderContext context, RenderOptions options, int firstColumn, int lastColumn)
	{
		Relayout(context, options);
	}

	void IWorkingTile.Draw(DrawContext context)
	{
		base.Draw(context);
	}

	int IWorkingTile.DrawRange(DrawContext context, TileRun[] runs, int start, int count, ref int position, int first, int last)
	{
		return base.DrawRange(context, runs, start, count, ref position, first, last);
	}

	internal int Column()
	{
		return column;
	}

	internal bool IsWrapped()
	{
		return (flags & CellFlags.Wrapped) != CellFlags.None;
	}

	internal void SetWrapped(bool value)
	{
		if (value)
		{
			flags |= CellFlags.Wrapped;
		}
		else
		{
			flags &= ~CellFlags.Wrapped;
		}
	}

	internal bool IsFormulaShown()
	{
		return (flags & CellFlags.FormulaShown) != CellFlags.None;
	}

	internal void SetFormulaShown(bool value)
	{
		if (value)
		{
			flags |= CellFlags.FormulaShown;
		}
		else
		{
			flags &= ~CellFlags.FormulaShown;
		}
	}

	internal CellFlags StateFlags()
	{
		return flags;
	}

	internal CellSpill Spill()
	{
		return spill;
	}

	internal bool HasSpill()
	{
		return spill != null;
	}

	internal bool IsShrinkToFit()
	{
		return (flags & CellFlags.ShrinkToFit) != CellFlags.None;
	}

	internal void SetShrinkToFit(bool value)
	{
		if (value)
		{
			flags |= CellFlags.ShrinkToFit;
		}
		else
		{
			flags &= ~CellFlags.ShrinkToFit;
		}
	}

	internal bool IsMerged()
	{
		return (flags & CellFlags.Merged) != CellFlags.None;
	}

	internal void SetMerged(bool value)
	{
		if (value)
		{
			flags |= CellFlags.Merged;
		}
		else
		{
			flags &= ~CellFlags.Merged;
		}
	}

	internal bool IsLocked()
	{
		return (flags & CellFlags.Locked) != CellFlags.None;
	}

	internal void SetLocked(bool value)
	{
		if (value)
		{
			flags |= CellFlags.Locked;
		}
		else
		{
			flags &= ~CellFlags.Locked;
		}
	}

	internal virtual bool IsPlaceholder()
	{
		return false;
	}

	/// <summary>
	/// Returns the RightOccupied flag. ApplyAlignment uses it to stop left-aligned and fill text
	/// from running right.
	/// </summary>
	internal bool GetCell()
	{
		return (flags & CellFlags.RightOccupied) != CellFlags.None;
	}

	internal void SetRightOccupied(bool value)
	{
		if (value)
		{
			flags |= CellFlags.RightOccupied;
		}
		else
		{
			flags &= ~CellFlags.RightOccupied;
		}
	}

	internal bool SpillsOver()
	{
		return IsSpreading() || IsOverflowing();
	}

	internal bool IsSpreading()
	{
		return (flags & CellFlags.Spreading) != CellFlags.None;
	}

	internal void SetSpreading(bool value)
	{
		if (value)
		{
			flags |= CellFlags.Spreading;
		}
		else
		{
			flags &= ~CellFlags.Spreading;
		}
	}

	internal bool IsOverflowing()
	{
		return (flags & CellFlags.Overflowing) != CellFlags.None;
	}

	internal void SetOverflowing(bool value)
	{
		if (value)
		{
			flags |= CellFlags.Overflowing;
		}
		else
		{
			flags &= ~CellFlags.Overflowing;
		}
	}

	internal bool IsLeftOccupied()
	{
		return (flags & CellFlags.LeftOccupied) != CellFlags.None;
	}

	internal void SetLeftOccupied(bool value)
	{
		if (value)
		{
			flags |= CellFlags.LeftOccupied;
		}
		else
		{
			flags &= ~CellFlags.LeftOccupied;
		}
	}

	internal bool IsText()
	{
		return (flags & CellFlags.Text) != CellFlags.None;
	}

	internal void SetIsText(bool value)
	{
		if (value)
		{
			flags |= CellFlags.Text;
		}
		else
		{
			flags &= ~CellFlags.Text;
		}
	}

	internal bool HasExtension()
	{
		return ExtendsLeft() || ExtendsRight();
	}

	internal bool ExtendsLeft()
	{
		return (flags & CellFlags.ExtendsLeft) != CellFlags.None;
	}

	internal void SetExtendsLeft(bool value)
	{
		if (value)
		{
			flags |= CellFlags.ExtendsLeft;
		}
		else
		{
			flags &= ~CellFlags.ExtendsLeft;
		}
	}

	internal bool ExtendsRight()
	{
		return (flags & CellFlags.ExtendsRight) != CellFlags.None;
	}

	internal void SetExtendsRight(bool value)
	{
		if (value)
		{
			flags |= CellFlags.ExtendsRight;
		}
		else
		{
			flags &= ~CellFlags.ExtendsRight;
		}
	}

	internal int Row()
	{
		return row;
	}

	internal override OverflowKind GetOverflowKind()
	{
		return overflowKind;
	}

	/// <summary>
	/// True for spans over one row or column, rotation, a spill, or justified alignment on either
	/// axis.
	/// </summary>
	internal bool NeedsComplexLayout()
	{
		return GetRowSpan() > 1 || GetColumnSpan() > 1 || IsRotated() || HasSpill() || GetHorizontalAlignment() == HAlign.Justify || GetVerticalAlignment() == VAlign.Justify;
	}

	int GridSearch.SearchSegment.GetColumn()
	{
		return Column();
	}

	int GridSearch.SearchSegment.GetRow()
	{
		return Row();
	}

	int GridSearch.SearchSegment.GetLeft()
	{
		return GetLeft();
	}

	int GridSearch.SearchSegment.GetRight()
	{
		return GetRight();
	}

	int GridSearch.SearchSegment.GetTop()
	{
		return GetTop();
	}

	int GridSearch.SearchSegment.GetBottom()
	{
		return GetBottom();
	}

	CellStyle GridSearch.SearchSegment.GetStyle()
	{
		return GetCellStyle();
	}

	/// <summary>
	/// source must be a WorkingCell. The spill is copied into this cell's own spill object, created
	/// if needed, so the two cells never share one.
	/// </summary>
	internal override void CopyFrom(UIElement source)
	{
		base.CopyFrom(source);
		WorkingCell other = source as WorkingCell;
		row = other.row;
		column = other.column;
		flags = other.flags;
		if (other.HasSpill())
		{
			EnsureSpill().CopyFrom(other.spill);
		}
		else
		{
			spill = null;
		}
	}

	internal override void Release()
	{
		base.Release();
		if (HasSpill())
		{
			spill.Release();
		}
	}

	/// <summary>
	/// Moves x right by the spill indent and shrinks width by the same amount, never below 0.
	/// Normal-overflow cells in print modes, other than placeholders, get no top padding.
	/// </summary>
	internal override void GetPadding(RenderMode mode, out int x, out int y, out int width, out int height)
	{
		base.GetPadding(mode, out x, out y, out width, out height);
		if (HasSpill())
		{
			int indent = Spill().GetIndent();
			x += indent;
			width = Math.Max(0, width - indent);
		}
		if (GetOverflowKind() == OverflowKind.Normal && (mode == RenderMode.Print || mode == RenderMode.PrintPreview) && !IsPlaceholder())
		{
			y = 0;
		}
	}

	internal CellStyle GetStyle(int rowIndex, int columnIndex)
	{
		return GetCellStyle();
	}

	/// <summary>
	/// The ShrinkToFit flag is set from HasFormula in ApplyAlignment, so only formula cells take
	/// the costly path. They are laid out again on the sheet's shared scratch cell, and its text or
	/// content is compared with this cell's. Any cell whose row is dirty in the eval context also
	/// reports a change.
	/// </summary>
	internal bool HasConditionalChange(IWorkingSheet sheet)
	{
		if (IsShrinkToFit())
		{
			IValue value = sheet.GetValues()[Row(), Column()];
			if (value != null && value.HasFormula)
			{
				IRange range = sheet.GetCells()[Row(), Column()];
				// The scratch cell is shared by the sheet and overwritten on each call, so its
				// state is only valid until the next use.
				WorkingCell scratch = sheet.GetScratchCell();
				scratch.SetLocation(Row(), Column());
				scratch.SetBounds(GetLeft(), GetTop(), GetWidth(), GetHeight());
				scratch.ApplyAlignment(sheet, range, value);
				scratch.PrepareContent(sheet, range);
				if (content.GetDisplay().HasText() && scratch.content.GetDisplay().HasText())
				{
					if (!string.Equals(GetText(), scratch.GetText()))
					{
						return true;
					}
				}
				else if (!content.SameAs(ref scratch.content))
				{
					return true;
				}
			}
		}
		return sheet.GetEvalContext().IsRowDirty(Row());
	}

	internal override void Reset()
	{
		base.Reset();
		// Location and flags are cleared, but the spill object is only reset, so it stays attached
		// for reuse.
		row = (column = 0);
		flags = CellFlags.None;
		if (HasSpill())
		{
			spill.Reset();
		}
	}

	/// <summary>
	/// In formula view, non-text values and formulas are left-aligned at the bottom with no wrap,
	/// overflow or rotation. Literal text in formula view keeps its normal formatting. Only the
	/// neighbour checks are skipped in formula view, so spreading and overflow stay off there.
	/// </summary>
	internal void ApplyAlignment(IWorkingSheet sheet, IRange range, IValue value)
	{
		SpreadsheetGear.Advanced.Cells.ValueType type = value.Type;
		bool isText = type == SpreadsheetGear.Advanced.Cells.ValueType.Text;
		bool hasFormula = value.HasFormula;
		bool showFormulas = sheet.ShowsFormulas();
		bool plainText;
		bool wrap;
		bool allowOverflow;
		int orientation;
		HAlign hAlign;
		VAlign vAlign;
		if (showFormulas && (!isText || hasFormula))
		{
			plainText = false;
			wrap = (allowOverflow = false);
			orientation = 0;
			hAlign = HAlign.Left;
			vAlign = VAlign.Bottom;
		}
		else
		{
			plainText = isText && !hasFormula;
			wrap = isText && range.WrapText;
			allowOverflow = true;
			orientation = range.Orientation;
			hAlign = range.HorizontalAlignment;
			vAlign = range.VerticalAlignment;
			switch (hAlign)
			{
			// Example: a number with orientation 0 whose format type is not TextFormatType aligns
			// right. A logical or error value is always centred.
			case HAlign.General:
				if (type == SpreadsheetGear.Advanced.Cells.ValueType.Logical || type == SpreadsheetGear.Advanced.Cells.ValueType.Error)
				{
					hAlign = HAlign.Center;
				}
				else if (orientation == 90)
				{
					hAlign = HAlign.Right;
				}
				else if (orientation == VerticalTextOrientation)
				{
					hAlign = HAlign.Center;
				}
				else if (orientation == -90)
				{
					hAlign = HAlign.Left;
				}
				else if (orientation == 0)
				{
					hAlign = ((isText || RangeHelper.GetFormat(range).GetNumberFormat().GetFormatType() == TextFormatType) ? HAlign.Left : HAlign.Right);
				}
				else
				{
					// Any other angle: positive angles align left, negative angles align right.
					hAlign = ((orientation > 0) ? HAlign.Left : HAlign.Right);
				}
				break;
			// Centre-across-selection always draws unrotated.
			case HAlign.CenterAcrossSelection:
				orientation = 0;
				break;
			// Fill repeats the text itself, so wrap, overflow and rotation are switched off.
			case HAlign.Fill:
				plainText = false;
				wrap = (allowOverflow = false);
				orientation = 0;
				break;
			case HAlign.Justify:
			case HAlign.Distributed:
				wrap = true;
				break;
			}
			if (orientation == VerticalTextOrientation)
			{
				wrap = (allowOverflow = false);
			}
		}
		bool spreads = false;
		bool overflows = false;
		if (!showFormulas)
		{
			if (!wrap)
			{
				if (isText)
				{
					// Text overflows when it is unrotated or strictly between -90 and 90 degrees.
					// A non-text value overflows only when it is rotated within that range, so a
					// number at 45 overflows but one at 0 does not.
					overflows = orientation == 0 || (orientation > -90 && orientation < 90);
				}
				else
				{
					overflows = orientation != 0 && orientation > -90 && orientation < 90;
				}
			}
			bool leftOccupied = IsLeftOccupied();
			bool rightOccupied = GetCell();
			// Direction checks: left-aligned text may not run into an occupied right neighbour,
			// and right-aligned text may not run into an occupied left neighbour. Fill spreads
			// only when the right side is free.
			switch (hAlign)
			{
			case HAlign.Left:
				if (rightOccupied)
				{
					overflows = false;
				}
				break;
			case HAlign.Right:
				if (leftOccupied)
				{
					overflows = false;
				}
				break;
			case HAlign.CenterAcrossSelection:
				spreads = true;
				break;
			case HAlign.Fill:
				if (rightOccupied)
				{
					overflows = false;
				}
				else
				{
					spreads = true;
				}
				break;
			}
			// Next to an occupied neighbour, a locked unrotated cell or any cell in a merged area
			// gives up both spreading and overflow.
			if ((leftOccupied || rightOccupied) && (spreads || overflows))
			{
				if ((IsLocked() && orientation == 0) || sheet.IsInMergedArea(Row(), Column()))
				{
					spreads = (overflows = false);
				}
			}
		}
		SetHorizontalAlignment(hAlign);
		SetVerticalAlignment(vAlign);
		SetOrientation(orientation);
		// These flags are reused: ShrinkToFit records whether there is a formula, and Merged
		// records whether the cell holds literal text. PrepareContent and HasConditionalChange
		// read them with that meaning.
		SetShrinkToFit(hasFormula);
		SetReversed(false);
		SetSpreading(spreads);
		SetOverflowing(overflows);
		SetMerged(plainText);
		SetIsText(isText);
		SetWrapping(wrap, allowOverflow);
	}

	/// <summary>
	/// Text wrapping, word breaking and line breaks are always switched on or off together;
	/// overflow is set on its own.
	/// </summary>
	internal void SetWrapping(bool wrap, bool allowOverflow)
	{
		SetWrapText(wrap);
		SetBreakWords(wrap);
		SetLineBreaks(wrap);
		SetOverflowAllowed(allowOverflow);
	}

	/// <summary>
	/// Must run after ApplyAlignment, because it reads the rotation, wrapping, text and merged
	/// flags that ApplyAlignment sets.
	/// </summary>
	internal void PrepareContent(IWorkingSheet sheet, IRange range)
	{
		sheet.GetRenderContext().GetScale();
		CellStyleSource styles = sheet.GetStyleSource();
		SetFont(range.Font);
		bool drawText;
		if (sheet.ShowsFormulas())
		{
			PrepareBorder(sheet, false, out drawText);
			PrepareFont(sheet, false);
			// The formula text is withheld only when the range hides its formula and the style
			// source protects formulas.
			if (!range.FormulaHidden || !styles.ProtectsFormulas())
			{
				SetDisplayText(range.Formula, false);
			}
			Measure(sheet);
			return;
		}
		bool rotated = IsRotated();
		bool vertical = IsVerticalText();
		// Rotated or stacked text is fitted against the available height instead of the width.
		bool fitToHeight = rotated | vertical;
		PrepareBorder(sheet, fitToHeight, out drawText);
		// The border step can suppress the text; the cell then keeps only its border.
		if (!drawText)
		{
			return;
		}
		bool isText = IsText();
		bool markRows = false;
		bool formatted = content.Format(styles, Row(), Column(), sheet.UsesColumnLimit(), vertical, ref markRows);
		if (markRows)
		{
			MarkRowsDirty(sheet);
		}
		if (formatted)
		{
			// Literal text with rich-text runs takes its runs. With more than one run it is
			// measured as is, and padding, shrinking and fill do not apply.
			if (IsMerged())
			{
				RichText.Run[] runs;
				CellTextHelper.GetRichTextRuns(styles, Row(), Column(), out runs);
				if (runs != null && runs.Length != 0)
				{
					ApplyRuns(ref content.Text, runs, false);
					if (GetRunCount() > 1)
					{
						Measure(sheet);
						return;
					}
				}
			}
			PrepareFont(sheet, true);
			string text = content.GetDisplay().ToString();
			// Non-text values that do not wrap lose their newlines, so they stay on one line.
			bool stripNewLines = !isText && !IsWrapText() && text.Contains("\n");
			SetDisplayText(text, stripNewLines);
			// Padded formats must fill exactly the cell, so they may never overflow.
			if (content.GetPadCount() > 0)
			{
				SetOverflowAllowed(false);
			}
			Measure(sheet);
			int padded = 0;
			bool isFill = GetHorizontalAlignment() == HAlign.Fill;
			if (content.GetPadCount() > 0)
			{
				// If even the unpadded text does not fit, it is replaced by one "#" with a single
				// padding slot at its start, and that is padded instead.
				if (GetExtentWidth() > AvailableWidth())
				{
					SetLayoutWidth(0f);
					content.Clear();
					text = "#";
					content.SetText(new RichText(text));
					content.SetPadding(1, content.GetDisplay().GetRunStart(0));
					SetDisplayText(text, stripNewLines);
					Measure(sheet);
				}
				int padSlots = content.GetPadCount();
				int padState = 0;
				int limit = AvailableWidth();
				// In formula view, fill alignment is also held to the column's width.
				if (IsFormulaShown() && isFill)
				{
					limit = Math.Min(limit, sheet.GetColumnWidth(Column()));
				}
				double lastWidth = GetTextWidth();
				double lastHeight = GetTextHeight();
				double[] steps = null;
				int stepCount = 0;
				// Adds one pad at a time until the extent passes the limit. It also stops if the
				// measured text did not grow, so a pad that adds no width cannot loop forever.
				while (fitToHeight ? (GetExtentHeight() <= AvailableHeight()) : (GetExtentWidth() <= limit))
				{
					content.AddPadding(ref padState, 1);
					if (padded == 0 && !fitToHeight)
					{
						steps = new double[padSlots];
					}
					padded++;
					text = content.GetDisplay().ToString();
					SetDisplayText(text, stripNewLines);
					Measure(sheet);
					if (vertical ? (GetTextHeight() <= lastHeight) : (GetTextWidth() <= lastWidth))
					{
						break;
					}
					// Width runs only: once each pad slot has been measured once, the rest is
					// projected instead of measured. Example with 2 slots, steps 3 and 5, width 80
					// and limit 100: 83, 88, 91, 96 and 99 all fit, and the next 5 would reach
					// 104, so 5 pads are added, split 3 to the first slot and 2 to the second.
					if (steps != null)
					{
						steps[stepCount] = GetTextWidth() - lastWidth;
						if (++stepCount == steps.Length)
						{
							double width = GetExtentWidth();
							int slot = 0;
							int applied = padded;
							while (true)
							{
								double step = steps[slot];
								if (width + step >= limit)
								{
									break;
								}
								padded++;
								width += step;
								if (++slot == stepCount)
								{
									slot = 0;
								}
							}
							// The projected pads are spread evenly over the slots, and the
							// remainder goes one at a time to the first calls.
							int perSlot = (padded - applied) / padSlots;
							int remainder = (padded - applied) % padSlots;
							while (applied < padded)
							{
								int count = perSlot;
								if (remainder != 0)
								{
									count++;
									remainder--;
								}
								content.AddPadding(ref padState, count);
								applied += count;
							}
							steps = null;
							if (applied != padded)
							{
								text = content.GetDisplay().ToString();
								SetDisplayText(text, stripNewLines);
								Measure(sheet);
							}
						}
					}
					lastWidth = GetTextWidth();
					lastHeight = GetTextHeight();
				}
				// Removes pads one at a time until the extent fits again. This undoes any
				// overshoot left by the adding loop.
				while (padded != 0 && (fitToHeight ? (GetExtentHeight() >= AvailableHeight()) : (GetExtentWidth() > limit)))
				{
					content.RemovePadding(ref padState);
					padded--;
					text = content.GetDisplay().ToString();
					SetDisplayText(text, stripNewLines);
					Measure(sheet);
				}
			}
			// Only unpadded content is shrunk. Shrink returning false leaves formatted false,
			// which sends non-text values to the "#" fill below.
			if (padded == 0)
			{
				while (fitToHeight ? (GetExtentHeight() > AvailableHeight()) : (GetExtentWidth() > AvailableWidth()))
				{
					formatted = content.Shrink(styles, vertical);
					if (!formatted)
					{
						break;
					}
					text = content.GetDisplay().ToString();
					SetDisplayText(text, stripNewLines);
					Measure(sheet);
				}
			}
			if (formatted && IsSimpleText())
			{
				if (isFill)
				{
					if (GetIndentLevel() != 0)
					{
						content.ApplyIndent();
						text = content.GetDisplay().ToString();
						SetDisplayText(text, stripNewLines);
					}
					// Fill repeats the final text, indent included, across the cell.
					RepeatFill(sheet, GetText(), fitToHeight, vertical);
				}
				else if (stripNewLines && CanWrap() && range.WrapText)
				{
					SetWrapping(true, true);
					SetDisplayText(text, false);
				}
			}
		}
		// A non-text value that cannot be formatted or shrunk to fit is shown centred as repeated
		// "#".
		if (!formatted && !isText)
		{
			SetHorizontalAlignment(HAlign.Center);
			if (vertical)
			{
				SetVerticalAlignment(VAlign.Center);
			}
			RepeatFill(sheet, "#", fitToHeight, vertical);
		}
	}

	/// <summary>
	/// drawText starts true, and the style source may clear it. Weights are dropped for
	/// fitted-to-height text only while text is drawn. A border is stored in the spill only on a
	/// read-only sheet; otherwise any old spill border is cleared.
	/// </summary>
	private void PrepareBorder(IWorkingSheet sheet, bool skipWeights, out bool drawText)
	{
		BorderLines lines = BorderLines.Empty;
		BorderWeights weights = BorderWeights.Empty;
		bool markRows = false;
		RenderContext context = sheet.GetRenderContext();
		DisplayScale scale = context.GetScale();
		CellStyleSource styles = sheet.GetStyleSource();
		drawText = true;
		styles.GetBorders(Row(), Column(), ref lines, ref weights, ref drawText, ref markRows);
		if (drawText && skipWeights)
		{
			weights = BorderWeights.Empty;
		}
		if ((lines.IsSet() || weights.IsSet()) && sheet.IsReadOnly())
		{
			if (weights.IsSet())
			{
				weights.Width = styles.GetBorderWidth(scale, scale.ToPixels(GetBorderWeight()));
			}
			EnsureSpill().SetBorder(context, ref lines, ref weights);
		}
		else
		{
			ClearSpillBorder();
		}
		if (markRows)
		{
			MarkRowsDirty(sheet);
		}
	}

	/// <summary>
	/// A FakeWorkingCell also marks the row of its owner, so that row is evaluated again as well.
	/// </summary>
	private void MarkRowsDirty(IWorkingSheet sheet)
	{
		sheet.GetEvalContext().MarkRowDirty(Row());
		FakeWorkingCell fake = this as FakeWorkingCell;
		if (fake != null)
		{
			sheet.GetEvalContext().MarkRowDirty(fake.GetOwnerRow());
		}
	}

	/// <summary>
	/// The hyperlink colour replaces the font colour only when allowed. Overrides may change bold,
	/// italic, strikeout and underline; all other style bits are kept. Any underline style other
	/// than None is drawn as a single underline.
	/// </summary>
	private void PrepareFont(IWorkingSheet sheet, bool allowHyperlink)
	{
		Color color = GetFontColor();
		if (allowHyperlink && content.IsHyperlink())
		{
			color = content.GetHyperlinkColor();
		}
		CellStyleSource styles = sheet.GetStyleSource();
		FontStyleFlags style = GetFontStyle();
		FontFormat.StyleOverrides overrides = (FontFormat.StyleOverrides)(style & OverridableStyles);
		UnderlineStyle underline = (((style & FontStyleFlags.Underline) == FontStyleFlags.None) ? UnderlineStyle.None : UnderlineStyle.Single);
		bool changed = false;
		bool markRows = false;
		styles.GetFontOverrides(Row(), Column(), ref overrides, ref underline, ref color, ref changed, ref markRows);
		if (markRows)
		{
			MarkRowsDirty(sheet);
		}
		style = (style & ~OverridableStyles) | ((FontStyleFlags)overrides & OverridableStyles);
		if (underline == UnderlineStyle.Single)
		{
			style |= FontStyleFlags.Underline;
		}
		else
		{
			style &= ~FontStyleFlags.Underline;
		}
		SetFontStyle(style);
		SetFontColor(color);
	}

	/// <summary>
	/// Sets the layout box that the base measures against, then measures borders. Does nothing when
	/// the cell is not measurable.
	/// </summary>
	internal void Measure(IWorkingSheet sheet)
	{
		if (IsMeasurable())
		{
			if (IsWrapText())
			{
				double width;
				double height;
				if (IsRotated())
				{
					// A quarter turn swaps width and height. Other angles use a square whose side
					// is the smaller of the two.
					if (IsQuarterTurn())
					{
						width = AvailableHeight();
						height = AvailableWidth();
					}
					else
					{
						width = (height = Math.Min(AvailableWidth(), AvailableHeight()));
					}
				}
				else
				{
					width = AvailableWidth();
					height = AvailableHeight();
				}
				SetLayoutWidth(CellTextHelper.ToLayoutUnits(width));
				SetLayoutHeight(CellTextHelper.ToLayoutUnits(height));
			}
			else
			{
				double width;
				if (IsRotated())
				{
					if (IsText())
					{
						// Rotated unwrapped text gets the line length that fits the cell height at
						// that angle. Example: height 20 at 30 degrees gives 20 / 0.5 = 40.
						double angle = MathHelper.ToRadians(OrientationHelper.ToDegrees(GetRotation()));
						width = AvailableHeight() / Math.Sin(angle);
					}
					else
					{
						width = 0.0;
					}
				}
				else
				{
					// Unrotated unwrapped text takes its layout width from the sheet height.
					width = sheet.GetHeight();
				}
				SetLayoutWidth(CellTextHelper.ToLayoutUnits(width));
			}
			MeasureBorders(sheet.GetRenderContext(), sheet.GetRenderOptions());
		}
	}

	internal override void Offset(int rows, int columns)
	{
		base.Offset(rows, columns);
		if (HasSpill())
		{
			spill.Offset(rows, columns);
		}
	}

	/// <summary>
	/// The spill is re-laid out before the base cell.
	/// </summary>
	internal override void Relayout(RenderContext context, RenderOptions options)
	{
		if (HasSpill())
		{
			spill.Relayout(context);
		}
		base.Relayout(context, options);
	}

	internal override void Prepare(RenderContext context, PrepareInfo info)
	{
		base.Prepare(context, info);
		if (HasSpill())
		{
			spill.Prepare(context, info);
		}
	}

	internal void SetLocation(int rowIndex, int columnIndex)
	{
		row = rowIndex;
		column = columnIndex;
	}

	internal void SetOverflowKind(OverflowKind kind)
	{
		overflowKind = kind;
	}

	/// <summary>
	/// Width left after the spill indent, never below 0.
	/// </summary>
	private int AvailableWidth()
	{
		return Math.Max(0, GetWidth() - SpillIndent());
	}

	private int AvailableHeight()
	{
		return GetHeight();
	}

	private int SpillIndent()
	{
		if (!HasSpill())
		{
			return 0;
		}
		return spill.GetIndent();
	}

	private CellSpill EnsureSpill()
	{
		if (spill == null)
		{
			spill = new CellSpill(this);
		}
		return spill;
	}

	private void ClearSpillBorder()
	{
		if (spill != null)
		{
			spill.ClearBorder();
		}
	}

	/// <summary>
	/// Appends copies of pattern until the extent overflows, then drops the last copy and stops. It
	/// also stops when the text stops growing or when MaxTextLength would be passed. After the
	/// second copy, the per-copy growth sets how many copies to add in one step. Example: available
	/// 100, extent 20 and growth 10 give 8 extra copies. The next pass adds an eleventh, overflows,
	/// and truncates back to ten.
	/// </summary>
	private void RepeatFill(IWorkingSheet sheet, string pattern, bool fitToHeight, bool vertical)
	{
		content.Clear();
		double lastWidth = 0.0;
		double lastHeight = 0.0;
		int passes = 0;
		while (content.Text.GetLength() + pattern.Length <= MaxTextLength)
		{
			passes++;
			content.Text.Append(pattern);
			SetDisplayText(content.Text.ToString(), false);
			Measure(sheet);
			if (fitToHeight ? (GetExtentHeight() > AvailableHeight()) : (GetExtentWidth() > AvailableWidth()))
			{
				content.Text.Truncate(content.Text.GetLength() - pattern.Length);
				SetDisplayText(content.Text.ToString(), false);
				return;
			}
			if (vertical ? (GetTextHeight() <= lastHeight) : (GetTextWidth() <= lastWidth))
			{
				break;
			}
			if (passes == 2)
			{
				for (int extra = (int)(vertical ? ((AvailableHeight() - GetExtentHeight()) / (GetTextHeight() - lastHeight)) : ((AvailableWidth() - GetExtentWidth()) / (GetTextWidth() - lastWidth))); extra > 0 && content.Text.GetLength() + pattern.Length <= MaxTextLength; extra--)
				{
					content.Text.Append(pattern);
				}
			}
			lastWidth = GetTextWidth();
			lastHeight = GetTextHeight();
		}
	}

	/// <summary>
	/// Removes newlines only; other characters are passed through unchanged.
	/// </summary>
	private void SetDisplayText(string text, bool stripNewLines)
	{
		if (stripNewLines)
		{
			text = text.Replace("\n", "");
		}
		SetText(text);
	}

	void GridSearch.SearchSegment.SetStyle(CellStyle style)
	{
		SetCellStyle(style);
	}

	/// <summary>
	/// Cells never belong to a block, so this is always null.
	/// </summary>
	SheetBlock GridSearch.SearchSegment.GetBlock()
	{
		return null;
	}

	WorkingCell GridSearch.SearchSegment.GetCell()
	{
		return this;
	}
}

/*
 * Handles pointer input on a worksheet view: hovering over hyperlinks and comments, pressing to
 * start a cell selection, dragging to extend it with scrolling, and releasing to finish. The hover
 * handler 礜 records the hyperlink and comment under the pointer, and the cursor query, screen-tip
 * and comment-popup helpers read those fields. The press handler 稣 sets anchorCell and
 * selectionRange and may set isSelecting. The tick, move and release handlers act only while
 * isSelecting holds, and release or cancel clear it. The nested subclass keeps this flow but takes
 * its selection mode from the pointer position and blocks ordinary selection while that mode is
 * pending.
 */
using SpreadsheetGear;
using System;
using System.Threading.Tasks;
using 䪙;

internal abstract class CellSelectionTool : 憟
{
	internal abstract class ModalHyperlinkTool : CellSelectionTool
	{
		/// <summary>
		/// Recomputed from the pointer on every hover and press. 옩.訧 means no mode is pending, and
		/// cancel resets the field to that value.
		/// </summary>
		private 옩 pendingMode;

		internal ModalHyperlinkTool(棐 owner, 繣 view)
			: base(owner, view)
		{
		}

		internal bool HasPendingMode()
		{
			return pendingMode != 옩.訧;
		}

		internal override bool 聍()
		{
			return !HasPendingMode();
		}

		/// <summary>
		/// Always gives 낖.谵, so none of the base class's cursor choices for hovered hyperlinks or
		/// hit areas apply here.
		/// </summary>
		internal override 낖 砕(鼟 mouse)
		{
			return 낖.谵;
		}

		internal override async Task<bool> 礜(虷 context, 鼟 mouse)
		{
			// Refreshed before delegating, so the base hover logic and later overrides see the
			// mode for this position.
			pendingMode = 酘().訧(mouse.贼(), mouse.谵());
			return await base.礜(context, mouse);
		}

		internal override Task<坙> 稣(虷 context, 鼟 mouse)
		{
			pendingMode = 酘().訧(mouse.贼(), mouse.谵());
			bool proceed;
			// For ꃁ the base press runs only when no mode is pending, and for ꋏ only when one is.
			// Every other kind always proceeds. A skipped press returns the completed null task.
			switch (mouse.轊())
			{
			case 虷.OperationKind.ꃁ:
				proceed = !HasPendingMode();
				break;
			case 虷.OperationKind.ꋏ:
				proceed = HasPendingMode();
				break;
			default:
				proceed = true;
				break;
			}
			if (proceed)
			{
				return base.稣(context, mouse);
			}
			return 坙.CompletedNullTask;
		}

		internal override async Task<坙> 笪(虷 context, 鼟 mouse)
		{
			// Must run before the base release, which clears isSelecting. For the two mode values
			// 6 and 7 it commits extendRange one last time, using a corner built from 鮞().谵().
			if (isSelecting && 谵().띛())
			{
				옩 mode = GetSelectionMode();
				if ((int)mode == 6 || (int)mode == 7)
				{
					CellIndex bounds = 鮞().谵();
					await global::蝾.謮<bool>(context, 谵().訧(context, extendRange, new CellIndex(bounds.陻(), bounds.麳()), 옩.贼, 씢.訧, 긜.謮));
				}
			}
			await global::蝾.谵(context, SetCommentVisibleAsync(context, false));
			return await global::蝾.謮<坙>(context, base.笪(context, mouse));
		}

		internal override async Task 腔(虷 context, 鼟 mouse, int ticks)
		{
			await global::蝾.谵(context, base.腔(context, mouse, ticks));
			// The hovered comment pops up only once ticks reaches 8 and no mode is pending.
			if (!HasPendingMode() && ticks >= 8)
			{
				await global::蝾.谵(context, SetCommentVisibleAsync(context, true));
			}
		}

		internal override async Task 簱(虷 context, bool value)
		{
			await global::蝾.谵(context, base.簱(context, value));
			pendingMode = 옩.訧;
		}

		protected override bool CanExtendSelection()
		{
			// Returning false means the first, modifier-based branch of the base press never
			// applies.
			return false;
		}

		protected override bool CanSelect()
		{
			return !HasPendingMode();
		}

		protected override 옩 GetSelectionMode()
		{
			return pendingMode;
		}

		protected override int GetDragThreshold()
		{
			// Movement is ignored until either distance reaches 5. The base value 0 lets the first
			// move count.
			return 5;
		}

		protected override void InitializeSelection(鼟 mouse)
		{
			// With a pending mode the anchor cell is adjusted through 酘().麳().謮 and becomes a
			// one-cell range. Its bounds are then widened from 遑() when 酘().龺() or 酘().ꃁ() holds.
			if (HasPendingMode())
			{
				anchorCell = 鍦().訧(mouse.贼(), mouse.谵());
				int row = anchorCell.谵();
				int column = anchorCell.酘();
				酘().麳().謮(ref row, ref column);
				anchorCell.訧(row);
				anchorCell.謮(column);
				selectionRange.dty = anchorCell;
				selectionRange.dtz = anchorCell;
				if (酘().龺())
				{
					selectionRange.贼(遑().鲥());
					selectionRange.谵(遑().麳());
				}
				if (酘().ꃁ())
				{
					selectionRange.轊(遑().鶬());
					selectionRange.蹃(遑().龺());
				}
				return;
			}
			base.InitializeSelection(mouse);
		}
	}

	/// <summary>
	/// Cell under the pointer at press time. During a drag it is replaced each time the pointer
	/// reaches a new accepted cell.
	/// </summary>
	private 흘 anchorCell;

	private CellIndex selectionRange;

	/// <summary>
	/// Range built during a drag from the current anchorCell, widened to selectionRange's extent on
	/// each axis where 遑() reports it.
	/// </summary>
	private CellIndex extendRange;

	private IHyperlink hoveredHyperlink;

	private IComment hoveredComment;

	/// <summary>
	/// True from a press inside cells that passes the checks until release or cancel.
	/// </summary>
	private bool isSelecting;

	/// <summary>
	/// Set at press and cleared when the drag threshold is first met or on release.
	/// </summary>
	private bool awaitingDragThreshold;

	internal CellSelectionTool(棐 owner, 繣 view)
		: base(owner, view)
	{
	}

	internal void ClearHover()
	{
		hoveredHyperlink = null;
		hoveredComment = null;
	}

	/// <summary>
	/// Checked in a fixed order: a hovered hyperlink wins, then the three CellSearchHelpers tests,
	/// then whether the point is inside the 鍦() area.
	/// </summary>
	internal override 낖 砕(鼟 mouse)
	{
		if (hoveredHyperlink != null)
		{
			return 낖.贼;
		}
		int x = mouse.贼();
		int y = mouse.谵();
		if (CellSearchHelpers.謮(骗(), this, x, y, false))
		{
			return 낖.陻;
		}
		if (CellSearchHelpers.訧(骗(), this, x, y, false))
		{
			return 낖.馐;
		}
		if (CellSearchHelpers.訧(骗(), x, y))
		{
			return 낖.鲥;
		}
		if (鍦().贼(x, y))
		{
			return 낖.镴;
		}
		return 낖.谵;
	}

	internal override async Task<bool> 礜(虷 context, 鼟 mouse)
	{
		int x = mouse.贼();
		int y = mouse.谵();
		if (鍦().贼(x, y))
		{
			澕 sheet = (澕)贼();
			흘 address = 鍦().訧(x, y);
			int row = address.谵();
			int column = address.酘();
			鑭().ꏖ().訧(ref row, ref column);
			// Nothing changes when moving from one plain cell to another. Work is done only if
			// something is already hovered or sheet.ꓝ accepts the cell.
			if (hoveredHyperlink != null || hoveredComment != null || sheet.ꓝ(row, column))
			{
				// 韮 and 飵 bracket the updates, and the finally block makes sure 飵 runs even if an
				// update throws.
				await global::蝾.谵(context, context.韮(虷.ActionKind.谵));
				try
				{
					if (!((坙)this).酘().馐())
					{
						IRange cell = sheet.Cells[row, column];
						IComment comment = cell.Comment;
						// The previous comment is hidden before a different one is recorded, so
						// two popups never stay open together.
						if (hoveredComment != comment)
						{
							await global::蝾.谵(context, SetCommentVisibleAsync(context, false));
							hoveredComment = comment;
						}
						if (!((坙)this).酘().鍦())
						{
							IHyperlink hyperlink = く.訧((IWorksheet)sheet, row, column);
							SetHyperlink(hyperlink);
						}
					}
				}
				finally
				{
					await global::蝾.谵(context, context.飵());
				}
			}
		}
		else if (hoveredHyperlink != null || hoveredComment != null)
		{
			await global::蝾.谵(context, context.韮(虷.ActionKind.谵));
			try
			{
				await global::蝾.谵(context, SetCommentVisibleAsync(context, false));
				hoveredComment = null;
				SetHyperlink(null);
			}
			finally
			{
				await global::蝾.谵(context, context.飵());
			}
		}
		return true;
	}

	internal override async Task<坙> 稣(虷 context, 鼟 mouse)
	{
		坙 result = await global::蝾.謮<坙>(context, base.稣(context, mouse));
		if (!((坙)this).遑() && !((坙)this).贼())
		{
			return result;
		}
		// Captured before the awaited 酘().謮 call. A change in this value during the await later
		// keeps the press from starting a drag.
		int version = ((坙)this).訧().变();
		bool wasEditing = ((坙)this).酘().颉();
		if (!await global::蝾.謮<bool>(context, ((坙)this).酘().謮(context)))
		{
			return result;
		}
		// True only when 颉() went from false to true across that call. In that case both modifier
		// branches below are skipped.
		bool startedEditing = !wasEditing && ((坙)this).酘().颉();
		if (((坙)this).贼() && 谵().뙔())
		{
			return result;
		}
		bool inCells = 鞂().訧(mouse.贼(), mouse.谵(), true, true);
		// When mouse.酘() is 2, no selection starts. The extra call is made only with neither
		// modifier held and no hovered hyperlink.
		if (mouse.酘() == 2)
		{
			if (((坙)this).遑() && !mouse.镴() && !mouse.鍦() && hoveredHyperlink == null)
			{
				await global::蝾.謮<bool>(context, ((坙)this).酘().訧(context, 뒲.贼, 늤.谵, 놝.訧, (string)null));
			}
			return result;
		}
		// The assignment sets isSelecting to inCells and tests it in one step.
		if (isSelecting = inCells)
		{
			InitializeSelection(mouse);
			if (!蹃().訧(selectionRange))
			{
				isSelecting = false;
				return result;
			}
			awaitingDragThreshold = true;
			// If the drag cannot continue, isSelecting turns false and the selection is completed
			// once at the end of this method.
			isSelecting = ((坙)this).遑() && version == ((坙)this).訧().变();
			if (CanSelect())
			{
				옩 type;
				씢 type2;
				if (CanExtendSelection() && mouse.镴() && ((坙)this).遑() && !startedEditing)
				{
					ClearHyperlink();
					type = 옩.谵;
					type2 = 씢.訧;
				}
				else if (mouse.鍦() && ((坙)this).遑() && !startedEditing)
				{
					ClearHyperlink();
					type = 옩.蹃;
					type2 = 씢.蹃;
				}
				else
				{
					type = 옩.謮;
					type2 = 씢.訧;
				}
				쨡 selection = 谵().쟋();
				bool locked = 谵().뾓();
				int sheetIndex = 鞂().kaq();
				// Only when locked is false and the selection's index differs is the selection
				// moved to this sheet.
				bool sheetChanged = !locked && selection.遑() != sheetIndex;
				if (sheetChanged)
				{
					selection.訧(sheetIndex);
				}
				bool rangeChanged = !selection.谵().訧(selectionRange);
				if (((坙)this).遑() || rangeChanged || sheetChanged)
				{
					긜 mask = 긜.謮 | 긜.谵;
					CellIndex anchor = new CellIndex(anchorCell.谵(), anchorCell.酘());
					AdjustRange(ref selectionRange, ref anchor);
					// If committing returns false and either the sheet changed or 谵().뙔() holds,
					// the fallback 谵().訧(context, mask) runs.
					if (!await global::蝾.謮<bool>(context, 谵().訧(context, selectionRange, anchor, type, type2, mask)) && (sheetChanged || 谵().뙔()))
					{
						await global::蝾.谵(context, 谵().訧(context, mask));
					}
				}
				if (!isSelecting)
				{
					await global::蝾.谵(context, 谵().訧(context, mouse.鍦()));
				}
			}
		}
		return result;
	}

	protected virtual bool CanExtendSelection()
	{
		return true;
	}

	protected virtual bool CanSelect()
	{
		return true;
	}

	protected virtual 옩 GetSelectionMode()
	{
		return 옩.蹃;
	}

	protected virtual int GetDragThreshold()
	{
		return 0;
	}

	protected virtual void InitializeSelection(鼟 mouse)
	{
		// Starts as a single cell and then lets 鞂() grow it by reference, based on the pointer.
		anchorCell = 鍦().訧(mouse.贼(), mouse.谵());
		selectionRange.dty = anchorCell;
		selectionRange.dtz = anchorCell;
		鞂().訧(this, ref selectionRange, mouse.贼(), mouse.谵());
	}

	private void AdjustRange(ref CellIndex range, ref CellIndex anchor)
	{
		遑().訧(ref range, ref anchor);
	}

	internal override async Task 腔(虷 context, 鼟 mouse, int ticks)
	{
		// Does nothing for the first 5 ticks. From 12 ticks on the hovered hyperlink is dropped,
		// so a long hold does not follow it on release.
		if (isSelecting && ticks >= 5)
		{
			if (ticks >= 12)
			{
				ClearHyperlink();
			}
			// A false 遑() test on an axis requests scrolling on that axis, and the drag is then
			// updated for the translated pointer.
			bool scrollColumns = !遑().謮(selectionRange);
			bool scrollRows = !遑().谵(selectionRange);
			if (scrollColumns || scrollRows)
			{
				await global::蝾.谵(context, 谵().訧(context, mouse, scrollColumns, scrollRows));
				await global::蝾.谵(context, UpdateDragAsync(context, ((憟)this).訧(mouse)));
			}
		}
	}

	internal override Task 艛(虷 context, 鼟 mouse)
	{
		if (isSelecting)
		{
			// The update is queued through 籕 and runs only when 遑().訧(selectionRange) is false.
			return 籕.訧(context).訧(new Func<Task>(() =>
			{
				谵().謮(mouse);
				if (!遑().訧(selectionRange))
				{
					return global::蝾.谵(context, UpdateDragAsync(context, ((憟)this).訧(mouse)));
				}
				return global::蝾.iry;
			}));
		}
		return global::蝾.iry;
	}

	internal override async Task 蝾(虷 context, 鼟 mouse)
	{
		await global::蝾.谵(context, base.蝾(context, mouse));
		if (!((坙)this).酘().馐())
		{
			await global::蝾.谵(context, SetCommentVisibleAsync(context, true));
			UpdateScreenTip(mouse);
		}
	}

	internal override bool 荢(鼟 mouse)
	{
		return !isSelecting || ((坙)this).轊().ꇈ();
	}

	internal override async Task<坙> 笪(虷 context, 鼟 mouse)
	{
		坙 result = await global::蝾.謮<坙>(context, base.笪(context, mouse));
		if (isSelecting)
		{
			isSelecting = false;
			mouse.訧(true);
			await global::蝾.谵(context, 谵().訧(context, mouse.鍦()));
			// Hyperlinks are followed only here. Dragging across cells clears the hyperlink, so a
			// drag never opens one.
			await global::蝾.谵(context, FollowHyperlinkAsync(context, mouse));
		}
		awaitingDragThreshold = false;
		SetHyperlink(null);
		谵().馐();
		return result;
	}

	internal override bool 罆(鼟 mouse)
	{
		return 谵().谵();
	}

	internal override async Task 簱(虷 context, bool value)
	{
		await global::蝾.谵(context, 谵().謮(context));
		await global::蝾.谵(context, SetCommentVisibleAsync(context, false));
		谵().馐();
		SetHyperlink(null);
		isSelecting = false;
		awaitingDragThreshold = false;
		hoveredComment = null;
	}

	private async Task SetCommentVisibleAsync(虷 context, bool show)
	{
		// Acts only on a hidden comment that 笆.訧 accepts. The popup state is left unchanged when
		// 鉟().kdc().謮() holds.
		if (hoveredComment != null && !hoveredComment.Visible && 笆.訧(hoveredComment))
		{
			await global::蝾.谵(context, context.韮(虷.ActionKind.谵));
			try
			{
				if (!鉟().kdc().謮())
				{
					笆.訧(hoveredComment, show ? ShapeImpl.PoppedUpState.PoppedUp : ShapeImpl.PoppedUpState.None);
				}
			}
			finally
			{
				await global::蝾.谵(context, context.飵());
			}
		}
	}

	private void UpdateScreenTip(鼟 mouse)
	{
		if (mouse != null && hoveredHyperlink != null && hoveredComment == null)
		{
			string screenTip = hoveredHyperlink.ScreenTip;
			if (screenTip != null && screenTip.Length > 0)
			{
				智 bounds;
				鍦().訧(mouse.謮(), mouse.訧(), out bounds);
				// The tip is centred between 鉟() and 贼(), so 100 and 180 give x = 140, and it sits
				// 5 below 謮().
				int x = (bounds.鉟() + bounds.贼()) / 2;
				int y = bounds.謮() + 5;
				AdjustScreenTipPosition(ref x, ref y);
				((坙)this).訧().捁().謮(칡.贼, 쵚.訧, (string)null, screenTip, x, y, 1000000, false);
			}
		}
		else
		{
			((坙)this).訧().捁().謮(칡.贼);
		}
	}

	internal virtual void AdjustScreenTipPosition(ref int x, ref int y)
	{
	}

	private void ClearHyperlink()
	{
		if (hoveredHyperlink != null)
		{
			hoveredHyperlink = null;
			// The cursor is reset only when a hyperlink was actually hovered.
			base.訧(낖.镴);
		}
	}

	private async Task FollowHyperlinkAsync(虷 context, 鼟 mouse)
	{
		// Cleared after following so the same hyperlink is not opened twice. Links whose 蹃() is
		// true are skipped.
		if (hoveredHyperlink != null && !((ꤝ)hoveredHyperlink).蹃())
		{
			await global::蝾.谵(context, ((坙)this).謮().馐().訧(context, hoveredHyperlink, ((坙)this).訧()));
			hoveredHyperlink = null;
		}
	}

	private void SetHyperlink(IHyperlink hyperlink)
	{
		if (hoveredHyperlink != hyperlink)
		{
			hoveredHyperlink = hyperlink;
			// Passing null reaches the else branch of UpdateScreenTip, which hides any tip for the
			// old hyperlink.
			UpdateScreenTip(null);
		}
	}

	private Task UpdateDragAsync(虷 context, 鼟 mouse)
	{
		// Passes once neither distance is below the threshold or the wait has already ended.
		// Because the wait then stays off until the next press, later moves skip this check.
		if (!awaitingDragThreshold || ((坙)this).镴() >= GetDragThreshold() || ((坙)this).鑭() >= GetDragThreshold())
		{
			awaitingDragThreshold = false;
			if (GetSelectionMode() != 옩.訧)
			{
				흘 address = 颉().ꛫ().訧(mouse.贼(), mouse.谵());
				// Only a move to a different cell that 蹃().訧 accepts changes the anchor and the
				// range.
				if (!anchorCell.Equals(address) && 蹃().訧(new CellIndex(address.谵(), address.酘())))
				{
					ClearHyperlink();
					anchorCell = address;
					extendRange.dty = anchorCell;
					extendRange.dtz = anchorCell;
					if (遑().谵(selectionRange))
					{
						extendRange.贼(selectionRange.陻());
						extendRange.谵(selectionRange.镴());
					}
					if (遑().謮(selectionRange))
					{
						extendRange.轊(selectionRange.麳());
						extendRange.蹃(selectionRange.鶬());
					}
					if (!谵().띛())
					{
						// For modes 遑 and 酘 the range is first committed with a corner taken from
						// 鮞().谵(), before the final commit below.
						switch (GetSelectionMode())
						{
						case 옩.遑:
						{
							CellIndex bounds = 鮞().谵();
							global::蝾.謮<bool>(context, 谵().訧(context, extendRange, new CellIndex(bounds.镴(), bounds.鶬()), 옩.贼, 씢.訧, 긜.訧));
							break;
						}
						case 옩.酘:
						{
							CellIndex bounds = 鮞().谵();
							global::蝾.謮<bool>(context, 谵().訧(context, extendRange, new CellIndex(bounds.陻(), bounds.麳()), 옩.贼, 씢.訧, 긜.訧));
							break;
						}
						}
					}
					return 谵().訧(context, extendRange, 옩.蹃, 씢.蹃, 긜.謮 | 긜.谵);
				}
			}
		}
		return global::蝾.iry;
	}
}

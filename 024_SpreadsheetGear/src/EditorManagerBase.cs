/*
 * Routes keyboard input for a spreadsheet grid to handlers for formatting, filtering, editing and
 * moving the selection, all of which read and change one AsyncBookState supplied at construction.
 * OnKeyDownAsync picks a handler by key and stores its bool result in key.Handled; the overriding
 * handlers first let the base class try the key and stop if it was handled. Movement handlers
 * usually try to end any in-cell edit first, then work out a target row and column from the active
 * cell, the active selection area and sheet protection. They finish through MoveToAsync, which
 * leads to SelectAsync and then State.SelectAsync. Every awaited call is wrapped in
 * ComputeTasks.Run with the same compute info.
 */
using System;
using System.Threading.Tasks;

using SpreadsheetGear;
using SpreadsheetGear.Commands;

/// <summary>
/// Abstract key-handling base whose private properties are short reads of the book state; only
/// ActiveAreaIndex also writes to it.
/// </summary>
internal abstract class EditorManagerBase : BehaviorCallback
{
	/// <summary>
	/// Shared selection, pane and worksheet state read by every handler; it is set only in the
	/// constructor.
	/// </summary>
	private AsyncBookState _book;

	internal EditorManagerBase(IBehaviorCallbackEnv env, AsyncBookState book) : base(env)
	{
		_book = book;
	}

	private IRange ActiveCell
	{
		get { return State.ActiveCell; }
	}

	private CellIndex ActiveCellIndex
	{
		get { return State.ActiveCellIndex; }
	}

	private int ActiveAreaIndex
	{
		get { return State.ActiveAreaIndex; }
		set { State.ActiveAreaIndex = value; }
	}

	private AreaList SelectionAreas
	{
		get { return State.SelectionAreas; }
	}

	/// <summary>
	/// Range that the font, fill, clear-contents and auto-filter commands below are built on.
	/// </summary>
	private IRange SelectedRange
	{
		get { return State.LastRow(); }
	}

	private IWorksheet Worksheet
	{
		get { return State.Worksheet; }
	}

	private AsyncBookState State
	{
		get { return _book; }
	}

	private PaneView.CellGroup GetCellGroup()
	{
		return State.Panes;
	}

	/// <summary>
	/// Calls the base handler first, and leaves the key alone when Alt is held or the view
	/// disallows edit commands. Each letter case except S needs Control without Shift. Delete needs
	/// only no Shift. Each case also checks command availability before it builds and runs a
	/// command.
	/// </summary>
	internal override async Task<bool> OnFormatKeyAsync(IComputeInfo comp, CharacterOrKey key)
	{
		bool handled = await ComputeTasks.Run(comp, base.OnFormatKeyAsync(comp, key));
		if (handled || key.Alt || !View.AllowEditCommands)
			return handled;

		switch (key.Key)
		{
			case Key.B:
				if (key.Control && !key.Shift && (await ComputeTasks.Run(comp, GetCommandAvailabilityAsync(comp))).CanFormat())
				{
					KeyCommands.FontCommand command = new KeyCommands.FontCommand(SelectedRange);
					// The new state comes from the active cell only: if the active cell is bold,
					// the whole range becomes non-bold, even if other cells in it were not bold.
					command.Font.Bold = !ActiveCell.Font.Bold;
					await ComputeTasks.Run(comp, ExecuteCommandAsync(comp, command, true));
					handled = true;
				}
				break;
			case Key.I:
				if (key.Control && !key.Shift && (await ComputeTasks.Run(comp, GetCommandAvailabilityAsync(comp))).CanFormat())
				{
					KeyCommands.FontCommand command = new KeyCommands.FontCommand(SelectedRange);
					command.Font.Italic = !ActiveCell.Font.Italic;
					await ComputeTasks.Run(comp, ExecuteCommandAsync(comp, command, true));
					handled = true;
				}
				break;
			case Key.U:
				if (key.Control && !key.Shift && (await ComputeTasks.Run(comp, GetCommandAvailabilityAsync(comp))).CanFormat())
				{
					KeyCommands.FontCommand command = new KeyCommands.FontCommand(SelectedRange);
					// Only Single underline switches off; any other style, including None, becomes
					// Single.
					if (ActiveCell.Font.Underline == UnderlineStyle.Single)
						command.Font.Underline = UnderlineStyle.None;
					else
						command.Font.Underline = UnderlineStyle.Single;
					await ComputeTasks.Run(comp, ExecuteCommandAsync(comp, command, true));
					handled = true;
				}
				break;
			case Key.D:
				if (key.Control && !key.Shift && (await ComputeTasks.Run(comp, GetCommandAvailabilityAsync(comp))).CanEdit())
				{
					Command command = new KeyCommands.FillDownCommand(SelectedRange);
					await ComputeTasks.Run(comp, ExecuteCommandAsync(comp, command, true));
					handled = true;
				}
				break;
			case Key.R:
				if (key.Control && !key.Shift && (await ComputeTasks.Run(comp, GetCommandAvailabilityAsync(comp))).CanEdit())
				{
					Command command = new KeyCommands.FillRightCommand(SelectedRange);
					await ComputeTasks.Run(comp, ExecuteCommandAsync(comp, command, true));
					handled = true;
				}
				break;
			case Key.F:
				if (key.Control && !key.Shift && (await ComputeTasks.Run(comp, GetCommandAvailabilityAsync(comp))).CanEdit())
				{
					// If OpenDialog returns null, nothing is shown and the key stays unhandled.
					IFindReplaceDialog dialog = (IFindReplaceDialog)OpenDialog("FindReplaceDialog");
					if (dialog != null)
					{
						dialog.ShowFind();
						handled = true;
					}
				}
				break;
			case Key.H:
				if (key.Control && !key.Shift && (await ComputeTasks.Run(comp, GetCommandAvailabilityAsync(comp))).CanEdit())
				{
					IFindReplaceDialog dialog = (IFindReplaceDialog)OpenDialog("FindReplaceDialog");
					if (dialog != null)
					{
						dialog.ShowReplace();
						handled = true;
					}
				}
				break;
			case Key.Delete:
				if (!key.Shift && (await ComputeTasks.Run(comp, GetCommandAvailabilityAsync(comp))).CanEdit())
				{
					// Delete clears contents of the selected range with no dialog; Shift+Delete
					// falls through unhandled.
					Command command = Commands.CreateCommandClearContents(SelectedRange);
					await ComputeTasks.Run(comp, ExecuteCommandAsync(comp, command, true));
					handled = true;
				}
				break;
			// Acts only when the active cell's text equals a fixed phrase. The message appends
			// version, runtime, a 64 Bit suffix when pointers are 8 bytes, and
			// GC.GetTotalMemory(true), which collects garbage before it measures.
			case Key.S:
				if (key.Control && key.Shift)
				{
					string text = ActiveCell.Text;
					if (text != null && text.Equals("SpreadsheetGear Easter Egg"))
					{
						string message = "\nContributors to SpreadsheetGear 2023 have included:\n    Alex Porter\n    Sam Lindqvist\n    Kai Brook\n    Max Fielding\n    Alex Morgan\n    Ben Holloway\n    Pat Morgan\n    Dan Morgan\n\nCopyright © SpreadsheetGear LLC. All Rights Reserved.\n\nSpreadsheetGear® is a registered trademark of SpreadsheetGear LLC.\n\n"
							+ NameBuilderContext.Version.ToString()
							+ string.Format("\n.NET Framework: {0}", RuntimeInfo.FrameworkVersion)
							+ (IntPtr.Size == 8 ? " 64 Bit" : "")
							+ string.Format("\nMemory Used: {0}", GC.GetTotalMemory(true));
						View.Notifier.Show(MessageIcon.Information, MessageButtons.Ok, "Performance Spreadsheet Components", message, 64, 32, 15000, true);
						handled = true;
					}
				}
				break;
		}
		return handled;
	}

	/// <summary>
	/// After the base handler, F2 with no modifiers starts editing and keeps the cell content.
	/// Shift+F5 opens the find/replace dialog only if edit commands are allowed and available.
	/// Shift+F6 opens the range explorer when the view allows it. Any other key or modifier mix
	/// stays unhandled.
	/// </summary>
	internal override async Task<bool> OnFunctionKeyAsync(IComputeInfo comp, CharacterOrKey key)
	{
		bool handled = await ComputeTasks.Run(comp, base.OnFunctionKeyAsync(comp, key));
		if (handled)
			return handled;

		switch (key.Key)
		{
			case Key.F2:
				if (!key.Alt && !key.Control && !key.Shift)
				{
					// Handled is set before the await, so the key counts as consumed whatever
					// BeginEditAsync does.
					handled = true;
					await ComputeTasks.Run(comp, Editor.BeginEditAsync(comp, EditMode.Edit, EditContent.Keep, EditTrigger.Keyboard, null));
				}
				break;
			case Key.F5:
				if (!key.Alt && !key.Control && key.Shift && View.AllowEditCommands
					&& (await ComputeTasks.Run(comp, GetCommandAvailabilityAsync(comp))).CanEdit()
					&& OpenDialog("FindReplaceDialog") != null)
					handled = true;
				break;
			case Key.F6:
				if (!key.Alt && !key.Control && key.Shift && View.AllowRangeExplorer && OpenDialog("RangeExplorer") != null)
					handled = true;
				break;
		}
		return handled;
	}

	/// <summary>
	/// Handled is preset true and then replaced by the chosen handler's result; keys not listed end
	/// up unhandled. Keys such as C, V, X, Y, Z, J, F3, F7, F9 and F12 reach handlers whose
	/// switches here have no case for them, so they count as handled only if the base
	/// implementation handles them.
	/// </summary>
	internal override async Task OnKeyDownAsync(IComputeInfo comp, CharacterOrKey key)
	{
		key.Handled = true;
		switch (key.Key)
		{
			case Key.Back:
				key.Handled = await ComputeTasks.Run(comp, OnBackspaceAsync(comp, key));
				break;
			case Key.Tab:
			case Key.Enter:
				key.Handled = await ComputeTasks.Run(comp, OnTabOrEnterAsync(comp, key));
				break;
			case Key.Escape:
				key.Handled = await ComputeTasks.Run(comp, OnEscapeAsync(comp, key));
				break;
			case Key.Space:
			case Key.A:
				key.Handled = await ComputeTasks.Run(comp, OnSelectKeyAsync(comp, key));
				break;
			case Key.PageUp:
			case Key.PageDown:
				key.Handled = await ComputeTasks.Run(comp, OnPageKeyAsync(comp, key));
				break;
			case Key.End:
			case Key.Home:
				key.Handled = await ComputeTasks.Run(comp, OnHomeOrEndAsync(comp, key));
				break;
			case Key.Left:
			case Key.Up:
			case Key.Right:
			case Key.Down:
				key.Handled = await ComputeTasks.Run(comp, OnArrowKeyAsync(comp, key));
				break;
			case Key.Delete:
			case Key.B:
			case Key.C:
			case Key.D:
			case Key.F:
			case Key.H:
			case Key.I:
			case Key.J:
			case Key.R:
			case Key.S:
			case Key.U:
			case Key.V:
			case Key.X:
			case Key.Y:
			case Key.Z:
				key.Handled = await ComputeTasks.Run(comp, OnFormatKeyAsync(comp, key));
				break;
			case Key.L:
				key.Handled = await ComputeTasks.Run(comp, OnFilterKeyAsync(comp, key));
				break;
			case Key.ProcessKey:
				key.Handled = await ComputeTasks.Run(comp, OnProcessKeyAsync(comp, key));
				break;
			case Key.F2:
			case Key.F3:
			case Key.F5:
			case Key.F6:
			case Key.F7:
			case Key.F9:
			case Key.F12:
				key.Handled = await ComputeTasks.Run(comp, OnFunctionKeyAsync(comp, key));
				break;
			default:
				key.Handled = false;
				break;
		}
	}

	/// <summary>
	/// Only a Shift key release is handled, and it refreshes modifier state; any other release is
	/// reported unhandled and returns a completed task.
	/// </summary>
	internal override Task OnKeyUpAsync(IComputeInfo comp, CharacterOrKey key)
	{
		key.Handled = true;
		Key k = key.Key;
		if (k == Key.ShiftKey || k == Key.LShiftKey || k == Key.RShiftKey)
			return ComputeTasks.Run(comp, Modifiers.UpdateAsync(comp));
		key.Handled = false;
		return ComputeTasks.Completed;
	}

	/// <summary>
	/// Pages by one viewport: vertically by default, horizontally when Alt is held. If the current
	/// edit cannot end, the key is consumed and nothing moves.
	/// </summary>
	internal override async Task<bool> OnPageKeyAsync(IComputeInfo comp, CharacterOrKey key)
	{
		if (await ComputeTasks.Run(comp, base.OnPageKeyAsync(comp, key)))
			return true;

		bool vertical = !key.Alt;
		bool forward = key.Key == Key.PageDown;
		if (!await ComputeTasks.Run(comp, Editor.TryEndEditAsync(comp)))
			return true;

		bool keepVisible = Scroller.KeepActiveCellVisible;
		// Turned off while scrolling so the scroller does not pull the view back to the old active
		// cell; the finally block restores it, even on the early returns inside the try.
		Scroller.KeepActiveCellVisible = false;
		try
		{
			// Protected means contents are protected and selection is restricted; this later
			// decides whether and how the move happens.
			bool isProtected = Worksheet.ProtectContents && Worksheet.EnableSelection != EnableSelection.NoRestrictions;
			CellIndex active = ActiveCellIndex;
			int activeRow = active.RowMin;
			int activeCol = active.ColMin;
			CellIndex area = SelectionAreas.ActiveArea;
			int areaRowFirst = area.RowMin;
			int areaColFirst = area.ColMin;
			int areaRowLast = area.RowMax;
			int areaColLast = area.ColMax;
			int row, col;
			bool scrolled;

			if (vertical)
			{
				// With Shift, the anchor is the area edge opposite the active cell. For example,
				// with area rows 5..20 and the active row 5, 5 < 5 is false, so the anchor is 20;
				// with the active row 20 it is 5.
				int anchorRow = key.Shift ? (areaRowFirst < activeRow ? areaRowFirst : areaRowLast) : activeRow;
				PaneView pane = GetCellGroup().PaneAt(anchorRow, activeCol, PaneSearch.Default, true);
				VisibleArea visible = pane.VisibleRange();
				// A pane with no rows, or a forward page when the visible range already reaches
				// the sheet's last row, consumes the key without moving.
				if (pane.Viewport().RowCount() <= 0)
					return true;
				if (forward && visible.EndRow() >= visible.Limits().MaxRow())
					return true;
				// The top is taken before the scroll. After the scroll, newTop is read again from
				// the same visible object, so the offset kept below depends on that object showing
				// the new position.
				int topRow = visible.FindRowRunEnd();
				visible.BottomRow();
				scrolled = await ComputeTasks.Run(comp, Scroller.ScrollAsync(comp, vertical, forward ? Direction.Forward : Direction.Backward, true, 1));
				// For a frozen anchor row, Shift+PageUp goes to the top captured before the
				// scroll; other cases go to the start of the pane returned by GetPane(false,
				// vertical).
				if (State.IsRowFrozen(anchorRow))
				{
					if (key.Shift && !forward)
						row = topRow;
					else
						row = GetCellGroup().GetPane(false, vertical).VisibleRange().FindRowRunStart();
				}
				else
				{
					int newTop = visible.FindRowRunEnd();
					int scrollTop = visible.FindRowRunStart();
					int newBottom = visible.BottomRow();
					int scrollBottom = visible.ScrollBottomRow();
					// Keeps the anchor's distance from the top. For example, with topRow 10,
					// anchor 14 and newTop 40, row becomes 44. A row inside the new view moves to
					// the next visible row; any other row goes to Utilities.Clamp with newTop and
					// newBottom.
					row = newTop + (anchorRow - topRow);
					if (row >= newTop && row <= newBottom)
						row = State.VisibleRowAtOrAfter(row);
					else
						row = Utilities.Clamp(newTop, row, newBottom);
					// Without Shift, an anchor inside the scrollable rows stays where it is. With
					// Shift, a page that did not scroll from row 0 puts the row at 0.
					bool anchorInScrollArea = anchorRow >= scrollTop && !(anchorRow > scrollBottom);
					if (key.Shift)
					{
						if (!scrolled && topRow == 0)
							row = topRow;
					}
					else if (anchorInScrollArea)
						row = anchorRow;
				}
				// With Shift the column stays on the area's far edge from the active cell, so only
				// the row edge changes.
				if (key.Shift)
					col = areaColLast > activeCol ? areaColLast : areaColFirst;
				else
					col = activeCol;
			}
			else
			{
				// Same method as the vertical branch, with the roles of rows and columns swapped.
				int anchorCol = key.Shift ? (areaColFirst < activeCol ? areaColFirst : areaColLast) : activeCol;
				PaneView pane = GetCellGroup().PaneAt(activeRow, anchorCol, PaneSearch.Default, true);
				VisibleArea visible = pane.VisibleRange();
				if (pane.Viewport().ColumnCount() <= 0)
					return true;
				if (forward && visible.EndColumn() >= visible.Limits().MaxColumn())
					return true;
				int leftCol = visible.FindColumnRunEnd();
				visible.RightColumn();
				scrolled = await ComputeTasks.Run(comp, Scroller.ScrollAsync(comp, vertical, forward ? Direction.Forward : Direction.Backward, true, 1));
				if (State.IsColumnFrozen(anchorCol))
				{
					if (key.Shift && !forward)
						col = leftCol;
					else
						col = GetCellGroup().GetPane(false, vertical).VisibleRange().FindColumnRunStart();
				}
				else
				{
					int newLeft = visible.FindColumnRunEnd();
					int scrollLeft = visible.FindColumnRunStart();
					int newRight = visible.RightColumn();
					int scrollRight = visible.ScrollRightColumn();
					col = newLeft + (anchorCol - leftCol);
					if (col >= newLeft && col <= newRight)
						col = State.VisibleColumnAtOrAfter(col);
					else
						col = Utilities.Clamp(newLeft, col, newRight);
					bool anchorInScrollArea = anchorCol >= scrollLeft && !(anchorCol > scrollRight);
					if (key.Shift)
					{
						if (!scrolled && leftCol == 0)
							col = leftCol;
					}
					else if (anchorInScrollArea)
						col = anchorCol;
				}
				if (key.Shift)
					row = areaRowLast > activeRow ? areaRowLast : areaRowFirst;
				else
					row = activeRow;
			}

			// A sheet protected with UnlockedCells moves only onto unlocked cells; any other
			// restricted mode does not move at all. An unprotected move passes no ScrollIntoView,
			// since the scroll has already happened.
			SelectMode mode = key.Shift ? SelectMode.Extend : SelectMode.Move;
			bool moved = false;
			if (isProtected)
			{
				if (Worksheet.EnableSelection == EnableSelection.UnlockedCells)
					moved = await ComputeTasks.Run(comp, MoveToAsync(comp, row, col, mode, SelectFlags.ScrollIntoView | SelectFlags.UnlockedOnly, key.Shift));
			}
			else
				moved = await ComputeTasks.Run(comp, MoveToAsync(comp, row, col, mode, SelectFlags.None, key.Shift));

			// A scroll with no selection change still needs cells and headers repainted.
			if (scrolled && !moved)
				Invalidate(RefreshFlags.Cells | RefreshFlags.Headers);
		}
		finally
		{
			Scroller.KeepActiveCellVisible = keepVisible;
		}
		return true;
	}

	/// <summary>
	/// Handles only Control+L. Adding Shift toggles the auto-filter on the selected range, passing
	/// whether unfiltered selection applies; adding Alt reapplies the active filter. Holding both
	/// Shift and Alt, or neither, leaves the key unhandled.
	/// </summary>
	private async Task<bool> OnFilterKeyAsync(IComputeInfo comp, CharacterOrKey key)
	{
		bool handled = false;
		if (key.Key != Key.L || !key.Control)
			return handled;

		if (key.Shift && !key.Alt)
		{
			CommandAvailability availability = await ComputeTasks.Run(comp, GetCommandAvailabilityAsync(comp));
			if (availability.CanSelectUnfiltered() || availability.CanSelectFiltered())
			{
				KeyCommands.ToggleAutoFilterCommand command = new KeyCommands.ToggleAutoFilterCommand(SelectedRange, availability.CanSelectUnfiltered());
				await ComputeTasks.Run(comp, ExecuteCommandAsync(comp, command, true));
				handled = true;
			}
		}
		if (key.Alt && !key.Shift)
		{
			CommandAvailability availability = await ComputeTasks.Run(comp, GetCommandAvailabilityAsync(comp));
			if (availability.CanSelectActiveFilter())
			{
				KeyCommands.ReapplyAutoFilterCommand command = new KeyCommands.ReapplyAutoFilterCommand(availability.Selection(), true);
				await ComputeTasks.Run(comp, ExecuteCommandAsync(comp, command, true));
				handled = true;
			}
		}
		return handled;
	}

	/// <summary>
	/// Alt+Up or Alt+Down opens the pane drop-down and returns its result; any other Alt arrow is
	/// unhandled. With Scroll Lock on, arrows scroll one step with Control passed through and do
	/// not move the selection, and Shift arrows are left unhandled.
	/// </summary>
	private async Task<bool> OnArrowKeyAsync(IComputeInfo comp, CharacterOrKey key)
	{
		Key k = key.Key;
		if (key.Alt)
		{
			if (k == Key.Up || k == Key.Down)
				return State.Pane.DropDown().Open();
			return false;
		}

		bool vertical = k == Key.Up || k == Key.Down;
		bool forward = k == Key.Right || k == Key.Down;
		if (key.ScrollLock)
		{
			if (key.Shift)
				return false;
			await ComputeTasks.Run(comp, Scroller.ScrollAsync(comp, vertical, forward ? Direction.Forward : Direction.Backward, key.Control, 1));
			return true;
		}

		if (!await ComputeTasks.Run(comp, Editor.TryEndEditAsync(comp)))
			return true;

		bool isProtected = Worksheet.ProtectContents && Worksheet.EnableSelection != EnableSelection.NoRestrictions;
		CellIndex active = ActiveCellIndex;
		int activeRow = active.RowMin;
		int activeCol = active.ColMin;
		int row, col;
		SelectMode mode = SelectMode.Move;
		SelectFlags flags = SelectFlags.ScrollIntoView;

		// Taken when selection is disabled, or when the sheet is protected and neither Shift nor
		// Control is held. Disabled selection leaves the key unhandled. Otherwise the navigator
		// finds the next unlocked cell in the row or column; if it returns the same cell, the key
		// is consumed with no move.
		if (isProtected && (Worksheet.EnableSelection == EnableSelection.NoSelection || !key.Shift && !key.Control))
		{
			if (Worksheet.EnableSelection == EnableSelection.NoSelection)
				return false;
			SheetNavigator navigator = State.Navigator;
			CellPosition next;
			if (vertical)
				next = forward ? navigator.NextUnlockedInColumn(activeRow, activeCol) : navigator.PreviousUnlockedInColumn(activeRow, activeCol);
			else
				next = forward ? navigator.NextUnlockedInRow(activeRow, activeCol) : navigator.PreviousUnlockedInRow(activeRow, activeCol);
			if (activeRow == next.Row && activeCol == next.Column)
				return true;
			row = next.Row;
			col = next.Column;
		}
		else
		{
			// Shift or Control moves on a sheet protected with UnlockedCells keep the UnlockedOnly
			// flag.
			if (isProtected)
				flags |= SelectFlags.UnlockedOnly;
			int activeRowLast = active.RowMax;
			int activeColLast = active.ColMax;
			CellIndex area = SelectionAreas.ActiveArea;
			int areaRowFirst = area.RowMin;
			int areaColFirst = area.ColMin;
			int areaRowLast = area.RowMax;
			int areaColLast = area.ColMax;
			if (vertical)
			{
				if (forward)
				{
					// Without Shift, Down starts from the active cell's last row, so a merged
					// active cell is passed over. With Shift it starts from the area edge away
					// from the active cell. For example, with area rows 5..9 and the active row 9,
					// it starts from 5 and moves to the next visible row, shrinking the area from
					// the top. Control jumps to EndDown instead of the next visible row.
					bool anchorAtBottom = areaRowFirst < activeRow;
					row = key.Shift ? (anchorAtBottom ? areaRowFirst : areaRowLast) : activeRowLast;
					if (key.Control)
						row = Worksheet.Cells[row, activeCol].EndDown.Row;
					else
						row = State.NextVisibleRow(row);
				}
				else
				{
					// Up mirrors Down: the anchor is the area's last row when that lies below the
					// active cell, otherwise its first row, and Control uses EndUp.
					bool anchorAtTop = areaRowLast > activeRowLast;
					row = key.Shift ? (anchorAtTop ? areaRowLast : areaRowFirst) : activeRow;
					if (key.Control)
						row = Worksheet.Cells[row, activeCol].EndUp.Row;
					else
						row = State.PreviousVisibleRow(row);
				}
				if (key.Shift)
					col = areaColLast > activeCol ? areaColLast : areaColFirst;
				else
					col = activeCol;
			}
			else
			{
				if (forward)
				{
					// Left and right work like up and down on columns, using EndRight and EndLeft
					// for Control jumps.
					bool anchorAtRight = areaColFirst < activeCol;
					col = key.Shift ? (anchorAtRight ? areaColFirst : areaColLast) : activeColLast;
					if (key.Control)
						col = Worksheet.Cells[activeRow, col].EndRight.Column;
					else
						col = State.NextVisibleColumn(col);
				}
				else
				{
					bool anchorAtLeft = areaColLast > activeColLast;
					col = key.Shift ? (anchorAtLeft ? areaColLast : areaColFirst) : activeCol;
					if (key.Control)
						col = Worksheet.Cells[activeRow, col].EndLeft.Column;
					else
						col = State.PreviousVisibleColumn(col);
				}
				if (key.Shift)
					row = areaRowLast > activeRow ? areaRowLast : areaRowFirst;
				else
					row = activeRow;
			}
			if (key.Shift)
				mode = SelectMode.Extend;
		}

		// Extend mode is used only for Shift in the unrestricted branch; the protected single-step
		// branch always moves.
		await ComputeTasks.Run(comp, MoveToAsync(comp, row, col, mode, flags, key.Shift));
		return true;
	}

	/// <summary>
	/// Alt leaves Backspace unhandled. Control or Shift only brings the active cell into view.
	/// Plain Backspace starts an edit whose content is replaced by an empty string.
	/// </summary>
	private async Task<bool> OnBackspaceAsync(IComputeInfo comp, CharacterOrKey key)
	{
		if (key.Alt)
			return false;
		if (key.Control || key.Shift)
			await ComputeTasks.Run(comp, State.ShowActiveCellAsync(comp, RefreshFlags.Cells | RefreshFlags.Headers));
		else
			await ComputeTasks.Run(comp, Editor.BeginEditAsync(comp, EditMode.Edit, EditContent.Replace, EditTrigger.Keyboard, ""));
		return true;
	}

	/// <summary>
	/// Alt+Enter without Shift or Control is unhandled. Ctrl+Enter commits as Fill and
	/// Ctrl+Shift+Enter as Array, and neither moves the selection. Tab with Control or Alt is
	/// unhandled. Other combinations, including Alt+Shift+Enter, go on to movement.
	/// </summary>
	private async Task<bool> OnTabOrEnterAsync(IComputeInfo comp, CharacterOrKey key)
	{
		bool vertical = key.Key == Key.Enter;
		if (vertical)
		{
			if (key.Alt)
			{
				if (!key.Shift && !key.Control)
					return false;
			}
			else if (key.Control)
			{
				await ComputeTasks.Run(comp, Editor.CommitAsync(comp, key.Shift ? CommitMode.Array : CommitMode.Fill, EditTrigger.CommitKey));
				return true;
			}
		}
		else if (key.Control || key.Alt)
			return false;

		if (!await ComputeTasks.Run(comp, Editor.TryEndEditOnEnterAsync(comp)))
			return true;

		AreaList areas = SelectionAreas;
		CellIndex active = ActiveCellIndex;
		SheetNavigator navigator = State.Navigator;
		bool isProtected = navigator.IsProtected && navigator.EnableSelection != EnableSelection.NoRestrictions;
		// Protection forces single-cell movement; otherwise it applies when the selection is one
		// area exactly matching the active cell.
		bool singleCell = isProtected || areas.Count == 1 && areas.FirstArea().IsSameArea(active);
		int activeRow = active.RowMin;
		int activeCol = active.ColMin;
		int activeRowLast = active.RowMax;
		int activeColLast = active.ColMax;
		int row = activeRow;
		int col = activeCol;
		// If the active cell itself cannot be selected, the key is consumed with no move.
		if (!navigator.CanSelect(row, col))
			return true;

		if (isProtected)
		{
			if (navigator.EnableSelection == EnableSelection.NoSelection)
				return true;
			CellPosition next;
			if (vertical)
				next = key.Shift ? navigator.PreviousUnlockedInColumn(row, col) : navigator.NextUnlockedInColumn(row, col);
			else
				next = key.Shift ? navigator.PreviousUnlockedInRow(row, col) : navigator.NextUnlockedInRow(row, col);
			if (row == next.Row && col == next.Column)
				return true;
			row = next.Row;
			col = next.Column;
		}
		else if (singleCell)
		{
			// Enter moves down and Shift+Enter moves up; Tab moves right and Shift+Tab moves left.
			// Forward moves start from the active cell's last row or column, so a merged active
			// cell is stepped past.
			if (vertical)
				row = key.Shift ? State.PreviousVisibleRow(activeRow) : State.NextVisibleRow(activeRowLast);
			else
				col = key.Shift ? State.PreviousVisibleColumn(activeCol) : State.NextVisibleColumn(activeColLast);
		}
		else
		{
			// Walks the cells inside the selected areas. Enter goes down each column, then to the
			// top of the next column; Tab goes along each row, then to the next row. Past the last
			// cell it moves to the next area, and after the last area it wraps to the first. For
			// example, in area B2:C3 with the active cell at B3, Enter gives row 4, which is past
			// 3, so the cell becomes C2.
			int areaIndex = ActiveAreaIndex;
			CellIndex area = areas.GetArea(areaIndex);
			while (true)
			{
				if (vertical)
				{
					if (key.Shift)
					{
						row = navigator.PreviousRow(row, area.RowMin);
						if (row < area.RowMin)
						{
							row = area.RowMax;
							col = navigator.PreviousColumn(col, area.ColMin);
							if (col < area.ColMin)
							{
								areaIndex--;
								if (areaIndex < 0)
									areaIndex = areas.Count - 1;
								area = areas.GetArea(areaIndex);
								row = area.RowMax;
								col = area.ColMax;
							}
						}
					}
					else
					{
						row = navigator.NextRow(row, area.RowMax);
						if (row > area.RowMax)
						{
							row = area.RowMin;
							col = navigator.NextColumn(col, area.ColMax);
							if (col > area.ColMax)
							{
								areaIndex++;
								if (areaIndex >= areas.Count)
									areaIndex = 0;
								area = areas.GetArea(areaIndex);
								row = area.RowMin;
								col = area.ColMin;
							}
						}
					}
				}
				else if (key.Shift)
				{
					col = navigator.PreviousColumn(col, area.ColMin);
					if (col < area.ColMin)
					{
						col = area.ColMax;
						row = navigator.PreviousRow(row, area.RowMin);
						if (row < area.RowMin)
						{
							areaIndex--;
							if (areaIndex < 0)
								areaIndex = areas.Count - 1;
							area = areas.GetArea(areaIndex);
							row = area.RowMax;
							col = area.ColMax;
						}
					}
				}
				else
				{
					col = navigator.NextColumn(col, area.ColMax);
					if (col > area.ColMax)
					{
						col = area.ColMin;
						row = navigator.NextRow(row, area.RowMax);
						if (row > area.RowMax)
						{
							areaIndex++;
							if (areaIndex >= areas.Count)
								areaIndex = 0;
							area = areas.GetArea(areaIndex);
							row = area.RowMin;
							col = area.ColMin;
						}
					}
				}

				// The walk ends only at a selectable cell that is unmerged or is the entry corner
				// of its merged block for this direction. Otherwise it jumps to the block's far
				// edge so that the next step leaves the block.
				if (State.Navigator.CanSelect(row, col))
				{
					CellIndex cell = new CellIndex(row, col);
					CellIndex merged = State.GetMergedArea(cell);
					if (cell.IsSameArea(merged))
						break;
					if (vertical)
					{
						if (key.Shift)
						{
							// Shift+Enter enters a merge at its bottom-left cell; Enter and Tab
							// enter at the top-left, and Shift+Tab at the top-right.
							if (row == merged.RowMax && col == merged.ColMin)
								break;
							row = merged.RowMin;
						}
						else
						{
							if (row == merged.RowMin && col == merged.ColMin)
								break;
							row = merged.RowMax;
						}
					}
					else if (key.Shift)
					{
						if (row == merged.RowMin && col == merged.ColMax)
							break;
						col = merged.ColMin;
					}
					else
					{
						if (row == merged.RowMin && col == merged.ColMin)
							break;
						col = merged.ColMax;
					}
				}
			}
			// Saves the area reached so that the next key press continues from it.
			ActiveAreaIndex = areaIndex;
		}

		SelectFlags flags = isProtected ? SelectFlags.ScrollIntoView | SelectFlags.UnlockedOnly : SelectFlags.ScrollIntoView;
		// MoveWithinSelection moves only the active cell and keeps the multi-area selection.
		SelectMode mode = singleCell ? SelectMode.Move : SelectMode.MoveWithinSelection;
		await ComputeTasks.Run(comp, MoveToAsync(comp, row, col, mode, flags, key.Shift));
		return true;
	}

	/// <summary>
	/// Clears the cut/copy marquee before cancelling any edit; Escape is always reported handled.
	/// </summary>
	private async Task<bool> OnEscapeAsync(IComputeInfo comp, CharacterOrKey key)
	{
		State.ShowCutCopyIndicator(false);
		await ComputeTasks.Run(comp, Editor.CancelEditAsync(comp));
		return true;
	}

	/// <summary>
	/// Alt leaves Home/End unhandled, and a failed end-of-edit consumes the key without moving.
	/// </summary>
	private async Task<bool> OnHomeOrEndAsync(IComputeInfo comp, CharacterOrKey key)
	{
		if (key.Alt)
			return false;
		if (!await ComputeTasks.Run(comp, Editor.TryEndEditAsync(comp)))
			return true;

		bool end = key.Key == Key.End;
		PaneView pane = State.Pane;
		SelectMode mode = SelectMode.Move;
		bool isProtected = Worksheet.ProtectContents && Worksheet.EnableSelection != EnableSelection.NoRestrictions;
		int row, col;

		// Under protection, disabled selection consumes the key with no move. Otherwise End asks
		// the navigator for the unlocked cell before (0, 0), and Home asks for the one after the
		// fixed index pair given, without regard to Control.
		if (isProtected && (Worksheet.EnableSelection == EnableSelection.NoSelection || !key.Shift))
		{
			if (Worksheet.EnableSelection == EnableSelection.NoSelection || key.Shift)
				return true;
			CellPosition target = end ? State.Navigator.PreviousUnlockedInRow(0, 0) : State.Navigator.NextUnlockedInRow(1048575, 16383);
			row = target.Row;
			col = target.Column;
		}
		else
		{
			int activeRow = ActiveCellIndex.RowMin;
			// Ctrl+End goes to the last used row and column, and Ctrl+Home to the pane's first row
			// and column. With Scroll Lock on, the targets are corners of the visible range. Plain
			// End goes to the active row's EndRight column, and Home to the pane's first column.
			if (key.Control)
			{
				if (end)
				{
					row = State.LastUsedRow;
					col = State.LastUsedColumn;
				}
				else
				{
					row = pane.FirstRow();
					col = pane.FirstColumn();
				}
			}
			else if (key.ScrollLock)
			{
				VisibleArea visible = pane.VisibleRange();
				if (end)
				{
					row = visible.LastVisibleRow();
					col = visible.LastVisibleColumn();
				}
				else
				{
					row = visible.FirstRowRunStartOrEnd();
					col = visible.FirstVisibleColumn();
				}
			}
			else if (end)
			{
				row = activeRow;
				col = ActiveCell.EndRight.Column;
			}
			else
			{
				row = activeRow;
				col = pane.FirstColumn();
			}

			// End moves back to the nearest visible row and column at or before the target, and
			// Home moves forward at or after it, so the move never lands on a hidden row or
			// column.
			if (end)
			{
				row = State.VisibleRowAtOrBefore(row);
				col = State.VisibleColumnAtOrBefore(col);
			}
			else
			{
				row = State.VisibleRowAtOrAfter(row);
				col = State.VisibleColumnAtOrAfter(col);
			}

			// Shift extends the selection to the target corner instead of moving to it.
			if (key.Shift)
				mode = SelectMode.ExtendToCorner;
		}

		SelectFlags flags = isProtected ? SelectFlags.ScrollIntoView | SelectFlags.UnlockedOnly : SelectFlags.ScrollIntoView;
		await ComputeTasks.Run(comp, MoveToAsync(comp, row, col, mode, flags, key.Shift));
		return true;
	}

	/// <summary>
	/// Ctrl+Space selects the entire columns of the active area, and Shift+Space its entire rows;
	/// with both, the range is widened to whole columns and then to whole rows. Ctrl+A selects the
	/// worksheet's full range. Any other combination is unhandled.
	/// </summary>
	private async Task<bool> OnSelectKeyAsync(IComputeInfo comp, CharacterOrKey key)
	{
		if (key.Alt)
			return false;
		if (!await ComputeTasks.Run(comp, Editor.TryEndEditAsync(comp)))
			return true;

		IRange range = null;
		switch (key.Key)
		{
			case Key.Space:
				if (key.Control || key.Shift)
				{
					CellIndex area = SelectionAreas.ActiveArea;
					range = ManagerHelpers.GetRange(Worksheet, area);
					if (key.Control)
						range = range.EntireColumn;
					if (key.Shift)
						range = range.EntireRow;
				}
				break;
			case Key.A:
				if (key.Control)
					range = Worksheet.Range;
				break;
		}

		if (range == null)
			return false;

		CellIndex cords = ManagerHelpers.GetCoordinatesFromObjRange(range);
		// Stops the key from also producing a typed character, such as a space, once the selection
		// is applied.
		key.SuppressKeyPress = true;
		await ComputeTasks.Run(comp, SelectAsync(comp, cords, SelectMode.Extend, SelectFlags.ScrollIntoView, key.Shift));
		return true;
	}

	/// <summary>
	/// Selects a single-cell area at the target, with the given mode and flags.
	/// </summary>
	private Task<bool> MoveToAsync(IComputeInfo comp, int row, int column, SelectMode mode, SelectFlags flags, bool extend)
	{
		return ComputeTasks.Run(comp, SelectAsync(comp, row, column, row, column, mode, flags, extend));
	}

	private Task<bool> SelectAsync(IComputeInfo comp, int rowFirst, int columnFirst, int rowLast, int columnLast, SelectMode mode, SelectFlags flags, bool extend)
	{
		CellIndex area = new CellIndex(rowFirst, columnFirst, rowLast, columnLast);
		return ComputeTasks.Run(comp, SelectAsync(comp, area, mode, flags, extend));
	}

	/// <summary>
	/// Shift adds the Extend flag. The selection is then scrolled into view, but the result
	/// returned is only that of State.SelectAsync.
	/// </summary>
	private async Task<bool> SelectAsync(IComputeInfo comp, CellIndex area, SelectMode mode, SelectFlags flags, bool extend)
	{
		if (extend)
			flags |= SelectFlags.Extend;
		bool selected = await ComputeTasks.Run(comp, State.SelectAsync(comp, area, mode, flags, RefreshFlags.Cells | RefreshFlags.Headers));
		await ComputeTasks.Run(comp, State.EnsureSelectionVisibleAsync(comp, extend));
		return selected;
	}
}

// The WPF WorkbookView, written for this build over the public SpreadsheetGear API of 024 (the
// library's own view rests on the missing rendering and UI-job internals). It shows the active
// worksheet's cells as formatted text with sheet tabs, headings and scroll bars as the window-info
// flags say, selects and edits cells, puts edits into the workbook and raises the events 010 and
// 029 handle. Compiled only: Mono has no WPF.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;

namespace SpreadsheetGear.Windows.Controls
{
	/// <summary>
	/// A control that displays and edits the active worksheet of a workbook.
	/// </summary>
	public class WorkbookView : Control, IDisposable
	{
		#region Constructors
		/// <summary>
		/// Shows a new workbook in a new workbook set.
		/// </summary>
		public WorkbookView()
			: this(Factory.GetWorkbookSet())
		{
		}

		/// <summary>
		/// Shows the set's active workbook, adding one when the set holds none.
		/// </summary>
		public WorkbookView(IWorkbookSet workbookSet)
		{
			_workbookSet = workbookSet;
			// The set is locked only while the workbook to show is chosen, and the finally
			// releases it even when adding a workbook throws.
			workbookSet.GetLock();
			try
			{
				// Order of preference: the set's active workbook, then its first workbook, then a
				// workbook newly added to the set, so an empty set still gets a workbook to show.
				_workbook = workbookSet.ActiveWorkbook ?? (workbookSet.Workbooks.Count > 0 ? workbookSet.Workbooks[0] : workbookSet.Workbooks.Add());
			}
			finally
			{
				workbookSet.ReleaseLock();
			}
			// Both constructors reach this point with _workbookSet and _workbook already set,
			// which the Loaded handler and the refresh timer built here read later.
			BuildVisuals();
		}

		/// <summary>
		/// Builds the view's own visual tree. A two-by-two grid holds the cells and an editing
		/// overlay at the top left, the vertical bar at the right, and the tabs beside the
		/// horizontal bar along the bottom. The context menu, the Loaded handler and the refresh
		/// timer are hooked up here too.
		/// </summary>
		private void BuildVisuals()
		{
			// The control has to take keyboard focus, or OnKeyDown and OnTextInput never reach it
			// after a click.
			Focusable = true;
			_cells = new CellsElement(this);
			_vScroll = new ScrollBar { Orientation = Orientation.Vertical, Minimum = 0, SmallChange = 1 };
			_hScroll = new ScrollBar { Orientation = Orientation.Horizontal, Minimum = 0, SmallChange = 1 };
			// Each bar passes -1 for the axis it does not own, and ScrollTo reads a negative value
			// as "leave this axis alone". The cast truncates, so a thumb dragged to 12.7 scrolls
			// to row 12.
			_vScroll.Scroll += (s, e) => ScrollTo((int)e.NewValue, -1);
			_hScroll.Scroll += (s, e) => ScrollTo(-1, (int)e.NewValue);
			_tabs = new StackPanel { Orientation = Orientation.Horizontal };
			// With no border and no padding, the editor's text lines up with the cell text drawn
			// under it. It stays collapsed until BeginEdit places it.
			_editor = new TextBox { Visibility = Visibility.Collapsed, BorderThickness = new Thickness(0), Padding = new Thickness(0) };
			_editor.PreviewKeyDown += Editor_PreviewKeyDown;
			// Losing keyboard focus enters the edit rather than dropping it, so clicking elsewhere
			// keeps what was typed.
			_editor.LostKeyboardFocus += (s, e) => { if (IsEditing) EndEdit(true); };
			// A Canvas lets BeginEdit place the editor at absolute coordinates over its cell.
			// Added after the cells element in the same grid cell, it draws on top of them.
			var overlay = new Canvas();
			overlay.Children.Add(_editor);

			var root = new Grid();
			// Row 0 and column 0 take all the remaining space for the cells; row 1 and column 1
			// size themselves to the horizontal and vertical bars.
			root.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Star) });
			root.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
			root.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
			root.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
			// _cells and the overlay have no Grid.Row or Grid.Column set, so both sit in cell
			// (0,0).
			root.Children.Add(_cells);
			root.Children.Add(overlay);
			Grid.SetColumn(_vScroll, 1);
			root.Children.Add(_vScroll);
			var bottom = new DockPanel();
			DockPanel.SetDock(_tabs, Dock.Left);
			bottom.Children.Add(_tabs);
			bottom.Children.Add(_hScroll);
			Grid.SetRow(bottom, 1);
			root.Children.Add(bottom);
			// _root is set before AddVisualChild, so VisualChildrenCount already reports the child
			// when WPF asks for it.
			_root = root;
			// The grid is hosted directly as the only visual and logical child instead of through
			// a template. That is why the four overrides below report it and measure and arrange
			// it.
			AddVisualChild(root);
			AddLogicalChild(root);

			ContextMenu = new ContextMenu();
			ContextMenu.Items.Add(NewMenuItem("Copy", (s, e) => CopySelection()));
			ContextMenu.Items.Add(NewMenuItem("Paste", (s, e) => PasteSelection()));
			ContextMenu.Items.Add(NewMenuItem("Clear Contents", (s, e) => ClearSelection()));
			// Loaded reads the sheet, scroll position and active cell again, as callers may have
			// changed them between construction and display.
			Loaded += (s, e) => OnSheetShown();
			// What callers change in the workbook under the set's own lock (a value, the selection,
			// the active worksheet) shows at the next tick.
			_refreshTimer = new System.Windows.Threading.DispatcherTimer { Interval = TimeSpan.FromMilliseconds(500) };
			// Each tick redraws the cells and checks two values taken from the workbook. A new
			// active sheet makes the whole sheet setup run again. A new active cell address
			// refreshes the formula bar.
			_refreshTimer.Tick += (s, e) =>
			{
				// Nothing happens while the view is hidden, while an edit is open, or after
				// Dispose has cleared the set.
				if (!IsVisible || IsEditing || _workbookSet == null)
					return;
				ISheet sheet = ActiveSheet;
				if (sheet != _shownSheet)
					OnSheetShown();
				_cells.InvalidateVisual();
				// The address is taken absolute and external, so the same address on another sheet
				// still counts as a change.
				string active = ActiveCell?.GetAddress(true, true, ReferenceStyle.A1, true, null);
				if (active != _shownActiveCell)
				{
					// The shown address is stored before the bar refreshes, so each change
					// refreshes the bar once.
					_shownActiveCell = active;
					_formulaBar?.ShowActiveCell();
				}
			};
			_refreshTimer.Start();
		}

		private static MenuItem NewMenuItem(string header, RoutedEventHandler click)
		{
			var item = new MenuItem { Header = header };
			item.Click += click;
			return item;
		}

		/// <summary>
		/// The count is zero until BuildVisuals has assigned _root.
		/// </summary>
		protected override int VisualChildrenCount => _root == null ? 0 : 1;

		/// <summary>
		/// The index is not checked, since there is at most one child.
		/// </summary>
		protected override Visual GetVisualChild(int index) => _root;

		protected override Size MeasureOverride(Size constraint)
		{
			_root.Measure(constraint);
			// Under an infinite constraint, such as a StackPanel or ScrollViewer, the view asks
			// for 400 by 300, because WPF rejects an infinite desired size. Otherwise it takes all
			// the space it is offered.
			return new Size(double.IsInfinity(constraint.Width) ? 400 : constraint.Width, double.IsInfinity(constraint.Height) ? 300 : constraint.Height);
		}

		protected override Size ArrangeOverride(Size arrangeBounds)
		{
			// The grid always gets the full bounds; the cells element works out from its
			// ActualWidth and ActualHeight how many rows and columns fit.
			_root.Arrange(new Rect(arrangeBounds));
			return arrangeBounds;
		}
		#endregion

		#region Workbook, sheet and cells
		/// <summary>
		/// The workbook shown. Setting it shows that workbook (and its workbook set) instead.
		/// </summary>
		public IWorkbook ActiveWorkbook
		{
			get
			{
				// A disposed workbook is dropped and replaced by the set's first workbook when the
				// set is alive and still holds one. Otherwise the getter returns null, and
				// ActiveSheet, ActiveCell and the window-info properties pass that on as null.
				if (_workbook != null && _workbook.IsDisposed)
				{
					_workbook = null;
					if (_workbookSet != null && !_workbookSet.IsDisposed && _workbookSet.Workbooks.Count > 0)
						_workbook = _workbookSet.Workbooks[0];
				}
				return _workbook;
			}
			set
			{
				// An open edit is dropped, not entered, before the workbook it belongs to is
				// replaced.
				if (IsEditing)
					EndEdit(false);
				_workbook = value;
				// A workbook from another set moves the view to that set and clears the cached
				// command manager, so ActiveCommandManager builds one for the new set. Setting
				// null keeps the old set.
				if (value != null && value.WorkbookSet != _workbookSet)
				{
					_workbookSet = value.WorkbookSet;
					_commandManager = null;
				}
				// OnSheetShown reloads the scroll position, bars, tabs and formula bar for the new
				// workbook's active sheet.
				OnSheetShown();
			}
		}

		public IWorkbookSet ActiveWorkbookSet => _workbookSet;

		/// <summary>
		/// The sheet shown: the active sheet of the active workbook. Setting it selects that sheet.
		/// </summary>
		public ISheet ActiveSheet
		{
			get { return ActiveWorkbook?.ActiveSheet; }
			set
			{
				// Null and the sheet already shown are ignored, so ActiveTabChanged is not raised
				// for them.
				if (value == null || value == ActiveSheet)
					return;
				// Unlike a workbook change, a sheet change enters the open edit, before the sheet
				// under it is switched.
				if (IsEditing)
					EndEdit(true);
				if (value.Workbook != ActiveWorkbook)
					ActiveWorkbook = value.Workbook;
				// The sheet is selected in the workbook itself, so the getter then returns it
				// through ActiveWorkbook.ActiveSheet.
				value.Select();
				OnSheetShown();
				// Clicking the tab of the third sheet, for example, raises ActiveTabChanged with
				// that sheet and its Index.
				ActiveTabChanged?.Invoke(this, new ActiveTabChangedEventArgs(this, value, value.Index));
			}
		}

		/// <summary>
		/// This is null when the active sheet is not a worksheet. ActiveCell, RangeSelection and
		/// the worksheet window info are then null too, and the view draws and selects nothing.
		/// </summary>
		public IWorksheet ActiveWorksheet => ActiveSheet as IWorksheet;

		public IRange ActiveCell => ActiveWorksheetWindowInfo?.ActiveCell;

		public IRange RangeSelection => ActiveWorksheetWindowInfo?.RangeSelection;

		public IWorkbookWindowInfo ActiveWorkbookWindowInfo => ActiveWorkbook?.WindowInfo;

		public IWorksheetWindowInfo ActiveWorksheetWindowInfo => ActiveWorksheet?.WindowInfo;

		/// <summary>
		/// The command manager of the view's workbook set: the set's own (as 020's WorkBookSetFactory
		/// makes it), else a new one.
		/// </summary>
		public Commands.CommandManager ActiveCommandManager
		{
			// The first read takes the set's own manager when the set is a NameBuilderContext that
			// has one, else it makes a new one. The result is kept until the view moves to another
			// set or is disposed. With no set, the getter returns null and caches nothing.
			get { return _commandManager ?? (_workbookSet == null ? null : _commandManager = (_workbookSet as NameBuilderContext)?.CommandManager ?? new Commands.CommandManager(_workbookSet)); }
			set { _commandManager = value; }
		}

		/// <summary>
		/// Callers that change the workbook under this lock should end with ReleaseLock, which also
		/// refreshes the view so the change shows at once rather than at the next timer tick.
		/// </summary>
		public void GetLock()
		{
			_workbookSet?.GetLock();
		}

		public void ReleaseLock()
		{
			_workbookSet?.ReleaseLock();
			Refresh();
		}

		/// <summary>
		/// Redraws the cells and tabs, as the workbook may have changed.
		/// </summary>
		private void Refresh()
		{
			// The scroll bars use the visible extent left by the last render; the invalidation
			// then draws the cells again with a fresh grid.
			UpdateScrollBars();
			UpdateTabs();
			_cells?.InvalidateVisual();
		}
		#endregion

		#region Events
		public event EventHandler<CellBeginEditEventArgs> CellBeginEdit;
		public event EventHandler<CellEndEditEventArgs> CellEndEdit;
		public event EventHandler<RangeChangedEventArgs> RangeChanged;
		public event EventHandler<RangeSelectionChangingEventArgs> RangeSelectionChanging;
		public event EventHandler<RangeSelectionChangedEventArgs> RangeSelectionChanged;
		public event EventHandler<CalculateEventArgs> Calculate;
		public event EventHandler<ShowErrorEventArgs> ShowError;
		public event ActiveTabChangedEventHandler ActiveTabChanged;

		/// <summary>
		/// Lets the ShowError handlers see an error first; unhandled, the view shows it.
		/// </summary>
		private void RaiseShowError(string message)
		{
			// A ShowError handler can set Handled to keep the dialog from showing. The dialog
			// reads Message and Caption from the args after the handlers have run.
			var args = new ShowErrorEventArgs(this, "SpreadsheetGear", message);
			ShowError?.Invoke(this, args);
			if (!args.Handled)
				MessageDialog.ShowMessage(Window.GetWindow(this), args.Message, args.Caption, MessageButtons.OK, MessageIcon.Warning, MessageDefaultButton.Button1);
		}
		#endregion

		#region Selection
		/// <summary>
		/// Selects a range of the active worksheet with one of its cells active, unless a
		/// RangeSelectionChanging handler cancels.
		/// </summary>
		private void Select(IRange range, IRange activeCell)
		{
			// With no worksheet active there is no selection to set.
			IWorksheetWindowInfo info = ActiveWorksheetWindowInfo;
			if (info == null)
				return;
			// The open edit is entered before the active cell moves, so the entry lands in the
			// cell it was typed for.
			if (IsEditing)
				EndEdit(true);
			var changing = new RangeSelectionChangingEventArgs(this, range);
			RangeSelectionChanging?.Invoke(this, changing);
			if (changing.Cancel)
				return;
			// Only SetSelection runs under the lock. Scrolling, redrawing and
			// RangeSelectionChanged come after the release.
			_workbookSet.GetLock();
			try
			{
				info.SetSelection(range, activeCell);
			}
			finally
			{
				_workbookSet.ReleaseLock();
			}
			// The view scrolls to show the active cell, not the whole range.
			ScrollIntoView(activeCell.Row, activeCell.Column);
			_cells.InvalidateVisual();
			_formulaBar?.ShowActiveCell();
			RangeSelectionChanged?.Invoke(this, new RangeSelectionChangedEventArgs(this, range));
		}

		private void MoveActiveCell(int rowOffset, int columnOffset, bool extend)
		{
			// Without extend, the active cell moves by the offsets and becomes the whole
			// selection. With extend, the active cell stays and the corner of the selection
			// opposite it moves.
			IWorksheet worksheet = ActiveWorksheet;
			IRange active = ActiveCell;
			if (worksheet == null || active == null)
				return;
			if (extend)
			{
				IRange range = RangeSelection;
				// The far corner is the edge of the selection opposite the active cell. For
				// example, B2:D5 with B2 active has Row 1 and RowCount 4, so farRow = 1+4-1 = 4
				// and farColumn = 1+3-1 = 3. Shift+Down gives farRow 5, which selects B2:D6.
				int farRow = range.Row == active.Row ? range.Row + range.RowCount - 1 : range.Row;
				int farColumn = range.Column == active.Column ? range.Column + range.ColumnCount - 1 : range.Column;
				farRow = Clamp(farRow + rowOffset, 0, MaxRow);
				farColumn = Clamp(farColumn + columnOffset, 0, MaxColumn);
				// Min and Max order the corners, so moving the far corner past the active cell
				// flips the selection. From B2 alone, Shift+Up gives farRow 0 and selects B1:B2.
				Select(worksheet.Cells[Math.Min(active.Row, farRow), Math.Min(active.Column, farColumn), Math.Max(active.Row, farRow), Math.Max(active.Column, farColumn)], active);
				return;
			}
			// Clamping holds the move at the sheet's edges: Up on row 0 selects row 0 again.
			IRange cell = worksheet.Cells[Clamp(active.Row + rowOffset, 0, MaxRow), Clamp(active.Column + columnOffset, 0, MaxColumn)];
			Select(cell, cell);
		}
		#endregion

		#region Editing
		/// <summary>
		/// An edit is open exactly while _editCell is set: BeginEdit sets it and EndEdit clears it.
		/// </summary>
		internal bool IsEditing => _editCell != null;

		/// <summary>
		/// Starts editing the active cell with the given text (its entry when null), unless a
		/// CellBeginEdit handler cancels or the cell is locked on a protected sheet.
		/// </summary>
		internal bool BeginEdit(string text, bool inCell)
		{
			// Returns true when an edit is open afterwards, including one that was already open.
			// Returns false when there is no active cell, when the cell is locked on a protected
			// sheet, or when a handler cancels. On false, the FormulaBar redisplays the cell.
			IRange cell = ActiveCell;
			if (cell == null)
				return false;
			// A second call during an edit keeps the first edit and ignores the new text.
			if (IsEditing)
				return true;
			_workbookSet.GetLock();
			try
			{
				// The protection check and the error both happen under the lock; the finally still
				// releases it after the early return.
				if (cell.Worksheet.ProtectContents && cell.Locked)
				{
					RaiseShowError("Locked cells cannot be modified when protection is enabled.");
					return false;
				}
				var args = new CellBeginEditEventArgs(this, cell);
				CellBeginEdit?.Invoke(this, args);
				if (args.Cancel)
					return false;
				// _editCell is set before the editor is shown, so IsEditing is true even for a
				// formula-bar edit whose in-cell editor never appears.
				_editCell = cell;
				_editor.Text = text ?? EntryText(cell);
			}
			finally
			{
				_workbookSet.ReleaseLock();
			}
			// With inCell false (the formula bar's path), the edit is open but the in-cell editor
			// stays collapsed.
			if (inCell)
			{
				// CellBounds falls back to a 64 by 20 rectangle beside the headings when the cell
				// is not in the last rendered grid. That gives a 62 by 18 editor, and the 40 and
				// 16 minimums keep the editor usable over narrow or hidden cells.
				Rect bounds = _cells.CellBounds(cell.Row, cell.Column);
				Canvas.SetLeft(_editor, bounds.X + 1);
				Canvas.SetTop(_editor, bounds.Y + 1);
				_editor.Width = Math.Max(bounds.Width - 2, 40);
				_editor.Height = Math.Max(bounds.Height - 2, 16);
				_editor.Visibility = Visibility.Visible;
				_editor.Focus();
				// The caret goes to the end, so further typing follows the starting text, such as
				// the first character that OnTextInput passed in.
				_editor.CaretIndex = _editor.Text.Length;
			}
			return true;
		}

		/// <summary>
		/// Ends the edit. Entered, the CellEndEdit handlers see the entry first and may cancel or
		/// change it; then it goes into the cell.
		/// </summary>
		internal void EndEdit(bool enter)
		{
			// _editCell is cleared first. The handlers, and the LostKeyboardFocus that collapsing
			// the editor and calling Focus can raise, then find no edit open, so EndEdit does not
			// run again.
			IRange cell = _editCell;
			if (cell == null)
				return;
			_editCell = null;
			string text = _editor.Text;
			_editor.Visibility = Visibility.Collapsed;
			// Cancel starts true for a dropped edit, and the handlers run only on entry, so a
			// dropped edit writes nothing. On entry a handler may set Cancel or change Entry.
			var args = new CellEndEditEventArgs(this, cell, text) { Cancel = !enter };
			if (enter)
				CellEndEdit?.Invoke(this, args);
			if (!args.Cancel)
				Enter(cell, args.Entry);
			// The formula bar shows the stored entry again. Focus returns keys to the view, so the
			// arrow keys move the selection once more.
			_formulaBar?.ShowActiveCell();
			_cells.InvalidateVisual();
			Focus();
		}

		/// <summary>
		/// The formula bar puts its text here before EndEdit, because EndEdit reads the entry from
		/// _editor.
		/// </summary>
		internal string EditText
		{
			get { return _editor.Text; }
			set { _editor.Text = value; }
		}

		/// <summary>
		/// Puts an entry into a cell as typed ("=..." a formula, a number, percentage, date or
		/// TRUE/FALSE in the set's culture that value, empty clears, else text); an entry the
		/// workbook refuses is shown as an error.
		/// </summary>
		private void Enter(IRange cell, string text)
		{
			// Checks run in this order, shown here in an en-US culture. "=A1+1" is a formula. A
			// lone "=" falls through to text. "1,234.5" is the number 1234.5. "12%" fails as a
			// number and then gives 12/100 = 0.12. "true" is the boolean. Dates are tried only
			// when the first character is a digit, so words the date parser would accept stay
			// text.
			_workbookSet.GetLock();
			try
			{
				// A set without its own culture parses with the thread's current culture.
				CultureInfo culture = _workbookSet.Culture ?? CultureInfo.CurrentCulture;
				if (string.IsNullOrEmpty(text))
					cell.ClearContents();
				else if (text.StartsWith("=", StringComparison.Ordinal) && text.Length > 1)
					cell.Formula = text;
				else if (double.TryParse(text, NumberStyles.Float | NumberStyles.AllowThousands, culture, out double number))
					cell.Value = number;
				else if (text.EndsWith("%", StringComparison.Ordinal) && double.TryParse(text.Substring(0, text.Length - 1), NumberStyles.Float, culture, out double percent))
					cell.Value = percent / 100;
				else if (string.Equals(text, bool.TrueString, StringComparison.OrdinalIgnoreCase) || string.Equals(text, bool.FalseString, StringComparison.OrdinalIgnoreCase))
					cell.Value = string.Equals(text, bool.TrueString, StringComparison.OrdinalIgnoreCase);
				else if (char.IsDigit(text[0]) && DateTime.TryParse(text, culture, DateTimeStyles.None, out DateTime date))
					cell.Value = cell.Worksheet.Workbook.DateTimeToNumber(date);
				else
					cell.Value = text;
			}
			catch (Exception ex) when (!(ex is OutOfMemoryException))
			{
				// On failure the lock is released before the error shows, and RangeChanged,
				// Calculate and Refresh are skipped. OutOfMemoryException is not caught and
				// propagates.
				_workbookSet.ReleaseLock();
				RaiseShowError(ex.Message);
				return;
			}
			// On success the lock is released before the events, so handlers run outside it.
			_workbookSet.ReleaseLock();
			RangeChanged?.Invoke(this, new RangeChangedEventArgs(this, cell));
			// Calculate is raised only when the set calculates automatically.
			if (_workbookSet.Calculation == Calculation.Automatic)
				Calculate?.Invoke(this, new CalculateEventArgs(this));
			Refresh();
		}

		internal static string EntryText(IRange cell)
		{
			// This is the text the editor and the formula bar start from. It is the formula if
			// there is one; otherwise it is the value in a form Enter parses back. Doubles use the
			// set's culture, so 0.12 shows as "0.12", not as its display "12%".
			if (cell.HasFormula)
				return cell.Formula;
			object value = cell.Value;
			if (value == null)
				return "";
			if (value is double d)
				return d.ToString(cell.WorkbookSet.Culture ?? CultureInfo.CurrentCulture);
			if (value is bool b)
				return b ? "TRUE" : "FALSE";
			// For other values, such as text, the cell's Formula string is used, and
			// value.ToString() only when that is null.
			return cell.Formula ?? value.ToString();
		}

		private void Editor_PreviewKeyDown(object sender, KeyEventArgs e)
		{
			// Enter and Tab enter the edit and then move down or right, or up or left with Shift.
			// Escape drops the edit. All other keys go on to the TextBox.
			bool shift = (Keyboard.Modifiers & ModifierKeys.Shift) != 0;
			switch (e.Key)
			{
				case Key.Enter:
					EndEdit(true);
					MoveActiveCell(shift ? -1 : 1, 0, false);
					e.Handled = true;
					break;
				case Key.Tab:
					EndEdit(true);
					MoveActiveCell(0, shift ? -1 : 1, false);
					e.Handled = true;
					break;
				case Key.Escape:
					EndEdit(false);
					e.Handled = true;
					break;
			}
		}
		#endregion

		#region Commands of the context menu and keys
		private void ClearSelection()
		{
			// With contents protected and the range locked, nothing is cleared; the return inside
			// the try still releases the lock through the finally.
			IRange range = RangeSelection;
			if (range == null)
				return;
			_workbookSet.GetLock();
			try
			{
				if (range.Worksheet.ProtectContents && range.Locked)
				{
					RaiseShowError("Locked cells cannot be modified when protection is enabled.");
					return;
				}
				range.ClearContents();
			}
			finally
			{
				_workbookSet.ReleaseLock();
			}
			// RangeChanged reports the whole selection that was cleared.
			RangeChanged?.Invoke(this, new RangeChangedEventArgs(this, range));
			_formulaBar?.ShowActiveCell();
			Refresh();
		}

		private void CopySelection()
		{
			IRange range = RangeSelection;
			// A copy leaves the workbook unchanged, so no range is passed for RangeChanged.
			if (range != null)
				Execute(ActiveCommandManager.CreateCommandCopy(range), null);
		}

		private void PasteSelection()
		{
			IRange range = RangeSelection;
			if (range != null)
				Execute(ActiveCommandManager.CreateCommandPaste(range), range);
		}

		/// <summary>
		/// The command runs under the lock. A failure releases the lock, shows the message and
		/// skips RangeChanged and Refresh.
		/// </summary>
		private void Execute(Commands.Command command, IRange changed)
		{
			_workbookSet.GetLock();
			try
			{
				ActiveCommandManager.Execute(command);
			}
			catch (Exception ex) when (!(ex is OutOfMemoryException))
			{
				_workbookSet.ReleaseLock();
				RaiseShowError(ex.Message);
				return;
			}
			_workbookSet.ReleaseLock();
			if (changed != null)
				RangeChanged?.Invoke(this, new RangeChangedEventArgs(this, changed));
			Refresh();
		}

		protected override void OnKeyDown(KeyEventArgs e)
		{
			base.OnKeyDown(e);
			// Keys another handler took, and keys that arrive during an edit, are left alone;
			// Editor_PreviewKeyDown deals with keys for the editor.
			if (e.Handled || IsEditing)
				return;
			bool shift = (Keyboard.Modifiers & ModifierKeys.Shift) != 0;
			bool control = (Keyboard.Modifiers & ModifierKeys.Control) != 0;
			switch (e.Key)
			{
				// The arrow keys extend the selection with Shift. Enter and Tab move without
				// extending, with Shift reversing the direction.
				case Key.Up: MoveActiveCell(-1, 0, shift); break;
				case Key.Down: MoveActiveCell(1, 0, shift); break;
				case Key.Left: MoveActiveCell(0, -1, shift); break;
				case Key.Right: MoveActiveCell(0, 1, shift); break;
				case Key.Enter: MoveActiveCell(shift ? -1 : 1, 0, false); break;
				case Key.Tab: MoveActiveCell(0, shift ? -1 : 1, false); break;
				case Key.F2: BeginEdit(null, true); break;
				case Key.Delete: ClearSelection(); break;
				// C or V without Control falls to default and is not handled, so OnTextInput then
				// gets the letter and starts an edit.
				case Key.C when control: CopySelection(); break;
				case Key.V when control: PasteSelection(); break;
				// Unlisted keys return before Handled is set, so they go on to other handlers.
				default: return;
			}
			e.Handled = true;
		}

		protected override void OnTextInput(TextCompositionEventArgs e)
		{
			base.OnTextInput(e);
			// Typed text starts an edit that replaces the cell's content.
			if (!e.Handled && !IsEditing && !string.IsNullOrEmpty(e.Text) && !char.IsControl(e.Text[0]))
			{
				BeginEdit(e.Text, true);
				e.Handled = true;
			}
		}
		#endregion

		#region Layout and scrolling
		/// <summary>
		/// These are the largest zero-based indexes: 1,048,576 rows and 16,384 columns.
		/// </summary>
		private const int MaxRow = 1048575;
		private const int MaxColumn = 16383;

		private static int Clamp(int value, int min, int max) => value < min ? min : value > max ? max : value;

		/// <summary>
		/// Headings and gridlines are shown when there is no worksheet window info.
		/// </summary>
		internal bool DisplayHeadings => ActiveWorksheetWindowInfo?.DisplayHeadings ?? true;
		internal bool DisplayGridlines => ActiveWorksheetWindowInfo?.DisplayGridlines ?? true;

		internal double ZoomFactor
		{
			get
			{
				int zoom = ActiveWorksheetWindowInfo?.Zoom ?? 100;
				// A zoom outside 10 to 400 percent is ignored: 150 gives 1.5, and 5 gives 1.0.
				return zoom >= 10 && zoom <= 400 ? zoom / 100.0 : 1.0;
			}
		}

		internal int ScrollRow => _scrollRow;
		internal int ScrollColumn => _scrollColumn;

		/// <summary>
		/// A negative argument leaves that axis as it is. A new position goes both into the window
		/// info and into the local fields, so OnSheetShown finds it again when the sheet comes
		/// back.
		/// </summary>
		private void ScrollTo(int row, int column)
		{
			IWorksheetWindowInfo info = ActiveWorksheetWindowInfo;
			if (info == null)
				return;
			if (IsEditing)
				EndEdit(true);
			if (row >= 0)
				info.ScrollRow = _scrollRow = Clamp(row, 0, MaxRow);
			if (column >= 0)
				info.ScrollColumn = _scrollColumn = Clamp(column, 0, MaxColumn);
			UpdateScrollBars();
			_cells.InvalidateVisual();
		}

		private void ScrollIntoView(int row, int column)
		{
			int lastRow = _cells.LastVisibleRow, lastColumn = _cells.LastVisibleColumn;
			// A target above or left of the view becomes the first shown row or column. A target
			// past the last visible one scrolls by the overshoot: with rows 10 to 30 shown, row 33
			// gives 10+33-30 = 13. The forward case is skipped when the last visible value lies
			// before the scroll position, and -1 leaves that axis alone.
			int newRow = row < _scrollRow ? row : row > lastRow && lastRow >= _scrollRow ? _scrollRow + row - lastRow : -1;
			int newColumn = column < _scrollColumn ? column : column > lastColumn && lastColumn >= _scrollColumn ? _scrollColumn + column - lastColumn : -1;
			if (newRow >= 0 || newColumn >= 0)
				ScrollTo(newRow, newColumn);
		}

		private void UpdateScrollBars()
		{
			IWorkbookWindowInfo workbookInfo = ActiveWorkbookWindowInfo;
			// The bars and tabs show whenever there is no workbook window info.
			_vScroll.Visibility = workbookInfo == null || workbookInfo.DisplayVerticalScrollBar ? Visibility.Visible : Visibility.Collapsed;
			_hScroll.Visibility = workbookInfo == null || workbookInfo.DisplayHorizontalScrollBar ? Visibility.Visible : Visibility.Collapsed;
			_tabs.Visibility = workbookInfo == null || workbookInfo.DisplayWorkbookTabs ? Visibility.Visible : Visibility.Collapsed;
			IWorksheet worksheet = ActiveWorksheet;
			if (worksheet == null)
				return;
			_workbookSet.GetLock();
			try
			{
				IRange used = worksheet.UsedRange;
				// The visible counts come from the last render; Max(1, …) keeps them positive
				// before the first one.
				int visibleRows = Math.Max(1, _cells.LastVisibleRow - _scrollRow), visibleColumns = Math.Max(1, _cells.LastVisibleColumn - _scrollColumn);
				_vScroll.ViewportSize = _vScroll.LargeChange = visibleRows;
				// The range runs one page past the used range or the scroll position, whichever is
				// further. With the used range ending at row 200, scroll row 0 and 30 visible
				// rows, the Maximum is 230.
				_vScroll.Maximum = Math.Min(MaxRow, Math.Max(used == null ? 0 : used.Row + used.RowCount, _scrollRow) + visibleRows);
				_vScroll.Value = _scrollRow;
				_hScroll.ViewportSize = _hScroll.LargeChange = visibleColumns;
				_hScroll.Maximum = Math.Min(MaxColumn, Math.Max(used == null ? 0 : used.Column + used.ColumnCount, _scrollColumn) + visibleColumns);
				_hScroll.Value = _scrollColumn;
			}
			finally
			{
				_workbookSet.ReleaseLock();
			}
		}

		/// <summary>
		/// One tab a visible sheet; the active sheet's tab is checked.
		/// </summary>
		private void UpdateTabs()
		{
			// The tabs are rebuilt from scratch on every refresh. Hidden sheets get no tab, and
			// the active sheet is matched by Index.
			_tabs.Children.Clear();
			IWorkbook workbook = ActiveWorkbook;
			if (workbook == null)
				return;
			_workbookSet.GetLock();
			try
			{
				ISheet active = workbook.ActiveSheet;
				ISheets sheets = workbook.Sheets;
				for (int i = 0; i < sheets.Count; i++)
				{
					ISheet sheet = sheets[i];
					if (sheet.Visible != SheetVisibility.Visible)
						continue;
					var tab = new ToggleButton { Content = sheet.Name, Padding = new Thickness(8, 0, 8, 0), IsChecked = active != null && sheet.Index == active.Index };
					// sheet is declared inside the loop, so each tab's handler selects its own
					// sheet.
					tab.Click += (s, e) => ActiveSheet = sheet;
					_tabs.Children.Add(tab);
				}
			}
			finally
			{
				_workbookSet.ReleaseLock();
			}
		}

		private void OnSheetShown()
		{
			// The shown sheet is recorded for the timer's change check. Scroll positions come back
			// from the window info, with negative values raised to 0.
			_shownSheet = ActiveSheet;
			IWorksheetWindowInfo info = ActiveWorksheetWindowInfo;
			_scrollRow = info == null ? 0 : Math.Max(0, info.ScrollRow);
			_scrollColumn = info == null ? 0 : Math.Max(0, info.ScrollColumn);
			Refresh();
			_formulaBar?.ShowActiveCell();
		}

		/// <summary>
		/// The FormulaBar's WorkbookView setter calls this with null on the old view and with
		/// itself on the new one, so each view refreshes at most one bar.
		/// </summary>
		internal void Attach(FormulaBar formulaBar)
		{
			_formulaBar = formulaBar;
		}
		#endregion

		#region Mouse
		internal void OnCellMouseDown(Point point, bool shift, int clickCount)
		{
			// Focus is taken and any open edit entered before the hit test. A point past the last
			// row or column hits nothing and changes nothing.
			Focus();
			if (IsEditing)
				EndEdit(true);
			IWorksheet worksheet = ActiveWorksheet;
			if (worksheet == null || !_cells.HitTest(point, out int row, out int column))
				return;
			// A double click edits the active cell, which the first click of the pair has already
			// selected.
			if (clickCount == 2 && row >= 0 && column >= 0)
			{
				BeginEdit(null, true);
				return;
			}
			IRange active = ActiveCell;
			// Shift extends from the active cell to the clicked cell, keeping the active cell.
			if (shift && active != null && row >= 0 && column >= 0)
			{
				Select(worksheet.Cells[Math.Min(active.Row, row), Math.Min(active.Column, column), Math.Max(active.Row, row), Math.Max(active.Column, column)], active);
				return;
			}
			// In HitTest, -1 means a heading. The corner selects the whole sheet, and a column or
			// row heading selects that column or row. In each case the active cell is placed in
			// the top visible row or left visible column.
			if (row < 0 && column < 0)
				Select(worksheet.Cells, worksheet.Cells[_scrollRow, _scrollColumn]);
			else if (row < 0)
				Select(worksheet.Cells[0, column].EntireColumn, worksheet.Cells[_scrollRow, column]);
			else if (column < 0)
				Select(worksheet.Cells[row, 0].EntireRow, worksheet.Cells[row, _scrollColumn]);
			else
				Select(worksheet.Cells[row, column], worksheet.Cells[row, column]);
		}

		protected override void OnMouseWheel(MouseWheelEventArgs e)
		{
			base.OnMouseWheel(e);
			// Only the wheel's direction counts: each event scrolls three rows, up for a positive
			// delta, stopping at row 0.
			ScrollTo(Math.Max(0, _scrollRow - Math.Sign(e.Delta) * 3), -1);
			e.Handled = true;
		}
		#endregion

		#region Cells
		/// <summary>
		/// Draws the headings, the cells of the shown worksheet and the selection.
		/// </summary>
		private sealed class CellsElement : FrameworkElement
		{
			/// <summary>
			/// ClipToBounds keeps cells that are partly cut off at the edges from drawing outside
			/// the element.
			/// </summary>
			internal CellsElement(WorkbookView view)
			{
				_view = view;
				ClipToBounds = true;
			}

			/// <summary>
			/// ComputeGrid sets these on every render; the view reads them for scrolling and for
			/// the scroll bars.
			/// </summary>
			internal int LastVisibleRow { get; private set; }
			internal int LastVisibleColumn { get; private set; }

			private double HeadingWidth => _view.DisplayHeadings ? 42 : 0;
			private double HeadingHeight => _view.DisplayHeadings ? 20 : 0;

			/// <summary>
			/// One row or column on screen: its sheet index, and its start and size in
			/// device-independent pixels.
			/// </summary>
			private struct Band
			{
				internal int Index;
				internal double Start, Size;
			}

			/// <summary>
			/// Bands start at the scroll position and run until the element's edge. A column width
			/// in characters becomes round(width*7+5) pixels, so 8.43 gives 64, and a width of 0
			/// gives a zero-size band. A row height in points becomes width × 96/72 for rows, so 15
			/// points gives 20. The zoom factor multiplies both.
			/// </summary>
			private void ComputeGrid(IWorksheet worksheet)
			{
				_rows.Clear();
				_columns.Clear();
				double zoom = _view.ZoomFactor;
				double x = HeadingWidth;
				for (int c = _view.ScrollColumn; c <= MaxColumn && x < ActualWidth; c++)
				{
					double width = worksheet.Cells[0, c].ColumnWidth;
					double size = (width <= 0 ? 0 : Math.Round(width * 7 + 5)) * zoom;
					_columns.Add(new Band { Index = c, Start = x, Size = size });
					x += size;
				}
				double y = HeadingHeight;
				for (int r = _view.ScrollRow; r <= MaxRow && y < ActualHeight; r++)
				{
					double size = worksheet.Cells[r, 0].RowHeight * 96 / 72 * zoom;
					_rows.Add(new Band { Index = r, Start = y, Size = size });
					y += size;
				}
				// The second-to-last band counts as the last visible one, since the final band
				// usually runs past the edge; with one band or none, the scroll position is used.
				LastVisibleRow = _rows.Count > 1 ? _rows[_rows.Count - 2].Index : _view.ScrollRow;
				LastVisibleColumn = _columns.Count > 1 ? _columns[_columns.Count - 2].Index : _view.ScrollColumn;
			}

			/// <summary>
			/// This searches the last rendered grid, so a cell that is scrolled off gets the
			/// fallback rectangle.
			/// </summary>
			internal Rect CellBounds(int row, int column)
			{
				foreach (var r in _rows)
					if (r.Index == row)
						foreach (var c in _columns)
							if (c.Index == column)
								return new Rect(c.Start, r.Start, c.Size, r.Size);
				return new Rect(HeadingWidth, HeadingHeight, 64, 20);
			}

			internal bool HitTest(Point point, out int row, out int column)
			{
				// -1 marks the heading strip and -2 marks no hit. Zero-size bands never match, and
				// a point past the last band keeps -2, so HitTest returns false.
				row = point.Y < HeadingHeight ? -1 : -2;
				column = point.X < HeadingWidth ? -1 : -2;
				foreach (var c in _columns)
					if (point.X >= c.Start && point.X < c.Start + c.Size)
						column = c.Index;
				foreach (var r in _rows)
					if (point.Y >= r.Start && point.Y < r.Start + r.Size)
						row = r.Index;
				return row > -2 && column > -2;
			}

			protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
			{
				base.OnMouseLeftButtonDown(e);
				_view.OnCellMouseDown(e.GetPosition(this), (Keyboard.Modifiers & ModifierKeys.Shift) != 0, e.ClickCount);
				e.Handled = true;
			}

			protected override void OnRender(DrawingContext dc)
			{
				// The white background is drawn even when there is nothing to show, so a disposed
				// or empty view is blank.
				dc.DrawRectangle(Brushes.White, null, new Rect(RenderSize));
				IWorksheet worksheet = _view.ActiveWorksheet;
				IWorkbookSet set = _view.ActiveWorkbookSet;
				if (worksheet == null || set == null || set.IsDisposed)
					return;
				// The grid is computed, and every cell is read, under the set's lock.
				set.GetLock();
				try
				{
					ComputeGrid(worksheet);
					double pixelsPerDip = VisualTreeHelper.GetDpi(this).PixelsPerDip;
					var grid = new Pen(new SolidColorBrush(System.Windows.Media.Color.FromRgb(218, 220, 221)), 1);
					foreach (var r in _rows)
						foreach (var c in _columns)
						{
							// Hidden rows and columns have zero size and are skipped.
							if (r.Size <= 0 || c.Size <= 0)
								continue;
							var bounds = new Rect(c.Start, r.Start, c.Size, r.Size);
							IRange cell = worksheet.Cells[r.Index, c.Index];
							SpreadsheetGear.Color fill = cell.Interior.Color;
							// A fill is drawn only when it is not transparent and not opaque
							// white, which matches the background already drawn.
							if (fill.A > 0 && fill.ToArgb() != unchecked((int)0xFFFFFFFF))
								dc.DrawRectangle(new SolidColorBrush(System.Windows.Media.Color.FromArgb(fill.A, fill.R, fill.G, fill.B)), null, bounds);
							if (_view.DisplayGridlines)
								dc.DrawRectangle(null, grid, bounds);
							// Empty cells get no text.
							if (cell.ValueType != ValueType.Empty)
								DrawText(dc, cell, bounds, pixelsPerDip);
						}
					DrawSelection(dc);
					if (_view.DisplayHeadings)
						DrawHeadings(dc, pixelsPerDip);
				}
				finally
				{
					set.ReleaseLock();
				}
			}

			private void DrawText(DrawingContext dc, IRange cell, Rect bounds, double pixelsPerDip)
			{
				// cell.Text is the formatted display text, not the raw value.
				string text = cell.Text;
				if (string.IsNullOrEmpty(text))
					return;
				IFont font = cell.Font;
				SpreadsheetGear.Color color = font.Color;
				Brush brush = color.A == 0 ? Brushes.Black : new SolidColorBrush(System.Windows.Media.Color.FromArgb(color.A, color.R, color.G, color.B));
				var typeface = new Typeface(new FontFamily(string.IsNullOrEmpty(font.Name) ? "Calibri" : font.Name), font.Italic ? FontStyles.Italic : FontStyles.Normal, font.Bold ? FontWeights.Bold : FontWeights.Normal, FontStretches.Normal);
				// Point size becomes device-independent pixels and is then zoomed: 11 points at
				// 100% gives about 14.67.
				double size = (font.Size > 0 ? font.Size : 11) * 96 / 72 * _view.ZoomFactor;
				var formatted = new FormattedText(text, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, typeface, size, brush, pixelsPerDip)
				{
					MaxTextWidth = Math.Max(1, bounds.Width - 4),
					MaxLineCount = 1,
					Trimming = TextTrimming.CharacterEllipsis,
				};
				if (font.Underline != UnderlineStyle.None)
					formatted.SetTextDecorations(TextDecorations.Underline);
				HAlign align = cell.HorizontalAlignment;
				// General alignment puts numbers to the right, text to the left, and other values,
				// such as booleans, in the center.
				if (align == HAlign.General)
					align = cell.ValueType == ValueType.Number ? HAlign.Right : cell.ValueType == ValueType.Text ? HAlign.Left : HAlign.Center;
				formatted.TextAlignment = align == HAlign.Right ? TextAlignment.Right : align == HAlign.Center || align == HAlign.CenterAcrossSelection ? TextAlignment.Center : TextAlignment.Left;
				VAlign valign = cell.VerticalAlignment;
				// Top and Center are honored; any other vertical alignment draws at the bottom.
				double y = valign == VAlign.Top ? bounds.Top + 1 : valign == VAlign.Center ? bounds.Top + (bounds.Height - formatted.Height) / 2 : bounds.Bottom - formatted.Height - 1;
				// The clip keeps long text inside its cell; the trimming above adds an ellipsis.
				dc.PushClip(new RectangleGeometry(bounds));
				dc.DrawText(formatted, new Point(bounds.Left + 2, y));
				dc.Pop();
			}

			private void DrawSelection(DrawingContext dc)
			{
				// The selection outline is the union of its visible cells, so a selection that is
				// wholly off screen draws nothing. A multi-cell range also gets a translucent fill
				// (alpha 50), and every selection gets a 2-pixel border.
				IRange range = _view.RangeSelection;
				if (range == null)
					return;
				Rect bounds = Rect.Empty;
				foreach (var r in _rows)
					if (r.Index >= range.Row && r.Index < range.Row + range.RowCount)
						foreach (var c in _columns)
							if (c.Index >= range.Column && c.Index < range.Column + range.ColumnCount)
								bounds.Union(new Rect(c.Start, r.Start, c.Size, r.Size));
				if (bounds.IsEmpty)
					return;
				var green = System.Windows.Media.Color.FromRgb(33, 115, 70);
				if (range.CellCount > 1)
					dc.DrawRectangle(new SolidColorBrush(System.Windows.Media.Color.FromArgb(50, green.R, green.G, green.B)), null, bounds);
				dc.DrawRectangle(null, new Pen(new SolidColorBrush(green), 2), bounds);
			}

			private void DrawHeadings(DrawingContext dc, double pixelsPerDip)
			{
				// The heading strips are drawn over the cells after them, so cells that run under
				// the headings are covered.
				var back = SystemColors.ControlBrush;
				var line = new Pen(SystemColors.ControlDarkBrush, 1);
				dc.DrawRectangle(back, null, new Rect(0, 0, ActualWidth, HeadingHeight));
				dc.DrawRectangle(back, null, new Rect(0, 0, HeadingWidth, ActualHeight));
				var typeface = new Typeface("Segoe UI");
				foreach (var c in _columns)
				{
					var bounds = new Rect(c.Start, 0, c.Size, HeadingHeight);
					dc.DrawRectangle(null, line, bounds);
					var text = new FormattedText(ColumnName(c.Index), CultureInfo.InvariantCulture, FlowDirection.LeftToRight, typeface, 11, Brushes.Black, pixelsPerDip);
					dc.DrawText(text, new Point(c.Start + (c.Size - text.Width) / 2, (HeadingHeight - text.Height) / 2));
				}
				foreach (var r in _rows)
				{
					var bounds = new Rect(0, r.Start, HeadingWidth, r.Size);
					dc.DrawRectangle(null, line, bounds);
					var text = new FormattedText((r.Index + 1).ToString(CultureInfo.InvariantCulture), CultureInfo.InvariantCulture, FlowDirection.LeftToRight, typeface, 11, Brushes.Black, pixelsPerDip);
					dc.DrawText(text, new Point((HeadingWidth - text.Width) / 2, r.Start + (r.Size - text.Height) / 2));
				}
			}

			private static string ColumnName(int column)
			{
				// Columns are numbered in bijective base 26. For index 26: c = 27 gives 'A', then
				// c = 1 gives 'A' again, so "AA". Likewise 25 gives "Z" and 702 gives "AAA".
				string name = "";
				for (int c = column + 1; c > 0; c = (c - 1) / 26)
					name = (char)('A' + (c - 1) % 26) + name;
				return name;
			}

			private readonly WorkbookView _view;
			private readonly List<Band> _rows = new List<Band>();
			private readonly List<Band> _columns = new List<Band>();
		}
		#endregion

		#region Design time
		/// <summary>
		/// Commands of the Visual Studio designer add-in (028): "SG Designer Show" opens the workbook
		/// designer on the view's workbook set, "SG WorkbookSetState" asks whether the workbook was
		/// changed there, "SG Designer Close" closes it. Read back, it gives the reply to the last one.
		/// </summary>
		public string WorkbookDesign
		{
			get { return _designReply; }
			set
			{
				// The designer counts as open only while it exists and is not disposed.
				bool open = _designer != null && !_designer.IsDisposed;
				switch (value)
				{
					case "SG Designer Show":
						// Show brings an open designer to the front instead of making a second
						// one; a failure to create or show it becomes the FAIL reply.
						if (open)
						{
							_designer.Activate();
							_designReply = "SG DESIGNER ACTIVATED";
							break;
						}
						try
						{
							_designer = new SpreadsheetGear.Windows.Forms.WorkbookDesigner(_workbookSet);
							_designer.Show();
							_designReply = "SG DESIGNER LOADED";
						}
						catch (Exception)
						{
							_designReply = "SG DESIGNER FAIL";
						}
						break;
					case "SG WorkbookSetState":
						if (!open)
							_designReply = "SG STATE STOP";
						else if (ActiveWorkbook == null || !ActiveWorkbook.IsModified)
							_designReply = "SG STATE UNMODIFIED";
						else
						{
							// Only an open designer with a modified workbook saves it. The field
							// is written directly, so the WorkbookSetState setter does not reopen
							// the workbook. Clearing IsModified makes the next query report
							// unmodified until the workbook changes again.
							_workbookSetState = Convert.ToBase64String(ActiveWorkbook.SaveToMemory(FileFormat.OpenXMLWorkbook));
							ActiveWorkbook.IsModified = false;
							_designReply = "SG STATE MODIFIED";
							Refresh();
						}
						break;
					case "SG Designer Close":
						if (open)
							_designer.Close();
						_designReply = "SG DESIGNER CLOSED";
						break;
					default:
						// Unknown commands leave null as the reply.
						_designReply = null;
						break;
				}
			}
		}

		/// <summary>
		/// The workbook as the designer left it (an .xlsx in base64), which 028 keeps in the XAML;
		/// set to another, that workbook is opened into the view.
		/// </summary>
		public string WorkbookSetState
		{
			get { return _workbookSetState; }
			set
			{
				// Setting the value already held does nothing, so a state read back and assigned
				// again is not reopened. A null or empty value is stored without opening anything.
				if (value == _workbookSetState)
					return;
				_workbookSetState = value;
				if (!string.IsNullOrEmpty(value))
					ActiveWorkbook = _workbookSet.Workbooks.OpenFromMemory(Convert.FromBase64String(value));
			}
		}
		#endregion

		#region Dispose
		/// <summary>
		/// Lets go of the workbook set; the view shows nothing afterwards.
		/// </summary>
		public void Dispose()
		{
			// The timer is stopped first, so no tick runs against the cleared fields. An open edit
			// is dropped, not entered. The set is only released by the view, not disposed here.
			_refreshTimer.Stop();
			if (IsEditing)
				EndEdit(false);
			_formulaBar = null;
			_workbook = null;
			_workbookSet = null;
			_commandManager = null;
			_tabs.Children.Clear();
			_cells.InvalidateVisual();
		}
		#endregion

		#region Fields
		private IWorkbookSet _workbookSet;
		/// <summary>
		/// This can hold a disposed workbook until the ActiveWorkbook getter replaces it.
		/// </summary>
		private IWorkbook _workbook;
		private Commands.CommandManager _commandManager;
		private FormulaBar _formulaBar;
		private Grid _root;
		private CellsElement _cells;
		private ScrollBar _vScroll, _hScroll;
		private StackPanel _tabs;
		private TextBox _editor;
		private IRange _editCell;
		private System.Windows.Threading.DispatcherTimer _refreshTimer;
		/// <summary>
		/// The sheet and external address last shown; the refresh timer compares them with the
		/// workbook to spot changes made outside the view.
		/// </summary>
		private ISheet _shownSheet;
		private string _shownActiveCell;
		/// <summary>
		/// These mirror the worksheet window info's scroll position, and ComputeGrid and
		/// ScrollIntoView work from them.
		/// </summary>
		private int _scrollRow, _scrollColumn;
		private SpreadsheetGear.Windows.Forms.WorkbookDesigner _designer;
		private string _designReply, _workbookSetState;
		#endregion
	}
}

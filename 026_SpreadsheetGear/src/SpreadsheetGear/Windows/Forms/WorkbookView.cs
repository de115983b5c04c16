// The WinForms WorkbookView, written for this build over the public SpreadsheetGear API of 024
// (the library's own view rests on the missing rendering and UI-job internals). It shows the
// active worksheet's cells as formatted text with sheet tabs, headings and scroll bars as the
// window-info flags say, selects and edits cells, and puts edits into the workbook.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;

namespace SpreadsheetGear.Windows.Forms
{
	/// <summary>
	/// A control that displays and edits the active worksheet of a workbook.
	/// </summary>
	public class WorkbookView : UserControl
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
			workbookSet.GetLock();
			try
			{
				_workbook = workbookSet.ActiveWorkbook ?? (workbookSet.Workbooks.Count > 0 ? workbookSet.Workbooks[0] : workbookSet.Workbooks.Add());
			}
			finally
			{
				workbookSet.ReleaseLock();
			}
			InitializeControls();
		}

		public WorkbookView(IWorkbook workbook)
		{
			_workbook = workbook;
			_workbookSet = workbook?.WorkbookSet;
			InitializeControls();
		}

		private void InitializeControls()
		{
			SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.UserPaint | ControlStyles.Selectable, true);
			BackColor = System.Drawing.Color.White;
			_vScroll = new VScrollBar { Minimum = 0 };
			_hScroll = new HScrollBar { Minimum = 0 };
			_vScroll.Scroll += (s, e) => { if (e.Type != ScrollEventType.EndScroll) ScrollTo(e.NewValue, -1); };
			_hScroll.Scroll += (s, e) => { if (e.Type != ScrollEventType.EndScroll) ScrollTo(-1, e.NewValue); };
			_editor = new TextBox { BorderStyle = BorderStyle.None, Visible = false, Multiline = false };
			_editor.KeyDown += Editor_KeyDown;
			_editor.Leave += (s, e) => { if (IsEditing) EndEdit(true); };
			Controls.Add(_vScroll);
			Controls.Add(_hScroll);
			Controls.Add(_editor);
			// What callers change in the workbook under the set's own lock shows at the next tick.
			_refreshTimer = new Timer { Interval = 500 };
			_refreshTimer.Tick += (s, e) =>
			{
				if (Visible && !IsEditing)
				{
					LayoutBars();
					Invalidate();
					string active = ActiveCell?.GetAddress(true, true, ReferenceStyle.A1, true, null);
					if (active != _shownActiveCell)
					{
						_shownActiveCell = active;
						_formulaBar?.ShowActiveCell();
					}
				}
			};
			_refreshTimer.Start();
		}
		#endregion

		#region Workbook, sheet and cells
		/// <summary>
		/// The workbook shown. Setting it shows that workbook (and its workbook set) instead.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public IWorkbook ActiveWorkbook
		{
			get
			{
				// A workbook closed meanwhile is no longer shown; the set's next one takes its place.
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
				if (IsEditing)
					EndEdit(false);
				_workbook = value;
				if (value != null)
					_workbookSet = value.WorkbookSet;
				OnSheetShown();
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public IWorkbookSet ActiveWorkbookSet => _workbookSet;

		/// <summary>
		/// The sheet shown: the active sheet of the active workbook. Setting it selects that sheet.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public ISheet ActiveSheet
		{
			get { return ActiveWorkbook?.ActiveSheet; }
			set
			{
				if (value == null || (ActiveSheet != null && value.Index == ActiveSheet.Index && value.Workbook == ActiveWorkbook))
					return;
				if (IsEditing)
					EndEdit(true);
				if (value.Workbook != ActiveWorkbook)
				{
					_workbook = value.Workbook;
					_workbookSet = _workbook.WorkbookSet;
				}
				value.Select();
				OnSheetShown();
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public IWorksheet ActiveWorksheet => ActiveSheet as IWorksheet;

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public IRange ActiveCell => ActiveWorksheetWindowInfo?.ActiveCell;

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public IRange RangeSelection => ActiveWorksheetWindowInfo?.RangeSelection;

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public IWorkbookWindowInfo ActiveWorkbookWindowInfo => ActiveWorkbook?.WindowInfo;

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public IWorksheetWindowInfo ActiveWorksheetWindowInfo => ActiveWorksheet?.WindowInfo;

		/// <summary>
		/// Takes the lock of the workbook set shown; every GetLock is matched by a ReleaseLock.
		/// </summary>
		public void GetLock()
		{
			_workbookSet?.GetLock();
		}

		public void ReleaseLock()
		{
			_workbookSet?.ReleaseLock();
			// Callers change the workbook under the lock; what they changed shows afterwards.
			Invalidate();
			UpdateScrollBars();
		}
		#endregion

		#region Designer properties
		/// <summary>
		/// Whether the chart explorer may be opened from this view; there are no charts shown here.
		/// </summary>
		[DefaultValue(true)]
		public bool AllowChartExplorer { get; set; } = true;

		/// <summary>
		/// The formula bar that shows and edits this view's active cell.
		/// </summary>
		[DefaultValue(null)]
		public FormulaBar FormulaBar
		{
			get { return _formulaBar; }
			set
			{
				if (_formulaBar == value)
					return;
				var old = _formulaBar;
				_formulaBar = value;
				if (old != null)
					old.WorkbookView = null;
				if (value != null)
					value.WorkbookView = this;
			}
		}

		/// <summary>
		/// The designer's saved state of the workbook set, kept as given.
		/// </summary>
		[Browsable(false)]
		public string WorkbookSetState { get; set; }
		#endregion

		#region Events
		public event EventHandler<CellBeginEditEventArgs> CellBeginEdit;
		public event EventHandler<CellEndEditEventArgs> CellEndEdit;
		public event EventHandler<RangeChangedEventArgs> RangeChanged;
		public event EventHandler<RangeSelectionChangedEventArgs> RangeSelectionChanged;
		public event EventHandler<ScrollPositionChangedEventArgs> ScrollPositionChanged;
		#endregion

		#region Selection
		/// <summary>
		/// Selects a range of the active worksheet with one of its cells active, scrolls the active
		/// cell into view and tells the formula bar and the handlers.
		/// </summary>
		internal void Select(IRange range, IRange activeCell)
		{
			IWorksheetWindowInfo info = ActiveWorksheetWindowInfo;
			if (info == null)
				return;
			if (IsEditing)
				EndEdit(true);
			GetLock();
			try
			{
				info.SetSelection(range, activeCell);
			}
			finally
			{
				_workbookSet.ReleaseLock();
			}
			ScrollIntoView(activeCell.Row, activeCell.Column);
			Invalidate();
			_formulaBar?.ShowActiveCell();
			RangeSelectionChanged?.Invoke(this, new RangeSelectionChangedEventArgs(range));
		}

		private void MoveActiveCell(int rowOffset, int columnOffset, bool extend)
		{
			IWorksheet worksheet = ActiveWorksheet;
			IRange active = ActiveCell;
			if (worksheet == null || active == null)
				return;
			if (extend)
			{
				// The anchor stays the active cell; the far corner moves.
				IRange selection = RangeSelection;
				int farRow = selection.Row == active.Row ? selection.Row + selection.RowCount - 1 : selection.Row;
				int farColumn = selection.Column == active.Column ? selection.Column + selection.ColumnCount - 1 : selection.Column;
				farRow = Clamp(farRow + rowOffset, 0, MaxRow);
				farColumn = Clamp(farColumn + columnOffset, 0, MaxColumn);
				Select(worksheet.Cells[Math.Min(active.Row, farRow), Math.Min(active.Column, farColumn), Math.Max(active.Row, farRow), Math.Max(active.Column, farColumn)], active);
				ScrollIntoView(farRow, farColumn);
				return;
			}
			IRange cell = worksheet.Cells[Clamp(active.Row + rowOffset, 0, MaxRow), Clamp(active.Column + columnOffset, 0, MaxColumn)];
			Select(cell, cell);
		}
		#endregion

		#region Editing
		internal bool IsEditing => _editCell != null;

		/// <summary>
		/// The text box that holds the entry while a cell is edited.
		/// </summary>
		internal TextBox Editor => _editor;

		/// <summary>
		/// Starts editing the active cell with the given text (its formula when null). Returns false
		/// when a CellBeginEdit handler cancels, the sheet is protected and the cell locked, or no
		/// worksheet is shown.
		/// </summary>
		internal bool BeginEdit(string text, CellBeginEditReason reason)
		{
			IRange cell = ActiveCell;
			if (cell == null)
				return false;
			if (IsEditing)
				return true;
			GetLock();
			try
			{
				if (cell.Worksheet.ProtectContents && cell.Locked)
				{
					MessageBox.Show(this, "Locked cells cannot be modified when protection is enabled.", "SpreadsheetGear", MessageBoxButtons.OK, MessageBoxIcon.Information);
					return false;
				}
				var args = new CellBeginEditEventArgs(cell, reason);
				CellBeginEdit?.Invoke(this, args);
				if (args.Cancel)
					return false;
				_editCell = cell;
				_editor.Text = text ?? EntryText(cell);
			}
			finally
			{
				_workbookSet.ReleaseLock();
			}
			if (reason != CellBeginEditReason.FormulaBar && reason != CellBeginEditReason.API)
			{
				Rectangle bounds = CellBounds(cell.Row, cell.Column);
				_editor.Font = Font;
				_editor.SetBounds(bounds.X + 2, bounds.Y + 2, Math.Max(bounds.Width - 3, 40), Math.Max(bounds.Height - 3, _editor.PreferredHeight));
				_editor.Visible = true;
				_editor.Focus();
				_editor.SelectionStart = _editor.Text.Length;
			}
			return true;
		}

		/// <summary>
		/// Ends the edit: entered, the text goes into the cell (see <see cref="Enter"/>); cancelled,
		/// the cell stays as it was.
		/// </summary>
		internal void EndEdit(bool enter)
		{
			IRange cell = _editCell;
			if (cell == null)
				return;
			_editCell = null;
			string text = _editor.Text;
			bool hadFocus = _editor.Focused;
			_editor.Visible = false;
			// Taken out and put back, the editor is no longer the view's active control, which
			// the view (a UserControl) would hand the focus back to.
			Controls.Remove(_editor);
			Controls.Add(_editor);
			if (hadFocus)
				Focus();
			if (enter)
				Enter(cell, text);
			CellEndEdit?.Invoke(this, new CellEndEditEventArgs(cell, !enter));
			_formulaBar?.ShowActiveCell();
			Invalidate();
		}

		/// <summary>
		/// Puts an entry into a cell as typed: "=..." is a formula, a number, date or TRUE/FALSE
		/// in the workbook set's culture is that value, an empty entry clears the cell, anything
		/// else is text. The workbook recalculates as its calculation mode says.
		/// </summary>
		internal void Enter(IRange cell, string text)
		{
			GetLock();
			try
			{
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
				else if (DateTime.TryParse(text, culture, DateTimeStyles.None, out DateTime date) && char.IsDigit(text[0]))
					cell.Value = cell.Worksheet.Workbook.DateTimeToNumber(date);
				else
					cell.Value = text;
			}
			catch (Exception ex) when (!(ex is OutOfMemoryException))
			{
				// An entry the workbook refuses (a formula it cannot read) leaves the cell as it was.
				_workbookSet.ReleaseLock();
				MessageBox.Show(this, ex.Message, "SpreadsheetGear", MessageBoxButtons.OK, MessageBoxIcon.Warning);
				return;
			}
			_workbookSet.ReleaseLock();
			RangeChanged?.Invoke(this, new RangeChangedEventArgs(cell));
			Invalidate();
		}

		/// <summary>
		/// The text an edit of the cell starts from: its formula, or its value as entered.
		/// </summary>
		internal static string EntryText(IRange cell)
		{
			if (cell.HasFormula)
				return cell.Formula;
			object value = cell.Value;
			if (value == null)
				return "";
			if (value is double d)
				return d.ToString(cell.WorkbookSet.Culture ?? CultureInfo.CurrentCulture);
			if (value is bool b)
				return b ? "TRUE" : "FALSE";
			return cell.Formula ?? value.ToString();
		}

		private void Editor_KeyDown(object sender, KeyEventArgs e)
		{
			switch (e.KeyCode)
			{
				case Keys.Enter:
					EndEdit(true);
					MoveActiveCell(e.Shift ? -1 : 1, 0, false);
					e.Handled = e.SuppressKeyPress = true;
					break;
				case Keys.Tab:
					EndEdit(true);
					MoveActiveCell(0, e.Shift ? -1 : 1, false);
					e.Handled = e.SuppressKeyPress = true;
					break;
				case Keys.Escape:
					EndEdit(false);
					e.Handled = e.SuppressKeyPress = true;
					break;
			}
		}
		#endregion

		#region Keyboard and mouse
		protected override bool IsInputKey(Keys keyData)
		{
			switch (keyData & Keys.KeyCode)
			{
				case Keys.Up:
				case Keys.Down:
				case Keys.Left:
				case Keys.Right:
				case Keys.Tab:
				case Keys.Enter:
					return true;
			}
			return base.IsInputKey(keyData);
		}

		protected override void OnKeyDown(KeyEventArgs e)
		{
			base.OnKeyDown(e);
			if (e.Handled || IsEditing)
				return;
			switch (e.KeyCode)
			{
				case Keys.Up: MoveActiveCell(-1, 0, e.Shift); break;
				case Keys.Down: MoveActiveCell(1, 0, e.Shift); break;
				case Keys.Left: MoveActiveCell(0, -1, e.Shift); break;
				case Keys.Right: MoveActiveCell(0, 1, e.Shift); break;
				case Keys.Enter: MoveActiveCell(e.Shift ? -1 : 1, 0, false); break;
				case Keys.Tab: MoveActiveCell(0, e.Shift ? -1 : 1, false); break;
				case Keys.PageDown: MoveActiveCell(Math.Max(_rows.Count - 1, 1), 0, e.Shift); break;
				case Keys.PageUp: MoveActiveCell(-Math.Max(_rows.Count - 1, 1), 0, e.Shift); break;
				case Keys.F2: BeginEdit(null, CellBeginEditReason.KeyEvent); break;
				case Keys.Delete: ClearSelection(); break;
				default: return;
			}
			e.Handled = true;
		}

		protected override void OnKeyPress(KeyPressEventArgs e)
		{
			base.OnKeyPress(e);
			// A printable character starts an edit that replaces the cell's content.
			if (!e.Handled && !IsEditing && !char.IsControl(e.KeyChar))
			{
				if (BeginEdit(e.KeyChar.ToString(), CellBeginEditReason.KeyEvent))
					_editor.SelectionStart = _editor.Text.Length;
				e.Handled = true;
			}
		}

		private void ClearSelection()
		{
			IRange selection = RangeSelection;
			if (selection == null)
				return;
			GetLock();
			try
			{
				if (selection.Worksheet.ProtectContents && selection.Locked)
					return;
				selection.ClearContents();
			}
			finally
			{
				_workbookSet.ReleaseLock();
			}
			RangeChanged?.Invoke(this, new RangeChangedEventArgs(selection));
			_formulaBar?.ShowActiveCell();
			Invalidate();
		}

		protected override void OnMouseDown(MouseEventArgs e)
		{
			base.OnMouseDown(e);
			Focus();
			if (IsEditing)
				EndEdit(true);
			if (e.Button != MouseButtons.Left)
				return;
			if (_tabArea.Contains(e.Location))
			{
				foreach (var tab in _tabs)
					if (tab.Value.Contains(e.Location))
						ActiveSheet = tab.Key;
				return;
			}
			if (!HitTest(e.Location, out int row, out int column))
				return;
			IWorksheet worksheet = ActiveWorksheet;
			if ((ModifierKeys & Keys.Shift) != 0 && ActiveCell != null)
			{
				IRange active = ActiveCell;
				int r1 = row < 0 ? 0 : row, c1 = column < 0 ? 0 : column;
				Select(worksheet.Cells[Math.Min(active.Row, r1), Math.Min(active.Column, c1), Math.Max(active.Row, row < 0 ? MaxRow : r1), Math.Max(active.Column, column < 0 ? MaxColumn : c1)], active);
				return;
			}
			// A click on a heading selects the whole row or column.
			if (row < 0 && column < 0)
				Select(worksheet.Cells, worksheet.Cells[_scrollRow, _scrollColumn]);
			else if (row < 0)
				Select(worksheet.Cells[0, column].EntireColumn, worksheet.Cells[_scrollRow, column]);
			else if (column < 0)
				Select(worksheet.Cells[row, 0].EntireRow, worksheet.Cells[row, _scrollColumn]);
			else
			{
				IRange cell = worksheet.Cells[row, column];
				Select(cell, cell);
			}
		}

		protected override void OnMouseDoubleClick(MouseEventArgs e)
		{
			base.OnMouseDoubleClick(e);
			if (HitTest(e.Location, out int row, out int column) && row >= 0 && column >= 0)
				BeginEdit(null, CellBeginEditReason.MouseEvent);
		}

		protected override void OnMouseWheel(MouseEventArgs e)
		{
			base.OnMouseWheel(e);
			ScrollTo(Math.Max(0, _scrollRow - Math.Sign(e.Delta) * 3), -1);
		}
		#endregion

		#region Layout and scrolling
		private const int MaxRow = 1048575;
		private const int MaxColumn = 16383;

		private static int Clamp(int value, int min, int max) => value < min ? min : value > max ? max : value;

		private bool DisplayHeadings => ActiveWorksheetWindowInfo?.DisplayHeadings ?? true;
		private bool DisplayGridlines => ActiveWorksheetWindowInfo?.DisplayGridlines ?? true;
		private bool DisplayWorkbookTabs => ActiveWorkbookWindowInfo?.DisplayWorkbookTabs ?? true;
		private bool DisplayHorizontalScrollBar => ActiveWorkbookWindowInfo?.DisplayHorizontalScrollBar ?? true;
		private bool DisplayVerticalScrollBar => ActiveWorkbookWindowInfo?.DisplayVerticalScrollBar ?? true;

		private float ZoomFactor
		{
			get
			{
				int zoom = ActiveWorksheetWindowInfo?.Zoom ?? 100;
				return zoom >= 10 && zoom <= 400 ? zoom / 100f : 1f;
			}
		}

		private int HeadingWidth => DisplayHeadings ? 42 : 0;
		private int HeadingHeight => DisplayHeadings ? 20 : 0;

		/// <summary>
		/// The area the cells take: the client area less headings, scroll bars and tabs.
		/// </summary>
		private Rectangle CellArea
		{
			get
			{
				int right = ClientSize.Width - (_vScroll.Visible ? _vScroll.Width : 0);
				int bottom = ClientSize.Height - (_hScroll.Visible || _tabArea.Height > 0 ? SystemInformation.HorizontalScrollBarHeight : 0);
				return new Rectangle(HeadingWidth, HeadingHeight, Math.Max(0, right - HeadingWidth), Math.Max(0, bottom - HeadingHeight));
			}
		}

		protected override void OnLayout(LayoutEventArgs e)
		{
			base.OnLayout(e);
			LayoutBars();
		}

		private void LayoutBars()
		{
			if (_vScroll == null)
				return;
			bool tabs = DisplayWorkbookTabs && ActiveWorkbook != null;
			bool hBar = DisplayHorizontalScrollBar, vBar = DisplayVerticalScrollBar;
			int barHeight = SystemInformation.HorizontalScrollBarHeight, barWidth = SystemInformation.VerticalScrollBarWidth;
			int bottomY = ClientSize.Height - barHeight;
			int rightX = ClientSize.Width - (vBar ? barWidth : 0);
			const double ratio = 0.6;
			int tabWidth = tabs ? (hBar ? (int)(rightX * ratio) : rightX) : 0;
			_tabArea = tabs ? new Rectangle(0, bottomY, tabWidth, barHeight) : Rectangle.Empty;
			_vScroll.Visible = vBar;
			_hScroll.Visible = hBar;
			_vScroll.SetBounds(ClientSize.Width - barWidth, 0, barWidth, Math.Max(0, (hBar || tabs) ? bottomY : ClientSize.Height));
			_hScroll.SetBounds(tabWidth, bottomY, Math.Max(0, rightX - tabWidth), barHeight);
		}

		private void UpdateScrollBars()
		{
			if (_vScroll == null)
				return;
			LayoutBars();
			IWorksheet worksheet = ActiveWorksheet;
			if (worksheet == null)
				return;
			ComputeGrid();
			IRange used = worksheet.UsedRange;
			int visibleRows = Math.Max(1, _rows.Count - 1), visibleColumns = Math.Max(1, _columns.Count - 1);
			int lastRow = used == null ? 0 : used.Row + used.RowCount;
			int lastColumn = used == null ? 0 : used.Column + used.ColumnCount;
			_vScroll.LargeChange = visibleRows;
			_vScroll.Maximum = Math.Min(MaxRow, Math.Max(lastRow, _scrollRow) + visibleRows * 2);
			_vScroll.Value = Math.Min(_scrollRow, _vScroll.Maximum);
			_hScroll.LargeChange = visibleColumns;
			_hScroll.Maximum = Math.Min(MaxColumn, Math.Max(lastColumn, _scrollColumn) + visibleColumns * 2);
			_hScroll.Value = Math.Min(_scrollColumn, _hScroll.Maximum);
		}

		/// <summary>
		/// Scrolls so that row and column (each -1 to keep) are the first shown; the position is
		/// kept in the worksheet's window info.
		/// </summary>
		private void ScrollTo(int row, int column)
		{
			IWorksheetWindowInfo info = ActiveWorksheetWindowInfo;
			if (info == null)
				return;
			if (row >= 0)
				info.ScrollRow = _scrollRow = Clamp(row, 0, MaxRow);
			if (column >= 0)
				info.ScrollColumn = _scrollColumn = Clamp(column, 0, MaxColumn);
			if (IsEditing)
				EndEdit(true);
			UpdateScrollBars();
			Invalidate();
			ScrollPositionChanged?.Invoke(this, new ScrollPositionChangedEventArgs());
		}

		private void ScrollIntoView(int row, int column)
		{
			ComputeGrid();
			int newRow = -1, newColumn = -1;
			if (row < _scrollRow)
				newRow = row;
			else if (_rows.Count > 1 && row > _rows[_rows.Count - 1].Index - 1)
				newRow = _scrollRow + row - (_rows[_rows.Count - 1].Index - 1);
			if (column < _scrollColumn)
				newColumn = column;
			else if (_columns.Count > 1 && column > _columns[_columns.Count - 1].Index - 1)
				newColumn = _scrollColumn + column - (_columns[_columns.Count - 1].Index - 1);
			if (newRow >= 0 || newColumn >= 0)
				ScrollTo(newRow, newColumn);
		}

		private void OnSheetShown()
		{
			IWorksheetWindowInfo info = ActiveWorksheetWindowInfo;
			_scrollRow = info == null ? 0 : Math.Max(0, info.ScrollRow);
			_scrollColumn = info == null ? 0 : Math.Max(0, info.ScrollColumn);
			UpdateScrollBars();
			Invalidate();
			_formulaBar?.ShowActiveCell();
			var selection = RangeSelection;
			if (selection != null)
				RangeSelectionChanged?.Invoke(this, new RangeSelectionChangedEventArgs(selection));
		}

		protected override void OnHandleCreated(EventArgs e)
		{
			base.OnHandleCreated(e);
			OnSheetShown();
		}

		/// <summary>
		/// One row or column shown: its index, where it starts and its size in pixels.
		/// </summary>
		private struct Band
		{
			internal int Index, Start, Size;
		}

		/// <summary>
		/// Works out the rows and columns that fit the cell area, from the scroll position on; the
		/// last band may be cut by the edge.
		/// </summary>
		private void ComputeGrid()
		{
			_rows.Clear();
			_columns.Clear();
			IWorksheet worksheet = ActiveWorksheet;
			if (worksheet == null)
				return;
			Rectangle area = CellArea;
			float zoom = ZoomFactor;
			GetLock();
			try
			{
				int x = area.Left;
				for (int c = _scrollColumn; c <= MaxColumn && x < area.Right; c++)
				{
					int width = (int)Math.Round(ColumnPixels(worksheet.Cells[0, c].ColumnWidth) * zoom);
					_columns.Add(new Band { Index = c, Start = x, Size = width });
					x += width;
				}
				int y = area.Top;
				for (int r = _scrollRow; r <= MaxRow && y < area.Bottom; r++)
				{
					int height = (int)Math.Round(worksheet.Cells[r, 0].RowHeight * 96 / 72 * zoom);
					_rows.Add(new Band { Index = r, Start = y, Size = height });
					y += height;
				}
			}
			finally
			{
				_workbookSet.ReleaseLock();
			}
		}

		/// <summary>
		/// A column width in characters of the standard font, as pixels (8.43 is 64).
		/// </summary>
		private static int ColumnPixels(double width) => width <= 0 ? 0 : (int)Math.Round(width * 7 + 5);

		internal Rectangle CellBounds(int row, int column)
		{
			ComputeGrid();
			foreach (var r in _rows)
				if (r.Index == row)
					foreach (var c in _columns)
						if (c.Index == column)
							return new Rectangle(c.Start, r.Start, c.Size, r.Size);
			return new Rectangle(CellArea.Location, new Size(64, 20));
		}

		/// <summary>
		/// Finds the cell under a point; row or column is -1 on the headings.
		/// </summary>
		private bool HitTest(Point point, out int row, out int column)
		{
			row = column = -2;
			ComputeGrid();
			Rectangle area = CellArea;
			if (point.X < area.Left && point.X >= 0)
				column = -1;
			if (point.Y < area.Top && point.Y >= 0)
				row = -1;
			foreach (var c in _columns)
				if (point.X >= c.Start && point.X < c.Start + c.Size)
					column = c.Index;
			foreach (var r in _rows)
				if (point.Y >= r.Start && point.Y < r.Start + r.Size)
					row = r.Index;
			return row > -2 && column > -2 && point.X < area.Right && point.Y < area.Bottom;
		}
		#endregion

		#region Painting
		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint(e);
			Graphics g = e.Graphics;
			IWorksheet worksheet = ActiveWorksheet;
			_tabs.Clear();
			if (_workbookSet == null || _workbookSet.IsDisposed)
				return;
			GetLock();
			try
			{
				if (worksheet != null)
				{
					ComputeGrid();
					PaintCells(g, worksheet);
					if (DisplayHeadings)
						PaintHeadings(g);
				}
				if (_tabArea.Width > 0)
					PaintTabs(g);
			}
			finally
			{
				_workbookSet.ReleaseLock();
			}
		}

		private void PaintCells(Graphics g, IWorksheet worksheet)
		{
			Rectangle area = CellArea;
			g.SetClip(area);
			float zoom = ZoomFactor;
			using (var grid = new Pen(System.Drawing.Color.FromArgb(218, 220, 221)))
			{
				foreach (var r in _rows)
				{
					foreach (var c in _columns)
					{
						if (c.Size == 0 || r.Size == 0)
							continue;
						var bounds = new Rectangle(c.Start, r.Start, c.Size, r.Size);
						IRange cell = worksheet.Cells[r.Index, c.Index];
						IInterior interior = cell.Interior;
						System.Drawing.Color fill = interior.Color;
						if (fill.A > 0 && fill.ToArgb() != System.Drawing.Color.White.ToArgb())
							using (var brush = new SolidBrush(fill))
								g.FillRectangle(brush, bounds);
						if (DisplayGridlines)
							g.DrawRectangle(grid, c.Start, r.Start, c.Size, r.Size);
						if (cell.ValueType != ValueType.Empty)
							PaintText(g, cell, bounds, zoom);
					}
				}
			}
			PaintSelection(g);
			g.ResetClip();
		}

		private void PaintText(Graphics g, IRange cell, Rectangle bounds, float zoom)
		{
			string text = cell.Text;
			if (string.IsNullOrEmpty(text))
				return;
			IFont font = cell.Font;
			FontStyle style = (font.Bold ? FontStyle.Bold : 0) | (font.Italic ? FontStyle.Italic : 0)
				| (font.Underline != UnderlineStyle.None ? FontStyle.Underline : 0);
			float size = (float)(font.Size > 0 ? font.Size : 11) * zoom;
			TextFormatFlags flags = TextFormatFlags.NoPrefix | TextFormatFlags.SingleLine | TextFormatFlags.EndEllipsis;
			switch (cell.HorizontalAlignment)
			{
				case HAlign.Left: flags |= TextFormatFlags.Left; break;
				case HAlign.Right: flags |= TextFormatFlags.Right; break;
				case HAlign.Center:
				case HAlign.CenterAcrossSelection: flags |= TextFormatFlags.HorizontalCenter; break;
				default:
					// General: numbers right, truth values and errors centred, text left.
					ValueType type = cell.ValueType;
					flags |= type == ValueType.Number ? TextFormatFlags.Right : type == ValueType.Text ? TextFormatFlags.Left : TextFormatFlags.HorizontalCenter;
					break;
			}
			switch (cell.VerticalAlignment)
			{
				case VAlign.Top: flags |= TextFormatFlags.Top; break;
				case VAlign.Center: flags |= TextFormatFlags.VerticalCenter; break;
				default: flags |= TextFormatFlags.Bottom; break;
			}
			System.Drawing.Color color = font.Color;
			if (color.A == 0)
				color = System.Drawing.Color.Black;
			Rectangle textBounds = Rectangle.Inflate(bounds, -2, -1);
			using (var drawFont = NewFont(font.Name, size, style))
				TextRenderer.DrawText(g, text, drawFont, textBounds, color, flags);
		}

		private static Font NewFont(string name, float size, FontStyle style)
		{
			try
			{
				return new Font(string.IsNullOrEmpty(name) ? "Calibri" : name, size, style, GraphicsUnit.Point);
			}
			catch (ArgumentException)
			{
				return new Font(FontFamily.GenericSansSerif, size, style, GraphicsUnit.Point);
			}
		}

		private void PaintSelection(Graphics g)
		{
			IRange selection = RangeSelection, active = ActiveCell;
			if (selection == null || active == null || _rows.Count == 0 || _columns.Count == 0)
				return;
			Rectangle bounds = BandBounds(selection.Row, selection.Column, selection.Row + selection.RowCount - 1, selection.Column + selection.ColumnCount - 1);
			if (bounds.IsEmpty)
				return;
			if (selection.CellCount > 1)
			{
				Rectangle activeBounds = BandBounds(active.Row, active.Column, active.Row, active.Column);
				using (var shade = new SolidBrush(System.Drawing.Color.FromArgb(50, 33, 115, 70)))
				{
					var region = new Region(bounds);
					region.Exclude(activeBounds);
					g.FillRegion(shade, region);
				}
			}
			using (var pen = new Pen(System.Drawing.Color.FromArgb(33, 115, 70), 2))
				g.DrawRectangle(pen, bounds.X, bounds.Y, bounds.Width - 1, bounds.Height - 1);
		}

		/// <summary>
		/// The pixel bounds of a block of cells, cut to what is shown; empty when none of it is.
		/// </summary>
		private Rectangle BandBounds(int row1, int column1, int row2, int column2)
		{
			int left = int.MaxValue, top = int.MaxValue, right = int.MinValue, bottom = int.MinValue;
			foreach (var c in _columns)
				if (c.Index >= column1 && c.Index <= column2)
				{
					left = Math.Min(left, c.Start);
					right = Math.Max(right, c.Start + c.Size);
				}
			foreach (var r in _rows)
				if (r.Index >= row1 && r.Index <= row2)
				{
					top = Math.Min(top, r.Start);
					bottom = Math.Max(bottom, r.Start + r.Size);
				}
			if (left == int.MaxValue || top == int.MaxValue)
				return Rectangle.Empty;
			return Rectangle.FromLTRB(left, top, right, bottom);
		}

		private void PaintHeadings(Graphics g)
		{
			Rectangle area = CellArea;
			IRange selection = RangeSelection;
			using (var back = new SolidBrush(SystemColors.Control))
			using (var highlight = new SolidBrush(System.Drawing.Color.FromArgb(210, 210, 210)))
			using (var line = new Pen(SystemColors.ControlDark))
			{
				g.FillRectangle(back, 0, 0, area.Right, HeadingHeight);
				g.FillRectangle(back, 0, 0, HeadingWidth, area.Bottom);
				TextFormatFlags flags = TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine;
				g.SetClip(new Rectangle(HeadingWidth, 0, area.Width, HeadingHeight));
				foreach (var c in _columns)
				{
					var bounds = new Rectangle(c.Start, 0, c.Size, HeadingHeight);
					if (selection != null && c.Index >= selection.Column && c.Index < selection.Column + selection.ColumnCount)
						g.FillRectangle(highlight, bounds);
					g.DrawRectangle(line, bounds.X, bounds.Y, bounds.Width, bounds.Height - 1);
					TextRenderer.DrawText(g, ColumnName(c.Index), Font, bounds, ForeColor, flags);
				}
				g.SetClip(new Rectangle(0, HeadingHeight, HeadingWidth, area.Height));
				foreach (var r in _rows)
				{
					var bounds = new Rectangle(0, r.Start, HeadingWidth, r.Size);
					if (selection != null && r.Index >= selection.Row && r.Index < selection.Row + selection.RowCount)
						g.FillRectangle(highlight, bounds);
					g.DrawRectangle(line, bounds.X, bounds.Y, bounds.Width - 1, bounds.Height);
					TextRenderer.DrawText(g, (r.Index + 1).ToString(CultureInfo.InvariantCulture), Font, bounds, ForeColor, flags);
				}
				g.ResetClip();
			}
		}

		/// <summary>
		/// The A1 name of a zero-based column: 0 is A, 26 is AA.
		/// </summary>
		internal static string ColumnName(int column)
		{
			string name = "";
			for (int c = column + 1; c > 0; c = (c - 1) / 26)
				name = (char)('A' + (c - 1) % 26) + name;
			return name;
		}

		private void PaintTabs(Graphics g)
		{
			IWorkbook workbook = ActiveWorkbook;
			if (workbook == null)
				return;
			g.FillRectangle(SystemBrushes.Control, _tabArea);
			g.SetClip(_tabArea);
			ISheet active = workbook.ActiveSheet;
			int x = _tabArea.Left + 4;
			using (var bold = new Font(Font, FontStyle.Bold))
			{
				ISheets sheets = workbook.Sheets;
				for (int i = 0; i < sheets.Count; i++)
				{
					ISheet sheet = sheets[i];
					if (sheet.Visible != SheetVisibility.Visible)
						continue;
					bool isActive = active != null && sheet.Index == active.Index;
					Font font = isActive ? bold : Font;
					int width = TextRenderer.MeasureText(sheet.Name, font).Width + 12;
					var bounds = new Rectangle(x, _tabArea.Top, width, _tabArea.Height - 2);
					g.FillRectangle(isActive ? Brushes.White : SystemBrushes.ControlLight, bounds);
					g.DrawRectangle(SystemPens.ControlDark, bounds);
					TextRenderer.DrawText(g, sheet.Name, font, bounds, ForeColor, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine);
					_tabs.Add(new KeyValuePair<ISheet, Rectangle>(sheet, bounds));
					x += width - 1;
				}
			}
			g.ResetClip();
		}

		protected override void OnResize(EventArgs e)
		{
			base.OnResize(e);
			UpdateScrollBars();
			Invalidate();
		}
		#endregion

		#region Dispose
		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				_refreshTimer.Dispose();
				FormulaBar = null;
			}
			base.Dispose(disposing);
		}
		#endregion

		#region Fields
		private IWorkbookSet _workbookSet;
		private IWorkbook _workbook;
		private FormulaBar _formulaBar;
		private VScrollBar _vScroll;
		private HScrollBar _hScroll;
		private TextBox _editor;
		private Timer _refreshTimer;
		private string _shownActiveCell;
		private IRange _editCell;
		private int _scrollRow, _scrollColumn;
		private Rectangle _tabArea;
		private readonly List<Band> _rows = new List<Band>();
		private readonly List<Band> _columns = new List<Band>();
		private readonly List<KeyValuePair<ISheet, Rectangle>> _tabs = new List<KeyValuePair<ISheet, Rectangle>>();
		#endregion
	}
}

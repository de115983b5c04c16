/*
 * Runs a modeless Find and Replace dialog over a SpreadsheetGear workbook set. Find Next starts at
 * the active cell and moves through the selection, the sheet, then later sheets, workbooks or
 * workbook views, wrapping around. Find All collects every match into a FindAll object whose
 * RangeItems feed a virtual list view. Replace and Replace All gather target ranges, refuse locked
 * cells on protected sheets, and run a replace command. GoTo shows a match by activating its
 * workbook, selecting it and scrolling it out from under the dialog. Workbook state notifications
 * set _flags in CheckStateChange, and ValidateStateEx applies them to the result list and then
 * resets them.
 */
using SpreadsheetGear.Windows.Forms.Properties;
using RENNOTIA;
using RENNOTIA.Scm;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace RENNOTIA.Windows.Forms
{
  /// <summary>
  /// Implements ISearch so the host can bring the dialog up either for searching or for replacing;
  /// both paths focus the Find box.
  /// </summary>
  internal class FindReplaceDialog : Dialog, SpreadsheetGear.Windows.ISearch
  {
    #region Constructor

    /// <summary>
    /// Builds the controls, then wires the Find All timer and background worker. The worker reports
    /// progress, and its ProgressPercentage carries the running match count rather than a
    /// percentage. The timer ticks every 500 ms and switches the Find All button into its cancel
    /// mode.
    /// </summary>
    internal FindReplaceDialog(SpreadsheetGear.IWorkbookSet workbookSet)
      : base(workbookSet)
    {
      InitializeComponent();
      InitializeHighDpi();
      timerFindAll = new Timer();
      timerFindAll.Enabled = false;
      timerFindAll.Interval = _findAllUpdateInterval;
      timerFindAll.Tick += new EventHandler(timerFindAll_Tick);
      backgroundWorkerFindAll = new BackgroundWorker();
      backgroundWorkerFindAll.WorkerReportsProgress = true;
      backgroundWorkerFindAll.WorkerSupportsCancellation = true;
      backgroundWorkerFindAll.DoWork += new DoWorkEventHandler(backgroundWorkerFindAll_DoWork);
      backgroundWorkerFindAll.ProgressChanged += new ProgressChangedEventHandler(backgroundWorkerFindAll_ProgressChanged);
      backgroundWorkerFindAll.RunWorkerCompleted += new RunWorkerCompletedEventHandler(backgroundWorkerFindAll_RunWorkerCompleted);
    }

    #endregion

    #region Form Overrides

    /// <summary>
    /// Escape has three outcomes. If Find All is in cancel mode (buttonFindAll.Tag set), it
    /// requests cancellation. If the worker is idle, it closes the dialog. If the worker is busy
    /// but the button is not yet in cancel mode, it does nothing. Escape is always reported as
    /// handled, so the base class never treats it as the Close (Cancel) button.
    /// </summary>
    protected override bool ProcessDialogKey(Keys keyData)
    {
      bool handled = false;

      if (keyData == Keys.Escape)
      {
        if (buttonFindAll.Tag != null)
          backgroundWorkerFindAll.CancelAsync();
        else if (!backgroundWorkerFindAll.IsBusy)
          this.Close();
        // NOTE: Just make sure we handle all keydata sent in if find all
        // is busy.
        handled = true;
      }
      // Keys other than Escape go to the base handling unchanged.
      return handled || base.ProcessDialogKey(keyData);
    }

    /// <summary>
    /// The timer is created in the constructor rather than in components, so it is disposed here on
    /// its own.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      if (disposing)
        timerFindAll.Dispose();
      if (disposing && components != null)
        components.Dispose();
      base.Dispose(disposing);
    }

    #endregion

    #region Dialog Overrides

    /// <summary>
    /// The dialog takes part in the base class's DPI scaling of its stored size.
    /// </summary>
    internal override bool SettingScaleDPI { get { return true; } }

    /// <summary>
    /// The dialog size is stored in and restored from the user settings.
    /// </summary>
    internal override Size SettingSize
    {
      get
      {
        return Settings.Default.FindReplaceDialogSize;
      }
      set
      {
        Settings.Default.FindReplaceDialogSize = value;
      }
    }

    /// <summary>
    /// Turns workbook-set notifications into list invalidation flags. ClearRangeListText means the
    /// found cells still exist but their Book or Sheet text may be stale, for example after a sheet
    /// rename, so only the cached rows are rebuilt. ClearRangeList means the cells may be gone (a
    /// workbook removed, the set reset or switched), so the matches themselves are dropped.
    /// Returning true marks the change as relevant to this dialog; false ignores it.
    /// </summary>
    internal override bool CheckStateChange(EcsStateChange e)
    {
      switch (e.GetState())
      {
        case EcsState.WorkbookViewIndex:
          this.InvalidateFlagRangeListText();
          return true;
        case EcsState.SheetsChanged:
          switch (e.GetSheetState())
          {
            case EcsSheetState.Added:
            case EcsSheetState.Removed:
            case EcsSheetState.Renamed:
            case EcsSheetState.Moved:
              this.InvalidateFlagRangeListText();
              return true;
          }
          break;
        case EcsState.WorkbookAdded:
          switch (e.GetWorkbookState())
          {
            case EcsWorkbookState.Added:
              this.InvalidateFlagRangeListText();
              return true;
            case EcsWorkbookState.Removed:
              this.InvalidateFlagRangeListClear();
              return true;
          }
          break;
        case EcsState.WorkbookOpenedClosed:
          this.InvalidateFlagRangeListText();
          return true;
        case EcsState.WorkbookSetChanged:
          switch (e.GetWorkbookSetState())
          {
            case EcsWorkbookSetState.Reset:
              this.InvalidateFlagRangeListClear();
              return true;
            case EcsWorkbookSetState.BookAdded:
            case EcsWorkbookSetState.FolderAndUrlChanged:
              this.InvalidateFlagRangeListText();
              return true;
          }
          break;
        case EcsState.ActiveWorkbookSet:
          this.InvalidateFlagRangeListClear();
          return true;
        // These changes need no list invalidation but are still reported as relevant.
        case EcsState.SelectionChanged:
        case EcsState.ActiveWorkbook:
        case EcsState.ActiveWorksheet:
        case EcsState.SheetRenamed:
        case EcsState.WorkbookViewRemoved:
        case EcsState.CellsChanged:
          return true;
        // A general change notice counts only when its kind is None; other kinds fall through to
        // false.
        case EcsState.ChangeState:
          if (e.GetChangeKind() == EcsChangeKind.None)
            return true;
          break;
      }
      return false;
    }

    /// <summary>
    /// The flag is OR-ed in, so several notifications before the next validation accumulate.
    /// </summary>
    private void InvalidateFlagRangeListClear()
    {
      _flags |= FindReplaceFlags.ClearRangeList;
    }

    /// <summary>
    /// ORs in the flag that makes the cached list row text rebuild at the next validation.
    /// </summary>
    private void InvalidateFlagRangeListText()
    {
      _flags |= FindReplaceFlags.ClearRangeListText;
    }

    /// <summary>
    /// Applies state: enables the buttons from the validator, enables the result list to match, and
    /// consumes the flags. Flags are read only when a Find All result exists, so with no result
    /// nothing is cleared and the list size goes to 0.
    /// </summary>
    internal override void ValidateStateEx()
    {
      // Main
      this.EnableCommandsFromValidator();

      // FindAll
      bool newRangeListEnabled = this.ActiveValidator.IsValid();
      // Enabled is written only when it changes.
      bool rangeListEnabledChanged = (listViewRanges.Enabled != newRangeListEnabled);
      bool clearRangeListText;
      bool clearRangeList;
      int rangeListCount;
      // The count is read before any clear below, so VirtualListSize keeps the previous count.
      // RetrieveVirtualItem covers indexes past the list with a blank row.
      if (_findAll != null)
      {
        clearRangeListText = ((_flags & FindReplaceFlags.ClearRangeListText) > 0);
        clearRangeList = ((_flags & FindReplaceFlags.ClearRangeList) > 0);
        rangeListCount = _findAll.ListRanges.Count;
      }
      else
      {
        clearRangeListText = false;
        clearRangeList = false;
        rangeListCount = 0;
      }
      // BeginUpdate is paired with the EndUpdate further down; both run under the same condition,
      // so the calls stay balanced.
      if (clearRangeListText || clearRangeList)
      {
        listViewRanges.BeginUpdate();
        // A full clear removes the RangeItems. A text clear keeps them but drops each cached
        // ListViewItem, so rows are rebuilt from current names on demand.
        if (clearRangeList)
          _findAll.Clear();
        if (clearRangeListText)
          _findAll.ClearListViewItems();
      }
      if (listViewRanges.VirtualListSize != rangeListCount)
        listViewRanges.VirtualListSize = rangeListCount;
      if (rangeListEnabledChanged)
        listViewRanges.Enabled = newRangeListEnabled;
      // The flags are set back to None right after this, so the next notification starts from a
      // clean state.
      if (clearRangeListText || clearRangeList)
        listViewRanges.EndUpdate();

      // Reset after we perform validation
      _flags = FindReplaceFlags.None;
    }

    #endregion

    #region Commands

    internal override void InitEx()
    {
    }

    #endregion

    #region Settings

    /// <summary>
    /// Restores the find and replace history lists and the options from user settings. The stored
    /// indexes are read back through SelectedWithin, SelectedLookIn and SelectedSearchOrder, so
    /// they must match the combo item order in InitializeComponent.
    /// </summary>
    internal override void LoadSettings()
    {
      StringList.FromString((ListControl)comboBoxFind, Settings.Default.FindList, true);
      StringList.FromString((ListControl)comboBoxReplace, Settings.Default.ReplaceList, true);
      comboBoxWithin.SelectedIndex = Settings.Default.FindWithin;
      comboBoxLookIn.SelectedIndex = Settings.Default.FindLookIn;
      comboBoxSearchOrder.SelectedIndex = Settings.Default.FindSearchOrder;
      checkBoxCaseSensitive.Checked = Settings.Default.FindCaseSensitive;
      checkBoxEntireCells.Checked = Settings.Default.FindWholeCells;
    }

    /// <summary>
    /// Mirrors LoadSettings, writing the history lists, combo indexes and check states back to user
    /// settings.
    /// </summary>
    internal override void SaveSettings()
    {
      Settings.Default.FindList = StringList.ToString(comboBoxFind);
      Settings.Default.ReplaceList = StringList.ToString(comboBoxReplace);
      Settings.Default.FindWithin = comboBoxWithin.SelectedIndex;
      Settings.Default.FindLookIn = comboBoxLookIn.SelectedIndex;
      Settings.Default.FindSearchOrder = comboBoxSearchOrder.SelectedIndex;
      Settings.Default.FindCaseSensitive = checkBoxCaseSensitive.Checked;
      Settings.Default.FindWholeCells = checkBoxEntireCells.Checked;
    }

    #endregion

    #region Form Shown

    /// <summary>
    /// An end index of -1 makes the row loop in AutoSizeRangeList run no iterations, so columns are
    /// sized to their header text only. The last column is stretched only when results already
    /// exist.
    /// </summary>
    internal override void Form_Shown(object sender, EventArgs e)
    {
      AutoSizeRangeList(0, -1);
    }

    #endregion

    #region Button Click Events

    /// <summary>
    /// Caps the Find history at 20 entries and clears any shown error before starting or stopping
    /// Find All.
    /// </summary>
    private void FindAll_Click(object sender, EventArgs e)
    {
      StringList.Truncate(comboBoxFind, _findReplaceListLimit);
      StringList.SetSize(this, SettingDefaultSize);
      this.ClearAllErrors();
      this.ToggleFindAll();
    }

    /// <summary>
    /// With the button in cancel mode, a click cancels. With the worker idle, a new search runs
    /// under the lock. The previous result is cleared and the list view shrunk to 0 before it is
    /// dropped, so the list never asks a discarded object for rows. Ranges are gathered without the
    /// locked-cell check, since finding does not edit cells. The new FindAll's Find runs on this
    /// thread, and FinishFindAll then shows the first match.
    /// </summary>
    private void ToggleFindAll()
    {
      if (buttonFindAll.Tag != null)
        // Toggle find all which is busy
        backgroundWorkerFindAll.CancelAsync();
      else if (!backgroundWorkerFindAll.IsBusy)
      {
        GetLock();
        // Build the 'searchRanges' that the FindAll object will use...
        try
        {
          if (_findAll != null)
          {
            _findAll.Clear();
            this.SyncListRangeItems();
            _findAll = null;
          }
          List<SpreadsheetGear.IRange> searchRanges = this.GetAllRanges(false);
          FindAll findAll = new FindAll(this.backgroundWorkerFindAll);
          findAll.Init(searchRanges, this.FindText, this.SelectedWithin, this.SelectedLookIn, this.SelectedLookAt, this.SelectedSearchOrder, this.SelectedCaseSensitive);
          _findAll = findAll;
          _findAll.Find();
          FinishFindAll();
        }
        finally { ReleaseLock(); }
      }
    }

    /// <summary>
    /// Runs a FindAll passed as the worker argument and hands it back as the result, which
    /// RunWorkerCompleted stores in _findAll.
    /// </summary>
    private void backgroundWorkerFindAll_DoWork(object sender, DoWorkEventArgs e)
    {
      FindAll findAll = (FindAll)e.Argument;

      findAll.Find();

      e.Result = findAll;
    }

    /// <summary>
    /// The first report puts the button into cancel mode; every report refreshes the count label.
    /// </summary>
    private void backgroundWorkerFindAll_ProgressChanged(object sender, ProgressChangedEventArgs e)
    {
      // This is the find all count
      _findAllCount = e.ProgressPercentage;

      // Check cancel mode
      CheckFindAllCancelMode();
    }

    /// <summary>
    /// Disables the timer, stores the returned result and shows its first match. It then restores
    /// the button from cancel mode, hides the count label and lets the validator re-enable the
    /// buttons.
    /// </summary>
    private void backgroundWorkerFindAll_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
    {
      timerFindAll.Enabled = false; // make sure
      _findAll = (FindAll)e.Result;

      FinishFindAll();

      buttonFindAll.Tag = null;
      buttonFindAll.Text = "Find All";
      labelFindAllCount.Text = "";
      labelFindAllCount.Visible = false;

      this.EnableCommandsFromValidator();
    }

    private void timerFindAll_Tick(object sender, EventArgs e)
    {
      CheckFindAllCancelMode();
    }

    /// <summary>
    /// A null buttonFindAll.Tag means normal mode. The first call switches to cancel mode: it stops
    /// the timer, relabels the button, shows the count label and leaves only Find All (now Stop
    /// Find) enabled. Every call refreshes the count text from _findAllCount.
    /// </summary>
    private void CheckFindAllCancelMode()
    {
      if (buttonFindAll.Tag == null)
      {
        // Timer has kicked in. Lets put the button in cancel mode
        timerFindAll.Enabled = false;
        buttonFindAll.Tag = "Searching";
        buttonFindAll.Text = "Stop Find";
        labelFindAllCount.Visible = true;
        // Enable the Find All and Stop Find. Disable the others
        this.EnableCommands(false, true, false, false, false);
      }
      labelFindAllCount.Text = "Number of items found: " + _findAllCount.ToString();
    }

    /// <summary>
    /// Runs after each search. It selects the first match without activating it, or shows the
    /// no-match error. It then releases the search inputs but keeps ListRanges for the list. Next
    /// it sets the one-shot autosize flag that CacheVirtualItems consumes, resizes the virtual list
    /// and focuses it.
    /// </summary>
    private void FinishFindAll()
    {
      if (_findAll.FirstRange != null)
      {
        // Go to the first range.
        GoTo(_findAll.FirstRange, false);
      }
      else
        ShowFindError("No match was found.");

      // Clear _findAll search information         
      _findAll.ClearAfterFind();
      // Set the flag to autosize the columns.
      _autoSizeListRangesOnCacheVirtualItems = true;
      this.SyncListRangeItems();
      listViewRanges.Focus();
    }

    /// <summary>
    /// Makes VirtualListSize equal the number of matches, wrapping the change in Begin/EndUpdate
    /// only when it differs.
    /// </summary>
    private void SyncListRangeItems()
    {
      int count = _findAll.ListRanges.Count;
      if (listViewRanges.VirtualListSize != count)
      {
        listViewRanges.BeginUpdate();
        listViewRanges.VirtualListSize = count;
        listViewRanges.EndUpdate();
      }
    }

    /// <summary>
    /// Ignored while Find All's worker is busy. The Find text is selected afterwards so the user
    /// can type a new term at once.
    /// </summary>
    private void FindNext_Click(object sender, EventArgs e)
    {
      if (!backgroundWorkerFindAll.IsBusy)
      {
        StringList.Truncate(comboBoxFind, _findReplaceListLimit);
        this.ClearAllErrors();
        FindNext(true);
        comboBoxFind.SelectAll();
        comboBoxFind.Focus();
      }
    }

    /// <summary>
    /// Ignored while the worker is busy; caps the Replace history at 20 entries before replacing.
    /// </summary>
    private void Replace_Click(object sender, EventArgs e)
    {
      if (!backgroundWorkerFindAll.IsBusy)
      {
        StringList.Truncate(comboBoxReplace, _findReplaceListLimit);
        this.ClearAllErrors();
        Replace();
      }
    }

		/// <summary>
		/// Same guard and history cap as Replace, but replaces across every range chosen by Within.
		/// </summary>
		private void ReplaceAll_Click(object sender, EventArgs e)
		{
			if (!backgroundWorkerFindAll.IsBusy)
			{
				StringList.Truncate(comboBoxReplace, _findReplaceListLimit);
				this.ClearAllErrors();
				ReplaceAll();
			}
		}

    /// <summary>
    /// The dialog can't close while Find All's worker is busy; Form_Closing applies the same rule.
    /// </summary>
    private void Close_Click(object sender, EventArgs e)
    {
      if (!backgroundWorkerFindAll.IsBusy)
        Close();
    }

    /// <summary>
    /// Any option change clears the error shown next to the Find or Replace box.
    /// </summary>
    private void CheckedChanged(object sender, EventArgs e)
    {
      ClearAllErrors();
    }

    /// <summary>
    /// Any edit of the text boxes or of the option combos clears the shown errors.
    /// </summary>
    private void TextValueChanged(object sender, EventArgs e)
    {
      this.ClearAllErrors();
    }

    /// <summary>
    /// Moves to the cell of the chosen result row under the lock. GetRange returns null for an
    /// index past the match list, and then nothing happens.
    /// </summary>
    private void listViewRanges_ItemSelectionChanged(object sender, ListViewItemSelectionChangedEventArgs e)
    {
      ClearAllErrors();
      GetLock();
      try
      {
        SpreadsheetGear.IRange range = _findAll.GetRange(e.ItemIndex);
        if (range != null)
          GoTo(range, false);
      }
      finally { ReleaseLock(); }
    }

    /// <summary>
    /// Column widths are fitted once per search, using the first block of rows the list view caches
    /// after FinishFindAll.
    /// </summary>
    private void listViewRanges_CacheVirtualItems(object sender, CacheVirtualItemsEventArgs e)
    {
      if (_autoSizeListRangesOnCacheVirtualItems)
      {
        // This is so that we autosize the columns only once. This cache event is called several
        // times.
        _autoSizeListRangesOnCacheVirtualItems = false;
        this.AutoSizeRangeList(e.StartIndex, e.EndIndex);
      }
    }

    /// <summary>
    /// In virtual mode the list view needs an item for every index. Rows come from the matching
    /// RangeItem, built lazily. An index past the match list gets one shared blank item instead.
    /// That item has six empty subitems, one per column, and is created on first need.
    /// </summary>
    private void listViewRanges_RetrieveVirtualItem(object sender, RetrieveVirtualItemEventArgs e)
    {
      this.GetLock();
      try
      {
        ListViewItem item = _findAll.GetListViewItem(e.ItemIndex);
        if (item != null)
          e.Item = item;
        else
        {
          if (_cacheTempItem == null)
          {
            String[] subItems = new String[6];
            for (int i = 0; i < subItems.Length; i++)
              subItems[i] = "";
            _cacheTempItem = new ListViewItem(subItems);
          }
          e.Item = _cacheTempItem;
        }
      }
      finally { this.ReleaseLock(); }
    }

    #endregion

    #region Form Events

    internal override void Form_Closing(object sender, FormClosingEventArgs e)
    {
      if (this.backgroundWorkerFindAll.IsBusy)
        e.Cancel = true;
    }

    #endregion

    #region Enumerations

    /// <summary>
    /// Member order matches the items of comboBoxWithin: Sheet, Workbook, All Workbooks.
    /// </summary>
    private enum Within
    {
      Sheet,
      Workbook,
      WorkbookSet,
    }

    #endregion

    #region Properties

    private string FindText
    {
      get { return comboBoxFind.Text; }
    }

    private string ReplaceText
    {
      get { return comboBoxReplace.Text; }
    }

    private bool SelectedCaseSensitive
    {
      get { return checkBoxCaseSensitive.Checked; }
    }

    /// <summary>
    /// The Match entire cells box chooses between whole-cell and partial matching.
    /// </summary>
    private SpreadsheetGear.LookAt SelectedLookAt
    {
      get { return checkBoxEntireCells.Checked ? SpreadsheetGear.LookAt.Whole :
        SpreadsheetGear.LookAt.Part; }
    }

    /// <summary>
    /// Index 0 is Formulas and 1 is Values. Any other index, such as -1 with nothing selected,
    /// falls back to Formulas.
    /// </summary>
    private SpreadsheetGear.FindLookIn SelectedLookIn
    {
      get
      {
        switch (this.comboBoxLookIn.SelectedIndex)
        {
          case 0: return SpreadsheetGear.FindLookIn.Formulas;
          case 1: return SpreadsheetGear.FindLookIn.Values;
        }
        return SpreadsheetGear.FindLookIn.Formulas;
      }
    }

    /// <summary>
    /// Index 0 searches by rows and 1 by columns. Any other index falls back to by rows.
    /// </summary>
    private SpreadsheetGear.SearchOrder SelectedSearchOrder
    {
      get
      {
        switch (this.comboBoxSearchOrder.SelectedIndex)
        {
          case 0: return SpreadsheetGear.SearchOrder.ByRows;
          case 1: return SpreadsheetGear.SearchOrder.ByColumns;
        }
        return SpreadsheetGear.SearchOrder.ByRows;
      }
    }

    /// <summary>
    /// Maps comboBoxWithin's index to Within, with Sheet as the fallback for anything outside 0 to
    /// 2.
    /// </summary>
    private Within SelectedWithin
    {
      get
      {
        switch (comboBoxWithin.SelectedIndex)
        {
          case 0: return Within.Sheet;
          case 1: return Within.Workbook;
          case 2: return Within.WorkbookSet;
        }
        return Within.Sheet;
      }
    }

    #endregion

    #region Utility Methods

    /// <param name="startIndex">Calculate from this row index</param>
    /// <param name="endIndex">Calculate to this row index.  -1 means end of listview</param>
    private void AutoSizeRangeList(int startIndex, int endIndex)
    {
      // lock _findAll...
      this.GetLock();
      // Each column gets the width of its widest text, header or rows startIndex through endIndex,
      // plus 12 px. The last column then takes any leftover client width, but only when there are
      // results. For example, with a 446 px client and columns summing to 400 px, a last column of
      // 80 px becomes 126 px.
      listViewRanges.BeginUpdate();
      try
      {
        using (Graphics graphics = this.CreateGraphics())
        {
          ListView.ColumnHeaderCollection columnHeaders = listViewRanges.Columns;
          List<RangeItem> listRanges = _findAll != null ? _findAll.ListRanges : null;
          int numColumns = columnHeaders.Count;
          int numRows = listRanges != null ? listRanges.Count : 0;
          // Keep track of the client width...
          int clientWidth = listViewRanges.ClientSize.Width;
          int width = 0;
          int textPadding = 12;
          // Do the columnHeaders first
          for (int c = 0; c < numColumns; c++)
          {
            ColumnHeader columnHeader = columnHeaders[c];
            String text = columnHeader.Text;
            Size textBounds = TextRenderer.MeasureText(graphics, text, SystemFonts.DefaultFont);
            int colWidth = textBounds.Width + textPadding;
            // Now the rows in this column...
            for (int r = startIndex; r <= endIndex; r++)
            {
              // Reads listRanges directly, so startIndex through endIndex must lie within the
              // match list.
              text = listRanges[r].ListViewItem.SubItems[c].Text;
              textBounds = TextRenderer.MeasureText(graphics, text, SystemFonts.DefaultFont);
              colWidth = Math.Max(colWidth, textBounds.Width + textPadding);
            }
            // Track the width...
            width += colWidth;
            // If we are the last one, fill out the rest of the listview width...
            if (numRows > 0 && c == (numColumns - 1))
            {
              int padding = clientWidth - width;
              if (padding > 0)
                colWidth += padding;
            }
            columnHeader.Width = colWidth;
          }
        }
      }
      finally
      {
        listViewRanges.EndUpdate();
        this.ReleaseLock();
      }
    }

    /// <summary>
    /// Removes every error icon and message from the Find and Replace boxes.
    /// </summary>
    private void ClearAllErrors()
    {
      this.ErrorProvider.Clear();
    }

    /// <summary>
    /// Each button's Enabled is written only when it differs from the wanted value.
    /// </summary>
    private void EnableCommands(bool findNext, bool findAll, bool replace, bool replaceAll, bool close)
    {
      if (this.buttonFindNext.Enabled != findNext)
        this.buttonFindNext.Enabled = findNext;
      if (this.buttonFindAll.Enabled != findAll)
        this.buttonFindAll.Enabled = findAll;
      if (this.buttonReplace.Enabled != replace)
        this.buttonReplace.Enabled = replace;
      if (this.buttonReplaceAll.Enabled != replaceAll)
        this.buttonReplaceAll.Enabled = replaceAll;
      if (this.buttonClose.Enabled != close)
        this.buttonClose.Enabled = close;
    }

    /// <summary>
    /// Find Next, Find All, Replace and Replace All follow the validator; Close is always enabled.
    /// </summary>
    private void EnableCommandsFromValidator()
    {
      // Enable/Disable commands
      bool isValid = this.ActiveValidator.IsValid();
      this.EnableCommands(isValid, // FindNext
        isValid, // FindAll
        isValid, // Replace
        isValid, // ReplaceAll
        true); // Close
    }

    /// <summary>Finds the next cell in the search order for the selected Find What value in the active
    /// cell based on current find and replace parameters.</summary>
    /// <param name="showError">True to display an error message in the current dialog if the find does not
    /// find any matches.</param>
    private void FindNext(bool showError)
    {
      // NOTE: We want to run this in the same UI job that will activate the new range
      // so do not use RunWorkbookSetCommand here.

      UIManager.RunUserInterfaceCommand(UIJob.Kind.Main, (UIJob uiJob) =>
      {
        // Runs inside one UI job with the later activation. Sheet searches the selection, or the
        // whole sheet for a single cell or merged area, and activates the match inside it.
        // Workbook and WorkbookSet search the current sheet after the active cell. They move on
        // when the search returns nothing, returns the active cell, or wraps to a cell that comes
        // before it.
        SpreadsheetGear.IRange range = null;
        bool activateRange = false;
        
        switch (this.SelectedWithin)
        {
          case Within.Sheet:
            range = FindNext(GetSelectedSheetRange(), this.ActiveCell);
            activateRange = true;
            break;
          case Within.Workbook:
          case Within.WorkbookSet:
            SpreadsheetGear.IRange searchRange = GetEntireSheetRange();
            SpreadsheetGear.IRange afterRange = this.ActiveCell;

            range = FindNext(searchRange, afterRange);
            bool breakAtEnd = true;
            // Example by rows with the active cell C5: a match at B2 is on an earlier row, so it
            // wrapped and the search moves on. A match at D5 is on the same row but a later
            // column, so it is kept.
            if (range != null && !range.Equals(afterRange))
            {
              // We found something, but make sure is after our 'afterRange'
              switch (this.SelectedSearchOrder)
              {
                case SpreadsheetGear.SearchOrder.ByRows:
                  if (range.Row < afterRange.Row || (range.Row == afterRange.Row && range.Column < afterRange.Column))
                    break;
                  breakAtEnd = false;
                  break;
                case SpreadsheetGear.SearchOrder.ByColumns:
                  if (range.Column < afterRange.Column || (range.Column == afterRange.Column && range.Row < afterRange.Row))
                    break;
                  breakAtEnd = false;
                  break;
              }
            }
            if (breakAtEnd)
            {
              // With workbook views, the following views are searched without wrapping, limited to
              // the active workbook for Within.Workbook. If that finds nothing, or finds the same
              // cell in the same view, a second search through the workbook set view runs. A match
              // in another view activates that view's workbook set view first and then the view,
              // waiting for each.
              if (WorkbookViewManager.IsSingleViewSupported())
              {
                // We have views...
                IWorkbookSetView workbookSetView = UIManager.GetActiveWorkbookSetView();
                IWorkbookView activeView = workbookSetView.GetActiveWorkbookView();
                SpreadsheetGear.IWorkbook activeWorkbook = (this.SelectedWithin == Within.Workbook) ? activeView.GetWorkbook() : null;
                IWorkbookView newActiveView = null;
                range = FindNext(activeView, activeWorkbook, true, out newActiveView);
                if (range == null || ((activeView == newActiveView) && range.Equals(afterRange)))
                  // Didn't find anything or found the same thing so lets loop... note that afterRange
                  // here is the same thing at the end of the search
                  range = FindNext(workbookSetView, activeWorkbook, out newActiveView);

                if (range != null && newActiveView != null && newActiveView != activeView)
                {
                  // First, activate the workbook if necessary...
                  OnDemandTools.WaitFor(uiJob, UIManager.ActivateWorkbookSetView(uiJob, (IWorkbookSetView)newActiveView.GetContainer(), true));
                  // Now the view...
                  OnDemandTools.WaitFor(uiJob, newActiveView.Activate(uiJob, false));
                }
              }
              else if (this.SelectedWithin == Within.Workbook)
                range = FindNext(Workbook, Worksheet, false);
              else
              {
                range = FindNext(Workbook, Worksheet, true);
                if (range == null || range.Equals(afterRange))
                  range = FindNext(WorkbookSet, Workbook);
              }
            }
            break;
        }

        // Only the Sheet case activates the match, which moves the active cell inside the
        // selection; the others select it.
        if (range != null)
          GoTo(range, activateRange);
        else if (showError)
          ShowFindError("No match was found.");
      });
    }

    /// <summary>
    /// When a single-area search range does not contain afterRange, or afterRange is null, the
    /// search starts after the range's last cell, so it begins from the top of searchRange. The
    /// options come from the dialog's current controls.
    /// </summary>
    private SpreadsheetGear.IRange FindNext(SpreadsheetGear.IRange searchRange, SpreadsheetGear.IRange afterRange)
    {
      // Initialize the afterRange
      if (afterRange != null && searchRange.AreaCount == 1 && !RangeUtil.Intersects(searchRange, afterRange))
        afterRange = null;
      if (afterRange == null)
        afterRange = RangeUtil.GetLastCell(searchRange);

      return searchRange.Find(this.FindText, afterRange,
        this.SelectedLookIn, this.SelectedLookAt, this.SelectedSearchOrder,
        SpreadsheetGear.SearchDirection.Next, this.SelectedCaseSensitive);
    }

    /// <summary>
    /// Searches each visible sheet after afterSheet in index order. With breakAtEnd the search
    /// stops after the last sheet. Without it, the search wraps to 0 and ends after revisiting the
    /// start sheet, which is searched last. Example with 3 sheets and start index 1: wrapping
    /// visits 2, 0, 1; breaking visits 2 only. Hidden sheets are skipped.
    /// </summary>
    private SpreadsheetGear.IRange FindNext(SpreadsheetGear.IWorkbook workbook, SpreadsheetGear.IWorksheet afterSheet, bool breakAtEnd)
    {
      SpreadsheetGear.IRange foundRange = null;
      SpreadsheetGear.IWorksheets worksheets = workbook.Worksheets;
      SpreadsheetGear.IWorksheet startSheet = afterSheet; // save away
      int nextIndex = afterSheet.Index;
      do
      {
        if (++nextIndex >= worksheets.Count)
        {
          if (breakAtEnd)
            break;
          nextIndex = 0;
        }
        // Keep looping until we get back to startSheet...
        afterSheet = worksheets[nextIndex];
        if (afterSheet.Visible == SpreadsheetGear.SheetVisibility.Visible)
          foundRange = FindNext(afterSheet.Cells, null);
      } while (foundRange == null && afterSheet != startSheet);

      return foundRange;
    }

    /// <summary>
    /// Visits the workbooks after afterBook, wrapping and ending with afterBook itself. Each one is
    /// searched by passing its last sheet as afterSheet with wrapping. Example: a book with 3
    /// sheets gets last index 2, which wraps to 0, so its sheets are searched 0, 1, 2. Books with
    /// no worksheets are skipped.
    /// </summary>
    private SpreadsheetGear.IRange FindNext(SpreadsheetGear.IWorkbookSet workbookSet, SpreadsheetGear.IWorkbook afterBook)
    {
      SpreadsheetGear.IRange foundRange = null;
      SpreadsheetGear.IWorkbooks workbooks = workbookSet.Workbooks;
      SpreadsheetGear.IWorkbook startBook = afterBook; // save away
      int nextIndex = RangeUtil.IndexOf(workbooks, afterBook);
      do
      {
        if (++nextIndex >= workbooks.Count)
          nextIndex = 0;
        // Keep looping until we get back to startBook...
        afterBook = workbooks[nextIndex];
        SpreadsheetGear.IWorksheets worksheets = afterBook.Worksheets;
        if (worksheets.Count > 0)
        {
          SpreadsheetGear.IWorksheet worksheet = worksheets[worksheets.Count - 1];
          foundRange = FindNext(afterBook, worksheet, false);
        }
      } while (foundRange == null && afterBook != startBook);

      return foundRange;
    }

    /// <summary>
    /// Same walk as the sheet version, over the views in the start view's collection, considering
    /// only views of workbook when it is not null. newActiveTab returns the view where the loop
    /// stopped. If breakAtEnd ends the walk at the last view, it returns null for both the range
    /// and newActiveTab.
    /// </summary>
    private SpreadsheetGear.IRange FindNext(IWorkbookView afterTab,
      SpreadsheetGear.IWorkbook workbook, bool breakAtEnd,
      out IWorkbookView newActiveTab)
    {
      newActiveTab = null;

      SpreadsheetGear.IRange foundRange = null;
      IWorkbookView startTab = afterTab;
      WorkbookViewCollection views = startTab.GetViews();
      int nextIndex = views.IndexOf(afterTab);
      do
      {
        if (++nextIndex >= views.GetCount())
        {
          if (breakAtEnd)
            return foundRange;
          nextIndex = 0;
        }
        // Keep looping until we get back to startTab...
        afterTab = views.GetItem(nextIndex);
        if (workbook == null || afterTab.GetWorkbook() == workbook)
        {
          SpreadsheetGear.IRange wbvRange = afterTab.GetActiveWorksheetRange();
          if (wbvRange != null)
            foundRange = FindNext(wbvRange, null);
        }
      } while (foundRange == null && afterTab != startTab);

      newActiveTab = afterTab;
      return foundRange;
    }

    private SpreadsheetGear.IRange FindNext(IWorkbookSetView afterView, SpreadsheetGear.IWorkbook workbook,
      out IWorkbookView newActiveTab)
    {
      newActiveTab = null;
      return null;
    }

    // Entire worksheet range
    private SpreadsheetGear.IRange GetEntireSheetRange()
    {
      // Uses the active workbook view's active sheet range when a workbook set view exists,
      // otherwise the dialog's worksheet cells.
      IWorkbookSetView workbookSetView = UIManager.GetActiveWorkbookSetView();
      return (workbookSetView != null) ? workbookSetView.GetActiveWorkbookView().GetActiveWorksheetRange() :
        Worksheet.Cells;
    }

    // If the selection is a single cell or a single merged range, returns the entire sheet range. 
    // Otherwise, returns the selection.
    private SpreadsheetGear.IRange GetSelectedSheetRange()
    {
      // Example: a selection of A1 alone, or the merged area B2:C3 whose top-left MergeArea equals
      // it, searches the whole sheet. A1:D10, or any multi-area selection, is searched as
      // selected.
      SpreadsheetGear.IRange range = this.RangeSelection;
      if (range.AreaCount == 1)
      {
        if (range.RowCount == 1 && range.ColumnCount == 1)
          range = GetEntireSheetRange();
        else if (range[0, 0].MergeArea.Equals(range))
          range = GetEntireSheetRange();
      }
      return range;
    }

    /// <summary>
    /// Gathers the ranges for Within under the lock. If any range is refused for being locked, the
    /// whole list is emptied. Callers therefore read an empty list as the locked-cell case,
    /// whatever was already added.
    /// </summary>
    private List<SpreadsheetGear.IRange> GetAllRanges(bool checkLocked)
    {
      bool success = false;
      List<SpreadsheetGear.IRange> list = new List<SpreadsheetGear.IRange>();
      this.GetLock();
      try
      {
        switch (this.SelectedWithin)
        {
          case Within.Sheet:
            success = this.AddRange(list, GetSelectedSheetRange(), checkLocked);
            break;
          case Within.Workbook:
            success = this.AddAllRanges(list, this.Workbook, checkLocked);
            break;
          case Within.WorkbookSet:
            success = this.AddAllRanges(list, this.WorkbookSet, checkLocked);
            break;
        }
      }
      finally { this.ReleaseLock(); }
      if (!success)
        list.Clear();

      return list;
    }

    /// <summary>
    /// A range is accepted when locks are not checked, when its sheet's contents are not protected,
    /// or when it is known to be unlocked. Known unlocked means Locked is false and LockedDefined
    /// is true. A range with mixed lock states is therefore refused on a protected sheet.
    /// </summary>
    private bool AddRange(List<SpreadsheetGear.IRange> list, SpreadsheetGear.IRange range, bool checkLocked)
    {
      if (!checkLocked || 
        !range.Worksheet.ProtectContents || // not locked
        (!range.Locked && range.LockedDefined))
      {
        list.Add(range);
        return true;
      }
      return false;
    }

    /// <summary>
    /// Adds the entire cells of each visible sheet, stopping at the first refusal; hidden sheets
    /// are skipped.
    /// </summary>
    private bool AddAllSheetRanges(List<SpreadsheetGear.IRange> list, SpreadsheetGear.IWorkbook workbook, bool checkLocked)
    {
      SpreadsheetGear.IWorksheets worksheets = workbook.Worksheets;
      for (int i = 0; i < worksheets.Count; i++)
      {
        SpreadsheetGear.IWorksheet worksheet = worksheets[i];
        if (worksheet.Visible == SpreadsheetGear.SheetVisibility.Visible)
          if (!AddRange(list, worksheet.Cells, checkLocked))
            return false;
      }
      return true;
    }

    /// <summary>
    /// Builds the workbook's ranges either from its workbook views or from its sheets.
    /// </summary>
    private bool AddAllRanges(List<SpreadsheetGear.IRange> list, SpreadsheetGear.IWorkbook workbook, bool checkLocked)
    {
      // When single views are supported, the ranges are those of the views that show the workbook,
      // as Find Next searches them.
      return WorkbookViewManager.IsSingleViewSupported() ? AddAllViewRanges(list, workbook, checkLocked) : AddAllSheetRanges(list, workbook, checkLocked);
    }

    // Adds the active worksheet range of each view in the active workbook set view; when workbook
    // is not null, only of the views that show it.
    private bool AddAllViewRanges(List<SpreadsheetGear.IRange> list, SpreadsheetGear.IWorkbook workbook, bool checkLocked)
    {
      // Adds the active sheet range of each view in the active workbook view's collection. Only
      // views of workbook are added when it is not null, and views without an active sheet range
      // are skipped.
      WorkbookViewCollection views = UIManager.GetActiveWorkbookSetView().GetActiveWorkbookView().GetViews();
      for (int i = 0; i < views.GetCount(); i++)
      {
        IWorkbookView view = views.GetItem(i);
        SpreadsheetGear.IRange wbvRange = view.GetActiveWorksheetRange();
        if ((workbook == null || view.GetWorkbook() == workbook) && wbvRange != null)
          if (!AddRange(list, wbvRange, checkLocked))
            return false;
      }
      return true;
    }

    /// <summary>
    /// Without views, every visible sheet of every workbook is added. With views, every view's
    /// active sheet range is added, whatever its workbook.
    /// </summary>
    private bool AddAllRanges(List<SpreadsheetGear.IRange> list, SpreadsheetGear.IWorkbookSet workbookSet, bool checkLocked)
    {
      if (!WorkbookViewManager.IsSingleViewSupported())
      {
        SpreadsheetGear.IWorkbooks workbooks = WorkbookSet.Workbooks;
        for (int i = 0; i < workbooks.Count; i++)
        {
          SpreadsheetGear.IWorkbook workbook = workbooks[i];
          if (!this.AddAllSheetRanges(list, workbook, checkLocked))
            return false;
        }
      }
      else
        return AddAllViewRanges(list, null, checkLocked);
      return true;
    }

    /// <summary>
    /// Inside a UI job: activates the range's workbook and waits for its workbook set view, selects
    /// the sheet, then activates or selects the range. When a view exists, the range is scrolled so
    /// it sits in part of the pane the dialog does not cover. The dialog is reactivated at the end
    /// so it keeps focus.
    /// </summary>
    private void GoTo(SpreadsheetGear.IRange range, bool activate)
    {
      UIManager.RunUserInterfaceCommand(UIJob.Kind.Main, (UIJob uiJob) =>
      {
        IWorkbookSetView workbookSetView = OnDemandTools.WaitFor<IWorkbookSetView>(uiJob, UIManager.ActivateWorkbook(uiJob,
          range.Worksheet.Workbook, true));
        range.Worksheet.Select();
        if (activate)
          range.Activate();
        else
          range.Select();
        if (workbookSetView != null)
        {
          // Now, scroll the range into view if it is not...
          int row = range.Row;
          int column = range.Column;
          WindowView windowView = workbookSetView.GetActiveWindowView();
          WindowPane pane = windowView.GetPanes().FindPane(row, column, PaneLookup.Scrollable, true);
          PaneView paneView = pane.GetView();
          VisibleCells visibleCells = paneView.GetVisibleCells();
          PaneLayout layout = paneView.GetLayout();
          CellMetrics metrics = windowView.GetMetrics();
          // The metrics context is acquired here and released in the finally below, on every path.
          MetricsContext context = ((IMetricsContextOwner)windowView).AcquireContext();
          try
          {
            PixelRect paneBounds = paneView.GetBounds();
            PixelRect screenBounds = workbookSetView.ClientToScreen(paneBounds);
            PixelRect dialogBounds = PixelRects.FromRectangle(this.Bounds);
            int firstRow = visibleCells.GetFirstRow();
            int lastRow = visibleCells.GetLastRow();
            int topOffset = metrics.GetRowOffset(context, row);
            int rowTop = metrics.GetRowOffset(context, firstRow, row) - topOffset;
            int firstColumn = visibleCells.GetFirstColumn();
            int lastColumn = visibleCells.GetLastColumn();
            int leftOffset = metrics.GetColumnOffset(context, column);
            int columnLeft = metrics.GetColumnOffset(context, firstColumn, column) - leftOffset;
            PixelRect rangeBounds;
            // When the dialog overlaps the pane on screen, the visible area shrinks to one
            // uncovered strip: left, above, right or below. Example: pane 0..800 x 0..600, dialog
            // 500..780 x 50..300, offsets 20. That gives usableLeft 480, usableAbove 30,
            // usableRight 0 and usableBelow 280. A cell at x 600, y 100 lies under the dialog, and
            // left beats above, so the strip is the left 500 px.
            if (screenBounds.Intersects(dialogBounds))
            {
              // The dialog covers the pane, so keep the range within the largest uncovered part
              int dialogLeft = dialogBounds.GetLeft();
              int dialogTop = dialogBounds.GetTop();
              int dialogRight = dialogBounds.GetRight();
              int dialogBottom = dialogBounds.GetBottom();
              int paneLeft = screenBounds.GetLeft();
              int paneTop = screenBounds.GetTop();
              int paneRight = screenBounds.GetRight();
              int paneBottom = screenBounds.GetBottom();
              int spaceLeft = Math.Max(0, dialogLeft - paneLeft);
              int spaceAbove = Math.Max(0, dialogTop - paneTop);
              int spaceRight = Math.Max(0, paneRight - dialogRight);
              int spaceBelow = Math.Max(0, paneBottom - dialogBottom);
              int usableLeft = Math.Max(0, spaceLeft - leftOffset);
              int usableAbove = Math.Max(0, spaceAbove - topOffset);
              int usableRight = Math.Max(0, spaceRight - leftOffset);
              int usableBelow = Math.Max(0, spaceBelow - topOffset);
              int coveredHeight = Math.Max(0, dialogBottom - paneTop);
              int coveredWidth = Math.Max(0, dialogRight - paneLeft);
              bool rowUnderDialog = rowTop < coveredHeight;
              bool columnUnderDialog = columnLeft < coveredWidth;
              bool useLeft = false;
              bool useAbove = false;
              bool useRight = false;
              bool useBelow = false;
              if (rowUnderDialog || usableAbove > usableBelow)
              {
                if (columnUnderDialog || usableLeft > usableRight)
                {
                  if (usableLeft > usableAbove)
                    useLeft = true;
                  else
                    useAbove = true;
                }
                else if (usableRight > usableAbove)
                  useRight = true;
                else
                  useAbove = true;
              }
              else if (columnUnderDialog || usableLeft > usableRight)
              {
                if (usableLeft > usableBelow)
                  useLeft = true;
                else
                  useBelow = true;
              }
              else if (usableRight > usableBelow)
                useRight = true;
              else
                useBelow = true;
              // The chosen strip replaces the pane bounds only when it has a positive width and
              // height; otherwise the full pane is used.
              if (useLeft)
                screenBounds.SetWidth(spaceLeft);
              else if (useAbove)
                screenBounds.SetHeight(spaceAbove);
              else if (useRight)
              {
                screenBounds.SetLeft(dialogRight);
                screenBounds.SetWidth(spaceRight);
              }
              else if (useBelow)
              {
                screenBounds.SetTop(dialogBottom);
                screenBounds.SetHeight(spaceBelow);
              }
              if (screenBounds.GetWidth() > 0 && screenBounds.GetHeight() > 0)
                paneBounds = workbookSetView.ScreenToClient(screenBounds);
            }
            // Scrolling happens only when the range's cells are not wholly inside the usable
            // bounds. Each axis is handled on its own, and only when the row or column is within
            // the pane's visible cells. The scroll position centres the cell in the usable area:
            // through the worksheet window info for an active window, otherwise through the pane's
            // scroller.
            rangeBounds = layout.GetRangeBounds(range, false, PaneLayout.BoundsKind.Cells);
            if (!paneBounds.Contains(rangeBounds))
            {
              if (row >= firstRow && row <= lastRow)
              {
                int rowCenter = paneBounds.GetHeight() / 2 + topOffset;
                int scrollRow = layout.GetScrollRow(context, row, rowCenter);
                if (windowView.IsActive())
                  windowView.GetWorksheetWindowInfo().ScrollRow = scrollRow;
                else
                  pane.GetScroller().SetScrollRow(scrollRow);
              }
              if (column >= firstColumn && column <= lastColumn)
              {
                int columnCenter = paneBounds.GetWidth() / 2 + leftOffset;
                int scrollColumn = layout.GetScrollColumn(context, column, columnCenter);
                if (windowView.IsActive())
                  windowView.GetWorksheetWindowInfo().ScrollColumn = scrollColumn;
                else
                  pane.GetScroller().SetScrollColumn(scrollColumn);
              }
            }
          }
          finally { ((IMetricsContextOwner)windowView).ReleaseContext(); }
        }

        // Reactivates the dialog after the workbook activation above.
        Activate();
      });
    }

    /// <summary>
    /// Replaces only in the active cell, which must pass the locked-cell check. The command also
    /// gets the selection and active cell. When it reports success, the next match is found without
    /// an error message, so repeated clicks replace and then advance. A false result shows the
    /// no-match error; a refused cell shows the protection error.
    /// </summary>
    private void Replace()
    {
      List<SpreadsheetGear.IRange> list = new List<SpreadsheetGear.IRange>();
      this.GetLock();
      try
      {
        AddRange(list, this.ActiveCell, true);
      }
      finally { this.ReleaseLock(); }

      if (list.Count > 0)
      {
        FindReplaceCommands.Replace cmd = new FindReplaceCommands.Replace(list, this.RangeSelection, this.ActiveCell, this.FindText, 
          this.ReplaceText, this.SelectedLookAt, this.SelectedSearchOrder, this.SelectedCaseSensitive);
        if (RunWorkbookSetCommand(cmd))
          FindNext(false);
        else
          ShowReplaceError("No match was found.");
      }
      else
        ShowReplaceError("Locked cells cannot be modified when protection is enabled.");
    }

		/// <summary>
		/// Gathers every range for Within with the locked check. An empty list means some range was
		/// locked and shows the protection error; a false command result shows the no-match error.
		/// </summary>
		private void ReplaceAll()
		{
			List<SpreadsheetGear.IRange> list = GetAllRanges(/* checkLocked */ true);

			if (list.Count > 0)
			{
        FindReplaceCommands.Replace cmd = new FindReplaceCommands.Replace(list, this.RangeSelection, this.ActiveCell, this.FindText, 
          this.ReplaceText, this.SelectedLookAt, this.SelectedSearchOrder, this.SelectedCaseSensitive);
        if (!RunWorkbookSetCommand(cmd))
					ShowReplaceError("No match was found.");
			}
			else
				ShowReplaceError("Locked cells cannot be modified when protection is enabled.");
		}

    /// <summary>
    /// Errors attach to the combo they concern and stay until ClearAllErrors runs on the next edit
    /// or command.
    /// </summary>
    private void ShowFindError(string value)
    {
      this.ErrorProvider.SetError(this.comboBoxFind, value);
    }

    private void ShowReplaceError(string value)
    {
      this.ErrorProvider.SetError(this.comboBoxReplace, value);
    }

    #endregion

    #region ISearch Members

    /// <summary>
    /// Opening for search empties the Replace box and selects the Find text.
    /// </summary>
    void SpreadsheetGear.Windows.ISearch.DoSearch()
    {
      this.comboBoxReplace.Text = "";
      this.comboBoxFind.SelectAll();
      this.comboBoxFind.Focus();
    }

    /// <summary>
    /// Opening for replace keeps the Replace text and selects the Find text.
    /// </summary>
    void SpreadsheetGear.Windows.ISearch.DoReplace()
    {
      this.comboBoxFind.SelectAll();
      this.comboBoxFind.Focus();
    }

    #endregion

    #region Overrides

    /// <summary>
    /// Used as the base default size of 480 by 260.
    /// </summary>
    internal override Size SettingDefaultSize
    {
      get { return new Size(480, 260); }
    }

    #endregion

    #region Private Fields

    /// <summary>
    /// The latest Find All result; null until the first Find All, and replaced by each new run.
    /// </summary>
    FindAll _findAll;
    BackgroundWorker backgroundWorkerFindAll;
    Timer timerFindAll;
    /// <summary>
    /// Maximum entries kept in the Find and Replace histories.
    /// </summary>
    const int _findReplaceListLimit = 20;
    /// <summary>
    /// Milliseconds before the timer puts Find All into cancel mode.
    /// </summary>
    const int _findAllUpdateInterval = 500;
    /// <summary>
    /// Invalidations accumulated by CheckStateChange since the last ValidateStateEx.
    /// </summary>
    FindReplaceFlags _flags;
    /// <summary>
    /// Last match count reported through the worker's progress.
    /// </summary>
    int _findAllCount;
    /// <summary>
    /// One-shot flag set by FinishFindAll and cleared by the first CacheVirtualItems.
    /// </summary>
    bool _autoSizeListRangesOnCacheVirtualItems;
    /// <summary>
    /// Blank row shared by every virtual index past the match list.
    /// </summary>
    ListViewItem _cacheTempItem;

    #endregion

    #region Component Designer generated code

    private IContainer components;
    private TableLayoutPanel tableLayoutPanelMain;
    private TableLayoutPanel tableLayoutPanelButtons;
    private Button buttonClose;
    private Button buttonFindNext;
    private Label labelFind;
    private Button buttonFindAll;
    private ListView listViewRanges;
    private ColumnHeader columnHeader1;
    private ColumnHeader columnHeader2;
    private ColumnHeader columnHeader3;
    private ColumnHeader columnHeader4;
    private Label labelLookIn;
    private ComboBox comboBoxLookIn;
    private Label labelSearchOrder;
    private ComboBox comboBoxSearchOrder;
    private CheckBoxEx checkBoxCaseSensitive;
    private CheckBoxEx checkBoxEntireCells;
    private Button buttonReplaceAll;
    private Button buttonReplace;
    private Label labelReplace;
    private ComboBox comboBoxFind;
    private ComboBox comboBoxReplace;
    private TableLayoutPanel tableLayoutPanelOptions;
    private Label labelWithin;
    private ComboBox comboBoxWithin;
    private ColumnHeader columnHeader5;
    private ColumnHeader columnHeader6;
    private Label labelFindAllCount;

    /// <summary>
    /// Lays out a six-column, eight-row table. The result list sits in the last row, which takes
    /// the remaining height, and the buttons fill column 5 across seven rows. Combo item order must
    /// match the Selected properties' switches. The six list columns must match the six subitems
    /// RangeItem builds. Location is bound to a user setting that updates as the dialog moves.
    /// </summary>
    private void InitializeComponent()
    {
      this.tableLayoutPanelMain = new TableLayoutPanel();
      this.labelFind = new Label();
      this.listViewRanges = new ListView();
      this.columnHeader1 = new ColumnHeader();
      this.columnHeader2 = new ColumnHeader();
      this.columnHeader3 = new ColumnHeader();
      this.columnHeader4 = new ColumnHeader();
      this.columnHeader5 = new ColumnHeader();
      this.columnHeader6 = new ColumnHeader();
      this.tableLayoutPanelButtons = new TableLayoutPanel();
      this.buttonReplace = new Button();
      this.buttonFindNext = new Button();
      this.buttonFindAll = new Button();
      this.buttonReplaceAll = new Button();
      this.buttonClose = new Button();
      this.labelReplace = new Label();
      this.comboBoxFind = new ComboBox();
      this.comboBoxReplace = new ComboBox();
      this.tableLayoutPanelOptions = new TableLayoutPanel();
      this.checkBoxEntireCells = new CheckBoxEx();
      this.checkBoxCaseSensitive = new CheckBoxEx();
      this.labelSearchOrder = new Label();
      this.comboBoxSearchOrder = new ComboBox();
      this.labelLookIn = new Label();
      this.comboBoxLookIn = new ComboBox();
      this.labelWithin = new Label();
      this.comboBoxWithin = new ComboBox();
      this.labelFindAllCount = new Label();
      this.tableLayoutPanelMain.SuspendLayout();
      this.tableLayoutPanelButtons.SuspendLayout();
      this.tableLayoutPanelOptions.SuspendLayout();
      this.SuspendLayout();
      // 
      // tableLayoutPanelMain
      // 
      this.tableLayoutPanelMain.ColumnCount = 6;
      this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle());
      this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle());
      this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 10F));
      this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
      this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 10F));
      this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle());
      this.tableLayoutPanelMain.Controls.Add(this.labelFind, 0, 0);
      this.tableLayoutPanelMain.Controls.Add(this.listViewRanges, 0, 7);
      this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelButtons, 5, 0);
      this.tableLayoutPanelMain.Controls.Add(this.labelReplace, 0, 1);
      this.tableLayoutPanelMain.Controls.Add(this.comboBoxFind, 1, 0);
      this.tableLayoutPanelMain.Controls.Add(this.comboBoxReplace, 1, 1);
      this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelOptions, 3, 3);
      this.tableLayoutPanelMain.Controls.Add(this.labelSearchOrder, 0, 5);
      this.tableLayoutPanelMain.Controls.Add(this.comboBoxSearchOrder, 1, 5);
      this.tableLayoutPanelMain.Controls.Add(this.labelLookIn, 0, 4);
      this.tableLayoutPanelMain.Controls.Add(this.comboBoxLookIn, 1, 4);
      this.tableLayoutPanelMain.Controls.Add(this.labelWithin, 0, 3);
      this.tableLayoutPanelMain.Controls.Add(this.comboBoxWithin, 1, 3);
      this.tableLayoutPanelMain.Controls.Add(this.labelFindAllCount, 3, 5);
      this.tableLayoutPanelMain.Dock = DockStyle.Fill;
      this.tableLayoutPanelMain.Location = new Point(0, 0);
      this.tableLayoutPanelMain.Margin = new Padding(0);
      this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
      this.tableLayoutPanelMain.Padding = new Padding(10);
      this.tableLayoutPanelMain.RowCount = 8;
      this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 5F));
      this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
      this.tableLayoutPanelMain.Size = new Size(472, 231);
      this.tableLayoutPanelMain.TabIndex = 0;
      // 
      // labelFind
      // 
      this.labelFind.Anchor = AnchorStyles.Left;
      this.labelFind.AutoSize = true;
      this.labelFind.Location = new Point(13, 17);
      this.labelFind.Name = "labelFind";
      this.labelFind.Size = new Size(30, 13);
      this.labelFind.TabIndex = 0;
      this.labelFind.Text = "Fi&nd:";
      // 
      // listViewRanges
      // 
      this.listViewRanges.Activation = ItemActivation.OneClick;
      this.listViewRanges.Columns.AddRange(new ColumnHeader[] {
        this.columnHeader1,
        this.columnHeader2,
        this.columnHeader3,
        this.columnHeader4,
        this.columnHeader5,
        this.columnHeader6});
      this.tableLayoutPanelMain.SetColumnSpan(this.listViewRanges, 6);
      this.listViewRanges.Dock = DockStyle.Fill;
      this.listViewRanges.FullRowSelect = true;
      this.listViewRanges.HeaderStyle = ColumnHeaderStyle.Nonclickable;
      this.listViewRanges.Location = new Point(13, 161);
      this.listViewRanges.MultiSelect = false;
      this.listViewRanges.Name = "listViewRanges";
      this.listViewRanges.Size = new Size(446, 57);
      this.listViewRanges.TabIndex = 12;
      this.listViewRanges.UseCompatibleStateImageBehavior = false;
      this.listViewRanges.View = View.Details;
      this.listViewRanges.VirtualMode = true;
      this.listViewRanges.CacheVirtualItems += new CacheVirtualItemsEventHandler(this.listViewRanges_CacheVirtualItems);
      this.listViewRanges.ItemSelectionChanged += new ListViewItemSelectionChangedEventHandler(this.listViewRanges_ItemSelectionChanged);
      this.listViewRanges.RetrieveVirtualItem += new RetrieveVirtualItemEventHandler(this.listViewRanges_RetrieveVirtualItem);
      // 
      // columnHeader1
      // 
      this.columnHeader1.Text = "Book";
      this.columnHeader1.Width = 70;
      // 
      // columnHeader2
      // 
      this.columnHeader2.Text = "Sheet";
      this.columnHeader2.Width = 70;
      // 
      // columnHeader3
      // 
      this.columnHeader3.Text = "Name";
      this.columnHeader3.Width = 75;
      // 
      // columnHeader4
      // 
      this.columnHeader4.Text = "Address";
      this.columnHeader4.Width = 75;
      // 
      // columnHeader5
      // 
      this.columnHeader5.Text = "Value";
      this.columnHeader5.Width = 75;
      // 
      // columnHeader6
      // 
      this.columnHeader6.Text = "Formula";
      this.columnHeader6.Width = 75;
      // 
      // tableLayoutPanelButtons
      // 
      this.tableLayoutPanelButtons.AutoSize = true;
      this.tableLayoutPanelButtons.AutoSizeMode = AutoSizeMode.GrowAndShrink;
      this.tableLayoutPanelButtons.ColumnCount = 1;
      this.tableLayoutPanelButtons.ColumnStyles.Add(new ColumnStyle());
      this.tableLayoutPanelButtons.Controls.Add(this.buttonReplace, 0, 2);
      this.tableLayoutPanelButtons.Controls.Add(this.buttonFindNext, 0, 0);
      this.tableLayoutPanelButtons.Controls.Add(this.buttonFindAll, 0, 1);
      this.tableLayoutPanelButtons.Controls.Add(this.buttonReplaceAll, 0, 3);
      this.tableLayoutPanelButtons.Controls.Add(this.buttonClose, 0, 4);
      this.tableLayoutPanelButtons.Location = new Point(381, 10);
      this.tableLayoutPanelButtons.Margin = new Padding(3, 0, 0, 3);
      this.tableLayoutPanelButtons.Name = "tableLayoutPanelButtons";
      this.tableLayoutPanelButtons.RowCount = 5;
      this.tableLayoutPanelMain.SetRowSpan(this.tableLayoutPanelButtons, 7);
      this.tableLayoutPanelButtons.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelButtons.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelButtons.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelButtons.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelButtons.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelButtons.RowStyles.Add(new RowStyle(SizeType.Absolute, 20F));
      this.tableLayoutPanelButtons.RowStyles.Add(new RowStyle(SizeType.Absolute, 20F));
      this.tableLayoutPanelButtons.Size = new Size(81, 145);
      this.tableLayoutPanelButtons.TabIndex = 11;
      // 
      // buttonReplace
      // 
      this.buttonReplace.AutoSize = true;
      this.buttonReplace.AutoSizeMode = AutoSizeMode.GrowAndShrink;
      this.buttonReplace.Location = new Point(3, 61);
      this.buttonReplace.MinimumSize = new Size(75, 0);
      this.buttonReplace.Name = "buttonReplace";
      this.buttonReplace.Size = new Size(75, 23);
      this.buttonReplace.TabIndex = 2;
      this.buttonReplace.Text = "&Replace";
      this.buttonReplace.UseVisualStyleBackColor = true;
      this.buttonReplace.Click += new EventHandler(this.Replace_Click);
      // 
      // buttonFindNext
      // 
      this.buttonFindNext.AutoSize = true;
      this.buttonFindNext.AutoSizeMode = AutoSizeMode.GrowAndShrink;
      this.buttonFindNext.Location = new Point(3, 3);
      this.buttonFindNext.MinimumSize = new Size(75, 0);
      this.buttonFindNext.Name = "buttonFindNext";
      this.buttonFindNext.Size = new Size(75, 23);
      this.buttonFindNext.TabIndex = 0;
      this.buttonFindNext.Text = "&Find Next";
      this.buttonFindNext.UseVisualStyleBackColor = true;
      this.buttonFindNext.Click += new EventHandler(this.FindNext_Click);
      // 
      // buttonFindAll
      // 
      this.buttonFindAll.AutoSize = true;
      this.buttonFindAll.AutoSizeMode = AutoSizeMode.GrowAndShrink;
      this.buttonFindAll.Location = new Point(3, 32);
      this.buttonFindAll.MinimumSize = new Size(75, 0);
      this.buttonFindAll.Name = "buttonFindAll";
      this.buttonFindAll.Size = new Size(75, 23);
      this.buttonFindAll.TabIndex = 1;
      this.buttonFindAll.Text = "F&ind All";
      this.buttonFindAll.UseVisualStyleBackColor = true;
      this.buttonFindAll.Click += new EventHandler(this.FindAll_Click);
      // 
      // buttonReplaceAll
      // 
      this.buttonReplaceAll.AutoSize = true;
      this.buttonReplaceAll.AutoSizeMode = AutoSizeMode.GrowAndShrink;
      this.buttonReplaceAll.Location = new Point(3, 90);
      this.buttonReplaceAll.MinimumSize = new Size(75, 0);
      this.buttonReplaceAll.Name = "buttonReplaceAll";
      this.buttonReplaceAll.Size = new Size(75, 23);
      this.buttonReplaceAll.TabIndex = 3;
      this.buttonReplaceAll.Text = "Replace &All";
      this.buttonReplaceAll.UseVisualStyleBackColor = true;
      this.buttonReplaceAll.Click += new EventHandler(this.ReplaceAll_Click);
      // 
      // buttonClose
      // 
      this.buttonClose.AutoSize = true;
      this.buttonClose.AutoSizeMode = AutoSizeMode.GrowAndShrink;
      this.buttonClose.DialogResult = DialogResult.Cancel;
      this.buttonClose.Location = new Point(3, 119);
      this.buttonClose.MinimumSize = new Size(75, 0);
      this.buttonClose.Name = "buttonClose";
      this.buttonClose.Size = new Size(75, 23);
      this.buttonClose.TabIndex = 4;
      this.buttonClose.Text = "Close";
      this.buttonClose.UseVisualStyleBackColor = true;
      this.buttonClose.Click += new EventHandler(this.Close_Click);
      // 
      // labelReplace
      // 
      this.labelReplace.Anchor = AnchorStyles.Left;
      this.labelReplace.AutoSize = true;
      this.labelReplace.Location = new Point(13, 44);
      this.labelReplace.Name = "labelReplace";
      this.labelReplace.Size = new Size(50, 13);
      this.labelReplace.TabIndex = 2;
      this.labelReplace.Text = "R&eplace:";
      // 
      // comboBoxFind
      // 
      this.comboBoxFind.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
      this.tableLayoutPanelMain.SetColumnSpan(this.comboBoxFind, 3);
      this.comboBoxFind.FormattingEnabled = true;
      this.comboBoxFind.Location = new Point(69, 13);
      this.comboBoxFind.MaxDropDownItems = 10;
      this.comboBoxFind.Name = "comboBoxFind";
      this.comboBoxFind.Size = new Size(296, 21);
      this.comboBoxFind.TabIndex = 1;
      this.comboBoxFind.TextChanged += new EventHandler(this.TextValueChanged);
      // 
      // comboBoxReplace
      // 
      this.comboBoxReplace.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
      this.tableLayoutPanelMain.SetColumnSpan(this.comboBoxReplace, 3);
      this.comboBoxReplace.FormattingEnabled = true;
      this.comboBoxReplace.Location = new Point(69, 40);
      this.comboBoxReplace.MaxDropDownItems = 10;
      this.comboBoxReplace.Name = "comboBoxReplace";
      this.comboBoxReplace.Size = new Size(296, 21);
      this.comboBoxReplace.TabIndex = 3;
      this.comboBoxReplace.TextChanged += new EventHandler(this.TextValueChanged);
      // 
      // tableLayoutPanelOptions
      // 
      this.tableLayoutPanelOptions.AutoSize = true;
      this.tableLayoutPanelOptions.AutoSizeMode = AutoSizeMode.GrowAndShrink;
      this.tableLayoutPanelOptions.ColumnCount = 1;
      this.tableLayoutPanelOptions.ColumnStyles.Add(new ColumnStyle());
      this.tableLayoutPanelOptions.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20F));
      this.tableLayoutPanelOptions.Controls.Add(this.checkBoxEntireCells, 0, 1);
      this.tableLayoutPanelOptions.Controls.Add(this.checkBoxCaseSensitive, 0, 0);
      this.tableLayoutPanelOptions.Location = new Point(206, 72);
      this.tableLayoutPanelOptions.Name = "tableLayoutPanelOptions";
      this.tableLayoutPanelOptions.RowCount = 2;
      this.tableLayoutPanelMain.SetRowSpan(this.tableLayoutPanelOptions, 2);
      this.tableLayoutPanelOptions.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelOptions.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelOptions.Size = new Size(137, 46);
      this.tableLayoutPanelOptions.TabIndex = 10;
      // 
      // checkBoxEntireCells
      // 
      this.checkBoxEntireCells.AutoSize = true;
      this.checkBoxEntireCells.Location = new Point(3, 26);
      this.checkBoxEntireCells.Name = "checkBoxEntireCells";
      this.checkBoxEntireCells.Size = new Size(131, 17);
      this.checkBoxEntireCells.TabIndex = 1;
      this.checkBoxEntireCells.Text = "Match entire cells &only";
      this.checkBoxEntireCells.UseVisualStyleBackColor = true;
      this.checkBoxEntireCells.CheckedChanged += new EventHandler(this.CheckedChanged);
      // 
      // checkBoxCaseSensitive
      // 
      this.checkBoxCaseSensitive.AutoSize = true;
      this.checkBoxCaseSensitive.Location = new Point(3, 3);
      this.checkBoxCaseSensitive.Name = "checkBoxCaseSensitive";
      this.checkBoxCaseSensitive.Size = new Size(82, 17);
      this.checkBoxCaseSensitive.TabIndex = 0;
      this.checkBoxCaseSensitive.Text = "Match &case";
      this.checkBoxCaseSensitive.UseVisualStyleBackColor = true;
      this.checkBoxCaseSensitive.CheckedChanged += new EventHandler(this.CheckedChanged);
      // 
      // labelSearchOrder
      // 
      this.labelSearchOrder.Anchor = AnchorStyles.Left;
      this.labelSearchOrder.AutoSize = true;
      this.labelSearchOrder.Location = new Point(13, 130);
      this.labelSearchOrder.Name = "labelSearchOrder";
      this.labelSearchOrder.Size = new Size(44, 13);
      this.labelSearchOrder.TabIndex = 8;
      this.labelSearchOrder.Text = "&Search:";
      // 
      // comboBoxSearchOrder
      // 
      this.comboBoxSearchOrder.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
      this.comboBoxSearchOrder.DropDownStyle = ComboBoxStyle.DropDownList;
      this.comboBoxSearchOrder.FormattingEnabled = true;
      this.comboBoxSearchOrder.Items.AddRange(new object[] {
        "By Rows",
        "By Columns"});
      this.comboBoxSearchOrder.Location = new Point(69, 126);
      this.comboBoxSearchOrder.Name = "comboBoxSearchOrder";
      this.comboBoxSearchOrder.Size = new Size(121, 21);
      this.comboBoxSearchOrder.TabIndex = 9;
      this.comboBoxSearchOrder.TextChanged += new EventHandler(this.TextValueChanged);
      // 
      // labelLookIn
      // 
      this.labelLookIn.Anchor = AnchorStyles.Left;
      this.labelLookIn.AutoSize = true;
      this.labelLookIn.Location = new Point(13, 103);
      this.labelLookIn.Name = "labelLookIn";
      this.labelLookIn.Size = new Size(45, 13);
      this.labelLookIn.TabIndex = 6;
      this.labelLookIn.Text = "&Look in:";
      // 
      // comboBoxLookIn
      // 
      this.comboBoxLookIn.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
      this.comboBoxLookIn.DropDownStyle = ComboBoxStyle.DropDownList;
      this.comboBoxLookIn.FormattingEnabled = true;
      this.comboBoxLookIn.Items.AddRange(new object[] {
        "Formulas",
        "Values"});
      this.comboBoxLookIn.Location = new Point(69, 99);
      this.comboBoxLookIn.Name = "comboBoxLookIn";
      this.comboBoxLookIn.Size = new Size(121, 21);
      this.comboBoxLookIn.TabIndex = 7;
      this.comboBoxLookIn.TextChanged += new EventHandler(this.TextValueChanged);
      // 
      // labelWithin
      // 
      this.labelWithin.Anchor = AnchorStyles.Left;
      this.labelWithin.AutoSize = true;
      this.labelWithin.Location = new Point(13, 76);
      this.labelWithin.Name = "labelWithin";
      this.labelWithin.Size = new Size(40, 13);
      this.labelWithin.TabIndex = 4;
      this.labelWithin.Text = "Wit&hin:";
      // 
      // comboBoxWithin
      // 
      this.comboBoxWithin.DropDownStyle = ComboBoxStyle.DropDownList;
      this.comboBoxWithin.FormattingEnabled = true;
      this.comboBoxWithin.Items.AddRange(new object[] {
        "Sheet",
        "Workbook",
        "All Workbooks"});
      this.comboBoxWithin.Location = new Point(69, 72);
      this.comboBoxWithin.Name = "comboBoxWithin";
      this.comboBoxWithin.Size = new Size(121, 21);
      this.comboBoxWithin.TabIndex = 5;
      this.comboBoxWithin.TextChanged += new EventHandler(this.TextValueChanged);
      // 
      // labelFindAllCount
      // 
      this.labelFindAllCount.Anchor = AnchorStyles.Left;
      this.labelFindAllCount.AutoSize = true;
      this.labelFindAllCount.Location = new Point(206, 130);
      this.labelFindAllCount.Name = "labelFindAllCount";
      this.labelFindAllCount.Size = new Size(70, 13);
      this.labelFindAllCount.TabIndex = 13;
      this.labelFindAllCount.Text = "Find all count";
      this.labelFindAllCount.Visible = false;
      // 
      // FindReplaceDialog
      // 
      this.AcceptButton = this.buttonFindNext;
      this.AutoScaleDimensions = new SizeF(6F, 13F);
      this.AutoScaleMode = AutoScaleMode.Font;
      this.CancelButton = this.buttonClose;
      this.ClientSize = new Size(472, 231);
      this.Controls.Add(this.tableLayoutPanelMain);
      this.DataBindings.Add(new Binding("Location", Settings.Default, "FindReplaceDialogLocation", true, DataSourceUpdateMode.OnPropertyChanged));
      this.Location = Settings.Default.FindReplaceDialogLocation;
      this.Margin = new Padding(2);
      this.MaximizeBox = false;
      this.MinimizeBox = false;
      this.MinimumSize = new Size(240, 75);
      this.Name = "FindReplaceDialog";
      this.ShowIcon = false;
      this.ShowInTaskbar = false;
      this.SizeGripStyle = SizeGripStyle.Show;
      this.StartPosition = FormStartPosition.Manual;
      this.Text = "Find and Replace";
      this.tableLayoutPanelMain.ResumeLayout(false);
      this.tableLayoutPanelMain.PerformLayout();
      this.tableLayoutPanelButtons.ResumeLayout(false);
      this.tableLayoutPanelButtons.PerformLayout();
      this.tableLayoutPanelOptions.ResumeLayout(false);
      this.tableLayoutPanelOptions.PerformLayout();
      this.ResumeLayout(false);
    }

    #endregion

    #region Inner Classes

    /// <summary>
    /// Holds the search inputs for one Find All run and the RangeItems it finds. Init sets the
    /// inputs, Find fills ListRanges and FirstRange, and ClearAfterFind releases the inputs while
    /// the list view keeps reading ListRanges.
    /// </summary>
    private class FindAll
    {
      #region Constructor

      /// <summary>
      /// Starts with an empty match list; the search inputs stay unset until Init.
      /// </summary>
      internal FindAll(BackgroundWorker worker)
      {
        _worker = worker;
        _listRanges = new List<RangeItem>();
      }

      #endregion

      #region Properties

      /// <summary>
      /// The first match of the first search range that had any match; null when nothing matched.
      /// </summary>
      internal SpreadsheetGear.IRange FirstRange { get { return _firstRange; } }
      internal List<RangeItem> ListRanges { get { return _listRanges; } }

      #endregion

      #region Internal Methods

      /// <summary>
      /// Releases the search inputs after a Find; must be called once per Find, since _searchRanges
      /// is null afterwards.
      /// </summary>
      internal void ClearAfterFind()
      {
        _firstRange = null;
        _searchRanges.Clear();
        _searchRanges = null;
      }

      /// <summary>
      /// Removes all matches; the list view's VirtualListSize must then be synced to 0.
      /// </summary>
      internal void Clear()
      {
        _listRanges.Clear();
      }

      /// <summary>
      /// Keeps the matches but drops every cached row, so the text is rebuilt from current workbook
      /// and sheet names.
      /// </summary>
      internal void ClearListViewItems()
      {
        int i = _listRanges.Count;
        while (i-- > 0)
          _listRanges[i].ClearListViewItem();
      }

      /// <summary>
      /// Returns null for an index at or past the match count.
      /// </summary>
      internal ListViewItem GetListViewItem(int index)
      {
        return _listRanges.Count > index ? _listRanges[index].ListViewItem : null;
      }

      /// <summary>
      /// Returns the match's cell, or null for an index at or past the match count.
      /// </summary>
      internal SpreadsheetGear.IRange GetRange(int index)
      {
        return _listRanges.Count > index ? _listRanges[index].Range : null;
      }

      /// <summary>
      /// Resets the matches and first range and stores the inputs Find will use.
      /// </summary>
      internal void Init(List<SpreadsheetGear.IRange> searchRanges, string text, Within within, SpreadsheetGear.FindLookIn lookIn, SpreadsheetGear.LookAt lookAt, SpreadsheetGear.SearchOrder searchOrder, bool caseSensitive)
      {
        _listRanges.Clear();
        _firstRange = null;
        _searchRanges = searchRanges;
        _text = text;
        _within = within;
        _lookIn = lookIn;
        _lookAt = lookAt;
        _searchOrder = searchOrder;
        _caseSensitive = caseSensitive;
      }

      /// <summary>
      /// Holds the lock of the first range's workbook set for the whole loop, because the search
      /// gathers cells across every range. Each search range is searched from its start, and its
      /// matches are appended in order. FirstRange keeps the first match found overall.
      /// </summary>
      internal void Find()
      {
        // NOTE: Since the core gathers ranges across all ranges we need to lock all of the workbooksets involved
        // to the same thread.  We will pick the WorkbookSet from the first range.
        if (_searchRanges.Count > 0)
          _searchRanges[0].WorkbookSet.GetLock();
        try
        {
          _firstRange = null;
          _lastTime = DateTime.Now;
          for (int i = 0; i < _searchRanges.Count; i++)
          {
            SpreadsheetGear.IRange searchRange = _searchRanges[i];
            SpreadsheetGear.IRange afterRange = RangeUtil.GetLastCell(searchRange);
            SpreadsheetGear.IRange range = Find(searchRange, afterRange);
            if (range != null && _firstRange == null)
              _firstRange = range;
          }
        }
        finally
        {
          // NOTE: Since the core gathers ranges across all ranges we need to lock all of the workbooksets involved
          // to the same thread.  We will pick the WorkbookSet from the first range.
          if (_searchRanges.Count > 0)
            _searchRanges[0].WorkbookSet.ReleaseLock();
        }
      }

      #endregion

      #region Private Methods

      /// <summary>
      /// Follows Find's wrap-around until it comes back to the first match. Example: matches at A2
      /// and C5 give A2 (added), C5 (added), then A2 again, which stops the loop with [A2, C5].
      /// Returns the first match, or null with nothing added.
      /// </summary>
      private SpreadsheetGear.IRange Find(SpreadsheetGear.IRange searchRange, SpreadsheetGear.IRange afterRange)
      {
        SpreadsheetGear.IRange ret = null;

        SpreadsheetGear.IRange nextRange = FindNext(searchRange, afterRange);
        if (nextRange != null)
        {
          ret = nextRange;
          do
          {
            // Stores only the sheet and the top-left row and column, not the found range object.
            _listRanges.Add(new RangeItem(nextRange.Worksheet, nextRange.Row, nextRange.Column));
            nextRange = FindNext(searchRange, nextRange);
          } while (!nextRange.Equals(ret));
        }
        return ret;
      }

      /// <summary>
      /// Uses the options stored by Init, always searching forward.
      /// </summary>
      private SpreadsheetGear.IRange FindNext(SpreadsheetGear.IRange searchRange, SpreadsheetGear.IRange afterRange)
      {
        return searchRange.Find(_text, afterRange, _lookIn, _lookAt, _searchOrder, SpreadsheetGear.SearchDirection.Next, _caseSensitive);
      }

      #endregion

      #region Private Fields

      BackgroundWorker _worker;

      string _text;
      bool _caseSensitive;
      Within _within;
      SpreadsheetGear.FindLookIn _lookIn;
      SpreadsheetGear.LookAt _lookAt;
      SpreadsheetGear.SearchOrder _searchOrder;
      SpreadsheetGear.IRange _firstRange;
      List<SpreadsheetGear.IRange> _searchRanges;
      List<RangeItem> _listRanges;

      DateTime _lastTime;
      #endregion
    }

    /// <summary>
    /// One Find All match, kept as a sheet and cell position, with its list view row built only
    /// when first asked for.
    /// </summary>
    private class RangeItem
    {
      #region Constructor
      internal RangeItem(SpreadsheetGear.IWorksheet worksheet, int row, int col)
      {
        _worksheet = worksheet;
        _row = row;
        _col = col;
      }
      #endregion

      #region Properties

      /// <summary>
      /// Built on first access and cached until ClearListViewItem. The six subitems follow the
      /// column order: Book, Sheet, Name, Address, Value (displayed text) and Formula. Name and
      /// Formula are empty when the cell has no name or no formula.
      /// </summary>
      internal ListViewItem ListViewItem
      {
        get
        {
          if (_item == null)
          {
            SpreadsheetGear.IRange range = this.Range;
            String[] subItems = new String[6];
            subItems[0] = _worksheet.Workbook.Name;
            subItems[1] = _worksheet.Name;
            SpreadsheetGear.IName name = range.Name;
            subItems[2] = name != null ? name.Name : "";
            subItems[3] = range.Address;
            string text = range.Text;
            subItems[4] = text != null ? text : "";
            subItems[5] = range.HasFormula ? range.Formula : "";
            _item = new ListViewItem(subItems);
          }
          return _item;
        }
      }

      /// <summary>
      /// Rebuilt from the sheet's cells on every access, so it reflects the cell at that position
      /// now.
      /// </summary>
      internal SpreadsheetGear.IRange Range { get { return _worksheet.Cells[_row, _col]; } }
      internal SpreadsheetGear.IWorksheet Worksheet { get { return _worksheet; } }

      #endregion

      #region Internal Methods

      /// <summary>
      /// Forces the next ListViewItem access to rebuild the row text.
      /// </summary>
      internal void ClearListViewItem()
      {
        _item = null;
      }

      #endregion

      #region Private Fields

      SpreadsheetGear.IWorksheet _worksheet;
      ListViewItem _item;
      int _row;
      int _col;

      #endregion
    }
    #endregion
  }
}

/*
 * Defines the undoable workbook-level actions: defined names, custom document properties, new
 * sheets, closing, saving, protection and the precision-as-displayed setting. Each action is a
 * nested subclass of WorkbookCommand that holds its inputs from construction. Most do their work
 * in a synchronous Execute override. The two that need user confirmation or a password override
 * DoWorkAsync instead. Commands reporting Full undo support record their prior state, either at
 * construction or during Execute, so that Undo can restore it.
 */
using System;
using System.Threading.Tasks;
using SpreadsheetGear;
using SpreadsheetGear.Charts;
using SpreadsheetGear.Commands;

abstract class WorkbookCommand : Command
{
  internal WorkbookCommand(IWorkbook workbook) : base(workbook) { }
  /// <summary>
  /// Shortcut to the inherited UIManager, used by ProtectWorkbookCommand to show password dialogs.
  /// </summary>
  internal UIManagerImpl UM { get { return this.UIManager; } }

  #region Command sub-classes

  #region AddDefinedNameCommand

  /// <summary>
  /// Adds a defined name with a generated unique name to the given names collection. The name
  /// refers to the range when one is given, and to a string literal formula otherwise.
  /// </summary>
  internal class AddDefinedNameCommand : WorkbookCommand
  {
    private SpreadsheetGear.INames names;
    /// <summary>
    /// Receives the created name, but the command reports no undo support.
    /// </summary>
    private SpreadsheetGear.IName addedName;
    private SpreadsheetGear.IRange range;

    internal AddDefinedNameCommand(SpreadsheetGear.IWorkbook workbook, SpreadsheetGear.INames names, SpreadsheetGear.IRange range) : base(workbook)
    {
      this.names = names;
      this.range = range;
    }

    public override string DisplayText { get { return "Add Defined Name"; } }
    public override CommandUndoSupport UndoSupport { get { return CommandUndoSupport.None; } }

    protected override bool Execute()
    {
      string reFormula;
      if (this.range != null)
        reFormula = "=" + SSUtil.GetRangeAddress(this.range);
      else
        reFormula = "=\"name\"";
      // The second argument is true whenever the target collection is not the workbook's own Names
      // object, so a different collection gets a different naming rule.
      string substring = SSUtil.GetNewDefinedName(this.names, !this.IsWorkbookNames());
      this.addedName = this.names.Add(substring, reFormula);
      return true;
    }

    private bool IsWorkbookNames()
    {
      // The operands are interfaces, so this is a reference comparison. It is true only when the
      // command targets the very same object the workbook exposes as Names.
      return this.Workbook.Names == this.names;
    }
  }

  #endregion

  #region AddCustomDocumentPropertyCommand

  internal class AddCustomDocumentPropertyCommand : WorkbookCommand
  {
    readonly string name;
    readonly object value;
    private SpreadsheetGear.IDocumentProperty property;

    internal AddCustomDocumentPropertyCommand(SpreadsheetGear.IWorkbook workbook, string name, object value) : base(workbook)
    {
      // A null or empty name is replaced here, once, so a redo of Execute adds the property under
      // the same generated name.
      if (string.IsNullOrEmpty(name))
        name = ((CustomDocumentPropertiesImpl)workbook.CustomDocumentProperties).GetUniqueName();
      this.name = name;
      this.value = value;
    }

    public override string DisplayText { get { return "Add Custom Document Property"; } }
    public override CommandUndoSupport UndoSupport { get { return CommandUndoSupport.Full; } }

    protected override bool Execute()
    {
      // The returned property is kept so Undo can delete exactly the item this command created.
      this.property = this.Workbook.CustomDocumentProperties.Add(this.name, this.value);
      return true;
    }

    protected override bool Undo()
    {
      // The field is cleared after deleting, so a repeated Undo, or an Undo without a prior
      // Execute, does nothing and still returns true.
      if (this.property != null)
      {
        this.property.Delete();
        this.property = null;
      }
      return true;
    }
  }

  #endregion

  #region AddChartSheetCommand

  internal class AddChartSheetCommand : WorkbookCommand
  {
    IChartSheet chartSheet;
    ISheet beforeSheet;
    SpreadsheetGear.IRange sourceRange;
    ChartType chartType;

    internal AddChartSheetCommand(SpreadsheetGear.IWorkbook workbook, ISheet beforeSheet, SpreadsheetGear.IRange sourceRange, ChartType chartType) : base(workbook)
    {
      this.beforeSheet = beforeSheet;
      this.sourceRange = sourceRange;
      this.chartType = chartType;
    }

    public override string DisplayText { get { return "Add Chart Sheet"; } }
    public override CommandUndoSupport UndoSupport { get { return CommandUndoSupport.Ignore; } }

    /// <summary>
    /// The source range is checked before the chart sheet is created, so an exception thrown by the
    /// check leaves no chart sheet behind.
    /// </summary>
    protected override bool Execute()
    {
      ChartUtil.CheckSourceRange(this.sourceRange);

      this.chartSheet = this.beforeSheet != null ? this.Workbook.ChartSheets.AddBefore(this.beforeSheet) : this.Workbook.ChartSheets.Add();

      IChart chart = this.chartSheet.Chart;
      chart.ChartType = this.chartType;
      // The series are laid out along the longer dimension. For example, a 10-row by 3-column
      // range plots by columns, giving three series. A 3-by-3 range is not taller than wide, so it
      // plots by rows.
      var columns =
        sourceRange.RowCount > sourceRange.ColumnCount
        ? RowCol.Columns
        : RowCol.Rows;
      chart.SetSourceData(this.sourceRange, columns);
      return true;
    }
  }

  #endregion

  #region AddWorksheetCommand

  internal class AddWorksheetCommand : WorkbookCommand
  {
    IWorksheet worksheet;
    ISheet beforeSheet;

    internal AddWorksheetCommand(SpreadsheetGear.IWorkbook workbook, ISheet beforeSheet) : base(workbook)
    {
      this.beforeSheet = beforeSheet;
    }

    public override string DisplayText { get { return "Add Worksheet"; } }
    public override CommandUndoSupport UndoSupport { get { return CommandUndoSupport.Ignore; } }

    protected override bool Execute()
    {
      // A null beforeSheet appends the worksheet through Add. Otherwise the new sheet is inserted
      // ahead of the given sheet.
      this.worksheet = this.beforeSheet != null ? this.Workbook.Worksheets.AddBefore(this.beforeSheet) : this.Workbook.Worksheets.Add();
      return true;
    }
  }

  #endregion

  #region CloseWorkbookCommand

  internal class CloseWorkbookCommand : WorkbookCommand
  {
    internal CloseWorkbookCommand(SpreadsheetGear.IWorkbook workbook) : base(workbook) { }

    public override string DisplayText { get { return "Close Workbook"; } }
    public override CommandUndoSupport UndoSupport { get { return CommandUndoSupport.None; } }

    protected override bool Execute()
    {
      this.Workbook.Close();

      // Success is judged afterward: the command reports true only if the workbook is no longer
      // listed in the workbook set after Close.
      return !WorkbookSet.GetWorkbooks().Contains(this.WorkbookImpl);
    }
  }

  #endregion

  #region DeleteDefinedNameCommand

  internal class DeleteDefinedNameCommand : WorkbookCommand
  {
    private SpreadsheetGear.IName name;

    internal DeleteDefinedNameCommand(SpreadsheetGear.IWorkbook workbook, SpreadsheetGear.IName name) : base(workbook)
    {
      this.name = name;
    }

    public override string DisplayText { get { return "Delete Defined Name"; } }
    public override CommandUndoSupport UndoSupport { get { return CommandUndoSupport.None; } }

    protected override bool Execute()
    {
      this.name.Delete();
      return true;
    }
  }

  #endregion

  #region DeleteCustomDocumentPropertyCommand

  internal class DeleteCustomDocumentPropertyCommand : WorkbookCommand
  {
    readonly CustomDocumentPropertiesImpl properties;
    readonly DocumentPropertyImpl property;
    /// <summary>
    /// Position of the property captured at construction, before Execute removes it, so Undo can
    /// put it back in its original slot.
    /// </summary>
    readonly int index;

    internal DeleteCustomDocumentPropertyCommand(SpreadsheetGear.IWorkbook workbook, SpreadsheetGear.IDocumentProperty property) : base(workbook)
    {
      this.properties = (CustomDocumentPropertiesImpl)workbook.CustomDocumentProperties;
      this.property = (DocumentPropertyImpl)property;
      // This must run before Delete. Once the property is removed, IndexOf can no longer find its
      // position.
      this.index = this.properties.IndexOf(this.property);
    }

    public override string DisplayText { get { return "Delete Custom Document Property"; } }
    public override CommandUndoSupport UndoSupport { get { return CommandUndoSupport.Full; } }

    protected override bool Execute()
    {
      ((SpreadsheetGear.IDocumentProperty)this.property).Delete();
      return true;
    }

    protected override bool Undo()
    {
      // The same property object is reinserted rather than a copy, so references held elsewhere to
      // it stay valid after undo.
      this.properties.Insert(this.property, this.index);
      return true;
    }
  }

  #endregion

  #region ChangeDocumentPropertyValueCommand

  internal class ChangeDocumentPropertyValueCommand : WorkbookCommand
  {
    readonly SpreadsheetGear.IDocumentProperty property;
    readonly object newValue;
    readonly object oldValue;

    internal ChangeDocumentPropertyValueCommand(SpreadsheetGear.IWorkbook workbook, SpreadsheetGear.IDocumentProperty property, object value) : base(workbook)
    {
      this.property = property;
      // An empty string is stored as null, so clearing a value in the editor sets the property to
      // null rather than to "".
      this.newValue = string.Empty.Equals(value) ? null : value;
      // The old value is read at construction, not at Execute, so Undo restores the value the
      // property had when the command was created.
      this.oldValue = property.Value;
    }

    public override string DisplayText { get { return this.property.Name + " Value Change"; } }
    public override CommandUndoSupport UndoSupport { get { return CommandUndoSupport.Full; } }

    protected override bool Execute()
    {
      this.property.Value = this.newValue;
      return true;
    }

    protected override bool Undo()
    {
      this.property.Value = this.oldValue;
      return true;
    }
  }

  #endregion

  #region ChangeDocumentPropertyRawValueCommand

  /// <summary>
  /// Same as ChangeDocumentPropertyValueCommand, except the new value is stored as given, so an
  /// empty string is kept rather than turned into null.
  /// </summary>
  internal class ChangeDocumentPropertyRawValueCommand : WorkbookCommand
  {
    readonly SpreadsheetGear.IDocumentProperty property;
    readonly object newValue;
    readonly object oldValue;

    internal ChangeDocumentPropertyRawValueCommand(SpreadsheetGear.IWorkbook workbook, SpreadsheetGear.IDocumentProperty property, object value) : base(workbook)
    {
      this.property = property;
      this.oldValue = property.Value;
      this.newValue = value;
    }

    public override string DisplayText { get { return this.property.Name + " Value Change"; } }
    public override CommandUndoSupport UndoSupport { get { return CommandUndoSupport.Full; } }

    protected override bool Execute()
    {
      this.property.Value = this.newValue;
      return true;
    }

    protected override bool Undo()
    {
      this.property.Value = this.oldValue;
      return true;
    }
  }

  #endregion

  #region PrecisionAsDisplayedCommand

  internal class PrecisionAsDisplayedCommand : WorkbookCommand
  {
    bool precisionAsDisplayed;

    internal PrecisionAsDisplayedCommand(SpreadsheetGear.IWorkbook workbook, bool precisionAsDisplayed) : base(workbook)
    {
      this.precisionAsDisplayed = precisionAsDisplayed;
    }

    public override string DisplayText { get { return "Precision As Displayed"; } }
    public override CommandUndoSupport UndoSupport { get { return CommandUndoSupport.Ignore; } }

    /// <summary>
    /// A warning is shown only when turning the setting on while it is currently off. Turning it
    /// off, or re-applying the current state, goes straight to the assignment.
    /// </summary>
    internal override async Task<bool> DoWorkAsync(UIJob uiJob, bool redo)
    {
      if (this.precisionAsDisplayed && !this.Workbook.PrecisionAsDisplayed)
      {
        ConfirmationResult result = await JobTaskHelper.Track(uiJob, this.ShowConfirmationWithEventAsync(uiJob, "Precision as displayed will cause data to permanently lose accuracy.", ConfirmationOptions.None));
        if (result != ConfirmationResult.Yes)
        {
          return false;
        }
      }

      // The assignment runs through WorkbookSet.InvokeAsync rather than directly on this async
      // path. Its returned value is ignored, and the method reports true once it completes.
      await JobTaskHelper.Track(uiJob, this.WorkbookSet.InvokeAsync<bool>(uiJob, this.ApplyPrecisionAsDisplayed));
      return true;
    }

    private bool ApplyPrecisionAsDisplayed()
    {
      // An assignment expression yields the assigned value, so this returns the requested setting,
      // not a success flag.
      return this.Workbook.PrecisionAsDisplayed = this.precisionAsDisplayed;
    }
  }

  #endregion

  #region ProtectWorkbookCommand

  internal class ProtectWorkbookCommand : WorkbookCommand
  {
    object owner;
    bool protectStructure;
    bool protectWindows;

    internal ProtectWorkbookCommand(SpreadsheetGear.IWorkbook workbook, object owner, bool protectStructure, bool protectWindows) : base(workbook)
    {
      this.owner = owner;
      this.protectStructure = protectStructure;
      this.protectWindows = protectWindows;
    }

    public override string DisplayText { get { return "Protect Workbook"; } }
    public override CommandUndoSupport UndoSupport { get { return CommandUndoSupport.None; } }

    internal override async Task<bool> DoWorkAsync(UIJob uiJob, bool redo)
    {
      // Work happens only when the structure flag must change. If only protectWindows differs from
      // the workbook, the method returns true without touching the workbook.
      if (this.Workbook.ProtectStructure != this.protectStructure)
      {
        if (this.protectStructure)
        {
          Tuple<ConfirmationResult, string> result = await this.UM.ShowPasswordDialogAsync(uiJob, this.owner, null, "&Password to unprotect workbook (optional):", true);
          ConfirmationResult reason = result.Item1;
          string password = result.Item2;
          if (reason != ConfirmationResult.Yes)
          {
            return false;
          }

          // A non-null password protects with that password. A null password from the optional
          // dialog sets both flags directly, with no password.
          if (password != null)
          {
            this.Workbook.Protect(password, this.protectStructure, this.protectWindows);
            return true;
          }

          this.Workbook.ProtectStructure = this.protectStructure;
          this.Workbook.ProtectWindows = this.protectWindows;
          return true;
        }

        bool shouldAskForPassword = false;
        try
        {
          // Clearing the flag directly succeeds when no password is set. An exception here is
          // taken as the signal that a password is required.
          this.Workbook.ProtectStructure = false;
        }
        catch (Exception)
        {
          shouldAskForPassword = true;
        }
        if (shouldAskForPassword)
        {
          // TryUnprotect is passed as the dialog's handler, so each password entered is tried
          // against the workbook. Only a Yes result counts as success.
          Tuple<ConfirmationResult, string> reason = await this.UM.ShowPasswordDialogAsync(uiJob, this.owner, new ExecuteAsyncHandler(this.TryUnprotect), "&Password to unprotect workbook:", false);
          if (reason.Item1 != ConfirmationResult.Yes)
          {
            return false;
          }
        }
      }
      return true;
    }

    /// <summary>
    /// A wrong password makes Unprotect throw. That is turned into e.Cancel = true instead of an
    /// exception, and the method always returns an already completed task.
    /// </summary>
    private Task TryUnprotect(UIJob uiJob, object sender, PasswordEventArgs e)
    {
      try
      {
        this.Workbook.Unprotect(e.GetPassword());
      }
      catch (Exception)
      {
        e.Cancel = true;
      }

      return JobTaskHelper.CompletedTask;
    }
  }

  #endregion

  #region RenameDefinedNameCommand

  internal class RenameDefinedNameCommand : WorkbookCommand
  {
    private SpreadsheetGear.IName name;
    private string newName;

    internal RenameDefinedNameCommand(SpreadsheetGear.IWorkbook workbook, SpreadsheetGear.IName name, string newName) : base(workbook)
    {
      this.name = name;
      this.newName = newName;
    }

    public override string DisplayText { get { return "Rename Defined Name"; } }
    public override CommandUndoSupport UndoSupport { get { return CommandUndoSupport.None; } }

    protected override bool Execute()
    {
      this.name.Name = this.newName;
      return true;
    }
  }

  #endregion

  #region RenameCustomDocumentPropertyCommand

  internal class RenameCustomDocumentPropertyCommand : WorkbookCommand
  {
    readonly SpreadsheetGear.IDocumentProperty property;
    readonly string newName;
    /// <summary>
    /// Captured at construction so Undo can restore the name the property had when the command was
    /// created.
    /// </summary>
    readonly string oldName;

    internal RenameCustomDocumentPropertyCommand(SpreadsheetGear.IWorkbook workbook, SpreadsheetGear.IDocumentProperty property, string newName) : base(workbook)
    {
      this.property = property;
      this.oldName = property.Name;
      this.newName = newName;
    }

    public override string DisplayText { get { return "Rename Custom Document Property"; } }
    public override CommandUndoSupport UndoSupport { get { return CommandUndoSupport.Full; } }

    protected override bool Execute()
    {
      this.property.Name = this.newName;
      return true;
    }

    protected override bool Undo()
    {
      this.property.Name = this.oldName;
      return true;
    }

    /// <summary>
    /// Undo is valid only while the property still carries the name this command gave it. If it has
    /// since been renamed elsewhere, restoring oldName would overwrite that later change.
    /// </summary>
    internal override bool HasValidUndoState
    {
      get
      {
        return this.property.Name == this.newName;
      }
    }
  }

  #endregion

  #region SaveWorkbookCommand

  internal class SaveWorkbookCommand : WorkbookCommand
  {
    private FileFormat fileFormat;
    private string fileName;
    /// <summary>
    /// When true and a file name is given, Execute only runs the duplicate-file-name check and does
    /// not save.
    /// </summary>
    private bool checkOnly;

    internal SaveWorkbookCommand(SpreadsheetGear.IWorkbook workbook, FileFormat fileFormat, string fileName, bool checkOnly) : base(workbook)
    {
      this.fileFormat = fileFormat;
      this.fileName = fileName;
      this.checkOnly = checkOnly;
    }

    public override string DisplayText { get { return "Save Workbook"; } }
    public override CommandUndoSupport UndoSupport { get { return CommandUndoSupport.None; } }

    protected override bool Execute()
    {
      // A null file name means save to the workbook's current location with Save. Any non-null
      // name, including an empty one, goes through the SaveAs path.
      if (this.HasFileName())
      {
        SpreadsheetGear.IWorkbook workbook = SSUtil.FindWorkbook(WorkbookSet.GetWorkbooks(), this.fileName, false);
        // Another open workbook matching the target file name blocks the save. A match on this
        // workbook itself is allowed, so re-saving under its own name succeeds.
        if (workbook != null && workbook != this.Workbook)
          throw new Exception("A workbook with the same filename is already opened.  You must choose a different filename in order to save.");

        if (!this.checkOnly)
          this.Workbook.SaveAs(this.fileName, this.fileFormat);
      }
      else
        this.Workbook.Save();
      return true;
    }

    private bool HasFileName()
    {
      return this.fileName != null;
    }
  }

  #endregion

  #endregion
}

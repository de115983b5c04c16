/*
 * Decides whether spreadsheet commands are enabled and what their menu text says, and runs those
 * commands, all based on a SelectionValidator that describes the current selection. The query
 * methods take a validator from the caller and mostly forward to it, combining its answers with
 * the host's edit-mode flag. The async action methods fetch the active validator from the command
 * manager, build a Command from the selection, run it through ExecuteAsync and, when it succeeds,
 * usually select the new or changed shape. The dialog methods read the manager's ActiveValidator
 * synchronously and choose a chart, shape, range or worksheet dialog on the host. The ViewHost
 * given to the constructor is the only state.
 */
using SpreadsheetGear;
using SpreadsheetGear.Charts;
using SpreadsheetGear.Commands;
using SpreadsheetGear.Shapes;
using System;
using System.Threading.Tasks;

internal class SheetCommandHelper
{
  /// <summary>
  /// Set once in the constructor. CommandManager, CommandHost and IsEditing read through it on
  /// every access, so they always reflect what the host returns at call time.
  /// </summary>
  private ViewHost host;

  internal SheetCommandHelper(ViewHost viewHost) => host = viewHost;

  internal CommandManager CommandManager => this.Host.CommandManager;

  internal CommandHost CommandHost => this.Host.CommandHost;

  /// <summary>
  /// The host is cast to IEditModeState on each read, so a ViewHost that does not implement that
  /// interface throws InvalidCastException here.
  /// </summary>
  internal bool IsEditing => ((IEditModeState) this.Host).IsEditing;

  internal ViewHost Host => host;

  internal IChart GetChart(SelectionValidator validator) => validator.GetChart();

  /// <summary>
  /// False while a cell or text edit is in progress. Otherwise true for a worksheet selection or a
  /// shape selection, because IsSelectionNotShape accepts both.
  /// </summary>
  internal bool CanEditSelection(SelectionValidator validator)
  {
    return !this.IsEditing && this.IsSelectionNotShape(validator);
  }

  internal bool CanEditRange(SelectionValidator validator)
  {
    return this.IsRangeSelected(validator) && this.IsRangeEditable(validator);
  }

  /// <summary>
  /// The branch order matches CanDelete and DeleteCellsAsync. The cell test runs first, then the
  /// column test, and any other case falls to rows. Example: a whole-row selection fails the cell
  /// test (column false, row true) and the column test, so the text is "&amp;Delete Rows".
  /// </summary>
  internal string GetDeleteCommandText(SelectionValidator validator)
  {
    if (this.IsCellDeletion(validator))
      return "&Delete Cells...";
    return this.IsColumnDeletion(validator) ? "&Delete Columns" : "&Delete Rows";
  }

  /// <summary>
  /// The same three-way choice as GetDeleteCommandText, so the enabled state always matches the
  /// label shown. Each branch asks the validator about the matching kind of deletion.
  /// </summary>
  internal bool CanDelete(SelectionValidator validator)
  {
    if (this.IsCellDeletion(validator))
      return validator.CanDeleteCells();
    return this.IsColumnDeletion(validator) ? validator.CanDeleteEntireColumns() : validator.CanDeleteEntireRows();
  }

  internal bool CanModify(SelectionValidator validator) => validator.CanModify();

  internal bool CanEditComment(SelectionValidator validator)
  {
    return this.IsRangeSelected(validator) && this.HasComment(validator) && this.CanModify(validator);
  }

  /// <summary>
  /// Text editing wins over the selection kind. The chart test is only reached inside a shape
  /// selection, and a plain range selection gets the cells text.
  /// </summary>
  internal string GetFormatCommandText(SelectionValidator validator)
  {
    if (this.IsEditingText(validator))
      return "&Font...";
    if (this.IsShapeSelection(validator))
      return this.IsChartSelection(validator) ? "Ch&art..." : "Shap&e...";
    return "C&ells...";
  }

  /// <summary>
  /// Outside edit mode, any range or object selection can be formatted. In edit mode, only editing
  /// text in a cell or shape keeps the command enabled.
  /// </summary>
  internal bool CanFormat(SelectionValidator validator)
  {
    if (!this.IsEditing)
      return this.IsRangeSelected(validator) || this.IsObjectSelected(validator);
    return this.IsEditingText(validator);
  }

  internal bool IsEditingText(SelectionValidator validator) => this.IsEditingCell(validator) || this.IsEditingShapeText(validator);

  internal bool IsUnlockedRangeSelection(SelectionValidator validator) => this.IsRangeSelected(validator) && validator.IsUnlocked();

  internal bool IsRangeSelected(SelectionValidator validator) => validator.IsRangeSelected();

  internal bool IsEditingCell(SelectionValidator validator) => validator.IsEditingCell();

  internal bool IsObjectSelected(SelectionValidator validator) => validator.IsObjectSelected();

  internal bool IsEditingShapeText(SelectionValidator validator) => validator.IsEditingShapeText();

  internal bool IsAreaSelection(SelectionValidator validator) => validator.IsAreaSelection();

  internal bool HasComment(SelectionValidator validator) => validator.HasComment();

  internal bool IsChartSelection(SelectionValidator validator) => validator.IsChartSelection();

  internal bool IsDrawingSelection(SelectionValidator validator) => validator.IsDrawingSelection();

  internal bool IsRangeEditable(SelectionValidator validator) => validator.IsRangeEditable();

  internal bool IsMerged(SelectionValidator validator) => validator.IsMerged();

  internal bool IsCellRange(SelectionValidator validator) => validator.IsCellRange();

  internal bool IsWorksheetSelection(SelectionValidator validator) => validator.IsWorksheetSelection();

  /// <summary>
  /// Despite its name, this returns true for shape selections too, because it ORs the worksheet and
  /// shape tests.
  /// </summary>
  internal bool IsSelectionNotShape(SelectionValidator validator) => this.IsWorksheetSelection(validator) || this.IsShapeSelection(validator);

  internal bool IsShapeSelection(SelectionValidator validator) => validator.IsShapeSelection();

  internal bool CanInsertRows(SelectionValidator validator) => validator.CanInsertRows();

  internal bool CanInsertCells(SelectionValidator validator) => validator.CanInsertCells();

  internal bool HasPictureSelection(SelectionValidator validator) => validator.HasPictureSelection();

  internal bool CanEditCellRange(SelectionValidator validator)
  {
    return this.IsCellRange(validator) && this.CanModify(validator);
  }

  /// <summary>
  /// Short-circuits in this order: edit mode, locked state, modify permission, then the validator's
  /// own row-insert check.
  /// </summary>
  internal bool IsInsertRowsEnabled(SelectionValidator validator)
  {
    return !this.IsEditing && !validator.IsLocked() && this.CanModify(validator) && this.CanInsertRows(validator);
  }

  internal bool IsInsertCellsEnabled(SelectionValidator validator)
  {
    return !this.IsEditing && !validator.IsLocked() && this.CanModify(validator) && this.CanInsertCells(validator);
  }

  internal string GetInsertCommandText(SelectionValidator validator)
  {
    if (this.IsCellInsertion(validator))
      return "&Insert Cells...";
    return this.IsColumnInsertion(validator) ? "&Insert Columns" : "&Insert Rows";
  }

  internal bool CanInsert(SelectionValidator validator)
  {
    if (this.IsCellInsertion(validator))
      return validator.CanInsertCellRange();
    return this.IsColumnInsertion(validator) ? validator.CanInsertEntireColumns() : validator.CanInsertEntireRows();
  }

  internal bool CanInsertComment(SelectionValidator validator)
  {
    return this.IsRangeSelected(validator) && !this.HasComment(validator) && this.CanModify(validator);
  }

  /// <summary>
  /// Checks run in priority order, and edit mode, a locked selection or no modify permission rule
  /// everything out first. A drawing selection allows form controls, but only alongside a chart or
  /// shape selection. A chart selection allows the basic shape kinds only. For a shape selection,
  /// any type is allowed unless the selected shapes sit inside a chart. Example: a FormControl
  /// requested while a shape inside a chart is selected fails the container test, and
  /// IsInsertableShapeType(FormControl, false) is false, so the result is false.
  /// </summary>
  internal bool CanInsertShape(SelectionValidator validator, ShapeType shapeType)
  {
    if (this.IsEditing || validator.IsLocked() || !this.CanModify(validator))
      return false;
    if (this.IsDrawingSelection(validator))
      return this.IsInsertableShapeType(shapeType, true) && (this.IsChartSelection(validator) || this.IsShapeSelection(validator));
    if (this.IsChartSelection(validator))
      return this.IsInsertableShapeType(shapeType, false);
    if (this.IsShapeSelection(validator))
      return ImplAccess.Get(this.GetShapeRange(validator)).GetParent().GetContainerKind() != Drawing.ShapeContainerKind.Chart || this.IsInsertableShapeType(shapeType, false);
    return this.IsWorksheetSelection(validator);
  }

  /// <summary>
  /// AutoShape, Line, Picture and TextBox are always accepted. FormControl depends on the flag, and
  /// every other ShapeType is rejected.
  /// </summary>
  private bool IsInsertableShapeType(ShapeType shapeType, bool allowFormControls)
  {
    switch (shapeType)
    {
      case ShapeType.AutoShape:
      case ShapeType.Line:
      case ShapeType.Picture:
      case ShapeType.TextBox:
        return true;
      case ShapeType.FormControl:
        return allowFormControls;
      default:
        return false;
    }
  }

  /// <summary>
  /// True when the entire-column and entire-row flags agree and the selection is not a row-header
  /// selection. That covers an ordinary block (both flags false) and a whole-sheet selection (both
  /// true). Example: a whole-sheet selection gives true == true, so cell deletion is chosen and the
  /// dialog is shown.
  /// </summary>
  internal bool IsCellDeletion(SelectionValidator validator) => validator.IsEntireColumnSelection() == validator.IsEntireRowSelection() && !validator.IsRowHeaderSelection();

  /// <summary>
  /// Only whole columns without whole rows count as column deletion. A whole-sheet selection is
  /// treated as cell deletion instead.
  /// </summary>
  internal bool IsColumnDeletion(SelectionValidator validator) => validator.IsEntireColumnSelection() && !validator.IsEntireRowSelection();

  /// <summary>
  /// A row-header selection counts as row deletion even when the entire-row flag is false, unless
  /// whole columns are also selected.
  /// </summary>
  internal bool IsRowDeletion(SelectionValidator validator) => (validator.IsEntireRowSelection() || validator.IsRowHeaderSelection()) && !validator.IsEntireColumnSelection();

  /// <summary>
  /// The three insertion predicates use exactly the same tests as the deletion ones, so insert and
  /// delete classify a selection the same way.
  /// </summary>
  internal bool IsCellInsertion(SelectionValidator validator) => validator.IsEntireColumnSelection() == validator.IsEntireRowSelection() && !validator.IsRowHeaderSelection();

  internal bool IsColumnInsertion(SelectionValidator validator) => validator.IsEntireColumnSelection() && !validator.IsEntireRowSelection();

  internal bool IsRowInsertion(SelectionValidator validator) => (validator.IsEntireRowSelection() || validator.IsRowHeaderSelection()) && !validator.IsEntireColumnSelection();

  /// <summary>
  /// Charts are excluded even though a chart selection can also be a shape selection. Edit mode
  /// blocks this too.
  /// </summary>
  internal bool CanEditShapeText(SelectionValidator validator) => !this.IsEditing && this.IsShapeSelection(validator) && validator.CanEditText() && !this.IsChartSelection(validator);

  internal bool CanFormatPicture(SelectionValidator validator) => !this.IsEditing && (this.HasPictureSelection(validator) || this.IsDrawingSelection(validator));

  internal IRange GetRange(SelectionValidator validator) => validator.GetRange();

  internal SelectionDetails GetSelectionDetails(SelectionValidator validator) => validator.GetSelectionDetails();

  internal IShapeRange GetShapeRange(SelectionValidator validator) => validator.GetShapeRange();

  /// <summary>
  /// Indexes position 0 of the selected shape range, so it assumes at least one shape is selected.
  /// </summary>
  internal IShape GetFirstShape(SelectionValidator validator) => this.GetShapeRange(validator)[0];

  internal bool IsEditableMerge(SelectionValidator validator)
  {
    return this.IsMerged(validator) && this.CanModify(validator);
  }

  internal IWorksheet GetWorksheet(SelectionValidator validator) => validator.GetWorksheet();

  internal IWorksheetWindowInfo GetWindowInfo(SelectionValidator validator) => validator.GetWindowInfo();

  internal async Task ClearFormatsAsync(ViewElement view)
  {
    SelectionValidator validator = await this.GetActiveValidatorAsync(view);
    // A shape selection clears shape formatting through a shape command. Any other selection uses
    // the manager's range clear command on the selected range.
    Command command = this.IsShapeSelection(validator) ? new ShapeCommands.ClearFormats(this.GetShapeRange(validator)) : this.CommandManager.CreateCommandClear(this.GetRange(validator));
    await this.ExecuteAsync(view, command);
  }

  internal async Task ClearContentsAsync(ViewElement view)
  {
    SelectionValidator validator = await this.GetActiveValidatorAsync(view);
    RangeCommands.ClearContents command = new RangeCommands.ClearContents(this.GetRange(validator));
    await this.ExecuteAsync(view, command);
  }

  /// <summary>
  /// Cell deletion opens the named dialog and returns without waiting for it. Column and row
  /// deletion run directly on the selected range. If none of the three tests matches, nothing
  /// happens.
  /// </summary>
  internal async Task DeleteCellsAsync(ViewElement view, object owner)
  {
    SelectionValidator validator = await this.GetActiveValidatorAsync(view);
    if (this.IsCellDeletion(validator))
      this.ShowNamedDialog(owner, "DeleteCellsDialog");
    else if (this.IsColumnDeletion(validator))
      await this.DeleteColumnsAsync(view, this.GetRange(validator));
    else if (this.IsRowDeletion(validator))
      await this.DeleteRowsAsync(view, this.GetRange(validator));
  }

  internal async Task DeleteRowsAsync(ViewElement view, IRange range)
  {
    // The range is widened to whole rows for the command. ReselectRange stays the caller's
    // original range. The null check is needed because a cast of null gives null, and ExecuteAsync
    // is still called either way.
    CommandRange.Delete command = (CommandRange.Delete) this.CommandManager.CreateCommandDelete(range.EntireRow);
    if (command != null)
      command.ReselectRange = range;
    await this.ExecuteAsync(view, command);
  }

  internal async Task DeleteColumnsAsync(ViewElement view, IRange range)
  {
    // The column counterpart of DeleteRowsAsync: whole columns are deleted and the original range
    // is reselected.
    CommandRange.Delete command = (CommandRange.Delete) this.CommandManager.CreateCommandDelete(range.EntireColumn);
    if (command != null)
      command.ReselectRange = range;
    await this.ExecuteAsync(view, command);
  }

  internal async Task ShowCommentAsync(ViewElement view)
  {
    // Every step runs inside an edit action on the view. The finally block ends that action even
    // if reading the comment, selecting it or starting text edit throws.
    await ViewTasks.Wrap(view, view.BeginActionAsync(ViewElement.ActionKind.Edit));
    try
    {
      IComment comment = (await this.GetActiveValidatorAsync(view)).GetComment();
      // The comment is marked as shown, then its shape is selected, so that the EditText host
      // command that follows acts on the comment's shape.
      CommentAccess.SetPoppedUpState(comment, Drawing.ShapeImpl.PoppedUpState.Shown);
      comment.Shape.Select(true);
      await ViewTasks.WrapAsync<bool>(view, this.CommandHost.ExecuteAsync(view, HostCommand.EditText));
    }
    finally
    {
      await ViewTasks.Wrap(view, view.EndActionAsync());
    }
  }

  internal Task<SelectionValidator> GetActiveValidatorAsync(ViewElement view) => this.CommandManager.GetActiveValidatorAsync(view);

  internal async Task InsertCellsAsync(ViewElement view, object owner)
  {
    SelectionValidator validator = await this.GetActiveValidatorAsync(view);
    // Same routing as DeleteCellsAsync. Cell insertion opens a dialog without awaiting it, columns
    // and rows are inserted directly, and an unmatched selection does nothing.
    if (this.IsCellInsertion(validator))
      this.ShowNamedDialog(owner, "InsertCellsDialog");
    else if (this.IsColumnInsertion(validator))
      await this.InsertColumnsAsync(view, this.GetRange(validator));
    else if (this.IsRowInsertion(validator))
      await this.InsertRowsAsync(view, this.GetRange(validator));
  }

  internal async Task InsertRowsAsync(ViewElement view, IRange range)
  {
    // Widens the range to whole rows, inserts them, and asks for the caller's original range to be
    // reselected. The null check guards the cast result as in the delete methods.
    CommandRange.Insert command = (CommandRange.Insert) this.CommandManager.CreateCommandInsert(range.EntireRow);
    if (command != null)
      command.ReselectRange = range;
    await this.ExecuteAsync(view, command);
  }

  internal async Task InsertColumnsAsync(ViewElement view, IRange range)
  {
    CommandRange.Insert command = (CommandRange.Insert) this.CommandManager.CreateCommandInsert(range.EntireColumn);
    if (command != null)
      command.ReselectRange = range;
    await this.ExecuteAsync(view, command);
  }

  internal async Task InsertAutoShapeAsync(ViewElement view, AutoShapeType autoShapeType)
  {
    SelectionValidator validator = await this.GetActiveValidatorAsync(view);
    // With a worksheet selection, the offset of 5 moves the shape 5 points right and down from the
    // active cell's corner. The size is a fixed 72 by 72 points.
    Tuple<double, double> position = await this.GetInsertPositionAsync(view, 5);
    double left = position.Item1;
    double top = position.Item2;
    double width = 72.0;
    double height = 72.0;
    InsertCommands.AddAutoShape command = new InsertCommands.AddAutoShape(this.GetTargetShapes(validator), autoShapeType, left, top, width, height);
    // The new shape is selected only when the command reports success. On failure the method
    // returns with the selection unchanged.
    if (!await ViewTasks.WrapAsync<bool>(view, this.ExecuteAsync(view, command)))
      return;
    command.GetShape().Select(true);
  }

  internal async Task InsertChartAsync(ViewElement view, IRange range)
  {
    SelectionValidator validator = await this.GetActiveValidatorAsync(view);
    IWorksheetWindowInfo windowInfo = this.GetWindowInfo(validator);
    IWorksheet worksheet = this.GetWorksheet(validator);
    // The chart's data comes from the window's current RangeSelection. The range parameter only
    // drives where the chart is placed.
    IRange selection = windowInfo.RangeSelection;
    int firstRow = range.Row;
    int firstColumn = range.Column;
    int lastRow = range.Row + range.RowCount - 1;
    int lastColumn = range.Column + range.ColumnCount - 1;
    double scrollLeft = windowInfo.ColumnToPoints(windowInfo.ScrollColumn);
    double scrollTop = windowInfo.RowToPoints(windowInfo.ScrollRow);
    // The area's width and height are measured from the first to the last row and column position
    // of range. It is then anchored at the scroll origin rather than at the range's own position.
    double areaWidth = windowInfo.ColumnToPoints(lastColumn) - windowInfo.ColumnToPoints(firstColumn);
    double areaHeight = windowInfo.RowToPoints(lastRow) - windowInfo.RowToPoints(firstRow);
    double areaRight = scrollLeft + areaWidth;
    double areaBottom = scrollTop + areaHeight;
    double width = 360.0;
    double height = 216.0;
    // The 360 by 216 chart is centred in that area with a margin of at least 10 points. Example:
    // scrollLeft 0 and areaWidth 500 give marginX 70 and left 70, and 430 fits within 500. With
    // areaWidth 200, marginX becomes 10, and 370 exceeds 200, so left falls back to scrollLeft.
    double marginX = Math.Max(10.0, (areaWidth - width) / 2.0);
    double marginY = Math.Max(10.0, (areaHeight - height) / 2.0);
    double left = scrollLeft + marginX;
    double top = scrollTop + marginY;
    if (left + width > areaRight)
      left = scrollLeft;
    if (top + height > areaBottom)
      top = scrollTop;
    InsertCommands.AddChart command = new InsertCommands.AddChart(worksheet.Shapes, selection, ChartType.ColumnClustered, left, top, width, height);
    if (!await ViewTasks.WrapAsync<bool>(view, this.ExecuteAsync(view, command)))
      return;
    command.GetShape().Select(true);
  }

  internal async Task InsertNoteAsync(ViewElement view)
  {
    // Adds an empty comment to the active cell. ShowCommentAsync then runs whether or not the add
    // command succeeded, because its result is discarded.
    RangeCommands.AddComment command = new RangeCommands.AddComment((await this.GetActiveValidatorAsync(view)).GetActiveCell(), "");
    await ViewTasks.WrapAsync<bool>(view, this.ExecuteAsync(view, command));
    await ViewTasks.Wrap(view, this.ShowCommentAsync(view));
  }

  internal async Task InsertFormControlAsync(ViewElement view, FormControlType formControlType)
  {
    SelectionValidator validator = await this.GetActiveValidatorAsync(view);
    // Uses an offset of 3 instead of 5. The width and height come from the host's default size for
    // this form control type.
    Tuple<double, double> position = await this.GetInsertPositionAsync(view, 3);
    double left = position.Item1;
    double top = position.Item2;
    double width;
    double height;
    this.Host.GetFormControlSizes().GetDefaultSize(formControlType, out width, out height);
    InsertCommands.AddFormControl command = new InsertCommands.AddFormControl(this.GetTargetShapes(validator), formControlType, left, top, width, height);
    if (!await ViewTasks.WrapAsync<bool>(view, this.ExecuteAsync(view, command)))
      return;
    command.GetShape().Select(true);
  }

  internal async Task InsertTextBoxAsync(ViewElement view)
  {
    SelectionValidator validator = await this.GetActiveValidatorAsync(view);
    Tuple<double, double> position = await this.GetInsertPositionAsync(view, 5);
    double left = position.Item1;
    double top = position.Item2;
    // AddTextBox takes right and bottom edges rather than a width and height, so these give a 96
    // by 72 point box.
    double right = left + 96.0;
    double bottom = top + 72.0;
    InsertCommands.AddTextBox command = new InsertCommands.AddTextBox(this.GetTargetShapes(validator), left, top, right, bottom);
    if (!await ViewTasks.WrapAsync<bool>(view, this.ExecuteAsync(view, command)))
      return;
    command.GetShape().Select(true);
  }

  internal async Task<bool> InsertPictureAsync(ViewElement view, string fileName)
  {
    SelectionValidator validator = await this.GetActiveValidatorAsync(view);
    Tuple<double, double> position = await this.GetInsertPositionAsync(view, 5);
    double left = position.Item1;
    double top = position.Item2;
    InsertCommands.AddPicture command = new InsertCommands.AddPicture(this.GetTargetShapes(validator), fileName, left, top);
    // Unlike the other inserts, the success flag is returned to the caller. The picture is
    // selected only on success.
    bool executed = await ViewTasks.WrapAsync<bool>(view, this.ExecuteAsync(view, command));
    if (executed)
      command.GetShape().Select(true);
    return executed;
  }

  internal async Task InsertLabelAsync(ViewElement view)
  {
    SelectionValidator validator = await this.GetActiveValidatorAsync(view);
    Tuple<double, double> position = await this.GetInsertPositionAsync(view, 5);
    double left = position.Item1;
    double top = position.Item2;
    double width = 96.0;
    double height = 72.0;
    InsertCommands.AddLabel command = new InsertCommands.AddLabel(this.GetTargetShapes(validator), left, top, width, height);
    if (!await ViewTasks.WrapAsync<bool>(view, this.ExecuteAsync(view, command)))
      return;
    // The label must be selected before EditText runs, so that text editing starts on the new
    // label right away.
    command.GetShape().Select(true);
    await ViewTasks.WrapAsync<bool>(view, this.CommandHost.ExecuteAsync(view, HostCommand.EditText));
  }

  internal async Task<bool> GroupShapesAsync(ViewElement view)
  {
    SelectionValidator validator = await this.GetActiveValidatorAsync(view);
    ShapeCommands.Group command = new ShapeCommands.Group(this.GetShapeRange(validator));
    // On success the resulting group is selected. UngroupShapesAsync does the same with its
    // result.
    bool executed = await ViewTasks.WrapAsync<bool>(view, this.ExecuteAsync(view, command));
    if (executed)
      command.GetResult().Select(true);
    return executed;
  }

  internal async Task<bool> UngroupShapesAsync(ViewElement view)
  {
    SelectionValidator validator = await this.GetActiveValidatorAsync(view);
    ShapeCommands.Ungroup command = new ShapeCommands.Ungroup(this.GetShapeRange(validator));
    bool executed = await ViewTasks.WrapAsync<bool>(view, this.ExecuteAsync(view, command));
    if (executed)
      command.GetResult().Select(true);
    return executed;
  }

  internal async Task<bool> BringForwardAsync(ViewElement view)
  {
    SelectionValidator validator = await this.GetActiveValidatorAsync(view);
    ShapeCommands.BringForward command = new ShapeCommands.BringForward(this.GetShapeRange(validator));
    // The z-order commands return the execute result and leave the selection as it was.
    return await ViewTasks.WrapAsync<bool>(view, this.ExecuteAsync(view, command));
  }

  internal async Task<bool> SendBackwardAsync(ViewElement view)
  {
    SelectionValidator validator = await this.GetActiveValidatorAsync(view);
    ShapeCommands.SendBackward command = new ShapeCommands.SendBackward(this.GetShapeRange(validator));
    return await ViewTasks.WrapAsync<bool>(view, this.ExecuteAsync(view, command));
  }

  internal async Task<bool> BringToFrontAsync(ViewElement view)
  {
    SelectionValidator validator = await this.GetActiveValidatorAsync(view);
    ShapeCommands.BringToFront command = new ShapeCommands.BringToFront(this.GetShapeRange(validator));
    return await ViewTasks.WrapAsync<bool>(view, this.ExecuteAsync(view, command));
  }

  internal async Task<bool> SendToBackAsync(ViewElement view)
  {
    SelectionValidator validator = await this.GetActiveValidatorAsync(view);
    ShapeCommands.SendToBack command = new ShapeCommands.SendToBack(this.GetShapeRange(validator));
    return await ViewTasks.WrapAsync<bool>(view, this.ExecuteAsync(view, command));
  }

  private async Task<Tuple<double, double>> GetInsertPositionAsync(ViewElement view, int offset)
  {
    // Fetches the active validator again instead of taking the caller's. Worksheet selections use
    // the active cell's top-left corner plus offset. Chart selections use a fixed point of 4, 4.
    // Shape selections ignore offset and use the smallest left and top over all selected shapes
    // plus 10.
    SelectionValidator validator = await this.GetActiveValidatorAsync(view);
    double left;
    double top;
    if (this.IsWorksheetSelection(validator))
    {
      IWorksheetWindowInfo windowInfo = this.GetWindowInfo(validator);
      IRange activeCell = validator.GetActiveCell();
      left = windowInfo.ColumnToPoints(activeCell.Column);
      top = windowInfo.RowToPoints(activeCell.Row);
      left += offset;
      top += offset;
    }
    else if (this.IsChartSelection(validator))
    {
      left = top = 4.0;
    }
    else
    {
      IShapeRange shapes = this.GetShapeRange(validator);
      left = double.MaxValue;
      top = double.MaxValue;
      // Example: shapes at (100, 50) and (40, 80) give (40, 50), then (50, 60) after the shift.
      // With zero shapes, both values stay at double.MaxValue, because adding 10 does not change
      // that value.
      for (int i = 0; i < shapes.Count; i++)
      {
        IShape shape = shapes[i];
        left = Math.Min(left, shape.Left);
        top = Math.Min(top, shape.Top);
      }
      left += 10.0;
      top += 10.0;
    }
    return new Tuple<double, double>(left, top);
  }

  private IShapes GetTargetShapes(SelectionValidator validator)
  {
    // A new shape goes into the selected chart's shape collection, or into the collection that
    // contains the selected shapes when their parent is an IShapeContainer. Otherwise it goes onto
    // the worksheet.
    if (this.IsChartSelection(validator))
      return this.GetChart(validator).Shapes;
    if (this.IsShapeSelection(validator))
    {
      IShapeContainer container = ImplAccess.Get(this.GetShapeRange(validator)).GetParent() as IShapeContainer;
      if (container != null)
        return container.Shapes;
    }
    return this.GetWorksheet(validator).Shapes;
  }

  internal async Task SetGridlinesVisibleAsync(ViewElement view, bool visible)
  {
    SelectionValidator validator = await this.GetActiveValidatorAsync(view);
    // Sets gridline visibility directly on the range's implementation, without building a Command
    // or calling ExecuteAsync.
    ImplAccess.Get(this.GetRange(validator)).SetGridlinesVisible(visible);
  }

  internal async Task ApplyHyperlinkAsync(ViewElement view, string address)
  {
    SelectionValidator validator = await this.GetActiveValidatorAsync(view);
    // The hyperlink is applied only to the first selected shape, whatever the size of the
    // selection.
    HyperlinkCommands.SetShapeHyperlink command = new HyperlinkCommands.SetShapeHyperlink(this.GetFirstShape(validator), address);
    await ViewTasks.WrapAsync<bool>(view, this.ExecuteAsync(view, command));
  }

  internal void ShowHyperlinkDialog(object owner)
  {
    _ = this.CommandManager.ActiveValidator;
    // Passes "Hyperlink" as the dialog target, with no name, not modal and not applied
    // immediately. ShowDialog then routes it by the current selection.
    this.ShowDialog(owner, "Hyperlink", null, false, false);
  }

  /// <summary>
  /// Within a shape selection, text editing is checked before the chart test. Outside shapes,
  /// editing a cell opens the Font dialog, and every other case opens the range dialog.
  /// </summary>
  internal void ShowFormatDialog(object owner)
  {
    SelectionValidator validator = this.CommandManager.ActiveValidator;
    if (this.IsShapeSelection(validator))
    {
      if (this.IsEditingShapeText(validator))
      {
        this.ShowDialog(owner, "Font", null, false, false);
        return;
      }
      if (this.IsChartSelection(validator))
      {
        this.ShowNamedDialog(owner, "ChartExplorer");
        return;
      }
      this.ShowNamedDialog(owner, "ShapeExplorer");
      return;
    }
    if (this.IsEditingCell(validator))
    {
      this.ShowDialog(owner, "Font", null, false, false);
      return;
    }
    this.ShowNamedDialog(owner, "RangeExplorer");
  }

  /// <summary>
  /// Routes the request by selection kind: charts first, then other shapes, and everything else to
  /// the range dialog. The selection is read from ActiveValidator at call time.
  /// </summary>
  internal void ShowDialog(object owner, object target, string name, bool modal, bool applyImmediately)
  {
    SelectionValidator validator = this.CommandManager.ActiveValidator;
    if (this.IsShapeSelection(validator))
    {
      if (this.IsChartSelection(validator))
      {
        this.Host.ShowChartDialog(owner, target, name, modal, applyImmediately);
        return;
      }
      this.Host.ShowShapeDialog(owner, target, name, modal, applyImmediately);
      return;
    }
    this.Host.ShowRangeDialog(owner, target, name, modal, applyImmediately);
  }

  internal void ShowPageSetupDialog(object owner)
  {
    // A chart selection edits the chart's page setup, and anything else edits the active
    // worksheet's page setup. Both open modal.
    SelectionValidator validator = this.CommandManager.ActiveValidator;
    if (this.IsChartSelection(validator))
    {
      this.Host.ShowChartDialog(owner, this.GetChart(validator).PageSetup, null, true, false);
      return;
    }
    this.Host.ShowWorksheetDialog(owner, this.GetWorksheet(validator).PageSetup, null, true, false);
  }

  /// <summary>
  /// Every command goes through the command manager for this view. The returned flag is what
  /// callers use to decide whether to select the result.
  /// </summary>
  private Task<bool> ExecuteAsync(ViewElement view, Command command)
  {
    return ViewTasks.WrapAsync<bool>(view, this.CommandManager.ExecuteAsync(view, command));
  }

  private void RefreshView() => this.Host.RefreshView();

  private void RefreshSelection() => this.Host.RefreshSelection();

  /// <summary>
  /// The dialog handle is returned, but the callers shown discard it and do not wait for the dialog
  /// to close.
  /// </summary>
  private DialogHandle ShowNamedDialog(object owner, string name) => this.Host.ShowDialog(owner, name);
}

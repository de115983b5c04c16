/*
 * Draws a sort panel inside a worksheet region and routes sort and navigation commands to it. It
 * owns two sort-state handlers: one built with acrossProperties false for rows, and one built with
 * true for columns. Setting Bounds resizes the region and places the frame below the row that the
 * grid reports. Refresh is deferred: RequestRefresh marks it pending, Refresh runs it and flags
 * the object, and the next Render resets the target once before drawing. Commands do nothing while
 * the object is inactive, and invalidation is dropped while inactive.
 */
using System.Threading.Tasks;

/// <summary>
/// Sheet object holding the row and column sort states.
/// </summary>
/// <preliminary/>
abstract class SortOptions : SheetObject
{
  internal abstract ISortForState CreateSortForState(bool acrossProperties);
  /// <summary>
  /// Calls the abstract CreateSortForState from the base constructor, so an override runs before
  /// the derived constructor body and must not rely on derived fields.
  /// </summary>
  internal SortOptions(Worksheet worksheet) : base(worksheet)
  {
    sortForStateRow = CreateSortForState(false);
    sortForStateColumn = CreateSortForState(true);
  }

  #region Bounds
  internal override SysRectangle Bounds
  {
    get { return Region.Bounds; }

    set
    {
      // The layout is recomputed only when the rectangle actually changes, so assigning the same
      // bounds again does nothing.
      if (SysRectangle.NotEqual(this.Bounds, value))
      {
        Region.Bounds = value;
        int firstColumnEnd, secondColumnEnd, frameColumnEnd;
        // In compact mode everything spans to ColumnEnd. Otherwise one or two columns are held
        // back for the border; for example, ColumnEnd 10 gives 9 for the first and frame ends and
        // 8 for the second end.
        if (IsCompact())
        {
          firstColumnEnd = this.ColumnEnd;
          secondColumnEnd = this.ColumnEnd;
          frameColumnEnd = this.ColumnEnd;
        }
        else
        {
          firstColumnEnd = this.ColumnEnd - 1;
          secondColumnEnd = this.ColumnEnd - 2;
          frameColumnEnd = this.ColumnEnd - 1;
        }
        // The frame starts on the row after the one the grid returns for these column limits.
        int frameRow = Grid.GetRow(this.FirstRow, this.FirstColumn, firstColumnEnd, secondColumnEnd) + 1;
        // The frame fills the rest of the region; for example, frameRow 4 and LastRow 12 give 9
        // rows.
        int frameRowCount = this.LastRow - frameRow + 1;
        Frame.Bounds = new SysRectangle(frameRow, this.FirstColumn, frameRowCount, frameColumnEnd);
      }
    }
  }

  internal int FirstRow
  {
    get { return Region.Row; }
  }

  internal int FirstColumn
  {
    get { return Region.Column; }
  }

  internal int RowEnd
  {
    get { return Region.RowEnd; }
  }

  internal int ColumnEnd
  {
    get { return Region.ColumnEnd; }
  }

  internal int LastColumn
  {
    get { return Region.LastColumn; }
  }

  internal int LastRow
  {
    get { return Region.LastRow; }
  }
  #endregion

  #region SortOptions
  internal CellStore Cells { get { return Worksheet.Cells; } }

  internal override ObjectLevel Level { get { return ObjectLevel.Document; } }

  internal bool Active { get { return active; } set { active = value; } }

  internal Worksheet Worksheet { get { return (Worksheet)Container; } }

  internal bool RefreshPending { get { return refreshPending; } }

  /// <summary>
  /// This does nothing unless RequestRefresh was called. Setting refreshed makes the next Render
  /// reset the target and call OnReset exactly once.
  /// </summary>
  internal new void Refresh()
  {
    if (refreshPending)
    {
      base.Refresh();
      refreshed = true;
      refreshPending = false;
    }
  }

  internal async Task<ISortForState> GetTargetAsync(CommandContext context, SortRequest request)
  {
    // A protected sheet offers no sort target at all.
    if (Protection.Enabled)
      return null;
    // Resizing requests can only go to the column handler, and all other requests only to the row
    // handler. Null is returned when the chosen handler declines.
    if (request.IsResizing)
    {
      if (await AsyncHelper.Guard<bool>(context, sortForStateColumn.CanHandleAsync(context, request)))
        return sortForStateColumn;
    }
    else if (await AsyncHelper.Guard<bool>(context, sortForStateRow.CanHandleAsync(context, request)))
      return sortForStateRow;
    return null;
  }

  internal void RequestRefresh()
  {
    refreshPending = true;
  }

  internal override void Invalidate(InvalidateReason reason)
  {
    // Invalidates the whole bounds, and InvalidateArea below forwards this only while the object
    // is Active.
    this.InvalidateArea(this.Bounds, reason);
  }

  internal override void Render(IRenderTarget target)
  {
    // The reset runs only after a Refresh, and clearing refreshed keeps later renders from
    // resetting again.
    if (refreshed)
    {
      Reset(target, ResetKind.All);
      this.OnReset();
      refreshed = false;
    }
    this.PrepareRender(target);
    this.BeginRender(target, true);
    if (this.Active)
    {
      if (target.IsVisible(this.Bounds))
      {
        RenderSettings settings = target.Settings;
        // Both zoom values are saved and forced to 100 for drawing, then restored after PopClip.
        int settingsZoom = settings.Zoom;
        int targetZoom = target.Zoom;
        settings.Zoom = 100;
        target.Zoom = 100;
        target.PushClip(this.Bounds);
        // Only the non-compact layout gets a window-colored fill, an outer border and header
        // lines.
        if (!IsCompact())
        {
          Brush brush = target.GetBrush(SystemColor.Window);
          Region.Fill(target, brush, null);
        }
        Frame.RenderBackground(target);
        if (!IsCompact())
        {
          Pen pen = target.GetPen(PenKind.Border);
          target.DrawRectangle(pen, this.FirstRow, this.FirstColumn, this.RowEnd - 1, this.ColumnEnd - 1);
        }
        Frame.RenderContent(target);
        Grid.Render(target);
        if (!IsCompact())
        {
          // Draws a vertical line down the left edge to the header row and a horizontal line along
          // the header row to LastColumn.
          int headerRow = Frame.Header.Row;
          Pen pen = target.GetPen(PenKind.Border);
          target.DrawLine(pen, this.FirstRow, this.FirstColumn, headerRow, this.FirstColumn);
          target.DrawLine(pen, headerRow, this.FirstColumn, headerRow, this.LastColumn);
        }
        target.PopClip();
        settings.Zoom = settingsZoom;
        target.Zoom = targetZoom;
      }
    }
    else
    {
      // Inactive objects still render the frame and grid in their inactive form, inside the same
      // BeginRender/EndRender pair.
      Frame.RenderInactive(target);
      Grid.RenderInactive(target);
    }
    this.EndRender(target, true);
  }

  internal async Task ApplyAsync(CommandContext context, bool forward)
  {
    if (!this.Active)
      return;
    // While editing, moving toward a frame item that exists but is disabled only beeps, and no
    // commit happens.
    if (CommandHost.IsEditing)
    {
      FrameItem item = forward ? Frame.Next : Frame.Previous;
      if (item != null && !item.IsEnabled)
      {
        Sound.Beep();
        return;
      }
    }
    // The pending edit must commit successfully before the frame moves in either direction.
    if (!await AsyncHelper.Guard<bool>(context, CommandHost.CommitAsync(context)))
      return;
    if (forward)
      await AsyncHelper.Guard(context, Frame.MoveNextAsync(context));
    else
      await AsyncHelper.Guard(context, Frame.MovePreviousAsync(context));
  }
  #endregion

  #region Private/Internal
  private CommandHost CommandHost
  {
    get { return this.Workbook.CommandHost; }
  }

  protected override SheetProtection Protection
  {
    get { return this.View.Protection; }
  }

  private SheetView View
  {
    get { return this.Worksheet.View; }
  }

  private Workbook Workbook
  {
    get { return this.Worksheet.Workbook; }
  }

  protected override void InvalidateArea(SysRectangle area, InvalidateReason reason)
  {
    // Invalidations are ignored while the object is inactive.
    if (this.Active)
      this.Worksheet.Invalidate(area, InvalidateScope.Area, reason);
  }
  #endregion // Private/Internal

  #region Fields
  /// <summary>
  /// Both handlers are created once in the constructor and are chosen by GetTargetAsync.
  /// </summary>
  ISortForState sortForStateRow;
  ISortForState sortForStateColumn;
  /// <summary>
  /// Set by RequestRefresh and cleared by Refresh.
  /// </summary>
  bool refreshPending;
  /// <summary>
  /// Set by Refresh and consumed by the next Render.
  /// </summary>
  bool refreshed;
  bool active;
  #endregion // Fields
}

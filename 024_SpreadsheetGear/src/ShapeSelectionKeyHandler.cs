/*
 * Routes keyboard input while shapes are selected. HandleKeyDownAsync sends each key to an edit,
 * function, page, cycling, cancel, nudge or process-key handler and stores that handler's boolean
 * result with SetHandled. The overridden handlers let the base class try first and act only when
 * it did not handle the key. All selection and movement work goes through the
 * ShapeSelectionManager given to the constructor. Every awaited call is wrapped in TaskUtil.Track
 * or TrackResult with the same OperationContext.
 */
using System.Threading.Tasks;

internal abstract class ShapeSelectionKeyHandler : KeyHandler
{
    private ShapeSelectionManager shapeSelectionManager;

    internal ShapeSelectionKeyHandler(KeyHandlerHost host, ShapeSelectionManager shapeSelectionManager)
      : base(host)
    {
      this.shapeSelectionManager = shapeSelectionManager;
    }

    internal override async Task<bool> HandleEditKeyAsync(OperationContext context,
      KeyEventInfo keyInfo)
    {
      // The base class gets the first chance; with Alt held or edit commands disallowed, its
      // result is returned unchanged.
      bool handled = await TaskUtil.TrackResult(context, base.HandleEditKeyAsync(context, keyInfo));
      if (handled || keyInfo.IsAltDown() || !this.GetView().AllowEditCommands)
        return handled;
      KeyCode key = keyInfo.GetKey();
      switch (key)
      {
        case KeyCode.Back:
        case KeyCode.Delete:
          // Deletion runs only if ending the edit succeeds, and SelectedShapes is read from the
          // manager after that point.
          if ((await TaskUtil.TrackResult(context, this.EndEditAsync(context))).IsSuccess())
          {
            SpreadsheetGear.Commands.Command command = new ShapeCommands.DeleteShapesCommand(this.SelectedShapes);
            await TaskUtil.TrackResult(context, this.ExecuteCommandAsync(context, command, true));
            handled = true;
          }
          break;
        case KeyCode.D:
          // Ctrl+D without Shift is consumed once the edit ends; this branch issues no command of
          // its own. Any other D combination stays unhandled here.
          bool endEdit = keyInfo.IsControlDown() && !keyInfo.IsShiftDown();
          if (endEdit)
            endEdit = (await TaskUtil.TrackResult(context, this.EndEditAsync(context))).IsSuccess();
          if (endEdit)
            handled = true;
          break;
      }
      return handled;
    }

    internal override async Task<bool> HandleFunctionKeyAsync(OperationContext context,
      KeyEventInfo keyInfo)
    {
      bool handled = await TaskUtil.TrackResult(context, base.HandleFunctionKeyAsync(context, keyInfo));
      // Only Shift+F6, with neither Alt nor Control, counts as handled here, and only if the view
      // allows the shape explorer and that feature is found; no further action is taken in this
      // method.
      if (!handled && keyInfo.GetKey() == KeyCode.F6 && !keyInfo.IsAltDown() && !keyInfo.IsControlDown() && keyInfo.IsShiftDown() && this.GetView().AllowShapeExplorer && this.FindFeature("ShapeExplorer") != null)
        handled = true;
      return handled;
    }

    internal override async Task HandleKeyDownAsync(OperationContext context,
      KeyEventInfo keyInfo)
    {
      // Starts as handled; each branch then overwrites it with its handler's result. For example,
      // Enter goes to CycleShapeAsync, which returns false, so Enter ends up unhandled.
      keyInfo.SetHandled(true);
      switch (keyInfo.GetKey())
      {
        case KeyCode.Back:
        case KeyCode.Delete:
        case KeyCode.C:
        case KeyCode.D:
        case KeyCode.V:
        case KeyCode.X:
        case KeyCode.Y:
        case KeyCode.Z:
          // This override acts itself only on Back, Delete and D; C, V, X, Y and Z rely on the
          // base class's HandleEditKeyAsync.
          keyInfo.SetHandled(await TaskUtil.TrackResult(context, this.HandleEditKeyAsync(context, keyInfo)));
          break;
        case KeyCode.Tab:
        case KeyCode.Enter:
          keyInfo.SetHandled(await TaskUtil.TrackResult(context, this.CycleShapeAsync(context, keyInfo)));
          break;
        case KeyCode.Escape:
          keyInfo.SetHandled(await TaskUtil.TrackResult(context, this.CancelShapeSelectionAsync(context, keyInfo)));
          break;
        case KeyCode.PageUp:
        case KeyCode.PageDown:
          keyInfo.SetHandled(await TaskUtil.TrackResult(context, this.HandlePageKeyAsync(context, keyInfo)));
          break;
        case KeyCode.Left:
        case KeyCode.Up:
        case KeyCode.Right:
        case KeyCode.Down:
          keyInfo.SetHandled(await TaskUtil.TrackResult(context, this.NudgeShapeAsync(context, keyInfo)));
          break;
        case KeyCode.ProcessKey:
          keyInfo.SetHandled(await TaskUtil.TrackResult(context, this.HandleProcessKeyAsync(context, keyInfo)));
          break;
        case KeyCode.F2:
        case KeyCode.F3:
        case KeyCode.F5:
        case KeyCode.F6:
        case KeyCode.F9:
        case KeyCode.F12:
          keyInfo.SetHandled(await TaskUtil.TrackResult(context, this.HandleFunctionKeyAsync(context, keyInfo)));
          break;
        default:
          keyInfo.SetHandled(false);
          break;
      }
    }

    internal override Task HandleKeyPressAsync(OperationContext context,
      KeyEventInfo keyInfo)
    {
      // Swallows every key press while this handler is active.
      keyInfo.SetHandled(true);
      return TaskUtil.CompletedTask;
    }

    internal override async Task<bool> HandlePageKeyAsync(OperationContext context,
      KeyEventInfo keyInfo)
    {
      bool handled = await TaskUtil.TrackResult(context, base.HandlePageKeyAsync(context, keyInfo));
      if (!handled)
      {
        // Without Alt the scroll is relative. The key counts as handled whatever the scroll does.
        bool relative = !keyInfo.IsAltDown();
        bool pageDown = keyInfo.GetKey() == KeyCode.PageDown;
        await TaskUtil.TrackResult(context, this.GetScroller().ScrollPageAsync(context, relative, pageDown ? Direction.Down : Direction.Up, true, 1));
        handled = true;
      }
      return handled;
    }

    private ShapeSelectionState RefreshedState => this.Manager.GetRefreshedState();

    private ShapeSelectionManager Manager => this.shapeSelectionManager;

    private ShapeCanvas Canvas => this.Manager.GetCanvas();

    private SpreadsheetGear.Shapes.IShapes Shapes => this.Manager.GetShapes();

    private SpreadsheetGear.Shapes.IShapeRange SelectedShapes => this.Manager.GetSelectedShapes();

    private Task ClearSelectionAsync(OperationContext context)
    {
      // A null shape with SelectionMode.Clear and no scrolling empties the selection.
      return TaskUtil.Track(context, this.ActivateShapeAsync(context, (SpreadsheetGear.Shapes.IShape) null, SelectionMode.Clear, ScrollMode.None));
    }

    private async Task EnsureSelectionValidAsync(OperationContext context)
    {
      await TaskUtil.TrackResult(context, this.GetSelectionTracker().UpdateAsync(context));
      // Only the first selected shape is checked after the tracker update; if it is invalid, the
      // whole selection is cleared.
      if (ShapeUtility.IsInvalid(this.SelectedShapes[0]))
        await TaskUtil.Track(context, this.ClearSelectionAsync(context));
    }

    private async Task<bool> NudgeShapeAsync(OperationContext context,
      KeyEventInfo keyInfo)
    {
      // Alt or Shift with an arrow returns false, so the key stays unhandled.
      if (keyInfo.IsAltDown() || keyInfo.IsShiftDown())
        return false;
      int dx = 0;
      int dy = 0;
      switch (keyInfo.GetKey())
      {
        case KeyCode.Left:
          dx = -1;
          break;
        case KeyCode.Right:
          dx = 1;
          break;
        case KeyCode.Up:
          dy = -1;
          break;
        case KeyCode.Down:
          dy = 1;
          break;
      }
      // The move needs BeginMove, then MoveSelection, then CommitMoveAsync in that order. Left,
      // for example, gives dx = -1 and dy = 0, a one-step nudge.
      this.Manager.BeginMove();
      this.Manager.MoveSelection(dx, dy, dx, dy, MoveMode.Nudge);
      await TaskUtil.Track(context, this.Manager.CommitMoveAsync(context));
      return true;
    }

    private async Task<bool> CycleShapeAsync(OperationContext context,
      KeyEventInfo keyInfo)
    {
      // Enter is declined so it is reported unhandled; only Tab cycles.
      if (keyInfo.GetKey() == KeyCode.Enter)
        return false;
      // A stale tracker is revalidated, and possibly cleared, instead of cycling, and the Tab is
      // still consumed.
      if (this.GetSelectionTracker().IsStale())
      {
        await TaskUtil.Track(context, this.EnsureSelectionValidAsync(context));
        return true;
      }
      SpreadsheetGear.Shapes.IShapes shapes = this.Shapes;
      int count = shapes.Count;
      // With zero or one shape there is nothing to cycle, but Tab is still consumed.
      if (count <= 1)
        return true;
      SpreadsheetGear.Shapes.IShape activeShape = this.RefreshedState.GetActiveShape();
      int startIndex = ShapeUtility.IndexOf(shapes, activeShape);
      int index = startIndex;
      // Steps with wraparound until a visible shape is found. With count 3 and the active shape at
      // 2, Tab goes to 0; Shift+Tab from 0 goes to 2. Because the test comes after the body, the
      // start shape itself is checked last and reactivated if visible; if no shape is visible,
      // nothing is selected.
      do
      {
        if (keyInfo.IsShiftDown())
        {
          index--;
          if (index < 0)
            index = count - 1;
        }
        else
        {
          index++;
          if (index > count - 1)
            index = 0;
        }
        SpreadsheetGear.Shapes.IShape shape = shapes[index];
        if (shape.Visible)
        {
          await TaskUtil.Track(context, this.ActivateShapeAsync(context, shape, SelectionMode.Replace, ScrollMode.ScrollIntoView));
          break;
        }
      }
      while (index != startIndex);
      return true;
    }

    private async Task<bool> CancelShapeSelectionAsync(OperationContext context,
      KeyEventInfo keyInfo)
    {
      // Escape only revalidates a stale selection; otherwise it clears the selection.
      if (this.GetSelectionTracker().IsStale())
        await TaskUtil.Track(context, this.EnsureSelectionValidAsync(context));
      else
        await TaskUtil.Track(context, this.ClearSelectionAsync(context));
      return true;
    }

    private async Task ActivateShapeAsync(
      OperationContext context,
      SpreadsheetGear.Shapes.IShape shape,
      SelectionMode selectionMode,
      ScrollMode scrollMode)
    {
      // Selects with the Select and Refresh options, then updates the manager; the cycling and
      // clearing paths both go through here.
      await TaskUtil.TrackResult(context, this.Manager.SelectShapeAsync(context, shape, selectionMode, scrollMode, ShapeActivationOptions.Select | ShapeActivationOptions.Refresh));
      await TaskUtil.TrackResult(context, this.Manager.UpdateAsync(context));
    }
}

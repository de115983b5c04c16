/*
 * Routes a sheet view's key-down, key-press and key-up events to subclass hooks and offers shared
 * handlers for edit shortcuts, function keys, paging and starting a cell edit. Each event is
 * dropped while the host reports an interaction in progress, and key-press and key-up are also
 * dropped once the event is marked handled. Every service (command manager, sheet window, scroll
 * controller, designer launcher, dialogs) is looked up through the host and its view on each call,
 * so the host reference is the only state held. Async work is passed through AsyncGuard.Wrap with
 * the caller's operation scope.
 */
using System.Threading.Tasks;
using SpreadsheetGear.Commands;

internal abstract class KeyboardHandler
{
  private KeyboardHost host;

  internal KeyboardHandler(KeyboardHost host) => this.host = host;

  internal abstract Task OnKeyDownAsync(OperationScope scope, KeyCommandArgs args);

  internal abstract Task OnKeyUpAsync(OperationScope scope, KeyCommandArgs args);

  internal Task<CommandValidator> GetActiveValidatorAsync(OperationScope scope) => AsyncGuard.Wrap<CommandValidator>(scope, this.GetCommandManager().GetActiveValidatorAsync(scope));

  internal CommandManager GetCommandManager() => this.GetWorkbookContext().GetCommandManager();

  internal DesignerLauncher GetDesignerLauncher() => this.GetView().GetDesignerLauncher();

  internal CommandHost GetCommandHost() => this.GetWorkbookContext().GetCommandHost();

  internal KeyboardHost GetHost() => this.host;

  internal InteractionState GetInteractionState() => this.GetHost().GetInteractionState();

  internal ScrollController GetScrollController() => this.GetHost().GetScrollController();

  internal SheetWindow GetSheetWindow() => this.GetView().GetSheetWindow();

  internal WorkbookContext GetWorkbookContext() => this.GetView().GetWorkbookContext();

  internal ViewController GetView() => this.GetHost().GetView();

  internal Task<bool> ExecuteCommandAsync(OperationScope scope, Command command, bool record) => this.GetSheetWindow().ExecuteCommandAsync(scope, command, record);

  internal void PostCommand(ViewCommand command) => this.GetSheetWindow().PostCommand(command);

  /// <summary>
  /// Handles Ctrl+C, Ctrl+V, Ctrl+X, Ctrl+Y and Ctrl+Z, each only without Shift. It returns false
  /// at once when Alt is held or the view disallows edit commands. The result is true only when the
  /// validator or command manager allows the action and it was started, so unmatched keys can fall
  /// through to other handlers.
  /// </summary>
  internal virtual async Task<bool> HandleEditKeysAsync(OperationScope scope, KeyCommandArgs args)
  {
    bool handled = false;
    if (args.Alt() || !this.GetView().AllowEditCommands)
      return handled;
    switch (args.Key())
    {
      case KeyCode.C:
        if (args.Control() && !args.Shift() && (await AsyncGuard.Wrap<CommandValidator>(scope, this.GetActiveValidatorAsync(scope))).CanCopySelection())
        {
          handled = true;
          await AsyncGuard.Wrap(scope, this.GetView().CopyAsync(scope));
        }
        break;
      case KeyCode.V:
        if (args.Control() && !args.Shift())
        {
          // Paste asks the validator asynchronously, while copy and cut use its synchronous checks
          // inline.
          CommandValidator validator = await AsyncGuard.Wrap<CommandValidator>(scope, this.GetActiveValidatorAsync(scope));
          if (await AsyncGuard.Wrap<bool>(scope, validator.CanDeleteSelectionAsync()))
          {
            handled = true;
            await AsyncGuard.Wrap(scope, this.GetView().PasteAsync(scope));
          }
        }
        break;
      case KeyCode.X:
        if (args.Control() && !args.Shift() && (await AsyncGuard.Wrap<CommandValidator>(scope, this.GetActiveValidatorAsync(scope))).CanDeleteSelection())
        {
          handled = true;
          await AsyncGuard.Wrap(scope, this.GetView().CutAsync(scope));
        }
        break;
      case KeyCode.Y:
        // Redo and undo check the command manager's enabled flags instead of the validator.
        if (args.Control() && !args.Shift() && this.GetCommandManager().RedoEnabled)
        {
          handled = true;
          await AsyncGuard.Wrap<bool>(scope, this.GetCommandManager().RedoAsync(scope));
        }
        break;
      case KeyCode.Z:
        if (args.Control() && !args.Shift() && this.GetCommandManager().UndoEnabled)
        {
          handled = true;
          await AsyncGuard.Wrap<bool>(scope, this.GetCommandManager().UndoAsync(scope));
        }
        break;
    }
    return handled;
  }

  /// <summary>
  /// All branches run synchronously, so the result is wrapped in an already completed task.
  /// </summary>
  internal virtual Task<bool> HandleFunctionKeysAsync(OperationScope scope, KeyCommandArgs args)
  {
    bool handled = false;
    switch (args.Key())
    {
      case KeyCode.F3:
        if (!args.Alt() && !args.Control() && !args.Shift() && this.GetView().AllowWorkbookDesigner)
        {
          this.GetDesignerLauncher().ShowDesigner(scope, (object) this.GetView().GetDesignerTarget());
          handled = true;
        }
        break;
      case KeyCode.F5:
        // F5 and F6 count as handled only when ShowDialog returns a non-null instance.
        if (!args.Alt() && !args.Control() && !args.Shift() && this.ShowDialog("GotoDialog") != null)
          handled = true;
        break;
      case KeyCode.F6:
        if (!args.Alt() && !args.Control() && !args.Shift() && this.GetView().AllowWorkbookExplorer && this.ShowDialog("WorkbookExplorer") != null)
          handled = true;
        break;
      case KeyCode.F9:
        // F9 is always handled whatever the modifiers. Ctrl+Alt+F9 runs a full calculation, and
        // any other combination, including Shift+F9 or Ctrl+F9, runs a normal calculate.
        if (args.Control() && args.Alt())
          this.GetWorkbookContext().WorkbookSet.CalculateFull();
        else
          this.GetWorkbookContext().WorkbookSet.Calculate();
        handled = true;
        break;
    }
    return AsyncGuard.FromResult(handled);
  }

  internal virtual Task OnKeyPressAsync(OperationScope scope, KeyPressArgs args)
  {
    // True when neither or both of Ctrl and Alt are held. For example, typing "a" alone starts an
    // edit at the end of the text with "a" as input, while Ctrl+A leaves the press unhandled.
    if (args.Control() == args.Alt())
    {
      args.SetHandled(true);
      return AsyncGuard.Wrap<bool>(scope, this.GetCommandHost().BeginEditAsync(scope, EditReason.Typing, EditCaret.End, EditSource.User, args.Text()));
    }
    return AsyncGuard.CompletedTask;
  }

  /// <summary>
  /// Used for PageUp and PageDown; any key other than PageDown is treated as upward. With Ctrl it
  /// switches to the adjacent sheet. Holding Alt pages without moving the selection.
  /// </summary>
  internal virtual async Task<bool> HandleNavigationKeysAsync(OperationScope scope, KeyCommandArgs args)
  {
    bool handled = false;
    bool moveSelection = !args.Alt();
    bool pageDown = args.Key() == KeyCode.PageDown;
    if (args.Control())
    {
      await AsyncGuard.Wrap(scope, this.GetView().GetSheetNavigator().ActivateAdjacentSheetAsync(scope, pageDown));
      handled = true;
    }
    else if (args.CanScroll())
    {
      // With Shift the key is still reported as handled but no scroll happens; unshifted, the view
      // scrolls one page.
      if (!args.Shift())
        await AsyncGuard.Wrap<bool>(scope, this.GetScrollController().ScrollPageAsync(scope, moveSelection, pageDown ? Direction.Down : Direction.Up, true, 1));
      handled = true;
    }
    return handled;
  }

  /// <summary>
  /// Starts an empty typing edit only when none is active. If an edit is already running, it
  /// reports true without touching edit mode.
  /// </summary>
  internal virtual Task<bool> StartEditAsync(OperationScope scope, KeyCommandArgs args)
  {
    if (!this.GetCommandHost().IsEditing())
    {
      this.GetCommandHost().SetEditMode(true);
      return AsyncGuard.Wrap<bool>(scope, this.GetCommandHost().BeginEditAsync(scope, EditReason.Typing, EditCaret.End, EditSource.User, ""));
    }
    return AsyncGuard.FromResult(true);
  }

  internal async Task KeyDownAsync(OperationScope scope, KeyCommandArgs args)
  {
    if (this.GetInteractionState().IsInteracting())
      return;
    // The subclass hook runs only for unhandled events. Afterward, navigation and editing keys are
    // marked handled whether or not the hook acted on them.
    if (!args.IsHandled())
      await AsyncGuard.Wrap(scope, this.OnKeyDownAsync(scope, args));
    switch (args.Key())
    {
      case KeyCode.Back:
      case KeyCode.Tab:
      case KeyCode.Enter:
      case KeyCode.Escape:
      case KeyCode.PageUp:
      case KeyCode.PageDown:
      case KeyCode.End:
      case KeyCode.Home:
      case KeyCode.Left:
      case KeyCode.Up:
      case KeyCode.Right:
      case KeyCode.Down:
        args.SetHandled(true);
        break;
    }
  }

  /// <summary>
  /// Key-press and key-up use the same gating as key-down but mark nothing themselves.
  /// </summary>
  internal Task KeyPressAsync(OperationScope scope, KeyPressArgs args)
  {
    if (!this.GetInteractionState().IsInteracting() && !args.IsHandled())
      return AsyncGuard.Wrap(scope, this.OnKeyPressAsync(scope, args));
    return AsyncGuard.CompletedTask;
  }

  internal Task KeyUpAsync(OperationScope scope, KeyCommandArgs args)
  {
    if (!this.GetInteractionState().IsInteracting() && !args.IsHandled())
      return AsyncGuard.Wrap(scope, this.OnKeyUpAsync(scope, args));
    return AsyncGuard.CompletedTask;
  }

  /// <summary>
  /// The dialog is shown with the view's owner as its parent, and callers treat a non-null result
  /// as shown.
  /// </summary>
  internal DialogInstance ShowDialog(string name) => this.GetWorkbookContext().ShowDialog(this.GetView().GetOwner(), name);
}

/*
 * Routes key presses for a spreadsheet window to escape, page, arrow, edit and function-key
 * handlers, and each override lets the base handler try first. tryViewCommandAsync is the entry
 * point: it sorts the key into a group, awaits that group's handler and stores the handler's
 * answer in the event's handled flag. The shared SelectionNavigator supplies the current range and
 * performs moves and commits. Every awaited step is wrapped in AsyncUtil.Track together with the
 * window.
 */
using System.Threading.Tasks;
using SpreadsheetGear.Commands;

internal abstract class Shortcuts : KeyStrokeHandler
{
  private SelectionNavigator navigator;

  internal Shortcuts(SpreadsheetGearxShortcutMenuxCommandsAndMacrosReference helpReference, SelectionNavigator navigator)
    : base(helpReference)
  {
    this.navigator = navigator;
  }

  internal SelectionNavigator Navigator
  {
    get { return navigator; }
  }

  internal override async Task<bool> tryContextMenuAsync(IWindow window, KeyEvent keyEvent)
  {
    // The base handler gets first refusal, and this override's own Delete handling runs only when
    // it declines.
    if (await AsyncUtil.Track(window, base.tryContextMenuAsync(window, keyEvent)))
      return true;

    // Only Delete without Alt, with edit commands allowed, gets past here, so C, V, X, Y and Z
    // routed to this method count as handled only if the base accepted them.
    if (keyEvent.IsAlt || !Settings.AllowEditCommands || keyEvent.Key != Key.Delete)
      return false;

    IRange range = getRange(window);
    if (range == null)
      return false;

    // A refresh happens only for a range whose overlay is a query and whose range already holds a
    // query result; otherwise the key stays unhandled.
    if (range.getXRangeInfo().getOverlay().Type == XRangeType.Query)
    {
      XRange xrange = await AsyncUtil.Track(window, getXRangeAsync(window));
      if (xrange.hasQueryResult())
      {
        Command command;

        command = new RefreshXRange(xrange.getName());
        await AsyncUtil.Track(window, performCommandAsync(window, command, true));

        return true;
      }
    }

    return false;
  }

  internal override async Task<bool> tryGlobalCommandAsync(IWindow window, KeyEvent keyEvent)
  {
    if (await AsyncUtil.Track(window, base.tryGlobalCommandAsync(window, keyEvent)))
      return true;

    // Ctrl+F6 with neither Alt nor Shift counts as handled only when the chart explorer is allowed
    // and a window by that name is found.
    if (keyEvent.Key == Key.F6 && !keyEvent.IsAlt && !keyEvent.IsShift && keyEvent.IsCtrl)
    {
      if (Settings.AllowChartExplorer && findWindow("ChartExplorer") != null)
        return true;
    }

    return false;
  }

  internal override async Task tryViewCommandAsync(IWindow window, KeyEvent keyEvent)
  {
    // Every branch below overwrites this flag, so its final value is whatever the chosen handler
    // returned.
    keyEvent.setHandled(true);

    switch (keyEvent.Key)
    {
      case Key.Escape:
        keyEvent.setHandled(await AsyncUtil.Track(window, processEscape(window, keyEvent)));
        break;

      case Key.PageUp:
      case Key.PageDown:
        keyEvent.setHandled(await AsyncUtil.Track(window, tryPageKeyAsync(window, keyEvent)));
        break;

      case Key.Right:
      case Key.Left:
      case Key.Up:
      case Key.Down:
        // Arrow keys are consumed only when neither Alt nor Ctrl is held.
        keyEvent.setHandled(processCalssicShortcuts(keyEvent));
        break;

      case Key.Delete:
      case Key.C:
      case Key.V:
      case Key.X:
      case Key.Y:
      case Key.Z:
        keyEvent.setHandled(await AsyncUtil.Track(window, tryContextMenuAsync(window, keyEvent)));
        break;

      case Key.F2:
      case Key.F3:
      case Key.F6:
      case Key.F9:
      case Key.F12:
        keyEvent.setHandled(await AsyncUtil.Track(window, tryGlobalCommandAsync(window, keyEvent)));
        break;

      default:
        keyEvent.setHandled(false);
        break;
    }
  }

  internal override Task processMouseAsync(IWindow window, MouseEvent mouseEvent)
  {
    return AsyncUtil.Completed;
  }

  internal override Task processKeyUpAsync(IWindow window, KeyEvent keyEvent)
  {
    // Key releases are marked handled without further work.
    keyEvent.setHandled(true);
    return AsyncUtil.Completed;
  }

  internal override async Task<bool> tryPageKeyAsync(IWindow window, KeyEvent keyEvent)
  {
    if (await AsyncUtil.Track(window, base.tryPageKeyAsync(window, keyEvent)))
      return true;

    // Alt switches page keys to horizontal scrolling; PageDown scrolls one page forward and PageUp
    // one page backward.
    bool vertical = !keyEvent.IsAlt;
    bool isPageDownKey = keyEvent.Key == Key.PageDown;

    await AsyncUtil.Track(window, Scroller.scrollPageAsync(
      window, vertical,
      isPageDownKey ? Direction.Forward : Direction.Backward, true, 1
    ));

    return true;
  }

  bool processCalssicShortcuts(KeyEvent keyEvent)
  {
    if (keyEvent.IsAlt || keyEvent.IsCtrl)
      return false;

    return true;
  }

  async Task<bool> processEscape(IWindow window, KeyEvent keyEvent)
  {
    // Escape is a move of zero rows and columns in Stay mode, scoped to the active cell, and it
    // reports handled even when no range exists and nothing moved.
    await AsyncUtil.Track(window, moveAsync(window, MoveMode.Stay, MoveScope.ActiveCell));

    return true;
  }

  async Task moveAsync(IWindow window, MoveMode mode, MoveScope scope)
  {
    IRange range = getRange(window);
    // Without a current range neither the move nor the commit runs.
    if (range == null)
      return;

    await AsyncUtil.Track(window, Navigator.moveAsync(window, range, 0, 0, mode, scope, MoveOptions.Select | MoveOptions.Scroll));
    // The commit runs only after the move completes, on the same range fetched before the move.
    await AsyncUtil.Track(window, Navigator.commitAsync(window, range));
  }

  IRange getRange(IWindow window)
  {
    return Navigator.getRange(window);
  }
}

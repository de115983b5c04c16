/*
 * Handles keys for a classic interactive view: function keys go to global commands, page keys to
 * page handling, Tab and Enter are consumed with no action, and any other key is left unhandled.
 * Mouse events are ignored and key releases are marked handled.
 */
using System.Threading.Tasks;

internal abstract class ShortcutsClassicInteractive : KeyStrokeHandler
{
  internal ShortcutsClassicInteractive(SpreadsheetGearxShortcutMenuxCommandsAndMacrosReference helpReference)
    : base(helpReference) { }

  internal override async Task tryViewCommandAsync(IWindow window, KeyEvent keyEvent)
  {
    keyEvent.setHandled(true);

    switch (keyEvent.Key)
    {
      case Key.F2:
      case Key.F3:
      case Key.F6:
      case Key.F9:
      case Key.F12:
        keyEvent.setHandled(await AsyncUtil.Track(window, tryGlobalCommandAsync(window, keyEvent)));
        break;

      case Key.PageUp:
      case Key.PageDown:
        keyEvent.setHandled(await AsyncUtil.Track(window, tryPageKeyAsync(window, keyEvent)));
        break;

      // These keep the handled flag set before the switch, so the view swallows them.
      case Key.Tab:
      case Key.Enter:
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
    keyEvent.setHandled(true);
    return AsyncUtil.Completed;
  }
}

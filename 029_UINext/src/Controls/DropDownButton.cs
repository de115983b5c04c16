/*
 * Button whose completed click, fired on mouse release, opens its attached context menu when one
 * is set.
 */
using System.Windows.Controls;

namespace UINext.Controls
{
    public class DropDownButton : Button
    {
        public DropDownButton()
        {
            ClickMode = ClickMode.Release;
        }

        protected override void OnClick()
        {
            base.OnClick();

            if (ContextMenu != null)
            {
                ContextMenu.IsOpen = true;
            }
        }
    }
}

/*
 * Makes a read-only text box that becomes editable on double-click and locks again when it loses
 * keyboard focus. The first click only focuses it. The base mouse handling, such as caret
 * placement, runs only once the box is focused and editable. Double-click unlocks it unless its
 * DataContext is a GroupNodeViewModel whose CantEditName is set.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace UINext.Views
{
    public class DoubleClickTextBox : TextBox
    {
        /// <summary>
        /// Creates but a textbox that, when focused, must be double-clicked in order to be editable
        /// </summary>
        public DoubleClickTextBox ()
        {
            IsReadOnly = true;
            KeyDown += DoubleClickTextBox_KeyDown;
            PreviewKeyDown += DoubleClickTextBox_PreviewKeyDown;
        }

        private void DoubleClickTextBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
        }

        private void DoubleClickTextBox_KeyDown(object sender, KeyEventArgs e)
        {
        }

        protected override void OnPreviewMouseDown(MouseButtonEventArgs e)
        {
            /* we allow the click to propagate but only when the control has
             * already been focused to allow for text editing
             */
            if (IsKeyboardFocused && !IsReadOnly)
            {
                base.OnPreviewMouseDown(e);
            }
            // A click on an unfocused box moves both logical and keyboard focus here, so a
            // following double-click finds it focused.
            if (!IsKeyboardFocusWithin)
            {
                Focus();
                Keyboard.Focus(this);
            }
        }

        protected override void OnMouseDown(MouseButtonEventArgs e)
        {
            base.OnMouseDown(e);

            if (IsReadOnly)
            {
                // While read-only the mouse-down is left unhandled, so it keeps bubbling to the
                // parent elements.
                e.Handled = false;
            }
        }

        protected override void OnPreviewMouseDoubleClick(MouseButtonEventArgs e)
        {
            if (IsReadOnly)
            {
                // Any other DataContext, or a group view model whose CantEditName is false, allows
                // editing.
                if (!(this.DataContext is ViewModels.GroupNodeViewModel groupNodeViewModel) || !groupNodeViewModel.CantEditName)
                {
                    IsReadOnly = false;
                    // Selecting everything means typing replaces the whole existing text.
                    SelectAll();
                }
            }
            if (IsKeyboardFocused)
            {
                base.OnPreviewMouseDoubleClick(e);
            }
        }

        protected override void OnLostKeyboardFocus(KeyboardFocusChangedEventArgs e)
        {
            var elementFocused = Keyboard.FocusedElement;
            // Leaving the box always locks it again, so the next edit needs another double-click.
            IsReadOnly = true;
            base.OnLostKeyboardFocus(e);
        }
    }
}

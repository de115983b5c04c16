/*
 * Puts a TextBox into an editing state and look: I-beam cursor, focusable and focused, raised
 * above siblings in its Panel, white background and a grey one-pixel border.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace UINext.Views.Util
{
    public class TextBoxUtil
    {
        public void MakeEditable(TextBox textBox)
        {
            // --------------------------------------
            // Make the text box editable
            // --------------------------------------
            textBox.Cursor = Cursors.IBeam;
            textBox.Focusable = true;
            Panel.SetZIndex(textBox, 2);
            textBox.Focus();
            textBox.Background = System.Windows.Media.Brushes.White;
            // Text.Length puts the caret after the last character, so typing appends to the
            // existing text.
            textBox.CaretIndex = textBox.Text.Length;
            textBox.BorderBrush = new SolidColorBrush(
                Color.FromRgb(154, 153, 153));
            textBox.BorderThickness = new Thickness(1);
        }
    }
}

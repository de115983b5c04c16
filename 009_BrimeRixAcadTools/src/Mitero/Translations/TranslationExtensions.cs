using System.Windows.Forms;

namespace Mitero.Translations
{
    /// <summary>
    /// Translate() for texts and for forms and controls, through the current language of
    /// TranslationManager.
    /// </summary>
    public static class TranslationExtensions
    {
        public static string Translate(this string text)
        {
            return TranslationManager.Instance.Translate(text);
        }

        /// <summary>The context only groups texts in the language files; the lookup is by the text.</summary>
        public static string Translate(this string text, string context)
        {
            return TranslationManager.Instance.Translate(text);
        }

        /// <summary>Translates the control's text and, when includeChildren is set, that of every control, menu item and column in it.</summary>
        public static void Translate(this Control control, bool includeChildren = true)
        {
            control.Text = control.Text.Translate();
            if (!includeChildren) return;
            foreach (Control child in control.Controls)
            {
                child.Translate(true);
            }
            if (control is ToolStrip strip)
            {
                foreach (ToolStripItem item in strip.Items)
                {
                    item.Text = item.Text.Translate();
                    item.ToolTipText = item.ToolTipText.Translate();
                }
            }
            if (control is DataGridView grid)
            {
                foreach (DataGridViewColumn column in grid.Columns)
                {
                    column.HeaderText = column.HeaderText.Translate();
                }
            }
        }
    }
}

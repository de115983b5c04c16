/*
 * Holds two small helpers. RangeContents captures a spreadsheet range's value, trimmed text and
 * formula, and keeps the range so that the formula can be written back later. WaitCursor shows the
 * wait cursor from construction until Dispose, which suits a using block.
 */
using SpreadsheetGear;
using System;
using System.Windows.Input;

namespace UINext.ViewModels
{
    internal class RangeContents
    {
        private readonly SpreadsheetGear.IRange range;

        public RangeContents(SpreadsheetGear.IRange range)
        {
            Value = range.Value;
            // Text is trimmed when captured, so leading and trailing spaces in the displayed text
            // are not kept.
            Text = range.Text.Trim();
            Formula = range.Formula;
            this.range = range;
        }

        public object Value { get; }
        public string Text { get; }
        public string Formula { get; }

        /// <summary>
        /// Writes the captured formula back to the same range, replacing any formula set since the
        /// snapshot was taken.
        /// </summary>
        public void RestoreFormula()
        {
            range.Formula = Formula;
        }
    }
    internal class WaitCursor : IDisposable
    {
        private Cursor _previousCursor;

        internal WaitCursor()
        {
            // The previous override is saved, even when it is null, so nested wait cursors each
            // restore what they replaced, in reverse order.
            _previousCursor = Mouse.OverrideCursor;

            Mouse.OverrideCursor = Cursors.Wait;
        }

        #region IDisposable Members

        public void Dispose()
        {
            Mouse.OverrideCursor = _previousCursor;
        }

        #endregion
    }
}

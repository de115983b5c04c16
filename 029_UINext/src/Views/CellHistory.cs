using System.Collections.Generic;
using SpreadsheetGear;

namespace UINext.Views
{
    /// <summary>
    /// The cells of the spreadsheet preview that the user left by following a reference
    /// (Ctrl+[), latest last, so that GoBack can return to them. Only the most recent
    /// MaximumCount are kept.
    /// </summary>
    public static class CellHistory
    {
        public const int MaximumCount = 100;
        private static readonly List<IRange> _items = new List<IRange>();

        public static void AddHistoryItem(IRange cell)
        {
            if (cell == null) return;
            lock (_items)
            {
                _items.Add(cell);
                if (_items.Count > MaximumCount)
                {
                    _items.RemoveAt(0);
                }
            }
        }

        /// <summary>
        /// Activates the cell left last and forgets it; does nothing when there is none.
        /// </summary>
        public static void GoBack()
        {
            IRange cell;
            lock (_items)
            {
                if (_items.Count == 0) return;
                cell = _items[_items.Count - 1];
                _items.RemoveAt(_items.Count - 1);
            }
            var sheet = cell.Worksheet;
            sheet.Select();
            cell.Activate();
        }
    }
}

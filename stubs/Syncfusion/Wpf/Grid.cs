// Stand-in for Syncfusion's SfDataGrid (Syncfusion.UI.Xaml.Grid with its records view, .Grid.Helpers, .ScrollAxis, Syncfusion.Data.Extensions):
// a grid over ItemsSource with its columns, records view, selection, search and row-height query.
// Compile-only: Mono has no WPF.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Syncfusion.UI.Xaml.ScrollAxis;

namespace Syncfusion.UI.Xaml.Grid
{
    public class SfDataGrid : Control
    {
        private IEnumerable _itemsSource;

        public SfDataGrid()
        {
            SearchHelper = new SearchHelper(this);
            GridColumnSizer = new GridColumnSizer(this);
            VisualContainer = new VisualContainer();
        }

        public IEnumerable ItemsSource
        {
            get => _itemsSource;
            set
            {
                _itemsSource = value;
                // The view copies the records once, when ItemsSource is set, so items added to or
                // removed from that collection afterwards do not show in View.Records, unlike
                // Syncfusion's grid, which follows collection changes.
                View = new CollectionViewAdv(value);
            }
        }

        public Columns Columns { get; } = new Columns();

        public ObservableCollection<object> SelectedItems { get; } = new ObservableCollection<object>();

        public object SelectedItem { get; set; }

        /// <summary>The index of the selected record; setting it selects that record (-1 clears the selection).</summary>
        public int SelectedIndex
        {
            get => SelectedItem == null ? -1 : View.Records.FindIndex(r => Equals(r.Data, SelectedItem));
            set
            {
                SelectedItem = value >= 0 && value < View.Records.Count ? View.Records[value].Data : null;
                SelectItems(SelectedItem == null ? new object[0] : new[] { SelectedItem });
            }
        }

        public ICollectionViewAdv View { get; private set; } = new CollectionViewAdv(null);

        public SearchHelper SearchHelper { get; }

        public GridColumnSizer GridColumnSizer { get; }

        internal VisualContainer VisualContainer { get; }

        /// <summary>The header row comes first, so row 1 is record 0; the header row gives -1.</summary>
        public int ResolveToRecordIndex(int rowIndex) => rowIndex - 1;

        public event EventHandler<CurrentCellBeginEditEventArgs> CurrentCellBeginEdit;
        public event EventHandler<QueryRowHeightEventArgs> QueryRowHeight;
        public event EventHandler<GridSelectionChangedEventArgs> SelectionChanged;

        public void SelectItems(IEnumerable<object> items)
        {
            SelectedItems.Clear();
            foreach (var item in items)
                SelectedItems.Add(item);
            SelectionChanged?.Invoke(this, new GridSelectionChangedEventArgs(this));
        }

        public bool BeginEdit(GridColumn column)
        {
            var args = new CurrentCellBeginEditEventArgs(this) { Column = column };
            CurrentCellBeginEdit?.Invoke(this, args);
            return !args.Cancel;
        }

        public double GetRowHeight(int rowIndex, double defaultHeight)
        {
            var args = new QueryRowHeightEventArgs(this) { RowIndex = rowIndex, Height = defaultHeight };
            QueryRowHeight?.Invoke(this, args);
            return args.Height;
        }
    }

    public class GridColumn
    {
        public string MappingName { get; set; }
        public string HeaderText { get; set; }
    }

    public class GridTextColumn : GridColumn
    {
    }

    public class Columns : ObservableCollection<GridColumn>
    {
    }

    public class GridEventArgs : EventArgs
    {
        public GridEventArgs(object originalSender)
        {
            OriginalSender = originalSender;
        }

        public object OriginalSender { get; }
    }

    public class GridHandledEventArgs : GridEventArgs
    {
        public GridHandledEventArgs(object originalSender) : base(originalSender) { }
        public bool Handled { get; set; }
    }

    public class CurrentCellBeginEditEventArgs : GridEventArgs
    {
        public CurrentCellBeginEditEventArgs(object originalSender) : base(originalSender) { }
        public GridColumn Column { get; set; }
        public bool Cancel { get; set; }
    }

    public class QueryRowHeightEventArgs : GridHandledEventArgs
    {
        public QueryRowHeightEventArgs(object originalSender) : base(originalSender) { }
        public int RowIndex { get; set; }
        public double Height { get; set; }
    }

    public class GridSelectionChangedEventArgs : GridEventArgs
    {
        public GridSelectionChangedEventArgs(object originalSender) : base(originalSender) { }
    }

    public class GridRowSizingOptions
    {
    }

    /// <summary>Auto row heights come from the drawn cells; with nothing drawn here there is none to give.</summary>
    public class GridColumnSizer
    {
        private readonly SfDataGrid _grid;

        public GridColumnSizer(SfDataGrid grid)
        {
            _grid = grid;
        }

        public bool GetAutoRowHeight(int rowIndex, GridRowSizingOptions options, out double autoHeight, bool canUpdateRowHeight)
        {
            autoHeight = double.NaN;
            return false;
        }
    }

    /// <summary>Search marks the records whose mapped values contain the text.</summary>
    public class SearchHelper
    {
        private readonly SfDataGrid _grid;

        public SearchHelper(SfDataGrid grid)
        {
            _grid = grid;
        }

        public string SearchText { get; private set; } = string.Empty;

        public IList<object> Matches { get; } = new List<object>();

        public void Search(string text)
        {
            SearchText = text ?? string.Empty;
            Matches.Clear();
            foreach (var record in _grid.View.Records)
            {
                var data = record.Data;
                if (data == null)
                    continue;
                var found = _grid.Columns.Any(c =>
                {
                    var value = data.GetType().GetProperty(c.MappingName ?? string.Empty)?.GetValue(data);
                    return value != null && value.ToString().IndexOf(SearchText, StringComparison.CurrentCultureIgnoreCase) >= 0;
                });
                if (found)
                    Matches.Add(data);
            }
        }

        public void ClearSearch()
        {
            SearchText = string.Empty;
            Matches.Clear();
        }
    }

    /// <summary>The panel that holds the grid's rows; row and column of a point at the standard row height.</summary>
    public class VisualContainer : Panel
    {
        public double RowHeight { get; set; } = 24;

        public RowColumnIndex PointToCellRowColumnIndex(Point point, bool allowOutsideLines)
        {
            if (point.X < 0 || point.Y < 0)
                return RowColumnIndex.Empty;
            // The column is always 0, the scroll offset and allowOutsideLines are ignored, and
            // every row is taken as RowHeight tall, whereas Syncfusion looks up the real cell: the
            // point (50, 60) gives row 2, column 0, which ResolveToRecordIndex turns into record
            // 1.
            return new RowColumnIndex((int)(point.Y / RowHeight), 0);
        }
    }
}

namespace Syncfusion.UI.Xaml.Grid.Helpers
{
    using Syncfusion.UI.Xaml.Grid;

    public static class GridHelper
    {
        public static VisualContainer GetVisualContainer(this SfDataGrid grid) => grid.VisualContainer;
    }
}

namespace Syncfusion.UI.Xaml.ScrollAxis
{
    public struct RowColumnIndex
    {
        public RowColumnIndex(int rowIndex, int columnIndex)
        {
            RowIndex = rowIndex;
            ColumnIndex = columnIndex;
            IsEmpty = false;
        }

        public static RowColumnIndex Empty => new RowColumnIndex { IsEmpty = true, RowIndex = -1, ColumnIndex = -1 };

        public int RowIndex { get; private set; }
        public int ColumnIndex { get; private set; }
        public bool IsEmpty { get; private set; }
    }
}

namespace Syncfusion.UI.Xaml.Grid
{
    public interface ICollectionViewAdv
    {
        ObservableCollection<GroupDescription> GroupDescriptions { get; }
        RecordsList Records { get; }
        Group TopLevelGroup { get; }
    }

    public class NodeEntry
    {
        public virtual bool IsRecords => false;
    }

    public class RecordEntry : NodeEntry
    {
        public RecordEntry(object data)
        {
            Data = data;
        }

        public object Data { get; }

        public override bool IsRecords => true;
    }

    public class RecordsList : List<RecordEntry>
    {
    }

    public class Group : NodeEntry
    {
        public List<NodeEntry> DisplayElements { get; } = new List<NodeEntry>();
    }

    internal sealed class CollectionViewAdv : ICollectionViewAdv
    {
        public CollectionViewAdv(IEnumerable source)
        {
            if (source != null)
                foreach (var item in source)
                    Records.Add(new RecordEntry(item));
            // GroupDescriptions has no effect here, so the top-level group always lists the
            // records flat in source order, whereas Syncfusion groups, sorts and filters the
            // records in its view.
            TopLevelGroup.DisplayElements.AddRange(Records);
        }

        public ObservableCollection<GroupDescription> GroupDescriptions { get; } = new ObservableCollection<GroupDescription>();
        public RecordsList Records { get; } = new RecordsList();
        public Group TopLevelGroup { get; } = new Group();
    }
}

namespace Syncfusion.Data.Extensions
{
    public static class EnumerableExtensions
    {
        public static List<T> ToList<T>(this IEnumerable source) => source == null ? new List<T>() : source.Cast<T>().ToList();
    }
}

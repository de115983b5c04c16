/*
 * Hosts the main content: the problems list grid, the reports tabs and the spreadsheet preview.
 * The preview lives either in the embedded pane or in a separate PreviewWindow held per thread.
 * The data context is the main view model; problems-list clicks and selection are passed to it.
 * When a MainWindowViewModel arrives, it gets a factory that creates or reuses one undo history
 * window. The search box shows a placeholder while empty and runs or clears a grid search on Enter
 * or Escape.
 */
using ModelMaker.ViewServiceProvider;
using FenbeRo;
using Syncfusion.UI.Xaml.Grid;
using Syncfusion.UI.Xaml.Grid.Helpers;
using Syncfusion.UI.Xaml.ScrollAxis;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using UINext.Compatibility;
using UINext.Services.VmServiceProvider;
using UINext.ViewModels;
using UINext.Views.Util;

namespace UINext.Views
{
    /// <summary>
    /// Interaction logic for MainWindowControl.xaml
    /// </summary>
    public partial class MainWindowControl : UserControl, IMainWindowControlServiceProvider
    {
        /// <summary>
        /// ThreadStatic gives each thread its own slot. All instances of this control on one thread
        /// share the preview window, and another thread sees null here.
        /// </summary>
        [ThreadStatic]
        static PreviewWindow _previewWindowInstance;

        object IMainWindowControlServiceProvider.DataContext => DataContext;

        public PreviewWindow GetPreviewWindow()
        {
            return PreviewWindow;
        }
        public ReportsTabControl MainReportsTabControl
        {
            get
            {
                return this.ReportsTabControl;
            }
        }

        public Panel MainContentControl => ChildContentControl;

        public PreviewPane MainPreviewPane => this.PreviewPane;

        // Returns null if PreviewWindow has not been created (e.g. not visible).
        public PreviewWindow PreviewWindow
        {
            get { return _previewWindowInstance; }
            set { _previewWindowInstance = value; }
        }

        public MainWindowControl()
        {
            MaterialDesignReferenceUtil.InitializeMaterialDesign();
            InitializeComponent();

            // An undo history window that already exists takes the undo manager again whenever
            // this control is created.
            if (UndoHistoryWindow.Instance != null)
            {
                UndoHistoryWindow.Instance.AcquireUndoManager();
            }

            // The main window's "undo history" command opens the window through this.
            DataContextChanged += (s, e) =>
            {
                // Only a MainWindowViewModel receives the factory; any other data context leaves
                // it unset.
                if (e.NewValue is MainWindowViewModel viewModel)
                    viewModel.CreateUndoHistoryWindow = GetOrCreateUndoHistoryWindow;
            };
        }

        private void MainWindowControl_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
        }

        private static void Dispatcher_UnhandledException(object sender, DispatcherUnhandledExceptionEventArgs e)
        {
            // Submission failures are swallowed so the handler itself never throws. If a
            // submission throws, Handled stays false and the exception remains unhandled.
            try
            {
                Telemetry.SubmitException(e.Exception);
                Telemetry.SubmitIssue($"Unhandled exception in Main Window control {e.Exception.Message}");
                e.Handled = true;
            }
            catch (Exception)
            {
                //Swallow any exception thrown from submitting a crash report.
            }
        }

        internal static IWindow GetOrCreateUndoHistoryWindow()
        {
            // Created on first use and then reused; every call, new window or not, re-acquires the
            // undo manager before returning it.
            if (UndoHistoryWindow.Instance == null)
            {
                UndoHistoryWindow.Instance = new UndoHistoryWindow();
            }

            UndoHistoryWindow.Instance.AcquireUndoManager();

            return UndoHistoryWindow.Instance;
        }

        public ISpreadsheetPreviewHost GetSpreadsheetPreviewHost(SpreadsheetHostKind hostKind)
        {
            var vmService = (IMainWindowVmServiceProvider)DataContext;

            switch (hostKind)
            {
                case SpreadsheetHostKind.Embedded:
                    {
                        // Embedded mode only sets the flag and returns the pane; an existing
                        // separate preview window is left as it is.
                        vmService.Set_SpreadsheetPreview_IsEmbedded(true);
                        return PreviewPane;
                    }

                case SpreadsheetHostKind.Window:
                    {
                        // An existing preview window is closed and dropped first, so at most one
                        // is held and each request gets a fresh window built from the current
                        // spreadsheet preview.
                        if (PreviewWindow != null)
                        {
                            PreviewWindow.Close();

                            PreviewWindow = null;
                        }

                        vmService.Set_SpreadsheetPreview_IsEmbedded(false);

                        PreviewWindow = new PreviewWindow(vmService.Get_SpreadsheetPreview());
                        // Lets this WPF window receive keyboard input correctly when it is opened
                        // modelessly alongside Windows Forms.
                        System.Windows.Forms.Integration.ElementHost.EnableModelessKeyboardInterop(PreviewWindow);

                        return PreviewWindow;
                    }

                default:
                    throw new InvalidOperationException($"{hostKind} is not currently supported.");
            }
        }
        private void FindWhereClicked(MouseButtonEventArgs e)
        {

            VisualContainer container = GridHelper.GetVisualContainer(ProblemsList);
            // Maps the mouse position to a grid cell. A click outside any cell, or on a row that
            // resolves to no record, ends the lookup.
            RowColumnIndex rowColumnIndex = container.PointToCellRowColumnIndex(e.GetPosition(container), false);
            if (rowColumnIndex.IsEmpty)
            {
                return;
            }
            int index = ProblemsList.ResolveToRecordIndex(rowColumnIndex.RowIndex);
            if (index < 0)
            {
                return;
            }
            // With grouping, the index counts display elements, so group headers can be hit and
            // are skipped below; without grouping, it indexes the records directly.
            var nodeEntry = ProblemsList.View.GroupDescriptions.Count == 0 ? ProblemsList.View.Records[index] : ProblemsList.View.TopLevelGroup.DisplayElements[index];
            if (!nodeEntry.IsRecords)
            {
                return;
            }
            var row = (nodeEntry as RecordEntry).Data;
            // The value is read by reflection from the property bound to the second column, and a
            // null value is sent as an empty string.
            var objClicked = row.GetType().GetProperty(ProblemsList.Columns[1].MappingName).GetValue(row) ?? string.Empty;

            (DataContext as IMainWindowVmServiceProvider)?.FindWhereClicked(objClicked.ToString());
        }
        private void ProblemsList_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            FindWhereClicked(e);
        }

        private void PreviewPane_LostFocus(object sender, RoutedEventArgs e)
        {
            // Moving focus between elements inside the pane also raises LostFocus here, so it is
            // ignored until focus has left the pane entirely.
            if (PreviewPane.IsKeyboardFocusWithin)
            {
                return;
            }

            if (DataContext is not MainWindowViewModel vm)
            {
                return;
            }

            // Leaving the pane in full mode with pending preview changes runs the preview command.
            if (vm.FullMode && vm.PreviewHasChanges)
            {
                vm.PreviewCommand.Execute(null);
            }
        }

        private const double _minIssuesTableRowHeight = 10;
        private static GridRowSizingOptions _rowSizingOptions = new GridRowSizingOptions();

        private void ProblemsList_QueryRowHeight(object sender, QueryRowHeightEventArgs e)
        {
            var grid = sender as SfDataGrid;
            double val = Double.NaN;
            // The auto height is applied only when it is above 10. For example, 8 or NaN keeps the
            // grid's default row height, while 24 is used.
            if (grid.GridColumnSizer.GetAutoRowHeight(e.RowIndex, _rowSizingOptions, out val, false))
            {
                if (!(val > _minIssuesTableRowHeight))
                    return;
                e.Height = val;
                e.Handled = true;
            }

        }
        private void ProblemsList_SelectionChanged(object sender, GridSelectionChangedEventArgs e)
        {
            var grid = sender as SfDataGrid;
            var vm = DataContext as MainWindowViewModel;
            // The view model's selection is replaced rather than merged, so it mirrors the grid's
            // selected items; the cast throws on any item that is not a ProblemToDisplay.
            vm.SelectedProblems.Clear();
            vm.SelectedProblems.AddRange(grid.SelectedItems.Cast<ProblemToDisplay>());
        }

        private void ProblemsListSearchTextBox_OnGotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            // Cleared only when the box holds exactly the placeholder, so text typed earlier is
            // kept.
            if (ProblemsListSearchTextBox.Text == "Search Problems List")
            {
                ProblemsListSearchTextBox.Clear();
            }
        }

        private void ProblemsListSearchTextBox_OnKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == System.Windows.Input.Key.Return || e.Key == System.Windows.Input.Key.Return)
            {
                // Enter searches the grid with the typed text, or clears the search when the box
                // is empty; Escape clears both the box and the search.
                if (ProblemsListSearchTextBox.Text.Length > 0)
                {
                    ProblemsList.SearchHelper.Search(ProblemsListSearchTextBox.Text);
                }
                else
                {
                    ProblemsList.SearchHelper.ClearSearch();
                }
                e.Handled = true;
            }
            else if (e.Key == Key.Escape)
            {
                ProblemsListSearchTextBox.Clear();
                ProblemsList.SearchHelper.ClearSearch();
                e.Handled = true;
            }
        }

        private void ProblemsListSearchTextBox_OnLostKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            if (ProblemsListSearchTextBox.Text.Length == 0)
            {
                // Restores the placeholder that the got-focus handler removes.
                ProblemsListSearchTextBox.Text = "Search Problems List";
            }
        }
    }
}

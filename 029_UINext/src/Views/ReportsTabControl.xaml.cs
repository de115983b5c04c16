/*
 * Hosts the report tabs in MainTabControl. When a tab is removed or replaced, it moves focus to a
 * focusable ancestor and makes sure a tab is still selected. Reports can be reordered with menu
 * items that shift the selected report one place with wrap-around. They can also be reordered by
 * dragging one tab onto another. Menu moves send a ReportMovement to the shared reports view
 * model's MoveReportCommand; drag moves send an index pair to ChangeItemsOrderCommand.
 */
using System;
using System.Collections.Specialized;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using FenbeRo;
using SpreadsheetGear.Shapes;
using UINext.Compatibility;
using UINext.Helpers;
using UINext.ViewModels;

namespace UINext.Views
{
    /// <summary>
    /// Interaction logic for ReportsTabControl.xaml
    /// </summary>
    public partial class ReportsTabControl : UserControl
    {
        public ReportsTabControl()
        {
            InitializeComponent();

            // A weak subscription keeps the Items collection from holding this control alive
            // through its handler.
            WeakEventManager<INotifyCollectionChanged, NotifyCollectionChangedEventArgs>
                .AddHandler(MainTabControl.Items, "CollectionChanged", ReportsTabControl_CollectionChanged);
        }

        private void ReportsTabControl_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // The removed tab may have held focus. The loop walks up the logical Parent chain to
            // the first focusable ancestor and makes it the focused element of this control's
            // focus scope; if none is found, null is passed.
            if (e.Action == NotifyCollectionChangedAction.Remove || e.Action == NotifyCollectionChangedAction.Replace)
            {
                FrameworkElement currentFocusedElement = this;
                FrameworkElement parentElement = currentFocusedElement.Parent as FrameworkElement;
                while (parentElement != null && parentElement != null && !parentElement.Focusable) { parentElement = parentElement.Parent as FrameworkElement; }
                FocusManager.SetFocusedElement(FocusManager.GetFocusScope(currentFocusedElement), parentElement);
            }

            // Select the first report when none is selected
            TrySelectFirstIndex();
        }

        /// <summary>
        /// Runs after every collection change, so adding the first report or removing the selected
        /// one leaves tab 0 selected.
        /// </summary>
        private void TrySelectFirstIndex()
        {
            // if there is no selected report and there is at least one report in the report tab
            if (MainTabControl.SelectedIndex == -1 && MainTabControl.Items.Count > 0)
            {
                MainTabControl.SelectedIndex = 0;
            }
        }

        private void MoveLeftClick(object sender, RoutedEventArgs e)
        {
            moveReport(sender as MenuItem, MainTabControl.SelectedIndex, MainTabControl.Items.Count, (x) => x - 1);
        }

        private void MoveRightClick(object sender, RoutedEventArgs e)
        {
            moveReport(sender as MenuItem, MainTabControl.SelectedIndex, MainTabControl.Items.Count, (x) => x + 1);
        }

        private void moveReport(MenuItem menuItem, int currIndex, int noOfReports, Func<int, int> moveReportHow)
        {
            // Moves wrap around: with 3 reports, moving index 0 left gives -1, which becomes 2,
            // and moving index 2 right gives 3, which becomes 0.
            var newIndex = moveReportHow.Invoke(currIndex);
            if (newIndex >= noOfReports)
            {
                newIndex = 0;
            }
            if (newIndex < 0)
            {
                newIndex = noOfReports - 1;
            }

            ProjectReportHandler.Instance.GetReportsControlViewModel().MoveReportCommand?.Execute(new ReportMovement(currIndex, newIndex));
        }

        /// <summary>
        /// An attached property lets a MenuItem in XAML carry a command; WPF finds it through the
        /// static Get and Set accessors below.
        /// </summary>
        public static readonly DependencyProperty MoveReportCommandProperty =
            DependencyProperty.RegisterAttached("MoveReportCommand", typeof(ICommand), typeof(ReportsTabControl), new PropertyMetadata(null));
        public static ICommand GetMoveReportCommand(MenuItem menuItem)
        {
            return (ICommand)menuItem.GetValue(MoveReportCommandProperty);
        }
        public static void SetMoveReportCommand(MenuItem menuItem, ICommand value)
        {
            menuItem.SetValue(MoveReportCommandProperty, value);
        }

        #region Drag+Drop

        public static readonly DependencyProperty ChangeItemsOrderCommandProperty =
            DependencyProperty.Register("ChangeItemsOrderCommand", typeof(ICommand), typeof(ReportsTabControl), new PropertyMetadata(null));
        public ICommand ChangeItemsOrderCommand
        {
            get { return (ICommand)GetValue(ChangeItemsOrderCommandProperty); }
            set { SetValue(ChangeItemsOrderCommandProperty, value); }
        }

        private void TabItem_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            var draggedItem = e.Source as TabItem;

            if (draggedItem == null)
                return;

            // Any mouse move with the left button down starts a drag. DoDragDrop does not return
            // until the drop ends, and the TabItem itself is the data that TabItem_Drop reads back
            // by type.
            if (Mouse.PrimaryDevice.LeftButton == MouseButtonState.Pressed)
            {
                try
                {
                    DragDrop.DoDragDrop(draggedItem, draggedItem, DragDropEffects.All);
                }
                catch (ArgumentOutOfRangeException)
                {
                    // This failure is reported through Telemetry and not rethrown, so a failed
                    // drag leaves the tabs unchanged.
                    Telemetry.SubmitIssue("Could not drag one of the report tabs", null);
                }
            }
        }

        private void TabItem_Drop(object sender, DragEventArgs e)
        {
            var droppedItem = e.Source as TabItem;

            if (droppedItem != null)
            {
                var draggedItem = e.Data.GetData(typeof(TabItem)) as TabItem;
                // Dropping a tab onto itself does nothing.
                if (draggedItem != null && !droppedItem.Equals(draggedItem))
                {
                    var tabControl = droppedItem.TryFindVisualParent<TabControl>();
                    if (tabControl != null)
                    {
                        // Positions come from each tab's DataContext in Items, so a tab generated
                        // for a bound report is found through that report. For example, dragging
                        // the third tab onto the first sends (2, 0).
                        var droppedIndex = tabControl.Items.IndexOf(droppedItem.DataContext);

                        if (droppedIndex != -1)
                        {
                            var draggedIndex = tabControl.Items.IndexOf(draggedItem.DataContext);
                            ChangeItemsOrderCommand?.Execute(new Tuple<int, int>(draggedIndex, droppedIndex));
                        }
                    }
                }
            }
        }

        private void ElementToFakeDragOverEffect_OnPreviewDragOver(object sender, DragEventArgs e)
        {
            e.Effects = DragDropEffects.All;
            e.Handled = true;
        }

        #endregion

        /// <summary>
        /// The button's command runs on the preview mouse press with a null parameter, instead of
        /// on the button's click.
        /// </summary>
        private void CloseButton_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var button = sender as Button;
            if (button != null)
            {
                button.Command?.Execute(null);
            }
        }
    }
}

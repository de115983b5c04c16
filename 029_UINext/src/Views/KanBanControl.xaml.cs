using System;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using UINext.Helpers;
using UINext.ViewModels;

namespace UINext.Views
{
    internal sealed partial class KanBanControl : UserControl, IScrollableView, IView
    {
        /// <summary>
        /// This is a System.Timers.Timer, so Elapsed is raised on a thread-pool thread, not the UI
        /// thread. Everything it does must go through the Dispatcher.
        /// </summary>
        private readonly Timer _autoScrollingTimer;
        private bool _autoScrollingActive;
        private const int AutoScrollingInterval = 64;

        /// <summary>
        /// True if the selection of the ZoomComboBox changed since the last drop down close operation, false otherwise.
        /// </summary>
        private bool _zoomComboBoxSelectionChanged;

        /// <summary>
        /// Constructor.
        /// </summary>
        public KanBanControl()
        {
            InitializeComponent();

            // A 64 ms interval gives about 15 ticks per second, and each tick scrolls at most one
            // line.
            _autoScrollingTimer = new Timer(AutoScrollingInterval);
            _autoScrollingTimer.AutoReset = true;
            _autoScrollingTimer.Elapsed += AutoScrollingTimerElapsed;

            _zoomComboBoxSelectionChanged = false;
        }

        /// <summary>
        /// Gets or sets the view's data context.
        /// </summary>
        object IView.DataContext
        {
            get { return DataContext; }
            set { DataContext = value; }
        }

        /// <summary>
        /// Scrolls the given scroll viewer horizontally one line left if the given mouse position is on its left border and
        /// one line right if the given mouse position is on its right border.
        /// </summary>
        /// <param name="scrollViewer">The scroll viewer to potentially scroll.</param>
        /// <param name="mousePosition">The mouse position to determine the scroll direction.</param>
        private void AutoScrollHorizontallyIfRequired(ScrollViewer scrollViewer, Point mousePosition)
        {
            Validator.Validate(scrollViewer, nameof(scrollViewer));

            // The edge band on each side is as wide as the system's vertical scroll bar. This
            // keeps the hot zone in step with the system metric instead of a fixed size.
            var verticalOffset = SystemParameters.VerticalScrollBarWidth;
            var x = mousePosition.X;

            // The position must be strictly greater than 0, so a pointer exactly on or left of the
            // edge does not scroll.
            if (x > 0.0 && x <= verticalOffset)
            {
                if (scrollViewer.HorizontalOffset != 0.0)
                {
                    Dispatcher.Invoke(scrollViewer.LineLeft, DispatcherPriority.Render);

                    // The offset is checked again after scrolling. Once the start is reached, the
                    // timer is not started, so scrolling stops at the edge.
                    if (scrollViewer.HorizontalOffset != 0.0)
                    {
                        _autoScrollingActive = true;
                        _autoScrollingTimer.Start();

                        return;
                    }
                }
            }
            else if (x >= scrollViewer.ViewportWidth - verticalOffset && x < scrollViewer.ViewportWidth)
            {
                if (scrollViewer.HorizontalOffset != scrollViewer.ScrollableWidth)
                {
                    Dispatcher.Invoke(scrollViewer.LineRight, DispatcherPriority.Render);

                    // This mirrors the left side: once the scrollable width is reached, no further
                    // tick is started.
                    if (scrollViewer.HorizontalOffset != scrollViewer.ScrollableWidth)
                    {
                        _autoScrollingActive = true;
                        _autoScrollingTimer.Start();

                        return;
                    }
                }
            }
            else
            {
                // This branch holds the only Stop call. The timer stops when the position is in
                // neither edge band.
                _autoScrollingTimer.Stop();
                _autoScrollingActive = false;
            }
        }

        /// <summary>
        /// Auto scrolls the items view horizontally if needed.
        /// </summary>
        private void AutoScrollingTimerElapsed(object sender, EventArgs e)
        {
            // This marshals the whole check onto the UI thread, because it reads the mouse and
            // scroll viewer and may scroll. The mouse position is re-read on every tick, so
            // scrolling follows the pointer without any mouse move or drag-over event.
            Dispatcher.Invoke(() => AutoScrollHorizontallyIfRequired(ItemsViewScrollViewer,
                Mouse.GetPosition(ItemsViewScrollViewer)), DispatcherPriority.Send);
        }

        /// <summary>
        /// Executes the given command and sets e.Handled to true if the command could be executed.
        /// </summary>
        /// <param name="command">The command to execute.</param>
        /// <param name="e">The routed event's state.</param>
        private void ExecuteCommand(ICommand command, RoutedEventArgs e)
        {
            Validator.Validate(command, nameof(command));
            Validator.Validate(e, nameof(e));

            // A command that cannot run leaves e unhandled, so the event keeps routing to other
            // handlers.
            if (command.CanExecute(null))
            {
                command.Execute(null);
                e.Handled = true;
            }
        }

        /// <summary>
        /// Returns the given parent element or its first descendant having the specified name and the specified type,
        /// checking immediate children before deeper ones, or default( <typeparamref name="T"/> ) if no such element exists.
        /// </summary>
        /// <param name="parentElement">The parent element to search.</param>
        /// <param name="templatePartName">The name of the element to find.</param>
        /// <returns>The found element.</returns>
        /// <typeparam name="T">The element's type.</typeparam>
        private static T GetControlTemplatePart<T>(FrameworkElement parentElement, string templatePartName)
            where T : FrameworkElement
        {
            Validator.Validate(parentElement, nameof(parentElement));
            Validator.Validate(templatePartName, nameof(templatePartName));

            // The type must match exactly. An element of a class derived from T with the same name
            // is not returned.
            if (parentElement.Name == templatePartName && parentElement.GetType() == typeof(T))
            {
                return (T)parentElement;
            }

            FrameworkElement childElement;
            int childrenCount = VisualTreeHelper.GetChildrenCount(parentElement);

            // All immediate children are checked before recursing. A match at a shallower level
            // beneath the first child therefore wins over one deeper under it.
            for (int i = 0; i < childrenCount; i++)
            {
                childElement = VisualTreeHelper.GetChild(parentElement, i) as FrameworkElement;

                if (childElement != null && childElement.Name == templatePartName && childElement.GetType() == typeof(T))
                {
                    return (T)childElement;
                }
            }
            
            for (int i = 0; i < childrenCount; i++)
            {
                childElement = VisualTreeHelper.GetChild(parentElement, i) as FrameworkElement;

                if (childElement != null)
                {
                    T templatedChildElement = GetControlTemplatePart<T>(childElement, templatePartName);

                    if (templatedChildElement != null)
                    {
                        return templatedChildElement;
                    }
                }
            }

            // This returns null when no element matches. Callers must allow for that.
            return default(T);
        }

        /// <summary>
        /// Scrolls the items view horizontally if necessary.
        /// </summary>
        private void ItemsViewHorizontalScrollBar_OnScroll(object sender, ScrollEventArgs e)
        {
            // The viewer's own horizontal bar is hidden, so this separate bar is the only
            // horizontal scroll control. Its Maximum and ViewportSize are bound to the viewer.
            if (sender == ItemsViewHorizontalScrollBar)
            {
                ItemsViewScrollViewer.ScrollToHorizontalOffset(e.NewValue);
                e.Handled = true;
            }
        }

        /// <summary>
        /// Necessary because the scroll viewer doesn't handle its own scrolling while dragging.
        /// </summary>
        private void ItemsViewScrollViewer_MouseMove(object sender, MouseEventArgs e)
        {
            // While the timer is running, it alone drives the scrolling. Returning here keeps a
            // mouse move from scrolling a second line between ticks.
            if (_autoScrollingActive)
            {
                return;
            }

            AutoScrollHorizontallyIfRequired(ItemsViewScrollViewer, e.GetPosition(ItemsViewScrollViewer));
        }

        /// <summary>
        /// Forwards the scroll change onto the items view horizontal scroll bar when required.
        /// </summary>
        private void ItemsViewScrollViewer_OnScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            if (sender == ItemsViewScrollViewer)
            {
                // Setting Value from code does not raise the bar's Scroll event. The two handlers
                // therefore do not feed back into each other.
                ItemsViewHorizontalScrollBar.Value = e.HorizontalOffset;
                e.Handled = true;
            }
        }

        /// <summary>
        /// Necessary because the scroll viewer doesn't handle its own scrolling while dragging.
        /// </summary>
        private void ItemsViewScrollViewer_PreviewDragOver(object sender, DragEventArgs e)
        {
            // This is the same rule as the mouse-move handler: during a drag, the timer alone
            // scrolls once it is active.
            if (_autoScrollingActive)
            {
                return;
            }

            AutoScrollHorizontallyIfRequired(ItemsViewScrollViewer, e.GetPosition(ItemsViewScrollViewer));
        }

        /// <summary>
        /// Clears the view model's selection when clicking on an empty area inside the kan ban control.
        /// </summary>
        private void KanBanControl_OnMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            var viewModel = DataContext as KanBanViewModel;
            var clickedSource = e.Source;

            if (viewModel != null)
            {
                // A source of the control itself or of the ItemsControl means the click hit empty
                // space rather than a node.
                if (clickedSource is KanBanControl || clickedSource is ItemsControl)
                {
                    ExecuteCommand(viewModel.ClearSelectionCommand, e);
                }
            }
        }

        /// <summary>
        /// Handles the key down events for the kan ban control.
        /// </summary>
        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            var viewModel = DataContext as KanBanViewModel;
            var key = e.Key;
            var modifiers = e.KeyboardDevice.Modifiers;
            var source = e.Source;
            var originalSource = e.OriginalSource;

            // Keys typed into a text box are left alone, so arrows and Delete still edit the text.
            if (viewModel != null && !(originalSource is TextBox))
            {
                if (source is KanBanControl || source is GroupNodeControl || source is ItemsControl || source is EquationNodeControl)
                {
                    // Modifiers are compared for equality, so only the exact combination matches.
                    // For example, Ctrl+Alt+Down runs nothing.
                    if (modifiers == ModifierKeys.Alt)
                    {
                        if (key == Key.Down)
                        {
                            ExecuteCommand(viewModel.FoldSectionBelowCommand, e);
                        }
                    }
                    else if (modifiers == ModifierKeys.Control)
                    {
                        if (key == Key.Down || key == Key.Left || key == Key.Right || key == Key.Up)
                        {
                            // Focus moves to this control for all four Ctrl+arrow keys, even when
                            // the move command cannot run.
                            Keyboard.Focus(this);
                        }

                        if (key == Key.Down)
                        {
                            ExecuteCommand(viewModel.MoveSelectionDownCommand, e);
                        }
                        else if (key == Key.Left)
                        {
                            ExecuteCommand(viewModel.MoveSelectionLeftCommand, e);
                        }
                        else if (key == Key.Right)
                        {
                            ExecuteCommand(viewModel.MoveSelectionRightCommand, e);
                        }
                        else if (key == Key.Up)
                        {
                            ExecuteCommand(viewModel.MoveSelectionUpCommand, e);
                        }
                    }
                    else if (modifiers == (ModifierKeys.Control | ModifierKeys.Shift))
                    {
                        if (key == Key.Left)
                        {
                            ExecuteCommand(viewModel.MoveSelectionShiftLeftCommand, e);
                        }
                        else if (key == Key.Right)
                        {
                            ExecuteCommand(viewModel.MoveSelectionShiftRightCommand, e);
                        }
                    }
                    else if (modifiers == ModifierKeys.Shift)
                    {
                        if (key == Key.Down)
                        {
                            ExecuteCommand(viewModel.ExtendSelectionDownCommand, e);
                        }
                        else if (key == Key.Up)
                        {
                            ExecuteCommand(viewModel.ExtendSelectionUpCommand, e);
                        }
                    }
                    else if (modifiers == ModifierKeys.None)
                    {
                        if (key == Key.Delete)
                        {
                            ExecuteCommand(viewModel.DeleteSelectionCommand, e);
                        }
                        else if (key == Key.Down)
                        {
                            ExecuteCommand(viewModel.GoToNodeBelowCommand, e);
                        }
                        else if (key == Key.Left)
                        {
                            ExecuteCommand(viewModel.GoToNodeLeftCommand, e);
                        }
                        else if (key == Key.Right)
                        {
                            ExecuteCommand(viewModel.GoToNodeRightCommand, e);
                        }
                        else if (key == Key.Up)
                        {
                            ExecuteCommand(viewModel.GoToNodeAboveCommand, e);
                        }
                    }
                }
            }

            // This always runs, even after a command handled the key.
            base.OnPreviewKeyDown(e);
        }

        /// <summary>
        /// Scrolls the node representing the given node view model into view or returns false if no such node control
        /// exists yet.
        /// </summary>
        /// <param name="viewModel">The view model to scroll into view.</param>
        public bool ScrollIntoView(object viewModel)
        {
            Validator.Validate(viewModel, nameof(viewModel));

            // An argument that is not a NodeViewModel throws here.
            var nodeViewModel = (NodeViewModel)viewModel;
            var nodeControl = ItemsView.TryFindVisualChild(nodeViewModel, false);

            // False means no control exists yet for the node. Nothing is scrolled, and the caller
            // decides whether to try again.
            if (nodeControl == null)
            {
                return false;
            }

            nodeControl.BringIntoView();

            return true;
        }

        /// <summary>
        /// Updates the binding source for the ZoomComboBox binding if the user changed the selection since the last
        /// drop down close operation.
        /// </summary>
        private void ZoomComboBox_OnDropDownClosed(object sender, EventArgs e)
        {
            if (!_zoomComboBoxSelectionChanged)
            {
                return;
            }

            // The flag is cleared before the source is updated, so a selection change raised
            // during the update counts toward the next close.
            _zoomComboBoxSelectionChanged = false;

            var bindingExpression = ((ComboBox)sender).GetBindingExpression(ComboBox.TextProperty);

            // Without a binding, nothing is written and focus stays on the combo box.
            if (bindingExpression != null)
            {
                bindingExpression.UpdateSource();
                ItemsView.Focus();
            }
        }

        /// <summary>
        /// Cancels the text input for the ZoomComboBox if requested by the user.
        /// </summary>
        private void ZoomComboBox_OnKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key != Key.Escape && e.Key != Key.Return && e.Key != Key.Return)
            {
                return;
            }

            var comboBox = sender as ComboBox;

            if (comboBox == null)
            {
                return;
            }

            var bindingExpression = comboBox.GetBindingExpression(ComboBox.TextProperty);
            var editableTextBox = GetControlTemplatePart<TextBox>(comboBox, "PART_EditableTextBox");

            if (e.Key == Key.Return || e.Key == Key.Return)
            {
                // IsDirty means the typed text has not been written to the source yet. Unchanged
                // text just gives focus back to the items view.
                if (bindingExpression != null && bindingExpression.IsDirty)
                {
                    // Validation runs without writing the source. Invalid text stays in the box,
                    // fully selected, so typing replaces it.
                    if (bindingExpression.ValidateWithoutUpdate() && !bindingExpression.HasValidationError)
                    {
                        bindingExpression.UpdateSource();
                        ItemsView.Focus();
                    }
                    else
                    {
                        editableTextBox.SelectAll();
                    }
                }
                else
                {
                    ItemsView.Focus();
                }

                e.Handled = true;
            }
            else if (e.Key == Key.Escape)
            {
                // Escape reloads the text from the source, which discards the edit while focus
                // stays in the box.
                bindingExpression.UpdateTarget();
                editableTextBox.SelectAll();
                e.Handled = true;
            }
        }

        /// <summary>
        /// Updates the control's text if the text in the editable part was not permitted.
        /// </summary>
        private void ZoomComboBox_OnLostFocus(object sender, RoutedEventArgs e)
        {
            var comboBox = sender as ComboBox;

            if (comboBox == null)
            {
                return;
            }

            var bindingExpression = comboBox.GetBindingExpression(ComboBox.TextProperty);

            // An edit not confirmed with Return is thrown away when focus leaves, by reloading the
            // text from the source.
            if (bindingExpression != null && bindingExpression.IsDirty)
            {
                bindingExpression.UpdateTarget();
            }
        }

        /// <summary>
        /// Remembers the fact that the user changed a selection for the next drop down close operation.
        /// </summary>
        private void ZoomComboBox_OnSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The source is not updated here. Writing it waits until the drop-down closes and
            // reads this flag.
            _zoomComboBoxSelectionChanged = true;
        }
    }
}

/*
 * Group node view that selects the group on a single click and renames it in place. A plain
 * left-button press on the name of a group that is already selected arms editing. A release at
 * exactly the same point then swaps the read-only name block for a text box. Return saves and
 * Escape restores the old text. Losing focus also saves, except that text with a validation error
 * is replaced by the old name. The control can also scroll a child node into view and exposes its
 * DataContext through IView.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using UINext.Helpers;
using UINext.ViewModels;

namespace UINext.Views
{
    internal sealed partial class GroupNodeControl : IScrollableView, IView
    {
        private string _nameBeforeEditing;
        /// <summary>
        /// Set by a qualifying press on the name; cleared by the next release on the name or when
        /// the text box loses focus, so one press allows at most one edit.
        /// </summary>
        private bool _mouseLeftButtonUpCanEnableNameEditingMode;
        private Point? _nameMouseButtonDownPoint;

        public GroupNodeControl()
        {
            InitializeComponent();
        }

        private void EnterNameEditingMode()
        {
            // Kept so that Escape, or an invalid entry when focus is lost, can put the old name
            // back.
            _nameBeforeEditing = NameTextBox.Text;

            NameTextBox.SelectAll();

            NameTextBlock.Visibility = Visibility.Hidden;
            NameTextBox.Visibility = Visibility.Visible;

            NameTextBox.Focus();
        }

        private void ExecuteCommand(ICommand command, RoutedEventArgs e)
        {
            // e.Handled is set only when the command actually runs, so a command that cannot
            // execute lets the event keep routing.
            if (command.CanExecute(null))
            {
                command.Execute(null);

                e.Handled = true;
            }
        }

        private void ExitNameEditingMode(bool saveEditingChanges, bool becauseOfFocusChange)
        {
            // With an error, a save caused by focus loss reverts the text and closes the box. A
            // save from Return exits early instead and leaves the box open for correction.
            var hasValidationError = (bool) NameTextBox.GetValue(Validation.HasErrorProperty);
            if (saveEditingChanges)
            {
                if (hasValidationError && becauseOfFocusChange)
                {
                    NameTextBox.Text = _nameBeforeEditing;
                }
                else if (hasValidationError && !becauseOfFocusChange)
                {
                    return;
                }
            }
            else
            {
                NameTextBox.Text = _nameBeforeEditing;
            }

            NameTextBox.Visibility = Visibility.Hidden;
            NameTextBlock.Visibility = Visibility.Visible;
        }

        private void GroupNodeControl_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            var modifiers = Keyboard.Modifiers;

            // A double click arrives with ClickCount 2 and is ignored here; only single clicks
            // select.
            if (e.ClickCount != 1)
            {
                return;
            }

            var vm = DataContext as GroupNodeViewModel;
            if (vm != null)
            {
                // No modifiers selects the group and Ctrl alone toggles it; any other combination,
                // such as Ctrl+Shift, does nothing.
                if (modifiers == ModifierKeys.None)
                {
                    ExecuteCommand(vm.SelectGroupCommand, e);
                }
                else if (modifiers == ModifierKeys.Control)
                {
                    ExecuteCommand(vm.ToggleSelectionCommand, e);
                }
            }
        }

        private void NameTextBlock_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            if (_mouseLeftButtonUpCanEnableNameEditingMode)
            {
                // Exact point equality means any movement between press and release, even one
                // pixel, prevents editing.
                if (e.GetPosition(NameTextBlock) == _nameMouseButtonDownPoint.Value)
                {
                    EnterNameEditingMode();

                    e.Handled = true;
                }

                _mouseLeftButtonUpCanEnableNameEditingMode = false;
            }
        }

        private void NameTextBlock_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var node = DataContext as GroupNodeViewModel;
            if (node == null)
            {
                return;
            }

            // Editing is armed only on an already selected group, so a first click selects and a
            // later click renames.
            if (node.Selected && Keyboard.Modifiers == ModifierKeys.None)
            {
                _mouseLeftButtonUpCanEnableNameEditingMode = true;
                _nameMouseButtonDownPoint = e.GetPosition(NameTextBlock);
            }
            else
            {
                _mouseLeftButtonUpCanEnableNameEditingMode = false;
                _nameMouseButtonDownPoint = null;
            }
        }

        private void NameTextBox_KeyDown(object sender, KeyEventArgs e)
        {
            switch (e.Key)
            {
                case Key.Return:
                    ExitNameEditingMode(true, false);

                    e.Handled = true;
                    break;

                case Key.Escape:
                    ExitNameEditingMode(false, false);

                    e.Handled = true;
                    break;
            }
        }

        private void NameTextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            // Clears any pending press so that a release after focus has left cannot reopen
            // editing.
            _mouseLeftButtonUpCanEnableNameEditingMode = false;

            ExitNameEditingMode(true, true);
        }

        public bool ScrollIntoView(object viewModel)
        {
            // The cast throws InvalidCastException for anything that is not a NodeViewModel.
            var vm = (NodeViewModel)viewModel;
            var viewModelControl = ItemsView.TryFindVisualChild(vm);
            // False when TryFindVisualChild finds no control for the view model.
            if (viewModelControl == null)
                return false;
            viewModelControl.BringIntoView();
            return true;
        }

        object IView.DataContext
        {
            get { return DataContext; }
            set { DataContext = value; }
        }
    }
}

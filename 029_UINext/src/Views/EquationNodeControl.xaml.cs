/*
 * Code-behind for a node control that shows its name either as a read-only text block or as an
 * editable text box, and turns clicks on the node into view-model commands. A plain left press on
 * the name of an already selected node arms editing, and a release at the exact same point starts
 * it, saving the prior text for rollback. Enter, Escape or loss of focus ends editing, and
 * validation errors decide whether the text is kept, restored or left open for correction. A
 * separate NameEditEnabled property toggles hit-testing and focus on the same text box and reports
 * the mode to the data context.
 */
using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using UINext.ViewModels;
using UINext.Helpers;
using UINext.Views.Util;
using UINext.Services.VmServiceProvider;

namespace UINext.Views
{
    public partial class EquationNodeControl : UserControl
    {
        #region Dependency Properties
        /// <summary>
        /// When this changes, nameEditEnabledChanged turns hit-testing on the name box on or off
        /// and moves keyboard focus; the default of false means the box starts out ignoring the
        /// mouse.
        /// </summary>
        public static readonly DependencyProperty NameEditEnabledProperty =
            DependencyProperty.Register("NameEditEnabled", typeof(bool), typeof(EquationNodeControl), new PropertyMetadata(false, nameEditEnabledChanged));

        public static readonly DependencyProperty FocusNodeCommandProperty =
            DependencyProperty.Register("FocusNodeCommand", typeof(ICommand), typeof(EquationNodeControl), new PropertyMetadata(null));

        #endregion

        #region Public and private properties
        public bool NameEditEnabled
        {
            get { return (bool)GetValue(NameEditEnabledProperty); }
            set { SetValue(NameEditEnabledProperty, value); }
        }

        public EquationNodeControl()
        {
            InitializeComponent();
        }
        #endregion

        #region Public and private methods

        public ICommand FocusNodeCommand
        {
            get { return (ICommand)GetValue(FocusNodeCommandProperty); }
            set { SetValue(FocusNodeCommandProperty, value); }
        }

        /// <summary>
        /// Runs on each change of NameEditEnabled. Turning it on defers focusing through
        /// setTextBoxFocus; turning it off drops focus from the box and gives keyboard focus back
        /// to the control so key input still reaches the node. The mode is reported only when the
        /// data context implements IEquationNodeVmServiceProvider.
        /// </summary>
        private static void nameEditEnabledChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var eqNodeControl = (EquationNodeControl)d;
            var nameTextBox = eqNodeControl.NameTextBox;
            var nameEditEnabled = (bool)e.NewValue;
            nameTextBox.IsHitTestVisible = nameEditEnabled;
            (eqNodeControl.DataContext as IEquationNodeVmServiceProvider)
                ?.KanBan_SetNameOrEquationEditMode(nameEditEnabled);
            if (nameEditEnabled)
            {
                setTextBoxFocus(eqNodeControl, nameTextBox);
            }
            else
            {
                nameTextBox.LoseFocus();
                Keyboard.Focus(eqNodeControl);
            }
        }

        /// <summary>
        /// Queued on the dispatcher rather than called directly, so MakeEditable runs after the
        /// current property-change callback has finished.
        /// </summary>
        private static async void setTextBoxFocus(EquationNodeControl eqNodeControl, TextBox nameTextBox)
        {
            await eqNodeControl.Dispatcher.BeginInvoke((Action)(() => new TextBoxUtil().MakeEditable(nameTextBox)));
        }

        #endregion

        #region Name editing
        /// <summary>
        /// Text captured when editing starts; written back on Escape, or when focus is lost while
        /// the text has a validation error.
        /// </summary>
        private string _nameBeforeEditing;
        /// <summary>
        /// Set by a press on a selected node's name and cleared on release or focus loss, so only a
        /// plain click on an already selected node can start editing.
        /// </summary>
        private bool _mouseLeftButtonUpCanEnableNameEditingMode;
        /// <summary>
        /// Press position relative to NameTextBlock; the release must land on exactly this point,
        /// so any drag cancels entering edit mode.
        /// </summary>
        private Point? _nameMouseButtonDownPoint;

        /// <summary>
        /// Focus loss always asks to save, but because it counts as a focus change, invalid text is
        /// reverted instead of blocking the exit.
        /// </summary>
        private void NameTextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            _mouseLeftButtonUpCanEnableNameEditingMode = false;
            ExitNameEditingMode(saveEditingChanges: true, becauseOfFocusChange: true);
        }

        /// <summary>
        /// Runs the dimensions' subscript command with the clicked item's header, only when both
        /// the node's and the item's data contexts have the expected types.
        /// </summary>
        private void SubscriptCheckBox_MouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            var nodeViewModel = DataContext as IEquationNodeVmServiceProvider;
            if (nodeViewModel != null)
            {
                var control = sender as Control;
                if (control != null)
                {
                    var vm = control.DataContext as IMenuItemVmServiceProvider;
                    if(vm != null)
                    {
                        nodeViewModel.Dimensions.AddOrEditSubscriptCommand.Execute(vm.Header);
                    }
                }
            }
        }

        private void ContextMenu_Opened(object sender, RoutedEventArgs e)
        {
        }

        private void CloseNumberFormatPopup(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Arms editing only for an already selected node with no modifier keys held; otherwise
        /// clears both fields so the following release does nothing.
        /// </summary>
        private void NameTextBlock_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var nodeViewModel = DataContext as EquationNodeViewModel;
            if (nodeViewModel == null)
                return;
            if (nodeViewModel.Selected && Keyboard.Modifiers == ModifierKeys.None)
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

        private void NameTextBlock_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            if (_mouseLeftButtonUpCanEnableNameEditingMode)
            {
                // Exact equality: a press at (12,5) and a release at (12,6) does not enter
                // editing.
                if (e.GetPosition(NameTextBlock) == _nameMouseButtonDownPoint.Value)
                {
                    EnterNameEditingMode();
                    // Marked handled so handlers further up the bubbling route do not also treat
                    // this release as a click.
                    e.Handled = true;
                }
                _mouseLeftButtonUpCanEnableNameEditingMode = false;
            }
        }

        /// <summary>
        /// For keys other than Enter or Escape, re-validates the binding at Input priority, after
        /// the key has changed the text, without pushing the value to the source, so error display
        /// follows typing.
        /// </summary>
        private void NameTextBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key != Key.Enter && e.Key != Key.Return && e.Key != Key.Escape)
            {
                Dispatcher.InvokeAsync(() =>
                {
                    var bx = NameTextBox.GetBindingExpression(TextBox.TextProperty);
                    return bx?.ValidateWithoutUpdate();
                }, System.Windows.Threading.DispatcherPriority.Input);
            }
        }

        /// <summary>
        /// Enter tries to save and keeps editing open while the text is invalid; Escape always
        /// discards the changes.
        /// </summary>
        private void NameTextBox_KeyDown(object sender, KeyEventArgs e)
        {
            switch (e.Key)
            {
                case Key.Enter:
                    ExitNameEditingMode(saveEditingChanges: true, becauseOfFocusChange: false);
                    e.Handled = true;
                    break;

                case Key.Escape:
                    ExitNameEditingMode(saveEditingChanges: false, becauseOfFocusChange: false);
                    e.Handled = true;
                    break;
            }
        }

        /// <summary>
        /// Swaps the block for the box and focuses it with all text selected, so typing replaces
        /// the whole name.
        /// </summary>
        private void EnterNameEditingMode()
        {
            _nameBeforeEditing = NameTextBox.Text;
            NameTextBox.SelectAll();
            NameTextBlock.Visibility = Visibility.Collapsed;
            NameTextBox.Visibility = Visibility.Visible;
            NameTextBox.Focus();
        }

        /// <summary>
        /// Saving with an error on focus change restores the prior text; saving with an error
        /// otherwise returns early and leaves the box shown; cancelling always restores. Only the
        /// paths that do not return collapse the box and show the block again.
        /// </summary>
        private void ExitNameEditingMode(bool saveEditingChanges, bool becauseOfFocusChange)
        {
            var hasError = (bool)NameTextBox.GetValue(Validation.HasErrorProperty);
            if (saveEditingChanges)
            {
                if (hasError && becauseOfFocusChange)
                {
                    // Rollback revert
                    NameTextBox.Text = _nameBeforeEditing;
                }
                else if (hasError && !becauseOfFocusChange)
                {
                    return;
                }
            }
            else
            {
                NameTextBox.Text = _nameBeforeEditing;
            }
            NameTextBox.Visibility = Visibility.Collapsed;
            NameTextBlock.Visibility = Visibility.Visible;
        }


        #endregion

        /// <summary>
        /// Only single clicks are handled. A plain click passes MainBorder as the parameter, Ctrl
        /// or Shift alone pass null, and any other modifier combination does nothing.
        /// </summary>
        private void EquationNodeControl_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            var modifiers = Keyboard.Modifiers;
            if (e.ClickCount != 1)
                return; 
            var viewModel = this.DataContext as EquationNodeViewModel;
            if (viewModel == null)
                return;
            switch (modifiers)
            {
                case ModifierKeys.None:
                    ExecuteCommand(viewModel.ClickCommand, MainBorder, e);
                    break;
                case ModifierKeys.Control:
                    ExecuteCommand(viewModel.ControlClickCommand, null, e);
                    break;
                case ModifierKeys.Shift:
                    ExecuteCommand(viewModel.ShiftClickCommand, null, e);
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Marks the event handled only when the command accepts the parameter and runs.
        /// </summary>
        private void ExecuteCommand(ICommand command, object commandParameter, RoutedEventArgs e)
        {
            if (command.CanExecute(commandParameter))
            {
                command.Execute(commandParameter);
                e.Handled = true;
            }
        }
    }
}

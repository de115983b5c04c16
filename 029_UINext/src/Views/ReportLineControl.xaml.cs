/*
 * View for one report line, wired to a ReportLineViewModel in DataContext. NameEditEnabled
 * switches the name text box between read-only and editable with focus. Losing focus ends editing
 * on the view model and, if the autocompletion list is open, accepts the focused suggestion.
 * Delete and first-time selection go through the view model's commands. Text changes that were not
 * typed here are sent through ChangeNameCommand.
 */
using FenbeRo;
using System.Windows.Input;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Effects;
using UINext.ViewModels;
using UINext.Helpers;

namespace UINext.Views
{
    /// <summary>
    /// Interaction logic for ReportLineControl.xaml
    /// </summary>
    public partial class ReportLineControl : UserControl
    {
        /// <summary>
        /// The default is false; the change callback makes the name box editable and focused, or
        /// drops its focus.
        /// </summary>
        public static readonly DependencyProperty NameEditEnabledProperty =
            DependencyProperty.Register("NameEditEnabled", typeof(bool), typeof(ReportLineControl), new PropertyMetadata(false, new PropertyChangedCallback(nameEditEnabledChanged)));

        public static readonly DependencyProperty ChangeNameCommandProperty =
            DependencyProperty.Register("ChangeNameCommand", typeof(ICommand), typeof(ReportLineControl), new PropertyMetadata(null));

        public bool NameEditEnabled
        {
            get { return (bool)GetValue(NameEditEnabledProperty); }
            set { SetValue(NameEditEnabledProperty, value); }
        }

        public ICommand ChangeNameCommand
        {
            get { return (ICommand)GetValue(ChangeNameCommandProperty); }
            set { SetValue(ChangeNameCommandProperty, value); }
        }

        public ReportLineControl()
        {
            InitializeComponent();
        }

        private void ReportLineControl_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Delete removes the line only while the name is not being edited, so inside the text
            // box the key still edits text.
            if (!NameEditEnabled && e.Key == Key.Delete)
            {
                var vm = (DataContext as ReportLineViewModel);
                vm.DeleteCommand.Execute(vm.Model);
            }
        }

        private void ReportLineControl_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (e.NewValue == null)
                return;

            var viewModel = e.NewValue as ReportLineViewModel;

            if (viewModel == null)
                return;

            // The flag is cleared before acting, so a new line is scrolled into view and selected
            // once, even if its DataContext is set again.
            if (viewModel.HACK_IsNewLine)
            {
                viewModel.HACK_IsNewLine = false;

                BringIntoView();

                viewModel.SelectCommand.Execute(null);
            }
        }

        private static void nameEditEnabledChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var instance = (ReportLineControl)d;

            var textBox = instance.NameTextBox;

            if ((bool)e.NewValue)
            {
                // The read-only switch and the focus call are queued on the dispatcher rather than
                // run inside the property-change callback.
                instance.Dispatcher.BeginInvoke(new System.Action(() =>
                {
                    textBox.IsReadOnly = false;

                    Keyboard.Focus(textBox);
                }));
            }
            else
            {
                textBox.LoseFocus();
            }
        }

        private void TextBox_LostFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            if (DataContext == null)
                return;

            var reportLine = (DataContext as ReportLineViewModel);

            if (reportLine != null)
            {
                // While suggestions are shown, focus moving to a list item counts as picking it:
                // its text becomes the name, and the list and editing are both closed. If focus
                // moves anywhere else, EditingName stays true.
                if (reportLine.AutoCompletion != null && reportLine.AutoCompletion.ShowCompletionItems)
                {
                    if (Keyboard.FocusedElement is ListBoxItem listBoxItem)
                    {
                        var item = listBoxItem.Content;

                        if (item != null)
                            reportLine.Name = item.ToString();

                        reportLine.AutoCompletion.ShowCompletionItems = false;
                        reportLine.EditingName = false;
                    }
                }
                else
                {
                    reportLine.EditingName = false;
                }
            }
        }

        private void NameTextBox_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
            var reportLine = (DataContext as ReportLineViewModel);

            // The empty property pattern matches any non-null view model.
            if (reportLine is { })
            {
                reportLine.RefreshToolTip();
            }
        }

        private void StackPanel_MouseDown(object sender, MouseButtonEventArgs e)
        {
        }

        private void StackPanel_MouseUp(object sender, MouseButtonEventArgs e)
        {
            // A click on a name box that cannot take focus moves focus to the surrounding panel.
            if (e.Source == NameTextBox && !NameTextBox.Focusable)
            {
                NameStackPanel.Focus();
            }
        }

        private void ElementToFakeDragOverEffect_OnPreviewDragOver(object sender, DragEventArgs e)
        {
            // Every effect is allowed and the event is marked handled, so a drag over this element
            // shows that it may be dropped.
            e.Effects = DragDropEffects.All;
            e.Handled = true;
        }

        private void NameTextBox_OnTextChanged(object sender, TextChangedEventArgs e)
        {
            // Only changes made while nothing in this control has keyboard focus, and after
            // loading, are forwarded; text typed into the box is not.
            if (IsLoaded && !IsKeyboardFocusWithin)
            {
                ChangeNameCommand?.Execute(NameTextBox.Text);
            }
        }
    }
}

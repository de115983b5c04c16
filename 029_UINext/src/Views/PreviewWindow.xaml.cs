/*
 * Hosts the spreadsheet preview pane as its own window and exposes the pane's WorkbookView and
 * FormulaBar through ISpreadsheetPreviewHost, reporting itself as the Window host kind. Closing
 * only hides it, so the same instance can be shown again. F9 asks the main window's preview
 * command to rebuild the preview, but only when the view model reports it is stale. A refresh
 * button click drops its own focus so the model is not marked dirty.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using SpreadsheetGear.Windows.Controls;
using UINext.Helpers;
using UINext.ViewModels;

namespace UINext.Views
{
	/// <summary>
	/// Interaction logic for PreviewWindow.xaml
	/// </summary>
    public partial class PreviewWindow : IWindow, ISpreadsheetPreviewHost
    {
        public SpreadsheetHostKind HostKind => SpreadsheetHostKind.Window;
        public WorkbookView WorkbookView => PreviewPane.WorkbookView;
        public SpreadsheetGear.Windows.Controls.FormulaBar FormulaBar => PreviewPane.FormulaBar;
        /// <summary>
        /// Evaluates to null whenever the DataContext is missing or of another type.
        /// </summary>
        private SpreadsheetPreviewViewModel PreviewViewModel => DataContext as SpreadsheetPreviewViewModel;

	    public PreviewWindow(object dataContext = null)
	    {
	        InitializeComponent();

	        // With no data context, the window inherits one from WPF rules and the view model's
	        // visibility flag is left untouched.
	        if (dataContext != null)
	        {
	            DataContext = dataContext;

                var previewViewModel = PreviewViewModel;
                if (previewViewModel != null)
                {
                    // The window is constructed hidden, so the view model is told it is not
                    // visible until the window is actually shown.
                    previewViewModel.IsVisible = false;
                }
	        }
	    }

        private void PreviewWindow_Closing(object sender, CancelEventArgs e)
        {
            Hide();
            // Cancelling the close keeps the window object and its workbook alive; it is only
            // hidden.
            e.Cancel = true;
        }

        private void Window_GotFocus(object sender, RoutedEventArgs e)
	    {
	        // Keeps keyboard focus on the spreadsheet pane whenever the window itself receives
	        // focus.
	        PreviewPane.Focus();
	    }

        private void Window_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.F9)
            {
                var viewModel = PreviewViewModel;
                // When no refresh is needed, F9 is left unhandled and reaches the focused control
                // as usual.
                if (viewModel.NeedsRefresh)
                {
                    viewModel.MainWindow.PreviewCommand.Execute(null);
                    e.Handled = true;
                }
            }
        }

        private void RefreshButton_Click(object sender, RoutedEventArgs e)
        {
            //This prevents focus from moving around and marking the model dirty
            //which would cause clicking the button to mark the model dirty.
            ((Control) sender).LoseFocus();
        }
    }
}

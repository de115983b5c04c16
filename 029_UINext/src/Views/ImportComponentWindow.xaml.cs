/*
 * Provides a modal file-import dialog whose visible state lives entirely in an
 * ImportComponentViewModel that becomes the DataContext. Callers pass a root directory that must
 * already exist, then read or set the browsing options through pass-through properties that
 * forward straight to the view model. Tree selection changes are forwarded to the view model, and
 * the two dialog buttons end the dialog with a true or false DialogResult.
 */
using System.Windows;
using System.Windows.Controls;
using UINext.ViewModels;

namespace UINext.Views
{
    /// <summary>
    /// Interaction logic for ImportComponentWindow.xaml
    /// </summary>
    public partial class ImportComponentWindow : IDialogWindow
    {
        /// <summary>
        /// Assigned in the private constructor after InitializeComponent, so it is null for any
        /// event raised while the XAML is being loaded.
        /// </summary>
        private ImportComponentViewModel currentViewModel;

        public bool ShowAllLocations
        {
            get { return currentViewModel.ShowAllLocations; }
            set { currentViewModel.ShowAllLocations = value; }
        }

        public string VirtualRootDirectory
        {
            get { return currentViewModel.VirtualRootDirectory; }
            set { currentViewModel.VirtualRootDirectory = value; }
        }

        public string CurrentDirectory
        {
            get { return currentViewModel.CurrentDirectory; }
            set { currentViewModel.CurrentDirectory = value; }
        }

        public string FileFilter
        {
            get { return currentViewModel.FileFilter; }
            set { currentViewModel.FileFilter = value; }
        }

        /// <summary>
        /// Every public construction path chains here, so the view model exists before any
        /// forwarding property is used.
        /// </summary>
        private ImportComponentWindow()
        {
            InitializeComponent();
            var viewModel = new ImportComponentViewModel();
            DataContext = currentViewModel = viewModel;
        }

        /// <summary>
        /// Throws DirectoryNotFoundException for a path that does not exist; otherwise the dialog
        /// starts with the root and the current directory set to the same path.
        /// </summary>
        public ImportComponentWindow(string virtualRootDirectory)
            : this()
        {
            if (!System.IO.Directory.Exists(virtualRootDirectory))
            {
                throw new System.IO.DirectoryNotFoundException(virtualRootDirectory);
            }
            VirtualRootDirectory = virtualRootDirectory;
            CurrentDirectory = virtualRootDirectory;
        }

        private void TreeView_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            // Guards against selection events raised by InitializeComponent before
            // currentViewModel has been assigned.
            if (currentViewModel == null) return;
            currentViewModel.OnSelectedTreeViewItemChanged(sender, e.NewValue);
        }

        private void DialogButton_Click(object sender, RoutedEventArgs e)
        {
            var button = (Button) sender;
            // Only the OK button yields true; any other button wired to this handler yields false.
            DialogResult = button == OkButton;
            Close();
        }
    }
}

using System.Windows;

namespace UINext.Views
{
    /// <summary>
    /// Interaction logic for ExternalLinksEditorWindow.xaml: the items of a model and the external
    /// links of the chosen one (its DataContext, an ExternalLinksEditorViewModel).
    /// </summary>
    public partial class ExternalLinksEditorWindow : IWindow, IView
    {
        public ExternalLinksEditorWindow()
        {
            InitializeComponent();
        }

        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
}

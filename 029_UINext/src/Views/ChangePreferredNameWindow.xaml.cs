using System.Windows;
using UINext.ViewModels;

namespace UINext.Views
{
    /// <summary>
    /// Interaction logic for ChangePreferredNameWindow.xaml: edits the name a report line shows
    /// (its DataContext, a ReportLineViewModel). The name is written only on OK.
    /// </summary>
    public partial class ChangePreferredNameWindow
    {
        public ChangePreferredNameWindow()
        {
            InitializeComponent();
            Loaded += (s, e) => PreferredNameTextBox.Focus();
        }

        private void OkButton_Click(object sender, RoutedEventArgs e)
        {
            if (DataContext is ReportLineViewModel reportLine && !string.IsNullOrWhiteSpace(PreferredNameTextBox.Text)
                && reportLine.PreferredName != PreferredNameTextBox.Text)
            {
                reportLine.PreferredName = PreferredNameTextBox.Text;
            }
            DialogResult = true;
        }
    }
}

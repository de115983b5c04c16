/*
 * Lets the user edit number formats in a grid bound to a view model built from the project. OK
 * checks every row's format with StyleApplier before handing the formats back, and both buttons
 * hide the window rather than close it.
 */
using FenbeRo;
using System.Windows;
using System.Windows.Forms.Integration;
using UINext.Compatibility;
using UINext.ViewModels;

namespace UINext.Views
{

    public partial class EditNumberFormats : Window
    {
        public EditNumberFormats(IProject project)
        {
            InitializeComponent();
            EditNumberFormatsViewModel vm = new EditNumberFormatsViewModel(project);
            DataContext = vm;
        }

        private void DataGrid_CurrentCellBeginEdit(object sender, Syncfusion.UI.Xaml.Grid.CurrentCellBeginEditEventArgs e)
        {
            // The Name column is read-only, so only the formats can be edited.
            if (e.Column.HeaderText == "Name")
            {
                e.Cancel = true;
            }
        }

        private void BtnOK_Click(object sender, RoutedEventArgs e)
        {
            var vm = this.DataContext as EditNumberFormatsViewModel;
            if (vm != null)
            {
                foreach (var row in dataGrid.View.Records)
                {
                    var numFormat = (row.Data as NumberAndFormat).Format;
                    if (!StyleApplier.IsValidNumberFormat(numFormat))
                    {
                        // A single invalid format stops the whole OK: nothing is transferred and
                        // the window stays open.
                        return;
                    }

                }
                vm.TransferNumberFormatsToStyleApplier();
                Hide();
            }
        }

        private void BtnCancel_Click(object sender, RoutedEventArgs e)
        {
            Hide();
        }
    }
}

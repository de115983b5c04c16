/*
 * A dialog about one equation node that the model does not use. The constructor shows the node's
 * name, enables the ignore-this-model button only when a project is given, and fills the report
 * list from the node's parent. Each button handler records an UnusedButtonPressed value in
 * UserChoice, sets DialogResult and hides the window. Setting DialogResult requires the window to
 * have been opened with ShowDialog. Callers then read UserChoice and, after AddToReport,
 * ReportToAddTo. Cancel is the only button that gives DialogResult false.
 */
using System.Linq;
using System.Windows;
using FenbeRo;
using System.Collections.Generic;

namespace UINext.Views
{


	/// <summary>
	/// The form used to handle finding equations that are not used anywhere in the model
	/// </summary>
	public partial class UnusedItemForm : Window
	{
        private IProject _project;
        private IEquationNode _unusedItem;
        /// <summary>
        /// Maps each report title in the dropdown to its report, and is filled only when the parent
        /// has reports.
        /// </summary>
        private Dictionary<string, IReport> _reports;
        /// <summary>
        /// The title picked when Add was pressed; it is the key into _reports.
        /// </summary>
        private string _reportToAddTo;
        /// <summary>
        /// Intialize from an equation we won't find, and the project containing it
        /// </summary>
        /// <param name="itemNotFound">the equation we should display before deleting it, if the user confirms that they want to delete it</param>
        /// <param name="project">the project we are looking for that equation in</param>
		public UnusedItemForm(IEquationNode itemNotFound, IProject project)
        {
            InitializeComponent();
            _unusedItem = itemNotFound;
            Label1.Text = "The item " + _unusedItem.Name + " is not used in the model. What do you want to do?";
            // Ignoring the item for the whole model needs a project, so this option is unavailable
            // without one.
            btnIgnoreThisModel.IsEnabled = project != null;
            _project = project;
            populateReportDropdown();
		}

        private void populateReportDropdown()
        {
            // With no node or no parent there is nowhere to look up reports, so adding to a report
            // is turned off.
            if(_unusedItem == null || _unusedItem.Parent == null)
            {
                cmbReportList.Items.Clear();
                cmbReportList.IsEnabled = false;
                btnAdd.IsEnabled = false;
            }else {
                var reports = _unusedItem.Parent.Reports;
                cmbReportList.Items.Clear();
                if (reports.Any())
                {
                    _reports = new Dictionary<string, IReport>();
                    foreach (var report in reports)
                    {
                        // Titles are deduplicated and the first report with a given title wins;
                        // for two reports titled "Costs", only the first is listed, and a second
                        // Dictionary.Add with that key would throw.
                        if (!cmbReportList.Items.Contains(report.Title))
                        {
                            cmbReportList.Items.Add(report.Title);
                            _reports.Add(report.Title, report);
                        }
                    }

                    btnAdd.IsEnabled = true;
                    cmbReportList.IsEnabled = true;
                }else
                {
                    cmbReportList.Items.Clear();
                    cmbReportList.IsEnabled = false;
                    btnAdd.IsEnabled = false;
                }
            }
        }

        /// <summary>
        /// Valid only after UserChoice is AddToReport; before that the key is null and the indexer
        /// throws.
        /// </summary>
        public IReport ReportToAddTo => _reports[_reportToAddTo];

        private static MessageBoxResult showAlert(string message)
        {
            // The one-argument overload always offers just an OK button.
            return MessageBox.Show(message, "Calmeto", MessageBoxButton.OK);
        }

        private static MessageBoxResult showAlert(string message, MessageBoxButton buttons)
        {
            return MessageBox.Show(message, "Calmeto", buttons);
        }

        private void btnAdd_Click_1(object sender, RoutedEventArgs e)
        {
            // With nothing selected, the dialog stays open after the alert so the user can choose
            // a report.
            if (string.IsNullOrEmpty(cmbReportList.Text))
            {
                showAlert("You must select a report first");
            }else
            {
                _reportToAddTo = cmbReportList.Text;
                UserChoice = UnusedButtonPressed.AddToReport;
                DialogResult = true;
                Hide();
            }
        }

        /// <summary>
        /// When the user closes the form, this lets us know which button was pressed that closed the form.
        /// </summary>
        public UnusedButtonPressed UserChoice { get; private set; }

        private void btnDelete_Click_1(object sender, RoutedEventArgs e)
        {
            UserChoice = UnusedButtonPressed.Delete;
            DialogResult = true;
            Hide();
		}


        private void btnIgnore_Click_1(object sender, RoutedEventArgs e)
        {
            UserChoice = UnusedButtonPressed.Ignore;
            DialogResult = true;
            Hide();
		}

        private void btnCancel_Click_1(object sender, RoutedEventArgs e)
        {
            UserChoice = UnusedButtonPressed.Unknown;
            DialogResult = false;
            Hide();
        }

        private void btnIgnoreAll_Click_1(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            UserChoice = UnusedButtonPressed.IgnoreAllForNow;
            this.Hide();
		}

		private void btnIgnoreThisModel_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            UserChoice = UnusedButtonPressed.IgnoreAllInModel;
            Hide();
		}
	}
}

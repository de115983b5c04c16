using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using Syncfusion.Windows.Shared;
using Microsoft.VisualBasic;
using System.Collections.Generic;
using FenbeRo;
using UINext.ViewModels;
using static Microsoft.VisualBasic.DateAndTime;

namespace UINext.Views
{
    /// <summary>
    /// Interaction logic for TimeLineForNewModelForm.xaml
    /// </summary>
    public partial class TimeLineForNewModelForm : Window
    {
        /// <summary>
        /// Sentinel text shown as the first combo item; SelectedTemplate maps it to noTemplate.
        /// </summary>
        private const string _noTemplate = "<none>";


        public TimeLineForNewModelForm(string templateFileDir)
        {
            SyncFusionLicenceChecker.CheckSyncfusionLicence();
            Util.MaterialDesignReferenceUtil.InitializeMaterialDesign();
            InitializeComponent();
            DataContext = new TimeLineFormViewModel();
            // Taken from the view model assigned as DataContext on the line above, so that
            // assignment must come first.
            ExtraComponents = ((TimeLineFormViewModel)DataContext).Components;
            
            var defaultTemplateName = ModelMakerOptions.DefaultTemplateName;
            var defaultPresent = false;
            ActualsEnd.DateTime = DateTime.Now;

            cmbTemplate.Items.Clear();
            cmbTemplate.Items.Add(_noTemplate);
            var files = getOBXFilesInDirectory(templateFileDir);
            if (files != null)
            {
                foreach (var f in files)
                {
                    cmbTemplate.Items.Add(f);
                    // Both sides fall back to an empty string, so a null default name is compared
                    // without throwing.
                    if ((f ?? "") == (defaultTemplateName ?? ""))
                    {
                        defaultPresent = true;
                    }
                }
            }

            if (defaultPresent)
            {
                cmbTemplate.Text = defaultTemplateName;
            }
            else
            {
                cmbTemplate.Text = _noTemplate;
            }
            
            rdoMonths.IsChecked = true;
            DurationChosen = timeStep.Month;

            // Must run after cmbTemplate.Text is set, since the enable state is worked out from
            // the template text.
            enableCorrectTimeOptions();
            chkIncludeActuals.IsChecked = false;
        }
        /// <summary>
        /// Each monthly-or-longer handler sets the units label, DurationChosen and the month-only
        /// date format, while the day and week handlers use short dates.
        /// </summary>
        private void RdoYear_Checked(object sender, RoutedEventArgs e)
        {
            DurationUnitsBox.Text = "(Years):";
            DurationChosen = timeStep.Year;
            setTimeLabelsAndFormat(true);
        }

        private void RdoSemi_Checked(object sender, RoutedEventArgs e)
        {
            DurationUnitsBox.Text = "(Half years):";
            DurationChosen = timeStep.SemiAnnual;
            setTimeLabelsAndFormat(true);
        }

        private void RdoQuarters_Checked(object sender, RoutedEventArgs e)
        {
            DurationUnitsBox.Text = "(Quarters):";
            DurationChosen = timeStep.Quarter;
            setTimeLabelsAndFormat(true);
        }

        private void RdoMonths_Checked(object sender, RoutedEventArgs e)
        {
            DurationUnitsBox.Text = "(Months):";
            DurationChosen = timeStep.Month;
            setTimeLabelsAndFormat(true);
        }

        public TemplateSelected SelectedTemplate
        {
            get
            {
                string itemChosen = cmbTemplate.Text ?? "";
                switch (itemChosen)
                {
                    case _noTemplate:
                        return TemplateSelected.noTemplate;
                    case "basic project finance model.obz":
                        return TemplateSelected.ProjectFinance;
                    default:
                        if (cmbTemplate.Text.Contains("project finance"))
                        {
                            return TemplateSelected.ProjectFinance;
                        }
                        break;
                }
                return TemplateSelected.Other;
            }
        }

        /// <summary>
        /// Returns null when the directory does not exist, otherwise the bare names, without paths,
        /// of the .obz files it holds, which may be an empty list.
        /// </summary>
        private List<string> getOBXFilesInDirectory(string sourceDir)
        {
            DirectoryInfo sourceDirInfo = new DirectoryInfo(sourceDir);

            if (!sourceDirInfo.Exists)
            {
                return null;
            }
            FileInfo[] fileInfo = sourceDirInfo.GetFiles("*.obz");
            
            List<string> obz_files = new List<string>();
            for (int idx = 0; idx <= fileInfo.Length - 1; idx++)
            {
                obz_files.Add(fileInfo[idx].Name);
            }
            return obz_files;
        }

        public string TemplateModel
        {
            get
            {
                return cmbTemplate.Text;
            }
        }

        public System.Collections.ObjectModel.ObservableCollection<UINext.ViewModels.Component> ExtraComponents { get; }

        public string DefaultUnits
        {
            get
            {
                return DefaultUnitsBox.Text;
            }
        }

        public DateTime StartMonth
        {
            get
            {
                // Drops the day, so a date on the 17th becomes the 1st of the same month and year.
                return firstDayOfMonth(StartDate);
            }
        }

        public DateTime StartDate
        {
            get
            {
                // An empty picker yields DateTime.MinValue rather than null.
                return (StartMonthBox.DateTime ?? DateTime.MinValue);
            }
        }

        private DateTime firstDayOfMonth(DateTime dateChosen)
        {
            return DateSerial(Year(dateChosen), Month(dateChosen), 1);
        }
        private DateTime lastDayOfMonth(DateTime dateChosen)
        {
            var year = Year(dateChosen);
            var month = Month(dateChosen);
            // DaysInMonth gives the real month length, so February in a leap year ends on the
            // 29th.
            return DateSerial(year, month, System.DateTime.DaysInMonth(year, month));
        }

        public DateTime FinancialCloseDate
        {
            get
            {
                return lastDayOfMonth(FinancialCloseMonthBox.DateTime ?? DateTime.MinValue);
            }
        }

        public int FinancialYearEndMonth
        {
            get
            {
                // SelectedIndex is zero-based, so the first entry gives 1, and no selection (-1)
                // gives 0, which inputsValid rejects.
                return FinancialYearEndBox.SelectedIndex + 1;
            }
        }

        public float ConstructionMonths
        {
            get
            {
                // Parses the box text with the current culture, and text that is not a number
                // throws.
                return float.Parse(ConstructionMonthsBox.Text);
            }
        }

        public float OperationalYears
        {
            get
            {
                return float.Parse(OperationsYears.Text);
            }
        }

        public long NumberOfPeriods
        {
            get
            {
                // An empty or zero duration falls back to 10 periods.
                var num = ModelDurationBox.Value ?? 0;
                if (num == 0)
                {
                    return 10;
                }
                return num;
            }
        }

        public bool IncludeActuals
        {
            get
            {
                return (chkIncludeActuals.IsChecked ?? false);
            }
        }
        public DateTime? LastActualsDate
        {
            get
            {
                // Null whenever the checkbox is unchecked, whatever date the ActualsEnd picker
                // holds.
                if (IncludeActuals)
                {
                    return ActualsEnd.DateTime;
                }
                return null;
            }
        }

        private void ShowAlert(string msg)
        {
            MessageBox.Show(msg);
        }


        private void btnCancel_Click(object sender, EventArgs e)
        {
            DialogResult = false;
            Hide();
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            if (inputsValid())
            {
                UnitError.Visibility = Visibility.Hidden;
                // The template is remembered as the default only when text is present, so the next
                // constructor call preselects it.
                if (!string.IsNullOrEmpty(cmbTemplate.Text)) {
                    FenbeRo.ModelMakerOptions.DefaultTemplateName = cmbTemplate.Text;
                }
                DialogResult = true;
                Hide();
            }
        }

        /// <summary>
        /// Checks run in order, and the first failure shows its message and returns false. The
        /// financial year end check only applies to monthly-or-longer steps. A "//" in the units
        /// shows the inline UnitError instead of an alert. Then either the project-finance inputs
        /// or the model duration are checked, depending on the template.
        /// </summary>
        private bool inputsValid()
        {
            if (!((rdoDays.IsChecked ?? false) || (rdoWeeks.IsChecked ?? false)))
            {

                // The month must be between 1 and 12, so the 0 produced by no selection fails
                // here.
                if (!isPositiveNumber(FinancialYearEndMonth, 12))
                {
                    ShowAlert("The financial year end month must be a number between 1 and 12.");
                    return false;
                }
                else if (!finYearEndMonthOK(FinancialYearEndMonth, StartMonth, DurationChosen))
                {
                    ShowAlert("The financial year end month must be at the end of one of the model periods. For example, if you have a quarterly model that starts in April, the financial year end month must be June, September, December or March.");
                    return false;
                }
            }
            if (DefaultUnitsBox.Text.Contains("//"))
            {
                UnitError.Visibility = Visibility.Visible;
                return false;
            }

            if (enableProjectFinanceInputs)
            {
                // Compares the first day of the start month with the last day of the close month.
                // A close in the same month as the start therefore passes.
                if (StartMonth > FinancialCloseDate)
                {
                    ShowAlert("Financial Close cannot be before the start of the model.");
                    return false;
                }
                if (!isPositiveNumber(ConstructionMonthsBox.Value))
                {
                    ShowAlert("The length of the construction period must be a positive number.");
                    return false;
                }
                if (!isPositiveNumber(OperationsYears.Value))
                {
                    ShowAlert("The length of the operations period must be a positive number.");
                    return false;
                }
            }
            else
            {
                // Requires a whole number from 2 up to int.MaxValue, and an empty box fails.
                if (!isPositiveNumber(ModelDurationBox.Value, int.MaxValue, 2))
                {
                    ShowAlert("The model duration must be a positive integer (whole number), and must be at least 2.");
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// Applies only positivity and the upper bound, because int.MinValue as the minimum never
        /// rejects anything.
        /// </summary>
        private static bool isPositiveNumber(long? pText, int maxValue)
        {
            if (pText == null)
            {
                return false;
            }
            return isPositiveNumber(pText, maxValue, int.MinValue);
        }

        private static bool isPositiveNumber(long? pText)
        {
            return isPositiveNumber(pText, int.MaxValue, int.MinValue);
        }

        /// <summary>
        /// True only for a non-null value in the range 1 to maxValue that is also at least
        /// minValue. Positivity is checked first, so any minValue below 1 has no effect.
        /// </summary>
        private static bool isPositiveNumber(long? pLong, long maxValue, long minValue)
        {
            if (pLong == null)
            {
                return false;
            }
            long num = pLong.Value;
            if (num <= 0)
            {
                return false;
            }
            if (num > maxValue)
            {
                return false;
            }
            return num >= minValue;
        }

        private void cmbTemplate_TextChanged(object sender, EventArgs e)
        {
            enableCorrectTimeOptions();
        }

        /// <summary>
        /// A project-finance template enables its three inputs and disables the duration box, and
        /// any other template does the reverse.
        /// </summary>
        private void enableCorrectTimeOptions()
        {
            bool projFinance = enableProjectFinanceInputs;
            FinancialCloseMonthBox.IsEnabled = projFinance;
            ConstructionMonthsBox.IsEnabled = projFinance;
            OperationsYears.IsEnabled = projFinance;
            ModelDurationBox.IsEnabled = !projFinance;
        }
        private bool enableProjectFinanceInputs
        {
            get
            {
                return SelectedTemplate == TemplateSelected.ProjectFinance;
            }
        }
        /// <summary>
        /// Changed only by the constructor and the radio handlers, and read by inputsValid for the
        /// financial year end check.
        /// </summary>
        public timeStep DurationChosen
        {
            get;
            private set;

        }

        private void dtpStartDate_ValueChanged(object sender, EventArgs e)
        {
            // Day and week steps keep the exact day picked.
            if ((rdoDays.IsChecked ?? false) || (rdoWeeks.IsChecked ?? false))
            {
                return;
            }
            var currVal = StartMonthBox.DateTime ?? DateTime.MinValue;
            // Snaps any picked day to the 1st of its month. The rewritten value has day 1, so a
            // repeat of this handler makes no further change.
            if (currVal.Day != 1)
            {
                StartMonthBox.DateTime = DateSerial(Year(currVal), Month(currVal), 1);
            }
        }

        private void chkIncludeActuals_Checked(object sender, RoutedEventArgs e)
        {
            ActualsEnd.IsEnabled = chkIncludeActuals.IsChecked ?? false;
        }

        /// <summary>
        /// Day, Week, Unknown and Minute steps always pass, the four listed steps set the period
        /// length in months, and any other step throws.
        /// </summary>
        private static bool finYearEndMonthOK(int endMonth, DateTime startDate, timeStep step)
        {
            int numberOfMonths;
            switch (step)
            {
                case timeStep.Day:
                case timeStep.Week:
                case timeStep.Unknown:
                case timeStep.Minute:
                    return true;
                case timeStep.Month:
                    numberOfMonths = 1;
                    break;
                case timeStep.Quarter:
                    numberOfMonths = 3;
                    break;
                case timeStep.SemiAnnual:
                    numberOfMonths = 6;
                    break;
                case timeStep.Year:
                    numberOfMonths = 12;
                    break;
                default:
                    throw new InvalidOperationException("Can only calculate financial year end month for model on at least a monthly time basis.");
            }
            // End of the first period is the start plus one period, minus one day. For a quarterly
            // model starting on the 1st of April this is the 30th of June.
            DateTime date = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, numberOfMonths, startDate));

            // Walks up to 12 period ends looking for the wanted month. In the quarterly April
            // example it sees 6, 9, 12 and 3 and then repeats, so an end month of 5 is never found
            // and false is returned.
            for (int iters = 0; iters < 12; iters++)
            {
                if (Month(date) == endMonth)
                {
                    return true;
                }
                date = DateAdd(DateInterval.Month, numberOfMonths, date);
            }
            return false;
        }
        private void rdoDays_Checked(object sender, RoutedEventArgs e)
        {
            DurationUnitsBox.Text = "(Days):";
            DurationChosen = timeStep.Day;
            setTimeLabelsAndFormat(false);
        }
        private void rdoWeeks_Checked(object sender, RoutedEventArgs e)
        {
            DurationUnitsBox.Text = "(Weeks):";
            DurationChosen = timeStep.Week;
            setTimeLabelsAndFormat(false);
        }
        /// <summary>
        /// Monthly-or-longer steps give both pickers the custom pattern and set
        /// DisableDateSelection on the start picker. Day and week steps give both pickers short
        /// dates.
        /// </summary>
        private void setTimeLabelsAndFormat(bool monthlyOrAbove)
        {
            if (monthlyOrAbove)
            {
                StartDateLabel.Text = "Start on 1st of:";
                StartMonthBox.Pattern = DateTimePattern.CustomPattern;
                FinancialCloseMonthBox.Pattern = DateTimePattern.CustomPattern;
            }
            else
            {
                StartDateLabel.Text = "Start on:";
                StartMonthBox.Pattern = DateTimePattern.ShortDate;
                FinancialCloseMonthBox.Pattern = DateTimePattern.ShortDate;
            }
            StartMonthBox.DisableDateSelection = monthlyOrAbove;
        }
    }
}

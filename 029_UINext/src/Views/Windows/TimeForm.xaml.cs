/*
 * Code-behind for a WPF dialog where the user chooses a primary time axis (step and date range),
 * an optional secondary axis that shares the primary start and has its own end date, and a
 * hybrid-timeline flag. The constructors seed the radio buttons and date pickers from existing
 * ITimeNode objects. The Checked handlers keep the labels, the date pattern and the secondary
 * controls in step with the primary choice. On OK the inputs are validated, the secondary end may
 * be moved to a whole primary period, and period counts come from TimeIntervalHelper. Fresh nodes
 * from the factory are then stored in TimeNodes, keyed by axis, before DialogResult is set.
 */
using FenbeRo;
using System;
using System.Collections.Generic;
using System.Windows;
using Syncfusion.Windows.Shared;

namespace UINext.Views.Windows
{
    public partial class TimeForm
    {
        /// <summary>
        /// Supplies the blank nodes that OK fills in. It is assigned only after initialiseRadio has
        /// run.
        /// </summary>
        private INodeFactory NodeFactory;
        /// <summary>
        /// Optional callback run when the secondary checkbox is checked; null is skipped.
        /// </summary>
        private readonly Action showSecondaryAxisValidationMessage;
        /// <summary>
        /// Null until the first OK click gets past validation. A later failing check on that click
        /// leaves in it whatever was added before the failure.
        /// </summary>
        private Dictionary<TimeAxis,ITimeNode> _timeNodes;
        /// <summary>
        /// While true, userSureToResetReports answers yes without prompting, so radios checked
        /// during initialisation never ask the user.
        /// </summary>
        private bool dontShowReportMessage;

        public TimeForm(ITimeNode primaryTimeNode, INodeFactory nodeFactory, Action showSecondaryAxisValidationMessage)
        {
            // The XAML controls must exist before initialiseRadio sets them.
            InitializeComponent();
            initialiseRadio(primaryTimeNode, null, false);
            NodeFactory = nodeFactory;
            this.showSecondaryAxisValidationMessage = showSecondaryAxisValidationMessage;
        }

        /// <summary>
        /// With a null secondaryTimeNode this behaves like the other constructor, except that
        /// useHybridTimeline is still applied to the disabled hybrid checkbox.
        /// </summary>
        public TimeForm(ITimeNode primaryTimeNode, ITimeNode secondaryTimeNode, bool useHybridTimeline, INodeFactory nodeFactory, Action showSecondaryAxisValidationMessage)
        {
            InitializeComponent();
            initialiseRadio(primaryTimeNode, secondaryTimeNode, useHybridTimeline);
            NodeFactory = nodeFactory;
            this.showSecondaryAxisValidationMessage = showSecondaryAxisValidationMessage;
        }

        /// <summary>
        /// Checking a radio can raise its Checked handler, so the prompt flag is raised around the
        /// primary switch. Labels are set explicitly here as well, because the Day and Week
        /// handlers only reach setTimeLabelsAndFormat after the prompt check.
        /// </summary>
        private void initialiseRadio(ITimeNode pPrimary, ITimeNode pSecondary, bool useHybridTimeline)
        {
            dontShowReportMessage = true;
            switch (pPrimary.TimeStep)
            {
                case timeStep.Day:
                    rdoDayPrimary.IsChecked = true;
                    setTimeLabelsAndFormat(false);
                    break;

                case timeStep.Week:
                    rdoWeekPrimary.IsChecked = true;
                    setTimeLabelsAndFormat(false);
                    break;
                case timeStep.Month:
                    rdoMonthsPrimary.IsChecked = true;
                    setTimeLabelsAndFormat(true);
                    break;

                case timeStep.Quarter:
                    rdoQuartersPrimary.IsChecked = true;
                    setTimeLabelsAndFormat(true);
                    break;

                case timeStep.SemiAnnual:
                    rdoSemiAnnualPrimary.IsChecked = true;
                    setTimeLabelsAndFormat(true);
                    break;

                // Year, Custom and any other step all select the Years radio.
                default:
                    rdoYearsPrimary.IsChecked = true;
                    setTimeLabelsAndFormat(true);
                    break;
            }
            dontShowReportMessage = false;
            // The flag is already cleared here, so only the radio changes above are shielded from
            // the prompt.
            _dteStartPrimary.DateTime = pPrimary.StartDate;
            _dteEndPrimary.DateTime = pPrimary.EndDate;

            if (pSecondary == null)
            {
                _chkEnableSecondary.IsChecked = false;
                chkUseHybrid.IsEnabled = false;
            }
            else
            {
                // _chkEnableSecondary_Checked selects Months; setting the step radio after
                // checking the box keeps the node's own step.
                _chkEnableSecondary.IsChecked = true;
                chkUseHybrid.IsEnabled = true;
                switch (pSecondary.TimeStep)
                {
                    case timeStep.Month:
                        rdoMonthsSecondary.IsChecked = true;
                        break;

                    case timeStep.Quarter:
                        rdoQuartersSecondary.IsChecked = true;
                        break;

                    case timeStep.SemiAnnual:
                        rdoSemiAnnualSecondary.IsChecked = true;
                        break;

                    default:
                        rdoYearsSecondary.IsChecked = true;
                        break;
                }

                // Only the end date is restored, because OK always starts the secondary axis at
                // the primary start.
                dteEndSecondary.DateTime = pSecondary.EndDate;
            }

     
            // Applied even when the hybrid checkbox was disabled just above.
            chkUseHybrid.IsChecked = useHybridTimeline;
        }

        public Dictionary<TimeAxis, ITimeNode> TimeNodes
        {
            get { return _timeNodes; }
        }

        private timeStep getPeriod(bool getSecondary)
        {
            if (getSecondary)
                return getSecondaryTimePeriod();
            return getPrimaryTimePeriod();
        }

        /// <summary>
        /// Tests the radios in fixed order and returns the first checked one; if none is checked it
        /// returns default(timeStep), the enum's zero value.
        /// </summary>
        private timeStep getPrimaryTimePeriod()
        {
            if (rdoDayPrimary.IsChecked == true) return timeStep.Day;
            if (rdoWeekPrimary.IsChecked == true) return timeStep.Week;
            if (rdoMonthsPrimary.IsChecked == true) return timeStep.Month;
            if (rdoQuartersPrimary.IsChecked == true) return timeStep.Quarter;
            if (rdoSemiAnnualPrimary.IsChecked == true) return timeStep.SemiAnnual;
            if (rdoYearsPrimary.IsChecked == true) return timeStep.Year;
            if (rdoCustomPrimary.IsChecked == true) return timeStep.Custom;
            return new timeStep();
        }

        /// <summary>
        /// The secondary axis offers only these four steps.
        /// </summary>
        private timeStep getSecondaryTimePeriod()
        {
            if (rdoMonthsSecondary.IsChecked == true) return timeStep.Month;
            if (rdoQuartersSecondary.IsChecked == true) return timeStep.Quarter;
            if (rdoSemiAnnualSecondary.IsChecked == true) return timeStep.SemiAnnual;
            if (rdoYearsSecondary.IsChecked == true) return timeStep.Year;
            return new timeStep();
        }

        private bool inputsValid()
        {
            // The pickers hold nullable DateTime values, so an empty picker is caught here before
            // any comparison.
            if (_dteStartPrimary.DateTime == null)
            {
                MessageBox.Show("You must select a start date for the primary axis");
                return false;
            }

            if (_dteEndPrimary.DateTime == null)
            {
                MessageBox.Show("You must select an end date for the primary axis");
                return false;
            }

            if (_dteEndPrimary.DateTime <= _dteStartPrimary.DateTime)
            {
                MessageBox.Show("The last date of the primary time axis must be after the first date.");
                return false;
            }

            if (_chkEnableSecondary.IsChecked == true)
            {
                if (dteEndSecondary.DateTime == null)
                {
                    MessageBox.Show(
                        "If you have enabled the secondary axis, you must select an end date for it.");
                    return false;
                }

                // There is no separate secondary start, so its end is checked against the primary
                // start.
                if (dteEndSecondary.DateTime <= _dteStartPrimary.DateTime)
                {
                    MessageBox.Show("The last date of the secondary time axis must be after the first date.");
                    return false;
                }

                if (dteEndSecondary.DateTime > _dteEndPrimary.DateTime)
                {
                    MessageBox.Show(
                        "The end date of the secondary axis cannot be after the end date of the primary axis.");
                    return false;
                }

                // This runs last, after the range checks, because it may move dteEndSecondary. It
                // returns true on every path that does not throw.
                if (!checkSecondaryAxisFitsExactlyIntoPrimaryPeriods()) return false;
            }
            return true;
        }

        private static DateTime firstDayOfMonth(DateTime pDate)
        {
            return new DateTime(pDate.Year, pDate.Month, 1);
        }

        /// <summary>
        /// AddMonths clamps the day, so for example 2024-01-31 becomes 2024-02-29, then 2024-02-01,
        /// then 2024-01-31.
        /// </summary>
        private static DateTime lastDayOfMonth(DateTime pDate)
        {
            return firstDayOfMonth(pDate.AddMonths(1)).AddDays(-1);
        }

        /// <summary>
        /// Gives the same result as lastDayOfMonth, using DaysInMonth; for February 2023 that is
        /// the 28th.
        /// </summary>
        private static DateTime endOfMonth(DateTime pDate)
        {
            int year = pDate.Year;
            int month = pDate.Month;
            return new DateTime(year, month, DateTime.DaysInMonth(year, month));
        }

        /// <summary>
        /// Rounds the secondary end up to the last day of a whole primary period counted from the
        /// first of the primary start month. Example with a Quarter primary starting 2023-01-15 and
        /// a secondary end of 2023-08-31: the count runs from 2023-01-01 to 2023-09-01, which is 8
        /// months, or 2.67 quarters. That gives (2+1)*3 = 9 months, so the end becomes 2023-09-30.
        /// A Month primary always yields a whole count, so nothing changes.
        /// </summary>
        private bool checkSecondaryAxisFitsExactlyIntoPrimaryPeriods()
        {
            timeStep periodChosen = getPeriod(false);
            double interval;
            DateTime endDate;
            DateTime startDate = firstDayOfMonth(_dteStartPrimary.DateTime.GetValueOrDefault());

            // Adding one day makes an end on a month's last day count that month as complete.
            interval = noOfPeriods(startDate, dteEndSecondary.DateTime.GetValueOrDefault().AddDays(1), periodChosen);
            int extra;
            switch (periodChosen)
            {
                case timeStep.Month:
                    extra = 1;
                    break;
                case timeStep.Quarter:
                    extra = 3;
                    break;
                case timeStep.SemiAnnual:
                    extra = 6;
                    break;
                case timeStep.Year:
                    extra = 12;
                    break;
                default:
                    // Any primary step other than these four throws, although noOfPeriods has
                    // already thrown for such steps on the line above.
                    throw new NotImplementedException();
            } ;

            if (interval == Math.Floor(interval)) return true;

            int noMonthsToAdd = (int) ((Math.Floor(interval) + 1)
                                       * extra);
            endDate = firstDayOfMonth(_dteStartPrimary.DateTime.GetValueOrDefault()).AddMonths(noMonthsToAdd).AddDays(-1);
            dteEndSecondary.DateTime = endDate.Date;
            return true;
        }

        /// <summary>
        /// Returns fractional periods: the whole-month count is a double, so dividing it by 3, 6 or
        /// 12 does not truncate. It throws ArgumentOutOfRangeException when the end is before the
        /// start.
        /// </summary>
        private double noOfPeriods(DateTime startDate, DateTime endDate, FenbeRo.timeStep periodicity)
        {
            if (endDate < startDate) throw new ArgumentOutOfRangeException();

            switch (periodicity)
            {
                case FenbeRo.timeStep.Month:
                    return noOfPeriodsMonth(startDate, endDate);
                case FenbeRo.timeStep.Quarter:
                    return noOfPeriodsMonth(startDate, endDate) / 3;
                case FenbeRo.timeStep.SemiAnnual:
                    return noOfPeriodsMonth(startDate, endDate) / 6;
                case FenbeRo.timeStep.Year:
                    return noOfPeriodsMonth(startDate, endDate) / 12;
                default:
                    throw new NotImplementedException();
            }
        }

        /// <summary>
        /// Only year and month are compared, not the day: 2023-01-31 to 2023-02-01 counts as 1
        /// month, and 2023-01-01 to 2023-01-31 counts as 0.
        /// </summary>
        private double noOfPeriodsMonth(DateTime startDate, DateTime endDate)
        {
            return (endDate.Year - startDate.Year) * 12 + endDate.Month - startDate.Month;
        }

        private void _btnOK_Click(object sender, RoutedEventArgs e)
        {
            int minimumNoOfTimeSteps;
            // Both nodes come from the factory before validation, even if the click is then
            // rejected.
            ITimeNode primaryTimeNode = NodeFactory.TimeNode();
            ITimeNode secondaryTimeNode = NodeFactory.TimeNode();
            timeStep secondaryTimePeriodChosen;

            if (!inputsValid()) return;

            timeStep periodChosen = getPeriod(false);
            primaryTimeNode.TimeStep = periodChosen;

            DateTime modelStartDate, modelEndDate;
            
            // Steps for which the node reports IsMoreGranularThanMonthly keep the picked dates.
            // Other steps widen the range to whole months, so 2023-03-15 to 2023-11-10 becomes
            // 2023-03-01 to 2023-11-30.
            if (primaryTimeNode.IsMoreGranularThanMonthly)
            {
                modelStartDate = _dteStartPrimary.DateTime.GetValueOrDefault();
                modelEndDate = _dteEndPrimary.DateTime.GetValueOrDefault();
            }
            else
            {
                modelStartDate = firstDayOfMonth(_dteStartPrimary.DateTime.GetValueOrDefault());
                modelEndDate = lastDayOfMonth(_dteEndPrimary.DateTime.GetValueOrDefault());
            }
            minimumNoOfTimeSteps = getMinNumberOfPeriodsToCoverDateRange(modelStartDate,
                modelEndDate, periodChosen);


            // A new dictionary on every attempt, so a retried OK never adds keys to a dictionary
            // that already holds them.
            _timeNodes = new Dictionary<TimeAxis,ITimeNode>();

            try
            {
                // If the node's setter rejects the count with ArgumentOutOfRangeException, the
                // user sees a message and the dialog stays open with TimeNodes empty.
                primaryTimeNode.NumberOfPeriods = minimumNoOfTimeSteps;
            }
            catch (ArgumentOutOfRangeException)
            {
                MessageBox.Show("The timeline must include at least two full periods, and no more than 16,000.");
                return;
            }

            primaryTimeNode.StartDate = modelStartDate;
            primaryTimeNode.Axis = TimeAxis.Primary;
            _timeNodes.Add(TimeAxis.Primary,primaryTimeNode);

            if (_chkEnableSecondary.IsChecked == true)
            {
                secondaryTimePeriodChosen = getPeriod(true);

                // This compares the enum's underlying order; an equal step is rejected separately
                // below.
                if (secondaryTimePeriodChosen > primaryTimeNode.TimeStep)
                {
                    MessageBox.Show(
                        "The secondary axis must be on a more granular basis than the primary  - e.g. it cannot be monthly if the primary is weekly.");
                    return;
                }

                if (secondaryTimePeriodChosen == primaryTimeNode.TimeStep)
                {
                    MessageBox.Show("The secondary axis must be on a different basis to the primary axis.");
                    return;
                }

                // The secondary starts at the primary's start, already widened to the first of the
                // month. Its end is the picked date, which inputsValid may have moved.
                modelStartDate = primaryTimeNode.StartDate;

                minimumNoOfTimeSteps = getMinNumberOfPeriodsToCoverDateRange(modelStartDate,
                    dteEndSecondary.DateTime.GetValueOrDefault(), secondaryTimePeriodChosen);

                secondaryTimeNode.TimeStep = secondaryTimePeriodChosen;
                try
                {
                    secondaryTimeNode.NumberOfPeriods = minimumNoOfTimeSteps;
                }
                catch (ArgumentOutOfRangeException)
                {
                    MessageBox.Show(
                        "The secondary axis must include at least two full periods, and no more than 16,000.");
                    return;
                }

                secondaryTimeNode.StartDate = modelStartDate;
                secondaryTimeNode.Axis = TimeAxis.Secondary;
                _timeNodes.Add(TimeAxis.Secondary, secondaryTimeNode);
            }

            // Set only when every check passes. Setting DialogResult closes a window shown with
            // ShowDialog.
            UseHybridTimeline = chkUseHybrid.IsChecked == true;
            DialogResult = true;
        }

        public bool UseHybridTimeline { get; private set; }
   
        private int getMinNumberOfPeriodsToCoverDateRange(DateTime startDate, DateTime endDate, timeStep periodChosen)
        {
            return FenbeRo.TimeIntervalHelper.NumberOfPeriods(startDate, endDate, periodChosen);
        }

        /// <summary>
        /// Leaves TimeNodes and UseHybridTimeline as any earlier successful OK left them.
        /// </summary>
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
            Hide();
        }

        private void _chkEnableSecondary_Checked(object sender, RoutedEventArgs e)
        {
            // Enabling the secondary axis always resets its step to Months.
            rdoMonthsSecondary.IsChecked = true;
            chkUseHybrid.IsEnabled = true;
            if (showSecondaryAxisValidationMessage != null)
                showSecondaryAxisValidationMessage();
        }

        /// <summary>
        /// For monthly and coarser primaries, the start is snapped to the first of its month, so
        /// 2023-05-17 becomes 2023-05-01. The new value has Day == 1, so a repeated change event
        /// stops here. An empty picker gives DateTime.MinValue, whose day is 1, so nothing is set.
        /// </summary>
        private void _dteStartPrimary_DateTimeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (rdoDayPrimary.IsChecked == true || rdoWeekPrimary.IsChecked == true) return;
            if (_dteStartPrimary.DateTime.GetValueOrDefault().Day != 1)
            {
                _dteStartPrimary.DateTime = new DateTime(_dteStartPrimary.DateTime.GetValueOrDefault().Year,
                    _dteStartPrimary.DateTime.GetValueOrDefault().Month, 1);
            }
        }

        /// <summary>
        /// Turning the secondary axis off also clears and disables the hybrid option.
        /// </summary>
        private void _chkEnableSecondary_Unchecked(object sender, RoutedEventArgs e)
        {
            chkUseHybrid.IsChecked = false;
            chkUseHybrid.IsEnabled = false;
        }

        private void rdoDayPrimary_Checked(object sender, RoutedEventArgs e)
        {
            if (!userSureToResetReports(timeStep.Day))
            {
                // Declining always falls back to Months, whatever step was chosen before; the
                // Months handler then re-enables the secondary checkbox.
                rdoMonthsPrimary.IsChecked = true;
                return;
            }

            setTimeLabelsAndFormat(false);
            disableSecondaryAxis();
        }

        /// <summary>
        /// Day, Week and Custom primaries allow neither a secondary axis nor a hybrid timeline.
        /// </summary>
        private void disableSecondaryAxis()
        {
            _chkEnableSecondary.IsEnabled = false;
            _chkEnableSecondary.IsChecked = false;
            chkUseHybrid.IsEnabled = false;
            chkUseHybrid.IsChecked = false;
        }

        private void rdoWeekPrimary_Checked(object sender, RoutedEventArgs e)
        {
            if (!userSureToResetReports(timeStep.Week))
            {
                rdoMonthsPrimary.IsChecked = true;
                return;
            }

            setTimeLabelsAndFormat(false);
        
            disableSecondaryAxis();
        }

        /// <summary>
        /// Monthly and coarser steps switch the primary pickers to their CustomPattern with day
        /// selection turned off. The labels then read as first and last day of a month, matching
        /// the widening done on OK. Finer steps use short dates with free day choice.
        /// </summary>
        private void setTimeLabelsAndFormat(bool monthlyOrAbove)
        {
            if (monthlyOrAbove)
            {
                StartDateLabel.Text = "Start on first day of:";
                EndDateLabel.Text = "End on last day of:";
                _dteStartPrimary.Pattern = DateTimePattern.CustomPattern;
                _dteEndPrimary.Pattern = DateTimePattern.CustomPattern;
            }
            else
            {
                StartDateLabel.Text = "Start on:";
                EndDateLabel.Text = "End on:";
                _dteStartPrimary.Pattern = DateTimePattern.ShortDate;
                _dteEndPrimary.Pattern = DateTimePattern.ShortDate;
            }

            _dteStartPrimary.DisableDateSelection = monthlyOrAbove;
            _dteEndPrimary.DisableDateSelection = monthlyOrAbove;
        }

        /// <summary>
        /// Returns true at once while dontShowReportMessage is set; otherwise returns true only
        /// when the user answers Yes.
        /// </summary>
        private bool userSureToResetReports(timeStep week)
        {
            if (dontShowReportMessage)
                return true;

            return (MessageBox.Show("If you set the timeline to Day, Week or Custom, you will not be able to select a secondary or hybrid timeline. Also, all reports will be reset to the same timeline as the model. Are you sure?", "Calmeto", MessageBoxButton.YesNo) == MessageBoxResult.Yes);
        }

        private void rdoMonthsPrimary_Checked(object sender, RoutedEventArgs e)
        {
            // This enables the secondary checkbox but leaves it unchecked.
            _chkEnableSecondary.IsEnabled = true;
            setTimeLabelsAndFormat(true);
            
        }

        private void rdoQuartersPrimary_Checked(object sender, RoutedEventArgs e)
        {
            _chkEnableSecondary.IsEnabled = true;
            setTimeLabelsAndFormat(true);
        }

        private void rdoSemiAnnualPrimary_Checked(object sender, RoutedEventArgs e)
        {
            _chkEnableSecondary.IsEnabled = true;
            setTimeLabelsAndFormat(true);
        }

        private void rdoYearsPrimary_Checked(object sender, RoutedEventArgs e)
        {
            _chkEnableSecondary.IsEnabled = true;
            setTimeLabelsAndFormat(true);
        }

        /// <summary>
        /// Custom disables the secondary axis and hybrid timeline and leaves the labels and date
        /// format as they were.
        /// </summary>
        private void rdoCustomPrimary_Checked(object sender, RoutedEventArgs e)
        {
            disableSecondaryAxis();
        }
    }
}

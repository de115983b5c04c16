/*
 * Holds a model's time settings (start date, number of periods, time step and year-end settings)
 * and turns them into calendar dates and step ratios. StartOfPeriodX is the core calculation: it
 * offsets the start date by whole steps. EndOfPeriodX and EndDate build on it by stepping back one
 * small unit from the next period's start. CompressionFactor gives how many periods of the current
 * step fit into a coarser step, using fixed counts. Most setters route through XSet, while Axis is
 * assigned directly.
 */
using System;
using Microsoft.VisualBasic;
using FenbeRo;

namespace ModelMaker
{
    [Serializable]
    public class TimeNode : Node, IModelMakerItem, ITimeNode
    {
        private TimeAxis _axis;
        /// <summary>
        /// Counter behind ForceUpdate; it only changes when ForceUpdate is assigned.
        /// </summary>
        private long _oldUpdate;
        private PeriodEndBasis _yearEndBasis;
        private int _yearEndMonth;

        public long ForceUpdate
        {
            get { return _oldUpdate; }
            // The assigned value is ignored: XSet always receives the current count plus one, so
            // assigning 0 when the counter is 5 passes 6.
            set { XSet("ForceUpdate", ref _oldUpdate, _oldUpdate + 1); }
        }

        public TimeAxis Axis
        {
            get { return _axis; }
            // Stored directly, unlike the other settable properties, which pass through XSet.
            set { _axis = value; }
        }

        /// <summary>
        /// Takes a 1-based period and offsets the start date by (period - 1) steps, so period 1
        /// returns StartDate itself and period 0 returns the date one step earlier. Example: with a
        /// Quarter step and a start on the 15th of a month, period 3 becomes 2 and adds 6 months.
        /// </summary>
        public DateTime StartOfPeriodX(int period)
        {
            period = period - 1; //now 0 based
            switch (_timeStep)
            {
                case timeStep.Minute:
                    return DateAndTime.DateAdd(DateInterval.Minute, period, _startDate);
                case timeStep.Hour:
                    return DateAndTime.DateAdd(DateInterval.Hour, period, _startDate);
                case timeStep.Day:
                    return DateAndTime.DateAdd(DateInterval.Day, period, _startDate);
                case timeStep.Week:
                    // DateInterval has no week unit here, so a week is added as seven days.
                    return DateAndTime.DateAdd(DateInterval.Day, 7 * period, _startDate);
                case timeStep.Month:
                    return DateAndTime.DateAdd(DateInterval.Month, period, _startDate);
                case timeStep.Quarter:
                    return DateAndTime.DateAdd(DateInterval.Month, 3 * period, _startDate);
                case timeStep.SemiAnnual:
                    return DateAndTime.DateAdd(DateInterval.Month, 6 * period, _startDate);
                case timeStep.Year:
                    return DateAndTime.DateAdd(DateInterval.Year, period, _startDate);
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <summary>
        /// Calls EndOfPeriodX with the last period, which in turn computes the start of period
        /// NumberOfPeriods + 1.
        /// </summary>
        public DateTime EndDate { get { return EndOfPeriodX(_numberOfPeriods); } }

        /// <summary>
        /// Finds the start of the following period and steps back one unit: one second for minutes,
        /// one minute for hours and days, and one day for weeks and coarser. Example: with a Month
        /// step starting at midnight on day 1, period 1 ends at midnight on the last day of that
        /// month. Any time of day in StartDate carries through.
        /// </summary>
        public DateTime EndOfPeriodX(int period)
        {
            switch (_timeStep)
            {
                case timeStep.Minute:
                    return DateAndTime.DateAdd(DateInterval.Second, -1, StartOfPeriodX(period + 1));
                case timeStep.Hour:
                    return DateAndTime.DateAdd(DateInterval.Minute, -1, StartOfPeriodX(period + 1));
                case timeStep.Day:
                    return DateAndTime.DateAdd(DateInterval.Minute, -1, StartOfPeriodX(period + 1));
                case timeStep.Week:
                case timeStep.Month:
                case timeStep.Quarter:
                case timeStep.SemiAnnual:
                case timeStep.Year:
                    return DateAndTime.DateAdd(DateInterval.Day, -1, StartOfPeriodX(period + 1));
                default:
                    throw new InvalidOperationException("The time step is not valid");
            }
        }

        /// <summary>
        /// Returns how many periods of this node's own step make up one period of the given step.
        /// If the given step is finer than the node's step, it throws ArgumentOutOfRangeException.
        /// If the node's step is unrecognised, it throws InvalidOperationException. Example: a
        /// Month node asked for Quarter returns 3.
        /// </summary>
        public int CompressionFactor(timeStep timeStep)
        {
            switch (_timeStep)
            {
                //Note that no test is done for the case where the higher frequency data are not an integer number of the compressed amounts.
                case timeStep.Year:
                    switch (timeStep)
                    {
                        case timeStep.Year:
                            return 1;
                        default:
                            throw new ArgumentOutOfRangeException();
                    }
                case timeStep.SemiAnnual:
                    switch (timeStep)
                    {
                        case timeStep.Year:
                            return 2;
                        case timeStep.SemiAnnual:
                            return 1;
                        default:
                            throw new ArgumentOutOfRangeException();
                    }
                case timeStep.Quarter:
                    switch (timeStep)
                    {
                        case timeStep.Year:
                            return 4;
                        case timeStep.SemiAnnual:
                            return 2;
                        case timeStep.Quarter:
                            return 1;
                        default:
                            throw new ArgumentOutOfRangeException();
                    }
                case timeStep.Month:
                    switch (timeStep)
                    {
                        case timeStep.Year:
                            return 12;
                        case timeStep.SemiAnnual:
                            return 6;
                        case timeStep.Quarter:
                            return 3;
                        case timeStep.Month:
                            return 1;
                        default:
                            throw new ArgumentOutOfRangeException();
                    }
                case timeStep.Week:
                    switch (timeStep)
                    {
                        case timeStep.Year:
                            // Fixed approximations, not calendar-exact: 52 weeks a year, with 26
                            // and 13 for the half and quarter, and 4 weeks a month.
                            return 52;
                        case timeStep.SemiAnnual:
                            return 26;
                        case timeStep.Quarter:
                            return 13;
                        case timeStep.Month:
                            return 4;
                        case timeStep.Week:
                            return 1;
                        default:
                            throw new ArgumentOutOfRangeException();
                    }
                case timeStep.Day:
                    switch (timeStep)
                    {
                        case timeStep.Year:
                            // A day step counts 365 days a year, 183 a half, 91 a quarter and 31 a
                            // month, whatever the real calendar span.
                            return 365;
                        case timeStep.SemiAnnual:
                            return 183;
                        case timeStep.Quarter:
                            return 91;
                        case timeStep.Month:
                            return 31;
                        case timeStep.Week:
                            return 7;
                        case timeStep.Day:
                            return 1;
                        default:
                            throw new ArgumentOutOfRangeException();
                    }
                case timeStep.Hour:
                    switch (timeStep)
                    {
                        case timeStep.Year:
                            // Hour counts derive from 365 days: 8760 = 365 * 24, and the month
                            // figure 730 is 8760 / 12.
                            return 8760;
                        case timeStep.SemiAnnual:
                            return 4380;
                        case timeStep.Quarter:
                            return 2190;
                        case timeStep.Month:
                            return 730;
                        case timeStep.Week:
                            return 168;
                        case timeStep.Day:
                            return 24;
                        case timeStep.Hour:
                            return 1;
                        default:
                            throw new ArgumentOutOfRangeException();
                    }
                case timeStep.Minute:
                    switch (timeStep)
                    {
                        case timeStep.Year:
                            // Minute counts are the hour counts times 60, for example 525600 =
                            // 8760 * 60.
                            return 525600;
                        case timeStep.SemiAnnual:
                            return 262800;
                        case timeStep.Quarter:
                            return 131400;
                        case timeStep.Month:
                            return 43800;
                        case timeStep.Week:
                            return 10080;
                        case timeStep.Day:
                            return 1440;
                        case timeStep.Hour:
                            return 60;
                        case timeStep.Minute:
                            return 1;
                        default:
                            throw new ArgumentOutOfRangeException();
                    }
                default:
                    throw new InvalidOperationException();
            }
        }

        /// <summary>
        /// Default of 20 periods, which lies inside the 2 to 16000 range enforced by
        /// NumberOfPeriods.
        /// </summary>
        private int _numberOfPeriods = 20;
        /// <summary>
        /// Defaults to the clock time at construction, so period boundaries keep that time of day
        /// until StartDate is set.
        /// </summary>
        private DateTime _startDate = DateAndTime.Now;
        private timeStep _timeStep = timeStep.Month;

        public TimeNode()
        {
            // Visible is inherited from Node; the time node starts hidden.
            Visible = false;
        }

        /// <summary>
        /// The name is fixed and its setter throws. Excluding it from JSON means it is neither
        /// written out nor assigned during deserialization.
        /// </summary>
        [Newtonsoft.Json.JsonIgnore]
        public override string Name
        {
            get { return "Time"; }
            set { throw new InvalidOperationException(); }
        }

        /// <summary>
        /// Get the number of months per calculation period
        /// </summary>
        public int MonthsPerPeriod
        {
            get
            {
                // Delegates entirely to TimeIntervalHelper for the current step.
                return TimeIntervalHelper.MonthsPerPeriodForStep(_timeStep);
            }
        }

        /// <summary>
        /// The time at the beginning of the first time period
        /// </summary>
        public DateTime StartDate
        {
            get { return _startDate; }
            set
            {
                if (XSet("StartDate", ref _startDate, value))
                {
                    //no other actions
                }
            }
        }

        /// <summary>
        /// The number of time periods in the calculation, this does not include the initial condition
        /// </summary>
        public int NumberOfPeriods
        {
            get { return _numberOfPeriods; }
            set
            {
                // Accepts 2 to 16000 inclusive. The bounds are checked before XSet, so a rejected
                // value leaves the stored count unchanged.
                if (value < 2 | value > 16000)
                {
                    throw new ArgumentOutOfRangeException("Cannot have " + value + " periods");
                }
                // The boolean result of XSet is tested, but nothing is done on either outcome.
                if (XSet("NumberOfPeriods", ref _numberOfPeriods, value))
                {
                    //no other actions
                }
            }
        }

        /// <summary>
        /// The discretization used to step through time.  All time dependent equations should declare a relative discretization.
        /// </summary>
        public timeStep TimeStep
        {
            get { return _timeStep; }
            set
            {
                // Relies on the enum's ordering, with Year as the highest accepted value and
                // anything below zero rejected.
                if (value < 0 | value > timeStep.Year)
                {
                    throw new ArgumentOutOfRangeException();
                }
                if (XSet("TimeStep", ref _timeStep, value))
                {
                    //no other actions
                }
            }
        }

        public PeriodEndBasis YearEndBasis
        {
            get { return _yearEndBasis; }
            set
            {
                // No range or consistency check is made against YearEndMonth here.
                if (XSet("YearEndBasis", ref _yearEndBasis, value))
                {
                    //no other actions
                }
            }
        }

        public int YearEndMonth
        {
            get { return _yearEndMonth; }
            set
            {
                // Any integer is passed to XSet; no month range is enforced in this setter.
                if (XSet("YearEndMonth", ref _yearEndMonth, value))
                {
                    //no other actions
                }
            }
        }

        /// <summary>
        /// Is the time more granular than monthly.  Actually it checks to see if the time step is minute or some
        /// subdivision of a month.  Anything shorter than a month is considered more granular than monthly.
        /// </summary>
        [Newtonsoft.Json.JsonIgnore]
        public bool IsMoreGranularThanMonthly
        {
            get
            {
                // Only Minute, Hour, Day and Week return true; Month, Quarter, SemiAnnual and Year
                // return false.
                switch (_timeStep)
                {
                    case timeStep.Minute:
                    case timeStep.Hour:
                    case timeStep.Day:
                    case timeStep.Week:
                        return true;
                    default:
                        return false;
                }
            }
        }

        /// <summary>
        /// Restore links to other items in the model, do nothing here since is no other object this links to
        /// </summary>
        public override void RestoreLinks()
        {
            //no links to restore
        }
    }
}

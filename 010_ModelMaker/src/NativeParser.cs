/*
 * Builds a source-model description from an IProject: groups become MMGroup objects, and equation
 * nodes become variables in one tree keyed by name, report-line flag and time axis. ParseFile must
 * run first. It records the time periods, then walks the groups depth first to create variables
 * and stocks. Next it adds timeline inputs, primary-axis equivalents of secondary-axis variables
 * and time compression factor variables. If no regular error has been recorded, it finally
 * resolves precedents, flows, report lines, dimensions and formulas. Problems collect in one
 * shared list, and the public properties expose the tree, groups and periods that this sequence
 * fills.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using GalaSoft.MvvmLight.Messaging;
using ModelMaker.Commands;
using ModelMaker.History;
using ModelMaker.Models;
using FenbeRo;
using Parser;
using ModelMaker.MsgBox_NS;

using static ModelMaker.NativeVariable;
using Microsoft.VisualBasic;

namespace ModelMaker
{
    #region NativeParser

    public class NativeParser : IModelParser
    {
        /// <summary>
        /// True exactly when the formula parses with no parser errors; null or empty text is parsed
        /// as an empty string.
        /// </summary>
        public static bool IsValidOBXFormula(string formula)
        {
            return parseTree(formula) is object;
        }

        /// <summary>
        /// Returns the live list, not a copy. A successful final stage of parsing can swap it for a
        /// new list, so callers holding an older reference may not see later problems.
        /// </summary>
        public List<IProblem> ParseErrors
        {
            get
            {
                return _errorsToReport;
            }
        }

        /// <summary>
        /// Stays null until parseNativeFile reaches the compression-factor step. It is empty when
        /// the primary period is finer than monthly.
        /// </summary>
        public Dictionary<TimeCompressionFactorPair, ISourceModelVariable> TimeCompressionFactorVariables
        {
            get
            {
                return _timeCompressionFactorVariables;
            }
        }

        /// <summary>
        /// Problems of every severity collect here; only RegularError entries make
        /// HadErrorsDuringParsing true and stop the final property-setting stage.
        /// </summary>
        private List<IProblem> _errorsToReport = new List<IProblem>();

        /// <summary>
        /// Central store of every variable the parser creates. One name can appear once per time
        /// axis and again as a report-line entry, because VariableNameAndType carries both the axis
        /// and the report-line flag.
        /// </summary>
        private SourceModelVariables _mmFunctionTree = new SourceModelVariables();
        /// <summary>
        /// Maps each diagram node to the variable created for it; only the first mapping for a node
        /// is kept, and VariableOf reads it.
        /// </summary>
        private readonly Dictionary<IEquationNode, ISourceModelVariable> _variableOfItem = new Dictionary<IEquationNode, ISourceModelVariable>();

        /// <summary>
        /// Gives a snapshot of the tree without report-line entries. Each remaining value is cast
        /// to NativeVariable, so every non-report entry must be one or the cast throws.
        /// </summary>
        private Dictionary<VariableNameAndType, NativeVariable> formulasOnly()
        {
            Dictionary<VariableNameAndType, NativeVariable> result = new Dictionary<VariableNameAndType, NativeVariable>();
            foreach (var pair in _mmFunctionTree)
                if (!pair.Key.IsReportLine)
                    result.Add(pair.Key, (NativeVariable)pair.Value);
            return result;
        }

        /// <summary>
        /// Replaced wholesale by getVariablesAndGroups at the start of parseNativeFile; the time
        /// group and checks lookups all read this instance.
        /// </summary>
        private MMGroups _groupList = new MMGroups();

        private SourceModelVariables _invalidSubscriptFormulas = new SourceModelVariables();
        /// <summary>
        /// Primary-axis equivalents that still need a compression formula, paired with the factor
        /// pair used to build them. It is assigned only on the duplicated-time-sheet, non-hybrid
        /// path, so null means there is nothing to translate.
        /// </summary>
        private Dictionary<ISourceModelVariable, TimeCompressionFactorPair> _varsToTranslateLater;
        private Dictionary<TimeCompressionFactorPair, ISourceModelVariable> _timeCompressionFactorVariables;
        /// <summary>
        /// Always holds a Primary entry after ParseFile; a Secondary entry exists only for a
        /// non-hybrid project with a secondary time node.
        /// </summary>
        private Dictionary<TimeAxis, TimePeriod> _timePeriods;

        // a reference to the model free of any concept of parsing 
        private IProject _nativeDescription;
        /// <summary>
        /// Primary equivalents whose formula was rewritten into a compression formula during
        /// parseNativeFile; exposed through PrimaryInputEquivalents.
        /// </summary>
        private List<ISourceModelVariable> _primaryInputEquivs;
        /// <summary>
        /// Name passed to every generated variable as its period-number reference.
        /// </summary>
        private string _periodNumberName;

        /// <summary>
        /// Rejects a null project. It then finds the period-number standard node so that generated
        /// variables can refer to it by name.
        /// </summary>
        public NativeParser(IProject source)
        {
            _nativeDescription = source ?? throw new ArgumentNullException("source");
            var periodNumberNode = _nativeDescription.FindStandardNode(StandardNameEnum.PeriodNumber, true, false);
            if (periodNumberNode is null)
            {
                // A missing node is logged rather than thrown. The standard default name is used
                // instead, so later formulas still have a period-number reference.
                Telemetry.SubmitIssue("Could not find the period number node in the native file", null);
                _periodNumberName = StandardNodeNames.StandardNameForNode(StandardNameEnum.PeriodNumber);
            }
            else
            {
                _periodNumberName = periodNumberNode.Name;
            }

            _primaryInputEquivs = new List<ISourceModelVariable>();
        }

        /// <summary>
        /// Fixed at true; a native project needs no file-level validation before parsing.
        /// </summary>
        public bool IsSourceFileValid
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// The time periods must be read first, because the compression-factor and
        /// primary-equivalent steps inside parseNativeFile index _timePeriods.
        /// </summary>
        public bool ParseFile(bool explicitSumOfAbove)
        {
            // In a hybrid project only the Primary key is written, so later steps see a single
            // timeline.
            readMostGranularTimePeriod(_nativeDescription);
            return parseNativeFile(explicitSumOfAbove);
        }

        /// <summary>
        /// Writes the project's timeline settings into the standard start-date and
        /// months-per-period variables on the primary axis. For a non-hybrid project with a
        /// secondary timeline, it also adds constant copies of these variables on the secondary
        /// axis and links each copy back to its primary variable.
        /// </summary>
        private static void applyTimeLineInputs(SourceModelVariables mmFunctionTree, ITimeNode primaryTime, ITimeNode secondaryTime, bool hybridTimeline)
        {
            ISourceModelVariable startDateVariable;
            ISourceModelVariable periodPerMonthVariable;
            ISourceModelVariable startDateAlt;
            ISourceModelVariable periodPerMonthAlt;
            // Dictionary lookup: the start-date entry must exist or the indexer throws
            // KeyNotFoundException.
            var timeLineInputs = mmFunctionTree.StandardTimeVariables(TimeAxis.Primary);
            var periodNumberName = mmFunctionTree.StandardTimeVariableName(StandardNameEnum.PeriodNumber);
            startDateVariable = timeLineInputs[StandardNameEnum.StartDate];
            // The start date becomes the whole-number part of its OLE Automation serial; for
            // example a serial of 43831.75 is cast to int and written as "43831".
            startDateVariable.SourceFormula = ((int)primaryTime.StartDate.ToOADate()).ToString();

            if (!hybridTimeline && secondaryTime != null)
            {
                // The secondary copy keeps the primary variable's name but is keyed on the
                // secondary axis, so both entries coexist in the tree.
                startDateAlt = CompressedVariableHandler.Copy(startDateVariable, ((int)secondaryTime.StartDate.ToOADate()).ToString(), periodNumberName);
                startDateAlt.MainAxis = TimeAxis.Secondary;
                startDateAlt.StandardNumberFormatToApply = startDateVariable.StandardNumberFormatToApply;
                startDateAlt.StandardName = StandardNameEnum.StartDate;
                startDateAlt.SetConstantInput(true);
                mmFunctionTree.Add(new VariableNameAndType(startDateVariable.Name, false, TimeAxis.Secondary), startDateAlt);
                startDateAlt.PrimaryEquivalent = startDateVariable;
            }
            // Projects without a months-per-period standard variable stop here; only the start
            // date has been set.
            if (!timeLineInputs.ContainsKey(StandardNameEnum.MonthsPerPeriod))
                return;

            periodPerMonthVariable = timeLineInputs[StandardNameEnum.MonthsPerPeriod];
            if (!hybridTimeline)
            {
                int mpp = primaryTime.MonthsPerPeriod;
                // A zero from the time node leaves the variable's existing formula untouched
                // rather than writing "0".
                if (mpp != 0)
                {
                    periodPerMonthVariable.SourceFormula = mpp.ToString(System.Globalization.CultureInfo.InvariantCulture);
                }
            }
            if (!hybridTimeline && secondaryTime != null)
            {
                // Uses the invariant culture, so the formula text never picks up a locale-specific
                // number format.
                periodPerMonthAlt = CompressedVariableHandler.Copy(periodPerMonthVariable, secondaryTime.MonthsPerPeriod.ToString(System.Globalization.CultureInfo.InvariantCulture), periodNumberName);
                periodPerMonthAlt.MainAxis = TimeAxis.Secondary;
                periodPerMonthAlt.StandardName = StandardNameEnum.MonthsPerPeriod;
                periodPerMonthAlt.SetConstantInput(true);
                try
                {
                    // If adding the copy throws KeyNotFoundException, the copy stays out of the
                    // tree and gets no PrimaryEquivalent link, and parsing continues.
                    mmFunctionTree.Add(new VariableNameAndType(periodPerMonthVariable.Name, false, TimeAxis.Secondary), periodPerMonthAlt);
                    periodPerMonthAlt.PrimaryEquivalent = periodPerMonthVariable;
                }
                catch (KeyNotFoundException)
                {
                }
            }
        }

		/// <summary>
		/// Runs the whole conversion after the time periods are known and returns whether a preview
		/// or validation is needed. The order of steps matters: variables must exist before
		/// timeline inputs are written, the time group must exist before compression variables are
		/// placed in it, and deferred equivalents need the compression factors.
		/// </summary>
		private bool parseNativeFile(bool explicitSumOfAbove)
		{
			bool needToPreviewOrValidate = false;
			// Fills _mmFunctionTree and _variableOfItem as a side effect while building the group
			// list.
			_groupList = getVariablesAndGroups(explicitSumOfAbove);
			// A null group list ends parsing early with true, and nothing further is set up.
			if (_groupList is null)
				return true;                 // userCancel is the error code from the 'open' dialog
			// Reads the standard time variables that getVariablesAndGroups has just put in the
			// tree, so it cannot run earlier.
			applyTimeLineInputs(_mmFunctionTree, _nativeDescription.TimeNode(TimeAxis.Primary), _nativeDescription.TimeNode(TimeAxis.Secondary), _nativeDescription.UseHybridTimeline);

			MMGroup timeGroup;
			MMGroup existingTimeGroup = _groupList.TimeGroup;
			// Without an existing time group, duplicated time sheets cannot continue, so the user
			// is alerted and false is returned. Otherwise a primary-axis group is synthesised to
			// hold the generated time variables.
			if (existingTimeGroup is null)
			{
				if (ModelMakerOptions.DuplicateTimeSheets)
				{
					Messaging.ShowAlert("The model does not seem to have a time sheet.");
					return false;
				} 
				timeGroup = new MMGroup("Model timelines", "", false, false, false, null, false);
				timeGroup.TimeAxis = TimeAxis.Primary;
			} 
			else
			{
				// Built as a child of the existing time group, so generated variables sit under
				// it.
				timeGroup = new MMGroup("Model timelines", "", existingTimeGroup, default, null, false);
			}

			_groupList.Add(timeGroup);

            // Primary equivalents are needed only when a separate secondary timeline is
            // duplicated. At this point _timeCompressionFactorVariables has not yet been assigned
            // by this run; that happens a few steps later.
            if (!_nativeDescription.UseHybridTimeline && ModelMakerOptions.DuplicateTimeSheets && _nativeDescription.TimeNode(TimeAxis.Secondary) is object)
                addPeriodCompressionFactorsAndPrimaryEquivalents(_timePeriods, _mmFunctionTree, _nativeDescription.Reports.ToList());

			ISourceModelVariable timeStepVariable = null;
			Dictionary<StandardNameEnum, ISourceModelVariable> timeLineInputs = _mmFunctionTree.StandardTimeVariables(TimeAxis.Primary);
			if (timeLineInputs.ContainsKey(StandardNameEnum.FinancialYearFunction))
			{
				timeStepVariable = timeLineInputs[StandardNameEnum.FinancialYearFunction];
			}

            KeyValuePair<VariableNameAndType, ISourceModelVariable> timeStepPair;
			// When no financial-year function exists, the pair still carries the standard name
			// with a null variable, so the compression step always receives a usable key.
			if (timeStepVariable is null)
			{
				timeStepPair = new KeyValuePair<VariableNameAndType, ISourceModelVariable>(new VariableNameAndType(StandardNodeNames.StandardNameForNode(StandardNameEnum.FinancialYearFunction), false, TimeAxis.Primary), null);
            }
			else
			{
				timeStepPair = new KeyValuePair<VariableNameAndType, ISourceModelVariable>(new VariableNameAndType(timeStepVariable.Name, false, TimeAxis.Primary), timeStepVariable);
			}

			// The generated factor variables are placed in timeGroup, which is why that group had
			// to be added to _groupList first.
			_timeCompressionFactorVariables = getTimeCompressionFactorCombinations(_mmFunctionTree, _timePeriods, _nativeDescription.Reports, timeGroup, timeStepPair);

			foreach (MMGroup tGroup in _groupList)
			{
				// The names are compared with null treated as "". Every member of a duplicate set
				// is reported, so two groups with the same qualified name produce two problems.
				if (_groupList.Where(x => (x.FullyQualifiedName ?? "") == (tGroup.FullyQualifiedName ?? "")).Count() > 1)
					_errorsToReport.Add(new Problem(Severity.RegularError, tGroup.FullyQualifiedName, "Cannot have two groups with the same name at the same level"));
			}

            if (_varsToTranslateLater is object)
            {
                // Decides for each deferred equivalent whether to rewrite its formula. A secondary
                // input that is constant is rewritten only when calculations are separate for each
                // axis. A non-constant input is always rewritten. A non-input is rewritten only
                // when calculations are shared between axes.
                foreach (var svp in _varsToTranslateLater)
                {
                    bool createInputEquiv;
                    if (svp.Key.SecondaryEquivalent.IsInput)
                    {
                        if (svp.Key.SecondaryEquivalent.IsConstant)
                        {
                            createInputEquiv = svp.Key.SecondaryEquivalent.SeparateCalcsForEachAxis;
                        }
                        else createInputEquiv = true;
                    }
                    else createInputEquiv = !svp.Key.SecondaryEquivalent.SeparateCalcsForEachAxis;

                    if (createInputEquiv)
                    {
                        _primaryInputEquivs.Add(svp.Key);
                        // The formula compresses from the secondary axis using the factor pair
                        // recorded earlier; the PeriodNumber indexer throws if that standard
                        // variable is missing.
                        CompressedVariableHandler.SetNewFormula(svp.Key, CompressedVariableHandler.CompressionFormula(_timeCompressionFactorVariables, svp.Value, svp.Key, _mmFunctionTree.StandardTimeVariables(TimeAxis.Primary)[StandardNameEnum.PeriodNumber], TimeAxis.Secondary, false));
                    }
                }
            }

            // This has to be done in this order....
            var checkGroup = _groupList.Where(x => x.IsChecksGroup == true).FirstOrDefault();
            var alertsGroup = _groupList.Where(x => x.IsAlertsGroup == true).FirstOrDefault();
            var checkAndAlertsGroup = _groupList.Where(x => x.IsChecksAndAlertsGroup == true).FirstOrDefault();
            var optimisationsGroup = _groupList.Where(x => x.IsOptimisationGroup == true).FirstOrDefault();

            // hasFormulaChildren dereferences its argument, so a model without a checks-and-alerts
            // group skips this step.
            if (checkAndAlertsGroup is object && hasFormulaChildren(checkAndAlertsGroup))
            {
                // Overall check functions are built before overall alert functions; the check
                // group and optimisation group may be null when absent.
                var chav = new ChecksAndAlerts(_mmFunctionTree);
                OverallCheckVar = chav.AddOverallCheckFunctions(checkGroup, optimisationsGroup);
                chav.AddOverallAlertFunctions(alertsGroup);
            }

            // After any regular error the final stage is skipped, and needToPreviewOrValidate
            // stays false.
            if (HadErrorsDuringParsing is false)
            {
                // A non-null result replaces the whole problem list, so problems recorded before
                // this point are no longer reported.
                var newProblems = setVariableProperties(out needToPreviewOrValidate);
                if (newProblems is object)
                    _errorsToReport = newProblems;
            }

            return needToPreviewOrValidate;
        }

        /// <summary>
        /// Searches nested groups depth first and returns true at the first variable found at any
        /// depth. A group that contains only empty subgroups gives false.
        /// </summary>
        private bool hasFormulaChildren(MMGroup checks_alerts_group)
        {
            foreach (var node in checks_alerts_group.Children)
            {
                if (node is MMGroup)
                {
                    if (hasFormulaChildren(node as MMGroup))
                        return true;
                }
                else if (node is ISourceModelVariable)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Set only when the checks-and-alerts group has formula children; otherwise it stays null.
        /// </summary>
        public ISourceModelVariable OverallCheckVar { get; private set; }

        public List<ISourceModelVariable> PrimaryInputEquivalents
        {
            get 
            {
                return _primaryInputEquivs;
            }
        }

		/// <summary>
		/// Only the secondary-to-primary equivalents are created here; the result is kept in
		/// _varsToTranslateLater for the later formula rewrite.
		/// </summary>
		private void addPeriodCompressionFactorsAndPrimaryEquivalents(Dictionary<TimeAxis, TimePeriod> timePeriods, SourceModelVariables pFunctionTree, List<IReport> reportNodes)
		{
			// first create input equivalents for any variables or flags on the 2nd axis which need an equivalent set
			// to use during compression from a smaller interval to a larger one
            _varsToTranslateLater = addPrimaryEquivalentsOfSecondaryAxisVars(timePeriods, pFunctionTree);
		}

		/// <summary>
		/// Creates a primary-axis equivalent for each qualifying secondary-axis variable and adds
		/// it to the tree under the same name. It returns only the equivalents built by
		/// compression, each paired with the factor pair used to build it. Straight copies are left
		/// out of the result.
		/// </summary>
		private Dictionary<ISourceModelVariable, TimeCompressionFactorPair> addPrimaryEquivalentsOfSecondaryAxisVars(Dictionary<TimeAxis, TimePeriod> timePeriods, SourceModelVariables pFunctionTree)
		{
			List<ISourceModelVariable> newVarsFromOldInputs = new List<ISourceModelVariable>();
            ISourceModelVariable primaryEquivalent;

            // Candidates are collected first and added in a second loop, so the tree is not added
            // to while it is being enumerated.
            foreach (KeyValuePair<VariableNameAndType, ISourceModelVariable> variablePair in pFunctionTree)
            {
                if (needsPrimaryEquivalent(variablePair))
                {
                    newVarsFromOldInputs.Add(variablePair.Value); // needs an equiv variable in reporting timeline
                }
            }

            // Both pairs run from the secondary period to the primary period and differ only in
            // the boolean flag; balances use the flagged pair and all other compressed variables
            // use the plain one.
            TimeCompressionFactorPair noCompressionFactor = new TimeCompressionFactorPair(timePeriods[TimeAxis.Secondary], timePeriods[TimeAxis.Primary], false, pFunctionTree.StandardTimeVariableNames());
            TimeCompressionFactorPair timeStepCompressionFactor = new TimeCompressionFactorPair(timePeriods[TimeAxis.Secondary], timePeriods[TimeAxis.Primary], true, pFunctionTree.StandardTimeVariableNames());
            var vars = new Dictionary<ISourceModelVariable, TimeCompressionFactorPair>();

            foreach (var item in newVarsFromOldInputs)
            {
                // we are simply creating an input on the reporting timeline of the 
                // same reporting hierarchy so we don't care about the time step of the timeline
                // or the time step interval
                if (item.SeparateCalcsForEachAxis)
                {
                    primaryEquivalent = CompressedVariableHandler.Copy(item, item.SourceFormula, pFunctionTree.StandardTimeVariableName(StandardNameEnum.PeriodNumber));
                }
                else 
                {
                    if (item.IsBalance)
                    {
                        primaryEquivalent = CompressedVariableHandler.GenerateVarCompressed(_timeCompressionFactorVariables, pFunctionTree, timeStepCompressionFactor, item, false, false, false, true, false);
                        vars.Add(primaryEquivalent, timeStepCompressionFactor);
                    }
                    else 
                    {
                        primaryEquivalent = CompressedVariableHandler.GenerateVarCompressed(_timeCompressionFactorVariables, pFunctionTree, noCompressionFactor, item, false, false, false, true, false);
                        vars.Add(primaryEquivalent, noCompressionFactor);
                    }
                }

                primaryEquivalent.MainAxis = TimeAxis.Primary;
                item.PrimaryEquivalent = primaryEquivalent;
                // The equivalent is registered under the original name on the primary axis and
                // linked back from the source variable.
                pFunctionTree.Add(new VariableNameAndType(item.Name, false, TimeAxis.Primary), primaryEquivalent);
            }

            return vars;
        }

        /// <summary>
        /// Only variables flagged for an equivalent that do not already live on the primary axis
        /// qualify. The start date and months per period are left out because applyTimeLineInputs
        /// already handles them. For example, a flagged secondary variable with no standard name
        /// qualifies, but the same variable keyed on Primary does not.
        /// </summary>
        private static bool needsPrimaryEquivalent(KeyValuePair<VariableNameAndType, ISourceModelVariable> newVariable)
        {
            return newVariable.Value.CreatePrimaryEquivalent &&
                    newVariable.Key.Axis != TimeAxis.Primary && 
                    (newVariable.Value.StandardName != StandardNameEnum.StartDate &&
                     newVariable.Value.StandardName != StandardNameEnum.MonthsPerPeriod);
        }
        
        /// <summary>
        /// Collects the distinct time periods involved, each tagged with its axis, and passes them
        /// on to create the factor variables. A compressed report adds a period that spans the
        /// primary start to the primary end with the report's own step and year-end basis; the
        /// report is skipped when an equal period is already present.
        /// </summary>
        private Dictionary<TimeCompressionFactorPair, ISourceModelVariable> getTimeCompressionFactorCombinations(SourceModelVariables pFunctionTree, Dictionary<TimeAxis, TimePeriod> pTimePeriods, ICollection<IReport> reports, MMGroup destGroup, KeyValuePair<VariableNameAndType, ISourceModelVariable> financialYearEndInput)
        {
            var timesteps = new Dictionary<TimePeriod, TimeAxis>();

			// A primary period finer than monthly gets no compression factors at all.
			if (pTimePeriods[TimeAxis.Primary].IsMoreGranularThanMonthly)
				return new Dictionary<TimeCompressionFactorPair, ISourceModelVariable>();

            foreach (KeyValuePair<TimeAxis, TimePeriod> timeAxisTimeStepCalendarPair in pTimePeriods)
            {
                // The secondary period is included only when duplicated time sheets are enabled;
                // otherwise only the primary period is used.
                if (ModelMakerOptions.DuplicateTimeSheets) // there is a secondary timeline
                {
                    timesteps.Add(timeAxisTimeStepCalendarPair.Value, timeAxisTimeStepCalendarPair.Key);
                }
                else if (timeAxisTimeStepCalendarPair.Key == TimeAxis.Primary)
                {
                    timesteps.Add(timeAxisTimeStepCalendarPair.Value, timeAxisTimeStepCalendarPair.Key);
                }
            }

            var minDate = pTimePeriods[TimeAxis.Primary].StartDate;
            var maxDate = pTimePeriods[TimeAxis.Primary].EndTimeValue;

            // there is always a primary axis
            // so we do not need to insert a compression factor for it
            foreach (var report in reports)
            {
                if (report.IsCompressed)
                {
                    var reportTimeStep = report.TimeStep;
                    var reportTimePeriod = new TimePeriod(minDate, reportTimeStep, report.YearEndBasis, maxDate);
                    if (!timesteps.ContainsKey(reportTimePeriod))
                        timesteps.Add(reportTimePeriod, TimeAxis.Report);
                }
            }
            // More than one entry in pTimePeriods means a separate secondary timeline exists.
            return generateTimeCompressionVars(pFunctionTree, timesteps, destGroup, pTimePeriods.Count > 1, pTimePeriods[TimeAxis.Primary].IsHybrid, _periodNumberName);
        }

        /// <summary>
        /// Decides whether a factor variable is needed for an ordered pair of periods. When the
        /// destination is a report period, only a source on the primary axis qualifies. Otherwise
        /// there must be several timelines and the destination's TimeStep must compare greater than
        /// the source's. Because equal steps fail this test, a period is never paired with itself.
        /// </summary>
        private static bool compressionVarsNeeded(bool hasMultipleTimelines, KeyValuePair<TimePeriod, TimeAxis> pFromVar, KeyValuePair<TimePeriod, TimeAxis> pToVar)
        {
            if (pToVar.Value == TimeAxis.Report)
            {// no need for time compression factors when an unrecognised timeline is the destination
                return pFromVar.Value == TimeAxis.Primary;
            }
            if (hasMultipleTimelines && pToVar.Key.TimeStep > pFromVar.Key.TimeStep)
                return true;
            return false;
        }

        // axes : first element mandatory is the primary axis

        // assuming no hybrid time lines, then when there is a secondary axis
        //      secondary -> primary , secondary -> report ,
        // also assuming no hybrid time lines, then when we have >1 reports
        //      report -> primary
        private static Dictionary<TimeCompressionFactorPair, ISourceModelVariable> generateTimeCompressionVars(SourceModelVariables pFunctionTree, Dictionary<TimePeriod, TimeAxis> compressionFactors, MMGroup destGroup, bool hasMultipleTimelines, bool isHybridTimeline, string periodNumberName)
        {
            var outputMap = new Dictionary<TimeCompressionFactorPair, ISourceModelVariable>();


            string monthsSinceFirstReportDate = "";
            if (isHybridTimeline)
            {
                var monthsOnDate = monthsSinceStartVariable(pFunctionTree, destGroup);
                pFunctionTree.Add(monthsOnDate.Key, monthsOnDate.Value);
                monthsSinceFirstReportDate = monthsOnDate.Value.Name;
            }

            foreach (var axisFromTimePeriod in compressionFactors)
            {
                foreach (var axisToTimePeriod in compressionFactors)
                {
                    if (compressionVarsNeeded(hasMultipleTimelines, axisFromTimePeriod, axisToTimePeriod))
                    {
                        foreach (var newVariable in addOneTimeCompressionVar(pFunctionTree, axisFromTimePeriod, axisToTimePeriod, destGroup, periodNumberName, monthsSinceFirstReportDate))
                        {
                            outputMap.Add(newVariable.Key, newVariable.Value);
                        }
                    }
                }
            }
            return outputMap;
        }
		/// <summary>
		/// Builds, but does not add, a variable whose formula rounds the year fraction between the
		/// model period start and end times twelve; a year fraction of 1.5 gives 18. It is placed
		/// on the primary axis, and its precedents are resolved immediately from the tree.
		/// </summary>
		private static KeyValuePair<VariableNameAndType, ISourceModelVariable> monthsSinceStartVariable(SourceModelVariables pFunctionTree, MMGroup destGroup) {
			var reportPeriodNameStart = pFunctionTree.StandardTimeVariableNames()[StandardNameEnum.ModelPeriodStart]; // not an input
			var reportPeriodNameEnd = pFunctionTree.StandardTimeVariableNames()[StandardNameEnum.ModelPeriodEnd]; // not an input
			var periodNumberName = pFunctionTree.StandardTimeVariableNames()[StandardNameEnum.PeriodNumber];
			string _updateFormula = "ROUND( YEARFRAC([" + reportPeriodNameStart + "],[" + reportPeriodNameEnd + "]) * 12, 0)";
			
			var nv  = new NativeVariable("Months since report start", new Unit("months"), _updateFormula, Parser.ParserCached.ParserTreeFor(_updateFormula), destGroup, null, false, false, false, false, false, null, null, false, StandardNameEnum.None, periodNumberName, null, "", null);
            nv.DoNotCheck = true;
			nv.CreatePrimaryEquivalent = false;
			nv.MainAxis = TimeAxis.Primary;
			nv.UsedFunctions = CompressedVariableHandler.varsInEquation(pFunctionTree, _updateFormula, TimeAxis.Primary);
			return new KeyValuePair<VariableNameAndType, ISourceModelVariable>(new VariableNameAndType(nv), nv);
		}

		/// <summary>
		/// For one ordered pair of periods it creates three variables. The first is the plain
		/// counter. The second is a flagged counter whose formula refers to the plain one by its
		/// description. The third gives the first date of the source timeline. Only the two
		/// counters are returned with their pair keys. Each variable is added to the tree only if
		/// its key is not already taken, so an existing entry wins while the new counter is still
		/// returned.
		/// </summary>
		private static IEnumerable<KeyValuePair<TimeCompressionFactorPair, ISourceModelVariable>> addOneTimeCompressionVar(SourceModelVariables pFunctionTree, KeyValuePair<TimePeriod, TimeAxis> tFromVar, KeyValuePair<TimePeriod, TimeAxis> tToVar, MMGroup destGroup, string periodNumberName, string monthsSinceFirstReportDate)
		{
			List<KeyValuePair<TimeCompressionFactorPair, ISourceModelVariable>> output = new List<KeyValuePair<TimeCompressionFactorPair, ISourceModelVariable>>();

			var pairEqn = new TimeCompressionFactorPair(tFromVar.Key, tToVar.Key, false, pFunctionTree.StandardTimeVariableNames());
            // The plain formula gets an empty second argument; the flagged formula below gets the
            // plain variable's description in that position.
            string updateFormula = pairEqn.TimeCompressionFormula(monthsSinceFirstReportDate, "");
            NativeVariable nv = new NativeVariable(pairEqn.Description, new Unit("counter"), updateFormula, Parser.ParserCached.ParserTreeFor(updateFormula), destGroup, null, false, false, false, false, false, null, null, false, StandardNameEnum.None, periodNumberName, null, "", null);
            nv.DoNotCheck = true;
			nv.CreatePrimaryEquivalent = false;
			nv.MainAxis = tFromVar.Value;
			nv.UsedFunctions = CompressedVariableHandler.varsInEquation(pFunctionTree, updateFormula, tFromVar.Value);
            output.Add(new KeyValuePair<TimeCompressionFactorPair, ISourceModelVariable>(pairEqn, nv));
            
            VariableNameAndType safeName = new VariableNameAndType(nv);
            if (!pFunctionTree.ContainsKey(safeName))
            {
                pFunctionTree.Add(safeName, nv);
            }

            var halfMOD = new TimeCompressionFactorPair(tFromVar.Key, tToVar.Key, true, pFunctionTree.StandardTimeVariableNames());
			updateFormula = halfMOD.TimeCompressionFormula(monthsSinceFirstReportDate, pairEqn.Description);
            // Unlike the plain counter, the constructor argument that makeVariable fills from
            // IsBalance is true here, and UsedFunctions is not set.
            nv = new NativeVariable(halfMOD.Description, new Unit("counter"), updateFormula, Parser.ParserCached.ParserTreeFor(updateFormula), destGroup, null, false, false, false, false, true, null, null, false, StandardNameEnum.None, periodNumberName, null, "", null);
            nv.DoNotCheck = true;
			nv.CreatePrimaryEquivalent = false;
			nv.MainAxis = tFromVar.Value;
            output.Add(new KeyValuePair<TimeCompressionFactorPair, ISourceModelVariable>(halfMOD, nv));

            safeName = new VariableNameAndType(nv);
            if (!pFunctionTree.ContainsKey(safeName))
            {
                pFunctionTree.Add(safeName, nv);
            }

            var firstDateFormula = pairEqn.FirstDateTimeLineFormula();
            nv = new NativeVariable(pairEqn.FirstDateTimeLineFormulaName, new Unit("date"), firstDateFormula, Parser.ParserCached.ParserTreeFor(firstDateFormula), destGroup, null, false, false, false, false, false, null, null, false, StandardNameEnum.None, periodNumberName, null, "", null);
            nv.DoNotCheck = true;
            nv.CreatePrimaryEquivalent = false;
            nv.MainAxis = tFromVar.Value;
			nv.StandardNumberFormatToApply = NamedNumberFormat.Date;
            // Links the first-date variable to the factor pair so that the pair can supply an
            // alternate start date.
            TimePeriod.SetAlternateStartDate(pairEqn, nv);
            // Unlike the two counters, this key is built from the formula name and the source axis
            // rather than from the variable itself.
            safeName = new VariableNameAndType(pairEqn.FirstDateTimeLineFormulaName, false, tFromVar.Value);

			if (!pFunctionTree.ContainsKey(safeName))
			{
				pFunctionTree.Add(safeName, nv);
            }

            return output;
		}

        #region time axis setup
        /// <summary>
        /// Records one TimePeriod per timeline. A hybrid timeline is folded into a single primary
        /// HybridTimePeriod. It combines the primary start date, the secondary step and end date,
        /// and the primary step and end date, and it has no Secondary entry.
        /// </summary>
        private void readMostGranularTimePeriod(IProject parent)
        {
			_timePeriods = new Dictionary<TimeAxis, TimePeriod>();
            var primaryTime = parent.TimeNode(TimeAxis.Primary);
            if (parent.UseHybridTimeline)
            {
                var secondaryTime = parent.TimeNode(TimeAxis.Secondary);
                var hybridPeriod = new HybridTimePeriod(primaryTime.StartDate, secondaryTime.TimeStep, secondaryTime.EndDate, primaryTime.TimeStep, primaryTime.EndDate);

                _timePeriods.Add(TimeAxis.Primary, hybridPeriod);
                return;
            }
            _timePeriods.Add(TimeAxis.Primary, getTimePeriod(primaryTime));
			if (parent.TimeNode(TimeAxis.Secondary) is object)
            {
                _timePeriods.Add(TimeAxis.Secondary, getTimePeriod(parent.TimeNode(TimeAxis.Secondary)));
            }
        }

        /// <summary>
        /// Converts a time node into a plain period using its start date, step and end date, and
        /// rejects a null node.
        /// </summary>
        private static TimePeriod getTimePeriod(ITimeNode pTimeNode)
        {
            if (pTimeNode is null)
                throw new ArgumentNullException("pTimeNode");

            return new TimePeriod(pTimeNode.StartDate, pTimeNode.TimeStep, pTimeNode.EndDate);
        }

        #endregion

        #region Variable and group derivation
        /// <summary>
        /// Builds the top-level groups in project order. Each one is followed at once by its
        /// descendant groups in depth-first order, and every variable found on the way is added to
        /// the tree.
        /// </summary>
        private MMGroups getVariablesAndGroups(bool explicitSumOfAbove)
        {
            var output = new MMGroups();
			// More than one time node in the project counts as an intervalled model.
			var modelIsIntervalled = _nativeDescription.Nodes.OfType<ITimeNode>().Count() > 1;
			var hybridTimeline = _nativeDescription.UseHybridTimeline;

			foreach (IGroupNode topLevelGroup in _nativeDescription.TopLevelGroups)
			{
				MMGroup group;
                switch (topLevelGroup.SheetXAxis)
                {
                    case SheetXAxisType.Table:
                        // Table sheets get no time axis here; they keep only their dimensions
                        // across and their per-element repetition.
                        group = new MMGroup(topLevelGroup.Name, topLevelGroup.DisplayName, topLevelGroup.DimensionsAcross, topLevelGroup.TabOrHeaderColour, repeatForDimensions(ModelMakerOptions.Instance.CalcSheetLayout, topLevelGroup.OneSheetPerElem), topLevelGroup.CollapsedByDefault);
                        break;
                    case SheetXAxisType.Time:
                        // A group is flagged as the time group only when duplicated time sheets
                        // are enabled and the node is the time-and-flags group.
                        group = new MMGroup(topLevelGroup.Name, topLevelGroup.DisplayName, groupAxis(hybridTimeline, topLevelGroup.TimeAxis), topLevelGroup.TabOrHeaderColour, ModelMakerOptions.DuplicateTimeSheets && topLevelGroup.IsTimeAndFlagsGroup, topLevelGroup.IsInputsGroup, topLevelGroup.IsUnallocatedGroup, repeatForDimensions(ModelMakerOptions.Instance.CalcSheetLayout, topLevelGroup.OneSheetPerElem), topLevelGroup.CollapsedByDefault);
                        break;
                    default:
                        throw new InvalidOperationException("Unknown sheet type: " + topLevelGroup.SheetXAxis.ToString());
                }

                if (group.IsTimeGroup)
                {
                    // The time group goes on the secondary axis when there is a separate
                    // non-hybrid second timeline; otherwise it goes on the primary axis.
                    if (!(hybridTimeline) && modelIsIntervalled)
                    {
                        group.TimeAxis = TimeAxis.Secondary;
                    }
                    else
                    {
                        group.TimeAxis = TimeAxis.Primary;
                    }
                }

                output.Add(group);
				output.AddRange(childGroupsOf(topLevelGroup, group, explicitSumOfAbove));
			}

			// Sum-of-above functions are resolved only after every group has been walked, so each
			// one can see all the variables in the tree.
			processSumOfAbove(_mmFunctionTree);
            return output;
        }

        /// <summary>
        /// A hybrid timeline forces every time sheet onto the primary axis; otherwise the node's
        /// own axis is kept.
        /// </summary>
        private TimeAxis groupAxis(bool hybridTimeline, TimeAxis timeAxis)
        {
            if (hybridTimeline)
            {
                return TimeAxis.Primary;
            }
            return timeAxis;
        }

        /// <summary>
        /// Walks a group node's children in order. It returns the child groups depth first and
        /// registers each equation node as a variable in parentGroup. A child group repeats for
        /// dimensions, and copies the node's dimensions across, only when its top-level group is
        /// the inputs group.
        /// </summary>
        private IEnumerable<MMGroup> childGroupsOf(IGroupNode tNode, MMGroup parentGroup, bool explicitSumOfAbove)
        {

            var tGroups = new List<MMGroup>();
            for (int i = 0; i < tNode.Children.Count; i++)
            {
                var tChild = tNode.Children[i];
                if (tChild is IGroupNode childAsGroup)
                {
                    MMDimensions dimensionsToRepeat;
                    if (childAsGroup.UltimateParentGroup.IsInputsGroup)
                    {
                        dimensionsToRepeat = repeatForDimensions(ModelMakerOptions.Instance.CalcSheetLayout, childAsGroup.OneSheetPerElem);
                    }
                    else
                    {
                        dimensionsToRepeat = null;
                    }

                    var tChildGroup = new MMGroup(childAsGroup.Name, childAsGroup.DisplayName, parentGroup, childAsGroup.TabOrHeaderColour, dimensionsToRepeat, childAsGroup.CollapsedByDefault);

                    if (tChildGroup.UltimateParent.IsInputsGroup)
                    {
                        tChildGroup.DimensionsAcross = childAsGroup.DimensionsAcross;
                    }
                    tGroups.Add(tChildGroup);
                    tGroups.AddRange(childGroupsOf(childAsGroup, tChildGroup, explicitSumOfAbove));
                }

                if (tChild is IEquationNode childAsVarOrStock)
                {
                    // it's a variable or stock, so we can add it
                    ISourceModelVariable newVar = createVarFromEqnNode(childAsVarOrStock, parentGroup, explicitSumOfAbove);
                    // addVariable returns null for a duplicate key, and the mapping is then
                    // skipped; addStock returns the existing variable instead, so a duplicate
                    // stock maps to that variable.
                    if (newVar != null && !_variableOfItem.ContainsKey(childAsVarOrStock))
                        _variableOfItem.Add(childAsVarOrStock, newVar);
                }
			}

			return tGroups;
		}

		/// <summary>
		/// The one-sheet layout disables per-element sheets by returning null; any other layout
		/// keeps the requested dimensions.
		/// </summary>
		private MMDimensions repeatForDimensions(LayoutOption calcSheetLayout, MMDimensions dimensionsToRepeatFor)
		{
			if (calcSheetLayout == LayoutOption.OneSheet)
				return null;
			return dimensionsToRepeatFor;
		}

		/// <summary>
		/// Rebuilds one variable from an edited node: any tree entry with the same name on the
		/// node's axis is removed and the node is re-added in the default group. A non-stock whose
		/// formula has a BEG call with no arguments is first converted by ChangeToBalanceCommand,
		/// and the first resulting balance is used in its place.
		/// </summary>
		public ISourceModelVariable CreateOrModifyVariableFromEquationNode(IEquationNode tNode, bool explicitSumofAbove)
		{
            ISourceModelVariable result;
            VariableNameAndType safeName = new VariableNameAndType(tNode.Name, false, tNode.TimeAxis);
            if (_mmFunctionTree.ContainsKey(safeName))
                _mmFunctionTree.Remove(safeName);

			MMGroup varGroup = _groupList.DefaultGroup;
            if (!(tNode is StockNode) && ParseTree.ParsedFormulaContainsBEGFunctionNoArgs(tNode.EquationOBXInternal))
            {
                var _handler = new ChangeToBalanceCommand();
                _handler.Execute(tNode);
                tNode = _handler.Balances[0];
            }

            if (tNode.Units is null)
                tNode.SetUnitsToExpected();

            if (tNode is StockNode tNodeAsStock)
			{
				result = addStock(tNodeAsStock, varGroup, explicitSumofAbove);
                // Flows are resolved at once, so the stock's inflow, outflow and opening variables
                // must already be in the tree on its axis.
                setInflowsOutflows(tNodeAsStock);
			}
			else
			{
				result = addVariable((VariableNode)tNode, varGroup, explicitSumofAbove);
			}

			return result;
		}

		/// <summary>
		/// Any node that is not a StockNode must be a VariableNode, or the cast throws
		/// InvalidCastException.
		/// </summary>
		private ISourceModelVariable createVarFromEqnNode(IEquationNode tNode, MMGroup eqnContainer, bool explicitSumOfAbove)
		{
			if (tNode is StockNode)
				return addStock((StockNode)tNode, eqnContainer, explicitSumOfAbove);
			else
				return addVariable((VariableNode)tNode, eqnContainer, explicitSumOfAbove);
		}


			
        /// <summary>
        /// Every variable, including generated ones, resolves its sum-of-above functions against
        /// the complete tree.
        /// </summary>
        private void processSumOfAbove(SourceModelVariables mmFunctionTree)
        {
			foreach (var variable in mmFunctionTree.Values)
				variable.SetSumOfAboveFunctions(mmFunctionTree);
        }

        /// <summary>
        /// Runs the final stage, in an order where each step relies on the previous ones. It sets
        /// precedents, then stock flows, then report lines. Next it translates inputs, applies
        /// inherited dimensions, creates formulas and checks corkscrew dimensions. It returns the
        /// new problem list; needToPreviewOrValidate is only initialised to false here.
        /// </summary>
        private List<IProblem> setVariableProperties(out bool needToPreviewOrValidate)
        {
            needToPreviewOrValidate = false;
            foreach (var variableAndNameAndTypePair in _mmFunctionTree)
            {
                // Variables that set their own precedents are skipped; the others get theirs from
                // their formula text.
                if (variableAndNameAndTypePair.Value.AutoSetsPrecedents == false)
                {
                    setPrecedents(variableAndNameAndTypePair.Value);
                }
            }

            foreach (IStockNode tStock in _nativeDescription.Nodes.OfType<IStockNode>())
            {
                setInflowsOutflows(tStock);
            }

            findReportNodes();
            
            // Inputs are translated first, so their dimensions are known before inheritance passes
            // them on to calculated variables.
            foreach (var inputVar in formulasOnly().Values.Where(x => x.IsInput))
            {
                inputVar.Translate();
                inputVar.Dimensions = inputVar.DimensionsFromTranslator;
            }

            var dimensionApplier = new InheritanceApplier();

            // Records each variable's inherited dimensions once, for the formula creator.
            var new_dims = new Dictionary<NativeVariable, MMDimensions>();
            foreach(var variable in formulasOnly().Values)
            {
                variable.Dimensions = dimensionApplier.InheritedDimensions(variable);
                if (!new_dims.ContainsKey(variable))
                    new_dims.Add(variable, variable.Dimensions);
            }

            FormulaCreator creator = new FormulaCreator(_mmFunctionTree);

            // When formula creation fails, its own problems are returned instead of the corkscrew
            // checks.
            if (creator.CreateFormulasAllNonInputs(new_dims, _nativeDescription))
            {
                ModelAppearsToBeCircular = creator.ModelAppearsToHaveCircularity;
                creator.RemoveUnneededPrimary();
                var dimsProblems = new List<IProblem>();
                // Uses a snapshot list of balances that are also corkscrews, checked after
                // formulas exist because the checks follow precedents.
                foreach (var variable in _mmFunctionTree.Values.Where(x => x.IsBalance == true && x.IsCorkscrew == true).ToList())
                {
                    dimsProblems.AddRange(checkCorkscrewsAndFlowsHaveConsistentDimensions(variable));
                }

                // This is dependent on having precedents so must be done here, not earlier.
                if (dimsProblems.Any())
                    return dimsProblems;

                return new List<IProblem>();
            }

            return creator.ParseErrorsFound;
        }

        /// <summary>
        /// True when a flow and a balance vary by different dimensions. Each balance dimension must
        /// appear on the flow, except for sum-of-above flows when that option is off. Each flow
        /// dimension must also appear on the balance. For example, a balance on {Region, Product}
        /// and a flow on {Region} differ, and so does a flow on {Region, Product, Channel}.
        /// </summary>
        private static bool dimensionsAreDifferent(MMDimensions tBalanceDims, ISourceModelVariable tFlow)
        {
			// A balance with no dimensions and a flow with dimensions is rejected with
			// ArgumentException.
			if (tBalanceDims is null || tBalanceDims.Count == 0)
			{
                if (tFlow.HasDimensions == true)
                {
                    throw new ArgumentException();
                }
			}

			foreach (MMDimension tBalanceDim in tBalanceDims)
            {
                if (tFlow.IsSumOfAbove)
                {
                    if (ModelMakerOptions.SumOfAboveCanHaveDimensions == false)
                    { continue; }
                    else
                    {
                        if (!tFlow.Dimensions.Contains(tBalanceDim))
                        { return true; }
                        else
                        { continue; }
                    }
                }

                if (!(tFlow.Dimensions.Contains(tBalanceDim)))
                { return true; }
            }

            // This reverse check applies to sum-of-above flows as well, so extra flow dimensions
            // still count.
            if (tFlow.HasDimensions == true)
            {
                foreach (MMDimension tFlowDim in tFlow.Dimensions)
                {
                    if (!tBalanceDims.Contains(tFlowDim))
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Compares a balance's dimensions with those of each of its flows and returns warnings.
        /// The user may be prompted for flows that have no dimensions.
        /// </summary>
        private static class CorkscrewFlowDimensionChecker
        {
            public static List<IProblem> Check(ISourceModelVariable tBalance, IProject project)
            {
                var problems = new List<IProblem>();

                // Accepts only variables flagged as balances, corkscrew or not; anything else
                // throws ArgumentException.
                if (tBalance.IsBalance == false && tBalance.IsBalanceButNotCorkscrew == false)
                { throw new ArgumentException("tBalance"); }

                // This function looks a lot more complicated than it really is because of the massive 
                // number of different combinations of dimensions that can be coming into this. It's 
                // complicated by the fact that dimensions can differ in size between flows and balances, 
                // as long as each variable has all the same dimension names as the balance sheet.
                var expectedDimensions = tBalance.Dimensions;

                // A balance with at least one dimension checks that its flows match; a balance
                // without dimensions only warns about flows that have dimensions.
                if (expectedDimensions is object && expectedDimensions.Any())
                {
                    problems.AddRange(checkFlowsBalanceHasDimensions(tBalance, expectedDimensions, project));
                }
                else
                {
                    problems.AddRange(checkFlowsBalanceHasNoDimensions(tBalance));
                }

                return problems;
            }

            /// <summary>
            /// Each flow with dimensions adds one warning, naming its dimensions and the inputs
            /// that cause them.
            /// </summary>
            private static List<IProblem> checkFlowsBalanceHasNoDimensions(ISourceModelVariable tBalance)
            {
                List<IProblem> problems = new List<IProblem>();
                var allFlows = tBalance.OutFlows.ToList();
                allFlows.AddRange(tBalance.InFlows);
                foreach (var tFlow in allFlows)
                {
                    if (tFlow.HasDimensions)
                    {
                        problems.Add(new Problem(Severity.Warning, tFlow.Name, "The flow " + tFlow.Name + " varies by " + separatedList(tFlow.Dimensions, " \n")+ " because of these inputs: " + separatedList(findInputWithDimension(tFlow)) + ". But the balance " + tBalance.Name + " does not. Check the opening balance which should vary by the same arrays as " + tFlow.Name, "unmerged_balances"));
                    }
                }
                return problems;
            }

            private static List<IProblem> checkFlowsBalanceHasDimensions(ISourceModelVariable tBalance, MMDimensions expectedDimensions, IProject project)
            {
                List<IProblem> problems = new List<IProblem>();
                var allFlows = tBalance.InFlows.ToList();
                allFlows.AddRange(tBalance.OutFlows);
                foreach (ISourceModelVariable tFlow in allFlows)
                {
                    // A flow without dimensions asks the user. Yes accepts it with no problem, No
                    // or Cancel records a warning, and any other answer throws.
                    if (needToAddDimensions(tFlow))
                    {
                        var answer = Messaging.ShowAlertAllowAlwaysNever(UserMessageType.FlowHasNoDimensions, new string[] {tFlow.Name, 
                            tBalance.Name, tBalance.Dimensions.ToString(), 
                            separatedList(findInputWithDimension(tBalance), " \n"),
                        }, project);

                        switch (answer)
                        {
                            case MsgBoxResult.Yes:
                                continue;
                            case MsgBoxResult.Cancel:
                            case MsgBoxResult.No:
                                problems.Add(new Problem(Severity.Warning, tBalance.Name, tFlow.Name + " does not vary over the same things as " + tBalance.Name, "unmerged_balances"));
                                continue;
                            default:
                                throw new InvalidOperationException();
                        }
                    }
                    else if (NativeParser.dimensionsAreDifferent(expectedDimensions, tFlow))
                    {
                        problems.Add(new Problem(Severity.Warning, tBalance.Name, "The balance " + tBalance.Name + " varies by the following arrays:\n" + separatedList(tBalance.Dimensions, "\n") + ".\n"
                            + " This is because of the following input(s): " + separatedList(findInputWithDimension(tBalance), "\n")
                            + "\n. But one of its flows, " + tFlow.Name + ", varies by " + separatedList(tFlow.Dimensions, "\n") + ". This needs to be resolved before Calmeto can build the model. The easiest way is to change the arrays for the opening balance, if one exists.", "unmerged_balances"));
                    }
                }

                return problems;
            }

            /// <summary> Depth first search to find any instances of the arrays in the balance in any precedent. </summary>
            /// <returns> A set of all possible sources of the dimension. </returns>
            private static List<ISourceModelVariable> findInputWithDimension(ISourceModelVariable pNode)
            {
                return findInputWithDimension(pNode, new List<ISourceModelVariable>());
            }

            /// <summary>
            /// The seen list stops cycles among calculated variables; a node already seen gives
            /// null. An input or placeholder is a leaf: it is returned as a one-item list when it
            /// has any dimension, and otherwise gives null. Inputs are never added to seen, so an
            /// input reached by two paths appears twice in the result.
            /// </summary>
            private static List<ISourceModelVariable> findInputWithDimension(ISourceModelVariable pNode, List<ISourceModelVariable> seen)
            {
                var result = new List<ISourceModelVariable>();
                if (seen.Contains(pNode))
                    return null;
                if (pNode.IsInput || pNode.IsPlaceholder)
                {
                    if (pNode.HasDimensions)
                    {
                        foreach (MMDimension dim in pNode.Dimensions)
                        {
                            if (pNode.Dimensions.Contains(dim))
                            {
                                return new List<ISourceModelVariable> { pNode };
                            }
                        }

                        return null;
                    }

                    return null;
                }

                seen.Add(pNode);

                // Results from all precedents are concatenated in the order of UsedFunctions, and
                // null results are skipped.
                foreach (var precedent in pNode.UsedFunctions)
                {
                    var innerResult = findInputWithDimension(precedent.Value, seen);
                    if (innerResult != null)
                    {
                        result.AddRange(innerResult);
                    }
                }

                return result;
            }

            /// <summary>
            /// Joins dimension names with " , ", so dimensions A and B give "A , B".
            /// </summary>
            private static string separatedList(MMDimensions dimensions)
            {
                return separatedList(dimensions, " , ");
            }

            private static string separatedList(MMDimensions dimensions, string separator)
            {
                // Null or empty input gives an empty string rather than throwing.
                if (dimensions is null || !dimensions.Any())
                {
                    return "";
                }

                StringBuilder sb = new StringBuilder();
                foreach (var dim in dimensions)
                {
                    // The separator is written before every name except the first, so there is no
                    // leading or trailing separator.
                    if (sb.Length != 0)
                    {
                        sb.Append(separator);
                    }
                    sb.Append(dim.Name);
                }
                return sb.ToString();
            }

            /// <summary>
            /// Joins variable names the same way; null or empty gives "".
            /// </summary>
            private static string separatedList(List<ISourceModelVariable> vars, string separator)
            {
                if (vars is null || !vars.Any())
                {
                    return "";
                }

                StringBuilder sb = new StringBuilder();
                foreach (var v in vars)
                {
                    if (sb.Length != 0)
                    {
                        sb.Append(separator);
                    }
                    sb.Append(v.Name);
                }
                return sb.ToString();
            }

            private static string separatedList(List<ISourceModelVariable> vars)
            {
                return separatedList(vars, " , ");
            }

            /// <summary>
            /// A sum-of-above flow counts as having no dimensions to add when that option is off;
            /// any other flow without dimensions needs them.
            /// </summary>
            private static bool needToAddDimensions(ISourceModelVariable tFlow)
            {
                if (tFlow.IsSumOfAbove && ModelMakerOptions.SumOfAboveCanHaveDimensions == false)
                { return false; }

                return !tFlow.HasDimensions;
            }
        }

        private List<IProblem> checkCorkscrewsAndFlowsHaveConsistentDimensions(ISourceModelVariable corkscrew)
        { return CorkscrewFlowDimensionChecker.Check(corkscrew, _nativeDescription); }


        /// <summary>
        /// Makes sure each report line, headers aside, has a report-line entry in the tree. The
        /// line's unnegated name is resolved to the primary-axis variable of that name. A name with
        /// no such variable is logged and then stops parsing with InvalidOperationException.
        /// </summary>
        private void findReportNodes()
        {
            foreach (IReport report in _nativeDescription.Reports)
            {
                if (report.ReportLines is null)
                    continue;

                // The report lines are taken as a snapshot list before the loop adds to the tree.
                foreach (IReportLine reportLine in report.ReportLines.Where(x => !(x is IReportHeader)).ToList())
                {
                    var unnegatedName = ReportBase.GetUnnegatedName(reportLine.Name);
                    if (!_mmFunctionTree.ContainsKey(new VariableNameAndType(unnegatedName, true, TimeAxis.None)))
                    {
                        ISourceModelVariable equivalentVariable = _mmFunctionTree.ItemByName(unnegatedName, TimeAxis.Primary);
                        if (equivalentVariable is null)
                        {
                            Telemetry.SubmitIssue("Could not find " + unnegatedName + " on the diagram", reportLine);
                            throw new InvalidOperationException("Could not find " + unnegatedName + " on the diagram");
                        }
                        _mmFunctionTree.AddReportLine(equivalentVariable);
                    }
                }
            }
        }

        /// <summary>
        /// Replaces the variable's UsedFunctions with the distinct variables named in its formula,
        /// looked up on its main axis. A formula with no names gives an empty set. Any name missing
        /// from allVars throws InvalidOperationException, with the axis shown as its integer value.
        /// </summary>
        public void SetPrecedents(ISourceModelVariable variable, SourceModelVariables allVars)
        {
            var precedents = new SourceModelVariables();
            var varsInFormula = EquationHelper.VariablesInEquation(variable.SourceFormula, variable.MainAxis);
            if (varsInFormula is object)
            {
                foreach (var name in varsInFormula)
                {
                    if (!precedents.ContainsKey(name))
                    {
                        ISourceModelVariable v;
                        try
                        {
                            // Any lookup exception is replaced by the descriptive exception below.
                            v = allVars.Item(name);
                        }
                        catch (Exception)
                        {
                            throw new InvalidOperationException("Variable not found in set precedents: " + name.VariableName + " on axis " + ((int)name.Axis).ToString() + " as a precedent of " + variable.Name + " with formula " + variable.SourceFormula);
                        }
                        precedents.Add(name, v);
                    }
                }
            }
            variable.UsedFunctions = precedents;
        }

        /// <summary>
        /// Resolves precedents against this parser's own tree.
        /// </summary>
        private void setPrecedents(ISourceModelVariable variable)
        {
            SetPrecedents(variable, _mmFunctionTree);
        }

        /// <summary>Sets the inflows and outflows of a given stock.</summary>
        private void setInflowsOutflows(IStockNode nodeAsStock)
        {
            // The stock must exist in the tree as a NativeVariable; each flow is then looked up on
            // the stock's own axis.
            NativeVariable stockCast = (NativeVariable)_mmFunctionTree.ItemByName(nodeAsStock.Name, false);
            var inFlows = new List<ISourceModelVariable>();
            var outFlows = new List<ISourceModelVariable>();
            foreach (IEquationNode inFlowItem in nodeAsStock.InFlows)
            {
                // Null flows are logged and skipped, so the flow lists can be shorter than the
                // node's own lists.
                if (inFlowItem is null)
                {
                    Telemetry.SubmitLog(nodeAsStock.Name + " has a null inflow");
                    continue;
                }
                
                inFlows.Add(_mmFunctionTree.Item(new VariableNameAndType(inFlowItem.Name, false, stockCast.MainAxis)));
            }

            foreach (IEquationNode outFlow in nodeAsStock.OutFlows)
            {
                if (outFlow is null)
                {
                    Telemetry.SubmitLog(nodeAsStock.Name + " has a null outflow");
                    continue;
                }
                    
                outFlows.Add(_mmFunctionTree.Item(new VariableNameAndType(outFlow.Name, false, stockCast.MainAxis)));
            }

            // The lists are replaced, not merged, so calling this again for the same stock is
            // harmless.
            stockCast.InFlows = inFlows;
            stockCast.OutFlows = outFlows;

            var initialOpeningVariable = nodeAsStock.InitialOpeningVariable;
            if (initialOpeningVariable is object)
            {
                // If the opening variable cannot be found, the error is ignored and the previous
                // InitialBalanceVariable stays as it was.
                try
                {
                    stockCast.InitialBalanceVariable = _mmFunctionTree.Item(new VariableNameAndType(initialOpeningVariable.Name, false, stockCast.MainAxis));
                }
                catch (Exception)
                {
                }
            }
        }

		/// <summary>
		/// Converts a stock node into a balance variable. With explicit sum-of-above, the formula
		/// is replaced by the text of the first sum-of-above report line, and First throws if there
		/// is none. A formula or opening equation that will not parse records a regular error, but
		/// the stock is still built with a null tree.
		/// </summary>
		private NativeVariable makeStock(StockNode thisStock, MMGroup elemGroup, bool explicitSumOfAbove)
		{
            string newName = thisStock.Name;
            string newFormula = thisStock.EquationToParse;
            if (explicitSumOfAbove && thisStock.IsSumOfAbove)
            {
                newFormula = SumOfAboveHandler.OBLText(thisStock.ReportLines.Where(x => x.IsSumOfAbove).First());
            }

			ParseTree priExpressionTree = parseTree(newFormula);
			if (priExpressionTree is null)
			{
				_errorsToReport.Add(new Problem(Severity.RegularError, thisStock, "Could not interpret the formula: '" + newFormula + "'", "syntax"));
			}

			ParseTree opEquationExpressionTree = parseTree(thisStock.OpeningEquation);
			if (opEquationExpressionTree is null)
			{
				_errorsToReport.Add(new Problem(Severity.RegularError, thisStock, "Could not find the initial value for this balance", "syntax"));
			}

            bool newIsSumOfAbove;
            // Once the sum is written into the formula itself, the stock is no longer marked as
            // sum-of-above.
            if (explicitSumOfAbove)
                newIsSumOfAbove = false;
            else
                newIsSumOfAbove = thisStock.IsSumOfAbove;
			var newStock = new NativeVariable(newName, thisStock.Units, newFormula, priExpressionTree, elemGroup, opEquationExpressionTree, thisStock.SwitchSignForReport, newIsSumOfAbove, false, thisStock.HasDependents, true, thisStock.RowTotalDependent?.Name, thisStock.ScenarioSelectorDependent?.Name, false, StandardNameEnum.None, thisStock.periodNumberName, thisStock.Parent.Dimensions, thisStock.CustomNamedRange, null); 
			newStock.Comment = thisStock.Comment;
			newStock.CreatePrimaryEquivalent = thisStock.NeedsPrimaryEquivalent;
            newStock.PivotTableLink = thisStock.PivotTableLink;
            // Report placement is copied only when simple calculation reports are allowed.
            if (ModelMakerOptions.AllowSimpleCalcsReports)
            {
                newStock.PutCalculationOnReport = thisStock.PutCalculationOnReport;
                newStock.ReportCalculatedOn = thisStock.CalculateOnThisReport;
            }
			applyNumberFormattingBasedOnUnits(thisStock, newStock);

			// This is needed for handling flag initialisation
			if (thisStock.FlagApplied is object)
			{
				newStock.InitialBalanceFlagName = thisStock.FlagApplied.Name;
			}

			return newStock;
		}

		/// <summary>
		/// Adds the stock under its group's axis. A duplicate key is logged and the existing entry
		/// is returned instead. An opening balance pointer is also registered under the stock name
		/// plus "!!BEG" on the same axis, unless that key is already taken.
		/// </summary>
		private ISourceModelVariable addStock(StockNode thisStock, MMGroup elemGroup, bool explicitSumOfAbove)
		{
			NativeVariable newStock = makeStock(thisStock, elemGroup, explicitSumOfAbove);
            VariableNameAndType safeName = new VariableNameAndType(newStock.Name, false, elemGroup.TimeAxis);

			if (_mmFunctionTree.ContainsKey(safeName))
			{
				Telemetry.SubmitIssue("Tried to add " + newStock.Name + " twice", null);
				return _mmFunctionTree[safeName];
			}
			else
				_mmFunctionTree.Add(safeName, newStock);

			if (newStock.OpeningBalancePointer is object)
			{
                safeName = new VariableNameAndType(newStock.Name + "!!BEG", false, elemGroup.TimeAxis);
                if (!_mmFunctionTree.ContainsKey(safeName))
                {
                    _mmFunctionTree.Add(safeName, newStock.OpeningBalancePointer);
                }
			}
			return newStock;
		}

		

		/// <summary>
		/// Converts a variable node into a NativeVariable. It also resolves the time axis, the
		/// sum-of-above flags and the number formats. For a literal value it records the constant
		/// flag and any per-element input values.
		/// </summary>
		private NativeVariable makeVariable(VariableNode thisVar, MMGroup elemGroup, bool explicitSumOfAbove)
		{
			string newName = thisVar.Name;
			ParseTree priExpressionTree;
			string formulaText = thisVar.EquationToParse;
            if (explicitSumOfAbove && thisVar.IsSumOfAbove)
            {
                formulaText = SumOfAboveHandler.OBLText(thisVar.ReportLines.Where(x=>x.IsSumOfAbove).First());
            }

			// Null formula text is normalised to "", so the bracket test below cannot throw.
			if (string.IsNullOrEmpty(formulaText))
				formulaText = "";
			
			if (thisVar.IsInput || thisVar.IsPlaceholder)
			{
				// Inputs with multiple values parse a "0" placeholder tree, because their values
				// are set per element below.
				if (thisVar.HasMultipleInputValues())
					priExpressionTree = parseTree("0");
				else
					priExpressionTree = parseTree(formulaText);
			}
			else
				priExpressionTree = parseTree(formulaText);

			if (priExpressionTree is null)
			{
				_errorsToReport.Add(new Problem(Severity.RegularError, thisVar, "Could not interpret the formula: " + formulaText + "'", "syntax"));
			}

			TimeAxis axis = elemGroup.TimeAxis;
			// The group's axis is the default; only a non-primary input uses the node's own axis.
			if (thisVar.NonPrimaryInput)
				// if an item is a non primary input then it should be explicitly set to the secondary axis
				axis = thisVar.TimeAxis;

            bool isSumOfAbove;
            bool isSubTotalNotSumOfAbove;

			// With explicit sum-of-above the formula already holds the sum, so the variable is
			// treated as a plain subtotal instead.
			if (explicitSumOfAbove)
			{
				isSumOfAbove = false;
                isSubTotalNotSumOfAbove = thisVar.SubTotalNotSumOfAbove || thisVar.IsSumOfAbove;
			} 
			else
			{
                isSubTotalNotSumOfAbove = thisVar.SubTotalNotSumOfAbove;
                isSumOfAbove = thisVar.IsSumOfAbove;
			}

			var newVariable = new NativeVariable(newName, thisVar.Units, formulaText, priExpressionTree, elemGroup, null, thisVar.SwitchSignForReport, isSumOfAbove, isSubTotalNotSumOfAbove, thisVar.HasDependents, thisVar.IsBalance, thisVar.RowTotalDependent?.Name, thisVar.ScenarioSelectorDependent?.Name, thisVar.IsRowTotal, thisVar.StandardName, _periodNumberName, thisVar.Parent.Dimensions, thisVar.CustomNamedRange, thisVar.ValidValues);
			newVariable.Comment = thisVar.Comment;

            if (thisVar.IsBalanceButNotCorkscrew)
            {
                newVariable.IsBalanceButNotCorkscrew = true;
            }

            if (ModelMakerOptions.AllowSimpleCalcsReports)
            {
                newVariable.PutCalculationOnReport = thisVar.PutCalculationOnReport;
                newVariable.ReportCalculatedOn = thisVar.CalculateOnThisReport;
            }

			if (isSumOfAbove)
			{
                newVariable.NamesOfUsedFunctionsForSumOfAbove = SumOfAboveHandler.UsedFunctionNames(thisVar);
			}

			newVariable.CreatePrimaryEquivalent = thisVar.NeedsPrimaryEquivalent;
            newVariable.PivotTableLink = thisVar.PivotTableLink;

			applyNumberFormattingBasedOnUnits(thisVar, newVariable);

			newVariable.MainAxis = axis;
			// Position in the parent group's child list, or 0 when the node has no group.
			newVariable.YCoordinate = indexOfItemInGroup(thisVar);

			// Text without "[" refers to no other variable, so it is treated as a literal input
			// value.
			if (!formulaText.Contains("["))
			{
				newVariable.SetConstantInput(thisVar.IsConstant);
				if (thisVar.HasMultipleInputValues())
				{
					if (thisVar.HasDimensions)
					{
						newVariable.Dimensions = thisVar.Dimensions;

                        // With dimensions, one list of input values is stored for each element
                        // combination; without them, a single list is stored under a null key.
                        foreach (MMElements elems in newVariable.ElementCombinations(null))
						{
							System.Collections.Generic.List<object> inputValues = thisVar.GetMultipleInputValues(elems).ToList();
							newVariable.SetMultiValueInputs(elems, inputValues);
						}
					}
					else
					{
						System.Collections.Generic.List<object> inputValues = thisVar.GetMultipleInputValues().ToList();
						newVariable.SetMultiValueInputs(null, inputValues);
					}
				}

				if (thisVar.HasDimensions)
					newVariable.Dimensions = thisVar.Dimensions;
			}

			newVariable.IsInitialBalance = thisVar.IsOpeningBalance;
			return newVariable;
		}

        /// <summary>
        /// An explicit override on the node wins and returns early, so the standard format is left
        /// as it was. Otherwise percent units pass on their own override. The standard format then
        /// comes from the units, or the default format when there are none.
        /// </summary>
        private static void applyNumberFormattingBasedOnUnits(VariableNode thisVar, NativeVariable newVariable)
        {
            if (!string.IsNullOrEmpty(thisVar.NumberFormatOverride))
            {
                newVariable.NumberFormatOverride = thisVar.NumberFormatOverride;
                return;
            }
            else 
            {
                if (thisVar.Units != null && thisVar.Units.DefaultNumberFormat == NamedNumberFormat.Percent)
                {
                    newVariable.NumberFormatOverride = thisVar.Units.NumberFormatOverride;
                }
            }

            if (thisVar.Units is null)
                newVariable.StandardNumberFormatToApply = NamedNumberFormat.DefaultFormat;
            else
                newVariable.StandardNumberFormatToApply = thisVar.Units.DefaultNumberFormat;
        }

        /// <summary>
        /// Keyed by the name and the axis resolved in makeVariable. A duplicate returns null and
        /// leaves the existing entry in place, unlike addStock, which returns the existing entry.
        /// </summary>
        private NativeVariable addVariable(VariableNode thisVar, MMGroup elemGroup, bool explicitSumOfAbove)
		{
			NativeVariable newVariable = makeVariable(thisVar, elemGroup, explicitSumOfAbove);

            VariableNameAndType safeName = new VariableNameAndType(thisVar.Name, false, newVariable.MainAxis);
            if (_mmFunctionTree.ContainsKey(safeName))
                return null;
    				
            _mmFunctionTree.Add(safeName, newVariable);

            return newVariable;
		}

        private static int indexOfItemInGroup(VariableNode pVar)
        {
            // IndexOf gives -1 when the node is not among its group's children.
            if (pVar.Group is null)
                return 0;
            return pVar.Group.Children.IndexOf(pVar);
        }

        public bool HadErrorsDuringParsing
        {
            get
            {
                // True once any RegularError has been recorded; warnings do not count.
                return _errorsToReport.Any(p => p.Severity == Severity.RegularError);
            }
        }

        /// <returns>null if parsing Failed.</returns>
        private static ParseTree parseTree(string formulaText)
        {
            // Null is normalised so that the parser always gets a string.
            if (string.IsNullOrEmpty(formulaText))
            {
                formulaText = "";
            }
            ParseTree tree = Parser.ParserCached.ParserTreeFor(formulaText);

            // Any parser error at all makes the whole formula count as unparseable.
            if (tree.Errors.Any())
            {
                return null;
            }
            return tree;
        }
        #endregion

        #region ISourceFileParser interface
		/// <summary>
		/// Collects non-report variables that have an embedded constant, leaving out generated
		/// variables marked DoNotCheck. It returns null instead of an empty collection when there
		/// are none.
		/// </summary>
		public SourceModelVariables FormulasWithConstants
		{
			get
			{
				SourceModelVariables constantsInFormulas = new SourceModelVariables();
				
				foreach (var v in formulasOnly().Values)
                {
                    if (!v.DoNotCheck && v.HasEmbeddedConstant)
						constantsInFormulas.Add(new VariableNameAndType(v), v);
                }

				if (constantsInFormulas.Count == 0)
					return null;

				return constantsInFormulas;
			}
		}

		/// <summary>
		/// The same live tree as ModelMakerVariables, not a copy.
		/// </summary>
		public SourceModelVariables Functions
		{
			get
			{
				return _mmFunctionTree;
			}
		}

		public ISourceModelVariable VariableOf(IEquationNode item)
		{
			// Null for a null item or for a node that never produced a variable.
			if (item is null || !_variableOfItem.TryGetValue(item, out var result))
				return null;
			return result;
		}

		public MMGroups Groups
		{
			get
			{
				return _groupList;
			}
		}

		public object SourceModel 
		{
			get
			{
				return _nativeDescription;
			}
		}

		public Dictionary<TimeAxis, TimePeriod> TimePeriods()
		{
			return _timePeriods;
		}

		/// <summary>
		/// Throws KeyNotFoundException for an axis with no period, such as Secondary in a hybrid
		/// project.
		/// </summary>
		public TimePeriod TimePeriodByAxis(TimeAxis pAxis)
		{
			return _timePeriods[pAxis];
		}

        public MMDimensions Dimensions { 
            get
            {
                // The source must be a concrete Project, or the cast throws InvalidCastException.
                return ((Project)SourceModel).Dimensions;
            }
        }

		public SourceModelVariables ModelMakerVariables 
		{
			get 
			{
				return _mmFunctionTree;
			}
		}

		public SourceModelVariables InvalidSubscriptFormulas 
		{
			get 
			{
				return _invalidSubscriptFormulas;
			}
		} 
		#endregion

		/// <summary>
		/// Set from the formula creator only when formula creation succeeds; otherwise it keeps its
		/// previous value.
		/// </summary>
		public bool ModelAppearsToBeCircular { get; private set; }

		/// <summary>
		/// Pairs a token with its description.
		/// </summary>
		private class ParseElement
		{
			public string Token;
			public string Description;

			public ParseElement(string pToken, string pDescription)
			{
				Token = pToken;
				Description = pDescription;
			}
		}

		private class ParseElements : List<ParseElement>
		{
			// the token filter of the ParseFilter interface requires exactly this format
			public new string[] ToArray()
			{
				int c = Count;
                string[] result = new string[(c + 1)];
				int i = 0;
				int j = c - 1;
				while (i <= j)
				{
					result[i] = this[i].Token;
					i += 1;
				}
				return result;
			}
		}
    }
	#endregion
}

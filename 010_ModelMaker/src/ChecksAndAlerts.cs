using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using FenbeRo;
using Parser;

namespace ModelMaker
{
    /// <summary>
    /// Lots of helper functions for checks and alerts.
    /// The main point is to construct new ModelMakerFunction objects to
    /// calculate overall checks and alerts.
    /// </summary>
    /// <remarks>
    /// ['b187o'] Now that #checkSignals and #alertSignal are evaluated as MMFunctionWithinPeriod, their
    /// value will be true as a bit of early warning if any violation occurs at any time. However,
    /// the very purpose of optimisation checks is to indicate their satisfaction, and this test can only
    /// be made if the variables concerned are defined over all periods. A formula of the form
    /// SUMRANGE(#check, 0, #NumPeriod) could be used, if the resulting sum is zero, then the check
    /// is satisfied, otherwise it is violated. However, we have already noted that FuncCalc only
    /// calculates #check over the periods for which it is needed, and then substitutes a constant
    /// for the period being checked, so the test just outlined would never evaluate to a true condition
    /// provided a check remains satisfied. Therefore it is necessary to calculate the values
    /// that the checks would take if calculated over all periods, add the set of all such checks together
    /// to define an overall simulated check, then evaluate the result over all periods, and if the result
    /// is zero then all check conditions are satisfied.
    /// NB:#checkOverallMET == 0 implies ALL checks hold over all periods, but #checkOverallMET != 0 may
    /// not mean that any check is violated by a particular set of input data. For example, suppose
    /// there are two check conditions, INTERESTCOVER>5 and INTERESTCOVER>4, the latter covering the former,
    /// a condition INTERESTCOVER between values 4 and 5 would show the simulated check in #checkOverallMET
    /// as having been violated, even though all the actual checks are satisfied.
    /// This situation could be rare, it can only occur if more than one check refers to a particular
    /// quantity. It thus seems rather unlikely to occur (though it canot be discounted).
    /// It cannot be detected unless additional information is stored by ModelMaker. The "if" evaluated for the simulated
    /// check to see if it is satisfied, can be compared with the formula spliced into the objective to see if they
    /// are equal, the objective is normally the last "if" expression in the simulated check string, and it
    /// has index #checkOverallMET (or #alertOverallMET or #checkAndAlertOverallMET depending on the
    /// way the simulated check is defined), so a test that simulates the objective, including the simulated check
    /// would check that. The statement $COMPARE(xx,yy) compares those two functions, so successive
    /// simulated functions could be compared in this way. To make the whole thing work there needs to be a huge
    /// amount of information stored, the parse tree of each check, which simulated check uses which, which one has been spliced into
    /// the objective (in FenbeRo?), what to do in the case where there are no simulated functions at all etc.
    ///<para/>
    ///Similar remarks apply to alert signals.
    ///</remarks>
    // ReSharper disable InconsistentNaming
    internal class ChecksAndAlerts
    // ReSharper restore InconsistentNaming
    {
        private readonly SourceModelVariables _mmFunctionTree;

        internal ChecksAndAlerts(SourceModelVariables FunctionTree)
        {
            _mmFunctionTree = FunctionTree;
        }

        /// <summary>
        /// ['1594w'] Now build an overall check that is the sum of any constituent checks.
        /// This overall check can be used as the target of an optimisation.
        /// Only add the sum if a check exists and there is a corresponding optimisation group.
        /// </summary>
        internal ISourceModelVariable AddOverallCheckFunctions(MMGroup checksGroup, MMGroup optGroup)
        {
            return AddOverallCheckOrAlertFunctions(checksGroup, optGroup, "Checks breached any period",
                                                   checkVariables(_mmFunctionTree));
        }

        // Now build an overall alert that is the sum of any constituent alerts.
        internal ISourceModelVariable AddOverallAlertFunctions(MMGroup alertsGroup)
        {
            return AddOverallCheckOrAlertFunctions(alertsGroup, null, "Alerts breached any period",
                                                   alertVariables(_mmFunctionTree));
        }

        private ISourceModelVariable AddOverallCheckOrAlertFunctions(MMGroup checkOrAlertGroup, MMGroup optimisationGroup,
                                                                     string overallName,
                                                                     Dictionary<VariableNameAndType, ISourceModelVariable>
                                                                         allChecksOrAlerts)
        {
            // Returns null only when there are no checks or alerts and the optimisation group is
            // null or has no children. When checks are absent but the optimisation group has
            // children, processing continues, and the overall variable becomes an empty sum.
            if (!allChecksOrAlerts.Any()
                && (optimisationGroup == null || !optimisationGroup.Children.Any()))
            {
                return null;
            }

            // Find period number.
            var periodNumberName = _mmFunctionTree.StandardTimeVariableName(StandardNameEnum.PeriodNumber);
            // Every generated variable is built against the period-number variable, so the method
            // cannot proceed without one. It throws instead of building variables that have no
            // time axis.
            if (string.IsNullOrEmpty(periodNumberName))
            {
                throw new InvalidOperationException("Cannot find the period number");
            }

            // For each check, calculate what it would be if all dependencies were calculated for all periods,
            // and build a dictionary to map names to these variables.
            var checkOrAlertByPeriod = convertToConstants(allChecksOrAlerts, checkOrAlertGroup, periodNumberName);

            // Now build the objective by summing the overall checks for each period.
            // NB: MET will be zero if all conditions are satisfied, +ve if at least one is violated. There
            // may be a requirement to maximise safety margins, in which case MET could be negated, to get
            // a -ve result when all conditions are satisfied.
            var retItem = addOverallCheckOrAlert(checkOrAlertGroup, checkOrAlertByPeriod, periodNumberName,
                                                 overallName);
            // Removing and then reinserting moves the new overall variable to the head of its
            // group. Remove returns false without throwing when the item is not yet a child, so
            // this works whether or not the constructor added it.
            checkOrAlertGroup.Children.Remove(retItem.Value);
            checkOrAlertGroup.Children.Insert(0, retItem.Value);

            return retItem.Value;
        }

        /// <summary>
        /// ['b187w']
        /// FunctionTree is the complete set of ModelMakerFunction that represent all the
        /// variables in the uber optimiser.
        /// programming problem.
        /// Retrieve all the ModelMakerFunction objects that represent checks.
        /// Note that each check is for an individual period (we can assume that there
        /// is no immediate effect on succeeding years...)
        /// </summary>
        private static Dictionary<VariableNameAndType, ISourceModelVariable> checkVariables(SourceModelVariables fnTree)
        {
            var retVal = new Dictionary<VariableNameAndType, ISourceModelVariable>();
            // Dictionary.Add throws if two checks give equal VariableNameAndType keys.
            foreach (ISourceModelVariable check in from x in fnTree.Values where x.IsCheck select x)
            {
                retVal.Add(new VariableNameAndType(check), check);
            }
            return retVal;
        }

        private static Dictionary<VariableNameAndType, ISourceModelVariable> alertVariables(SourceModelVariables fnTree)
        {
            var retVal = new Dictionary<VariableNameAndType, ISourceModelVariable>();
            foreach (ISourceModelVariable alert in from x in fnTree.Values where x.IsAlert select x)
            {
                retVal.Add(new VariableNameAndType(alert), alert);
            }
            return retVal;
        }

        private KeyValuePair<VariableNameAndType, ISourceModelVariable> addOverallCheckOrAlert(MMGroup group,
                                                                                               Dictionary<
                                                                                                   VariableNameAndType,
                                                                                                   ISourceModelVariable>
                                                                                                   allChecksOrAlerts,
                                                                                               string periodNumberName,
                                                                                               string overallCheckOrAlertName)
        {
            var sb = new StringBuilder();
            SourceModelVariables usedFunctions = new SourceModelVariables();
            foreach (var check in allChecksOrAlerts)
            {
                // A "+" is written only between terms, so one check gives "SUMOVER(a)" and two
                // give "SUMOVER(a)+SUMOVER(b)".
                if (sb.Length != 0)
                {
                    sb.Append("+");
                }
                sb.Append("SUMOVER(").Append(VariableNode.varNameInternalFormat(check.Key.VariableName)).Append(")");
                // Each summed flag is recorded as a dependency so that it is evaluated before the
                // overall sum.
                usedFunctions.Add(check.Key, check.Value);
            }
            NativeVariable nativeOverall = new NativeVariable(overallCheckOrAlertName,
                                                              (IUnit)null,
                                                              sb.ToString(), ParserCached.ParserTreeFor(sb.ToString()), group,
                                                              null, false,
                                                              false,
                                                              false, false, 
                                                              false, null, null, 
                                                              false, StandardNameEnum.None, periodNumberName,
                                                              (MMDimensions)null);

            VariableNameAndType overallCheck = new VariableNameAndType(nativeOverall);
            nativeOverall.UsedFunctions = usedFunctions;
            var retItem = new KeyValuePair<VariableNameAndType, ISourceModelVariable>(overallCheck, nativeOverall);
            // The variable must be added to the tree before Translate is called, and the same
            // order is used in convertToConstants.
            _mmFunctionTree.Add(overallCheck, nativeOverall);
            nativeOverall.Translate();
            return retItem;
        }

        /// <summary>
        /// ['b187x']
        /// Evaluate all ModelMakerFunction objects and convert them to constants.
        /// This is because we want to evaluate the checks (or alerts) in all periods for each check.
        /// In the case of checks, for example, if every check were calculated over all periods whenever
        /// the value of a check is needed, there would be a lot of unnecessary work done (particularly
        /// under periodic optimisations). FuncCalc keeps track of what checks or alerts etc are required, by saving
        /// a list in SourceModelVariables.CheckWanted etc.
        /// At the moment there seems to be no need to keep the old checks except to evaluate and return
        /// constant values. If it is required to calculate the new constant values repeatedly, then
        /// many of the functions called in this method would need to be tidied up so that they could
        /// be called repeatedly, e.g. AddOverallCheckFunctions saves a lot of intermediates in FunctionTree
        /// that might be tidied up.
        /// As a result the Dictionary "definition" has lost the names of all overall checks or alerts, but they can be retrieved
        /// from Dictionary<Name, ModelMakerFunctionBase> if necessary.
        /// </summary>
        private Dictionary<VariableNameAndType, ISourceModelVariable> convertToConstants(
            Dictionary<VariableNameAndType, ISourceModelVariable> checkOrAlertByPeriod, 
            MMGroup group, string periodNumberName)
        {
            var checkOrAlertRetVal = new Dictionary<VariableNameAndType, ISourceModelVariable>();
            foreach (var check in checkOrAlertByPeriod)
            {
                var sb = new StringBuilder();
                // ALLVALUES covers every period, not only the periods FuncCalc needed. A maximum
                // above zero in any period gives 1, otherwise 0. For example, values 0, 0, 2 give
                // 1, and values 0, 0, 0 give 0. A negative-only series also counts as satisfied.
                sb.Append("IF(MAX(ALLVALUES(")
                    .Append(VariableNode.varNameInternalFormat(check.Key.VariableName)).Append("))>0,1,0)");
                SourceModelVariables usedFunctions = new SourceModelVariables();
                usedFunctions.Add(check.Key, check.Value);
                // FindUnusedName adds the " overall" suffix so the flag does not clash with the
                // name of its source check.
                NativeVariable nativeOverall = new NativeVariable(_mmFunctionTree.FindUnusedName(check.Key.VariableName, " overall"),
                    (IUnit)null,
                                                                  sb.ToString(),
                                                                  ParserCached.ParserTreeFor(sb.ToString()),
                                                                  group, null, false,
                                                                  false,
                                                                  false, false, 
                                                                  false, null, null, 
                                                                  false, StandardNameEnum.None, periodNumberName,
                                                                  (MMDimensions)null);
                nativeOverall.UsedFunctions = usedFunctions;
                // The flag is marked as a terminal value so that it is taken as a finished
                // per-check result.
                nativeOverall.IsTerminalValue = true;
                
                var convertedCheck =
                    new KeyValuePair<VariableNameAndType, ISourceModelVariable>(new VariableNameAndType(nativeOverall),
                                                                                nativeOverall);

                _mmFunctionTree.Add(convertedCheck.Key, convertedCheck.Value);
                checkOrAlertRetVal.Add(convertedCheck.Key, convertedCheck.Value);
                nativeOverall.Translate();
            }

            return checkOrAlertRetVal;
        }
    }
}

/*
 * Checks a project's model and repairs it in place. One group of static helpers returns IProblem
 * warnings and errors about opening-balance references to placeholders, embedded constants, report
 * names, report axes, sheet axes and secondary-axis references. Another group mutates the model
 * directly: it creates or re-tags standard time inputs, adds a financial year input, moves
 * calculations out of inputs, and reattaches orphaned nodes. Several helpers ask the user through
 * Messaging.ShowAlert, and the UIGlobals SuppressAutoFix and SuppressAlerts flags gate those
 * prompts. Blank units are filled by repeated passes from precedents, all inside one undo
 * composite.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using DataImportExport.Telemetry;
using Functions;
using FenbeRo;
using ModelMaker.Commands;
using ModelMaker;
using ModelMaker.Undo;
using UINext.Compatibility;

namespace ModelMaker
{
    public partial class DiagramValidator : IDiagramValidator
    {
        #region problem checks
        /// <summary>
        /// Returns a warning for each opening-balance reference to a placeholder that the user
        /// declines to convert. It only warns when the referenced node is a placeholder. The
        /// diagram is taken from the first node's Parent, so every node in the list is assumed to
        /// share one diagram.
        /// </summary>
        static List<IProblem> tryToFixRefsToOpeningBalancesOfPlaceholders(List<IEquationNode> eqnNodes)
        {
            var problems = new List<IProblem>();

            if (eqnNodes == null || !eqnNodes.Any())
            {
                return problems;
            }

            // Keeps only the nodes whose equation text mentions an opening balance, so the inner
            // loop runs over those nodes alone.
            var nodesWithOBX = eqnNodes.Where(x => x.EquationToParse.Contains("!!BEG")).ToList();

            var problemsWithString = new List<IProblem>();
            var diag = eqnNodes.First().Parent;

            foreach (var n in nodesWithOBX)
            {
                foreach (var obx in n.VariablesUsedInEquation.Where(x => x.VariableName.EndsWith("!!BEG")))
                {
                    // Strips the suffix to get the referenced item's name. For example,
                    // "Debt!!BEG" has length 9, and Mid from position 1 for 9 - 5 = 4 characters
                    // gives "Debt".
                    var referencesTo = Microsoft.VisualBasic.Strings.Mid(obx.VariableName, 1, Microsoft.VisualBasic.Strings.Len(obx.VariableName) - Microsoft.VisualBasic.Strings.Len("!!BEG"));
                    var r = diag.FindEqnNodeByName(referencesTo, false);
                    if (r.IsPlaceholder)
                    {
                        // user agreement is required to fix placeholders
                        if (!userAgreesToChangeToBalance(n, r))
                        {
                            // A warning is recorded only when the user says No, or when the prompt
                            // is skipped. If the node is converted to a balance, the reference
                            // becomes valid and nothing is added.
                            problemsWithString.Add(new Problem(Severity.Warning, n, "Contains a reference to the opening balance of " + referencesTo + ", but that item Is a placeholder Not a balance "));
                        }
                    }
                }
            }
            
            return problemsWithString;
        }
       
        /// <summary>
        /// Asks whether the placeholder should become a balance, and runs the conversion if the
        /// answer is Yes. It returns true only when the conversion ran.
        /// </summary>
        static bool userAgreesToChangeToBalance(IEquationNode nodeThatRefers, IEquationNode nodeReferredTo)
        {
            // When automatic fixes are suppressed, the user is never asked, and the reference is
            // reported as a warning instead.
            if (UIGlobals.SuppressAutoFix)
            {
                return false;
            }

            if (Messaging.ShowAlert("'" + nodeThatRefers.Name + "' refers to the opening balance of '" + nodeReferredTo.Name + "' but it is a placeholder, and not a balance.\r\n\r\nDo you want to change it to a balance?", Microsoft.VisualBasic.MsgBoxStyle.YesNo) == Microsoft.VisualBasic.MsgBoxResult.Yes)
            {
                ChangeToBalanceCommand command = new ChangeToBalanceCommand();
                // Makes the referred-to node the only selected item in its diagram before the
                // change-to-balance command runs against it.
                nodeReferredTo.Parent.Selection.DeselectAllItems(false);
                nodeReferredTo.Selected = true;
                command.Execute(nodeReferredTo);
                return true;
            }
            else
            {
                return false;
            }
        }




        /// <summary>
        /// Builds one warning per formula that holds a constant, skipping names in the ignore list.
        /// The ignore list must be non-null whenever formulasWithConstants is non-null, because
        /// Contains is called on it. The proj argument is not read.
        /// </summary>
        static internal List<IProblem> embeddedConstantProblems(SourceModelVariables formulasWithConstants, List<string> varsWithEmbeddedConstantsToIgnore, IProject proj)
        {
            var problems = new List<IProblem>();
            if (formulasWithConstants != null)
            {
                // This first pass only establishes whether at least one formula survives the
                // ignore list. The strings themselves are not used afterwards.
                var formulaStrings = new List<string>();
                foreach (var f in formulasWithConstants.Values)
                {
                    if (!varsWithEmbeddedConstantsToIgnore.Contains(f.Name))
                    {
                        formulaStrings.Add(f.Name + " : " + f.SourceFormula);
                    }
                }
                if (formulaStrings.Any())
                {
                    // The second pass adds one warning per non-ignored formula, keyed by the
                    // variable name rather than by a node.
                    foreach (var f in formulasWithConstants.Values)
                    {
                        if (!varsWithEmbeddedConstantsToIgnore.Contains(f.Name))
                        {
                            problems.Add(new Problem(Severity.Warning, f.Name, "Contains a constant in the formula"));
                        }
                    }
                }
            }
            return problems;
        }

        /// <summary>
        /// Clears the report-line links of report-line items whose name no longer matches any line
        /// on any report. Reports with a null ReportLines collection contribute no names.
        /// </summary>
        static void scrubDudReportLineLinks(IProject diagram)
        {
            var reportlineNames = new List<string>();
            foreach (IReport report in diagram.Reports)
            {
                if (report.ReportLines != null)
                {
                    foreach (IReportLine reportline in report.ReportLines)
                    {
                        // Names are stored un-negated, so a negated line still keeps the item with
                        // the plain name linked.
                        if (!reportlineNames.Contains(reportline.UnNegatedName))
                        {
                            reportlineNames.Add(reportline.UnNegatedName);
                        }
                    }
                }
            }
            // ToList takes a snapshot of the items before any ReportLines collection is cleared.
            foreach (IEquationNode tItem in diagram.EquationNodes().Where(x => x.IsReportLineItem).ToList())
            {
                if (!reportlineNames.Contains(tItem.Name))
                {
                    tItem.ReportLines.Clear();
                }
            }
        }

        /// <summary>
        /// Returns a problem for the first non-built-in, time-based sheet whose axis has no time
        /// node in the model, and stops there. It returns null when there are no sheets or no such
        /// sheet.
        /// </summary>
        static IProblem anySheetsOnAnAxisThatDoesntExist(IProject diagram)
        {
            var sheets = diagram.TopLevelGroups;
            if (sheets == null || !sheets.Any())
            {
                return null;
            }
            foreach (var s in sheets)
            {
                if (!s.IsBuiltIn && s.SheetXAxis == SheetXAxisType.Time)
                {

                    // A sheet with no axis, or an unknown axis, is reassigned to the primary axis
                    // as a side effect. This happens even when the method then returns null.
                    if (s.TimeAxis == TimeAxis.None || s.TimeAxis == TimeAxis.Unknown)
                    {
                        s.TimeAxis = TimeAxis.Primary;
                    }
                    if (diagram.TimeNode(s.TimeAxis) == null)
                    {
                        return new Problem(Severity.RegularError, s, "The sheet " + s.Name + " is on an axis that does not exist in the model. Please change its axis using the 'Time' menu and try again.");
                    }
                }
            }
            return null;
        }



        /// <summary>
        /// Validates Standard Time items, including those that are not compulsory.
        /// If autocorrect is on then any problems are fixed during this function.
        /// Returns a user-facing message explaining the problem(s) or a blank string if there are no problems
        /// </summary>
        /// <param name="autoCorrect">When true, any problems are fixed immediately</param>
        /// <param name="validateOptionalItems">When true, the non-compulsory items are validated as well</param>
        public static string ValidateStandardTimeItems(IProject diag, ISchematicReportHandler handler, bool autoCorrect, bool validateOptionalItems)
        {
            // We need to be able to find all of these variables. They may need to be added and possibly marked as standard names
            if (!hasValidStandardItem(diag, handler, StandardNameEnum.StartDate, true, autoCorrect))
            {
                // The checks run in a fixed order and stop at the first failure, so only one
                // message is returned per call. The start date is created as a constant; the
                // period number, period start and period end are not.
                return "The model start date is missing, or is not marked as the standard start date";
            }
            if (!hasValidStandardItem(diag, handler, StandardNameEnum.PeriodNumber, false, autoCorrect))
            {
                return "The period number is missing, or is not marked as the standard period number";
            }
            if (!hasValidStandardItem(diag, handler, StandardNameEnum.ModelPeriodStart, false, autoCorrect))
            {
                return "The model period start date is missing, or is not marked as the standard period start";
            }
            if (!hasValidStandardItem(diag, handler, StandardNameEnum.ModelPeriodEnd, false, autoCorrect))
            {
                return "The model period end date is missing, or is not marked as the standard period end";
            }
            if (validateOptionalItems)
            {
                // The financial year item is checked only when validateOptionalItems is set. When
                // it has to be created, it is created as a constant.
                if (!hasValidStandardItem(diag, handler, StandardNameEnum.FinancialYearFunction, true, autoCorrect))
                {
                    return "The financial year end date is missing, or is not marked as the standard financial year end.";
                }
            }
            return "";
        }

        /// <summary>
        /// Interrogates the diagram and returns true if there is an appropriate standard item, false if there isn't.
        /// handles creation of items where not found, marking them as standard names where found but not marked as such.
        /// </summary>
        static bool hasValidStandardItem(IProject diag, ISchematicReportHandler handler, StandardNameEnum item, bool isConstant, bool autoCorrect)
        {

            // The first lookup finds an item already marked with this standard name, which needs
            // no further work.
            if (diag.FindStandardNode(item) != null)
            {
                return true;
            }

            // A second lookup with the extra flag set. A node it returns is treated as existing
            // but not yet tagged, and is re-tagged below.
            var namedItem = diag.FindStandardNode(item, true);
            if (namedItem == null)
            {
                if (autoCorrect)
                {
                    // The new variable is created through the report handler when one is given,
                    // otherwise directly on the diagram.
                    namedItem = handler != null ? handler.AddVariable() : diag.AddNewVariable();
                    namedItem.StandardName = item;
                    namedItem.Name = StandardNodeNames.StandardNameForNode(item);
                    namedItem.IsConstant = isConstant;
                    if (item == StandardNameEnum.PeriodNumber)
                    {
                        // The period number counts up from its previous value, so it rises by 1
                        // each period.
                        namedItem.EquationOBXInternal = "PREVIOUSVALUE() + 1";
                    }
                }
                else
                {
                    // Without autoCorrect, a missing item is a failure, and nothing is created.
                    return false;
                }
            }

            // The variable exists (we need to be able to read it) but we need to re-tag as the correct standard name
            if (UIGlobals.SuppressAutoFix)
            {
                // A node created above also reaches this check. With automatic fixes suppressed,
                // the method reports failure even though the node now exists.
                return false;
            }

            // Non-short-circuit OR. With alerts suppressed or autoCorrect on, the node is tagged
            // without asking, so a node created above is always tagged here unless fixes are
            // suppressed.
            if (UIGlobals.SuppressAlerts | autoCorrect)
            {
                namedItem.StandardName = item;
                return true;
            }

            switch (Messaging.ShowAlert("There is an item in your model called '" + StandardNodeNames.StandardNameForNode(item) + "' but it is not marked as a special time input, which it should be. Do you want Openbox to mark it now?", Microsoft.VisualBasic.MsgBoxStyle.YesNo))
            {
                case Microsoft.VisualBasic.MsgBoxResult.Yes:
                    namedItem.StandardName = item;
                    return true;
                case Microsoft.VisualBasic.MsgBoxResult.No:
                    return false;
                default:
                    // Only Yes or No are expected from a YesNo prompt, so any other result is
                    // treated as an invalid state.
                    throw new InvalidOperationException("Unknown button pressed");
            }
        }

        /// <summary>
        /// Adds a financial year input when some monthly report works on a financial-year-end basis
        /// and no such input exists. It returns a warning naming that report.
        /// </summary>
        static List<IProblem> checkFinancialYearInputIfNecessary(IProject diag)
        {
            var problems = new List<IProblem>();

            var reports = diag.Reports;
            if (reports == null || !reports.Any())
            {
                return problems;
            }

            // check for reports that have a monthly basis and a financial year end basis
            #region SET ONTO USE BASIS
            IReport reportWithYearEndPeriodButNoFYE = null;
            // get out if we already have an input for it

            if (diag.FindStandardNode(StandardNameEnum.FinancialYearFunction, true, true) != null)
            {
                // An existing financial year input, found by the lookup with both flags set, means
                // there is nothing to add.
                return problems;
            }

            foreach (var r in reports)
            {
                if (r.TimeStep == timeStep.Month && r.YearEndBasis == PeriodEndBasis.FinancialYearEnd)
                {
                    // The loop keeps going, so when several reports qualify, the last one in the
                    // list is the one named in the warning.
                    reportWithYearEndPeriodButNoFYE = r;
                }
            }

            if (reportWithYearEndPeriodButNoFYE != null)
            // there are reports that will be covered, but there is no financial year end input - create it
            {
                // no FY end element
                IEquationNode fyNode = diag.AddNewVariable();
                fyNode.Name = StandardNodeNames.StandardNameForNode(StandardNameEnum.FinancialYearFunction);
                fyNode.StandardName = StandardNameEnum.FinancialYearFunction;
                // The new input is a constant with the value 12 and a number format that shows
                // whole numbers, with negatives in parentheses. It is placed in the inputs group.
                fyNode.EquationOBXInternal = "12";
                fyNode.Units = new Unit(true);
                fyNode.IsConstant = true;
                fyNode.NumberFormatOverride = "0;(0);@";
                fyNode.MoveToGroup(diag.InputsGroup);
                problems.Add(new Problem(Severity.Warning, reportWithYearEndPeriodButNoFYE.Title, "This report is on a financial year end basis, but the input for the financial year end function was missing. It was added as " + StandardNodeNames.StandardNameForNode(StandardNameEnum.FinancialYearFunction) + ". Please check the value is correct."));
            }

            #endregion



            return problems;


        }


        /// <summary>
        /// Raises reports whose timestep is more granular than the given one to that timestep,
        /// and removes their timestep/year end basis pairs that are more granular than it.
        /// </summary>
        static void correctReportsWithTooGranularTimeBase(IEnumerable<IReport> reports, timeStep timeStep)
        {
            // Null or empty report collections are left untouched.
            if (reports == null || !reports.Any())
            {
                return;
            }
            foreach (IReport tReport in reports)
            {
                // Compares the numeric values of the timeStep enum, so any report whose value is
                // below the target is raised to the target step.
                if ((int)tReport.TimeStep < (int)timeStep)
                {
                    tReport.TimeStep = timeStep;
                }

                // removes pairs with a timestep below this one, as these are no longer appropriate for a report with
                // this frequency.
                var keepers = tReport.TimeStepYearEndBasisPairs.Where(x => x.TimeStep >= timeStep).ToList();
                // The pair list is replaced with a new filtered list rather than edited in place.
                // Pairs equal to the target step are kept.
                tReport.TimeStepYearEndBasisPairs = keepers;
            }
        }

        /// <summary>
        /// Returns one error per report title that appears more than once. For example, titles A,
        /// B, A give a single error for "A".
        /// </summary>
        static List<IProblem> duplicateReportNames(IEnumerable<IReport> reports)
        {

            var problems = new List<IProblem>();
            if (reports != null && reports.Any())
            {
                var titles = new List<string>();
                foreach (var r in reports)
                {
                    titles.Add(r.Title);
                }
                foreach (var distinctName in titles.Distinct())
                {
                    // A null title and an empty title compare as equal here, because both are
                    // coalesced to an empty string.
                    if (reports.Where(x => (x.Title ?? "") == (distinctName ?? "")).Count() > 1)
                    {
                        // The problem is keyed by "Report" followed by the title, not by a node,
                        // so it is not linked to a diagram item.
                        problems.Add(new Problem(Severity.RegularError, "Report" + distinctName, "There is more than one report called " + distinctName));
                    }
                }
            }
            return problems;
        }

        static void moveCalcsOutOfInputs(IProject diagram, bool allowSimpleCalculations)
        {
            // Moves calculations that sit in the inputs group to the unallocated group,
            // unless simple calculations are allowed and all their precedents are in the inputs.
            var possibleHolders = diagram.EquationNodes().Where(x => x.UltimateParentGroup.IsInputsGroup && !x.IsInput).ToList();
            if (possibleHolders.Any())
            {
                var destinationGroup = diagram.UnallocatedGroup;
                foreach (var tNode in possibleHolders)
                {
                    // With simple calculations disallowed, every candidate moves. Otherwise only
                    // those with a precedent outside the inputs move. A calculation with no
                    // precedents stays where it is.
                    if (!allowSimpleCalculations || itemHasPrecedentNotInInputs(tNode))
                    {
                        tNode.MoveToGroup(destinationGroup);
                    }
                }
            }
        }

        /// <summary>
        /// Returns true as soon as one precedent's top-level group is not the inputs group. It
        /// returns false when there are no precedents.
        /// </summary>
        static bool itemHasPrecedentNotInInputs(IEquationNode tNode)
        {
            var precedents = tNode.Precedents;
            if (precedents == null || !precedents.Any())
            {
                return false;
            }
            foreach (var p in precedents)
            {
                if (!p.UltimateParentGroup.IsInputsGroup)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Returns an error for each secondary-axis item used as a report line. When there are
        /// none, it returns null rather than an empty list, so callers must allow for null.
        /// </summary>
        static List<IProblem> secondariesOnReport(IProject diagram)
        {
            // A non-short-circuit AND, so both properties are read for every node.
            var secondaries = diagram.EquationNodes().Where(x => x.TimeAxis == TimeAxis.Secondary & x.IsReportLineItem);
            if (secondaries.Any())
            {
                var problems = new List<IProblem>();
                foreach (var item in secondaries)
                {
                    problems.Add(new Problem(Severity.RegularError, item, "You cannot use an item (" + item.Name + ") on a report because it is on the secondary axis. Please convert it to the primary axis before continuing."));
                }
                return problems;
            }
            return null;
        }

        /// <summary>
        /// Each key is a calculation on the secondary axis, and its value lists the primary-axis
        /// nodes it uses. Inputs, items in the time and flags group, and optimisation nodes are
        /// exempt from the warning.
        /// </summary>
        static List<IProblem> warningsAboutSecondaryRefsToPrimary(Dictionary<IEquationNode, List<IEquationNode>> secondaryRefsToPrimary)
        {
            var problems = new List<IProblem>();
            foreach (var sRef in secondaryRefsToPrimary)
            {
                foreach (var r in sRef.Value)
                {
                    if (!r.IsInput && !r.UltimateParentGroup.IsTimeAndFlagsGroup && !r.IsOptimisationNode)
                    {
                        // A primary item used by several secondary calculations receives one
                        // warning per calculation.
                        problems.Add(new Problem(Severity.Warning, r, "This item is used by a calculation on a secondary axis: " + sRef.Key.Name + ". But it is on the primary axis"));
                    }
                }
            }
            return problems;
        }

        /// <summary>
        /// Only inputs among the referenced nodes are changed: they are flagged as non-primary
        /// inputs and stay where they are. Non-input references and the dictionary keys are left
        /// unchanged.
        /// </summary>
        private static void createOrMoveToSecondaryInputs(IProject diagram, Dictionary<IEquationNode, List<IEquationNode>> secondaryRefsToPrimary)
        {
            foreach (var linkedList in secondaryRefsToPrimary.Values)
            {
                foreach (var link in linkedList)
                {
                    if (link.IsInput)
                    {
                        link.NonPrimaryInput = true;
                        // Don't move - these are still on the primary axis, but need a secondary input setting so they can be used on the secondary axis
                    }
                }
            }
        }

        #endregion

        #region FixAnomalies
        /// <summary>
        /// Recomputes the units error message for every node against the given time unit, and
        /// overwrites any previous message.
        /// </summary>
        public static void CheckUnitsValid(IEnumerable<IEquationNode> eqnNodes, IUnit timeUnit)
        {
            foreach (var item in eqnNodes)
            {
                item.UnitsErrorMessage = VariableNode.unitsConsistent(item, timeUnit, true);
            }
        }

        /// <summary>
        /// Repairs the diagram's membership in four passes. Parentless nodes are reattached and
        /// their precedents added. Nodes without a valid group are rehomed. Group children missing
        /// from the diagram are added. Nodes whose group chain leads outside the diagram are moved
        /// to the unallocated group.
        /// </summary>
        private static void checkForOrphanNodes(IProject diagram)
        {
            // The group list is captured once, before any repair, so later passes search only
            // these groups.
            var groups = diagram.Nodes.OfType<IGroupNode>().ToList();

            // ToList snapshots are used because the passes add to the Nodes collection and change
            // parents while iterating.
            foreach (var veqnNode in diagram.EquationNodes().ToList())
            {
                if (veqnNode.Parent == null)
                {
                    Telemetry.SubmitIssue("Orphan node", veqnNode);
                    veqnNode.Parent = diagram;
                }
                // Runs for every node, not only for the orphaned ones.
                checkPrecsAreInDiagNodesCollection(veqnNode, diagram);
            }

            // and check that nodes without group are put back somewhere
            foreach (var veqnNode in diagram.EquationNodes().ToList())
            {
                if (veqnNode.Group == null)
                {
                    // A node with no Group reference may still be listed as a child of some group.
                    // That group is restored when one is found, and the unallocated group is used
                    // otherwise.
                    IGroupNode reGroup = nodeReallyNotInAGroup(veqnNode, groups);
                    if (reGroup == null)
                    {
                        veqnNode.MoveToGroup(diagram.UnallocatedGroup);
                        Telemetry.SubmitIssue("Had to move node to unallocated", veqnNode);
                    }
                    else
                    {
                        veqnNode.Group = reGroup;
                        Telemetry.SubmitLog("Had to move node to " + reGroup.Name);
                    }
                }
                else
                {
                    IGroupNode ginDiagram = veqnNode.Group;
                    // The node's group must itself be one of the diagram's groups and must resolve
                    // to a top-level group. If either check fails, the node is rehomed and made
                    // visible.
                    if (!diagram.Nodes.OfType<IGroupNode>().Where(x => x.Equals(ginDiagram)).Any() ||
                        veqnNode.UltimateParentGroup == null)
                    {
                        Telemetry.SubmitIssue("Had to move " + veqnNode.Name + " to unallocated", null);
                        veqnNode.MoveToGroup(diagram.UnallocatedGroup);
                        veqnNode.Visible = true;
                    }
                }
            }

            // Check that nodes in the group are in the diag nodes
            foreach (var group in groups)
            {
                if (group.HasChildren)
                {
                    foreach (var node in group.Children.OfType<IEquationNode>())
                    {
                        if (!diagram.Nodes.Contains(node))
                        {
                            Telemetry.SubmitIssue("Item was in group but not parent", node);
                            diagram.Nodes.Add(node);
                        }
                    }
                }
            }

            foreach (var node in diagram.EquationNodes().ToList())
            {
                if (node.Group != null)
                {
                    // Catches nodes whose top-level group belongs to a different parent, or whose
                    // group is not in this diagram. These are moved to the unallocated group and
                    // given this diagram as their parent.
                    if (node.UltimateParentGroup.Parent != diagram || !diagram.Nodes.Contains(node.Group))
                    {
                        node.MoveToGroup(diagram.UnallocatedGroup);
                        node.Parent = diagram;
                    }
                }
            }
        }

        private static void checkPrecsAreInDiagNodesCollection(IEquationNode tEqnNode, IProject diag)
        {
            // A null diagram throws ArgumentNullException before anything else happens.
            if (diag == null) { throw new ArgumentNullException("diag"); }

            if (tEqnNode.HasPrecedents && diag != null)
            {
                // Adds the origin of each incoming link to the diagram's nodes when it is missing.
                // Null links and null origins are skipped.
                foreach (var l in tEqnNode.GetAllIncomingLinks())
                {
                    if (l != null)
                    {
                        var prec = l.Origin;
                        if (prec != null)
                        {
                            if (!diag.Nodes.Contains(prec))
                            {
                                Telemetry.SubmitIssue(prec.Name + " was not in the diagram nodes collection", prec);
                                diag.Nodes.Add(prec);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns the first group, in list order, whose children include the node, or null when
        /// none does.
        /// </summary>
        private static IGroupNode nodeReallyNotInAGroup(IEquationNode tNode, IEnumerable<IGroupNode> tGroups)
        {
            // Check if a node is in a group, but not in the allocated group
            foreach (var g in tGroups)
            {
                if (g.HasChildren && g.Children.Contains(tNode))
                {
                    return g;
                }
            }
            return null;
        }

        #endregion

        #region autounits
        /// <summary>
        /// Sets the units of items that have none, from the default unit or from their precedents.
        /// </summary>
        public static void AutoUnits(IProject diag, IUnit time)
        {

            // The argument is a deferred query. Each time fixAllBlankUnits enumerates it, the
            // query is re-evaluated, so a node that has just been given units drops out of later
            // passes.
            fixAllBlankUnits(diag, diag.EquationNodes().Where(x => !x.HasUnits), time);
        }

        /// <summary>
        /// All unit changes are recorded as one undo composite named "AutoUnits". The steps run in
        /// order: default units for nodes without precedents, then stock units from their opening
        /// variable, then repeated passes from precedents.
        /// </summary>
        private static void fixAllBlankUnits(IProject diag, IEnumerable<IEquationNode> nodesWithNoUnits, IUnit time)
        {
            UndoManager.Instance.PushComposite("AutoUnits");
            foreach (var tNode in nodesWithNoUnits.ToList())
            {
                // The equations are checked before anything is changed. If one is inconsistent,
                // the user is alerted, the composite is closed with true, and no units are set.
                if (!EquationConsistentWithDiagram(tNode))
                {
                    Messaging.ShowAlert("There is a problem with the formula for " + tNode.Name + " and so OpenBox cannot set the units automatically");
                    UndoManager.Instance.PopComposite(true);
                    return;
                }
            }

            var nodesWithoutPrecedents = nodesWithNoUnits.Where(x => !x.HasPrecedents);
            if (nodesWithoutPrecedents.Any())
            {
                foreach (var nwop in nodesWithoutPrecedents.ToList())
                {
                    if (!nwop.HasUnits)
                    {
                        // Nodes with no precedents have nothing to derive units from, so they take
                        // the diagram's default unit.
                        nwop.Units = diag.DefaultUnit;
                    }
                }
            }

            foreach (var sn in nodesWithNoUnits.OfType<IStockNode>())
            {
                if (!sn.HasUnits && sn.InitialOpeningVariable != null)
                {
                    // A stock without units takes the units of its initial opening variable, when
                    // it has one.
                    sn.Units = sn.InitialOpeningVariable.Units;
                }
            }


            bool done;
            // Repeats until a pass changes nothing. For example, with A having units, B = A * 2
            // and C = B + 1, one pass gives B its units. If C was visited before B, C gets its
            // units on the next pass, and the pass after that ends the loop.
            do
            {
                done = true;
                foreach (var tNode in nodesWithNoUnits.Where(x => x.HasPrecedents && !x.HasUnits).ToList())
                {
                    if (allPrecedentsHaveUnits(tNode))
                    {
                        var units = tNode.ExpectedUnits(time);
                        // Units are assigned only when the expected units are non-null and differ
                        // from the current ones. Only an assignment forces another pass.
                        if (units != null && !units.Equivalent(tNode.Units))
                        {
                            tNode.Units = units;
                            done = false;
                        }
                    }
                }
            } while (!done);
            UndoManager.Instance.PopComposite(false);

        }

        /// <summary>
        /// Lists each input name on its own line, then asks for confirmation. It returns true only
        /// when the user answers Yes.
        /// </summary>
        private static bool userWantsToApplyDefaultUnitToInputs(IEnumerable<IEquationNode> inputsWithNoUnits, string defaultUnitText)
        {
            var inputNames = new StringBuilder();
            inputNames.Append("The following inputs have no units and will be set to the default unit (" + defaultUnitText + "): ");
            foreach (var t in inputsWithNoUnits)
            {
                inputNames.Append(t.Name + "\r\n");
            }
            inputNames.Append("\r\nAre you sure you want to do this? It cannot be undone.");
            return Messaging.ShowAlert(inputNames.ToString(), Microsoft.VisualBasic.MsgBoxStyle.YesNo) == Microsoft.VisualBasic.MsgBoxResult.Yes;
        }

        /// <summary>
        /// Returns true when every precedent has units. A node with no precedents also returns
        /// true.
        /// </summary>
        private static bool allPrecedentsHaveUnits(IEquationNode pNode)
        {
            if (pNode.HasPrecedents)
            {
                foreach (var prec in pNode.Precedents)
                {
                    if (!prec.HasUnits)
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        #endregion

        /// <summary>
        /// Returns true if the group has at least one visible child that is either not an equation
        /// node or not a sum-of-above line. A group whose only visible children are sum-of-above
        /// lines returns false.
        /// </summary>
        private bool hasVisibleChildren(IGroupNode pGroupNode)
        {
            if (!pGroupNode.HasChildren)
            {
                return false;
            }

            var children = pGroupNode.Children.Where(x => x.Visible);

            if (!children.Any())
            {
                return false;
            }
            
            foreach (var child in children.ToList())
            {
                var childNode = child as IEquationNode;
                if (childNode == null) // something not an equation node, so it counts
                {
                    return true;
                }
                if (!childNode.IsSumOfAbove)
                {
                    return true;
                }
            }
            return false;
        }
    }
}

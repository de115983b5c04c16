/*
 * Validation passes over a project, in two kinds. Some repair the model in place: they move
 * subtotal ("sum of above") nodes into the unallocated group, clear their formulas, expand
 * array-style input text, rewrite balance self-references to BEG(), drop duplicate top-level
 * entries and regroup stray check or alert groups. The others only collect IProblem entries, each
 * with a severity, a target node or title, a message and sometimes a category.
 * checkAlertInWrongPlace does both. checkEverythingVisible may also prompt the user, unless
 * UIGlobals.SuppressAutoFix is set.
 */
using Microsoft.VisualBasic;
using FenbeRo;
using Parser;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using System.Text;
using UINext.Helpers;

namespace ModelMaker
{
    public partial class DiagramValidator : IDiagramValidator
    {
        /// <summary>
        /// Takes a snapshot of every sum-of-above node before moving any, so each move happens
        /// after the search is done. If the project has no unallocated group, nothing moves.
        /// </summary>
        private void moveSumOfAboveToUnallocated(IProject diagram)
        {
            var sumOfAboves = diagram.EquationNodes().Where(x => x.IsSumOfAbove).ToList();
            var unallocated = diagram.UnallocatedGroup;
            if (unallocated == null) return;
            foreach (var sumOfAbove1 in sumOfAboves)
                sumOfAbove1.MoveToGroup(unallocated);
        }


        /// <summary>
        /// Only nodes that are linked to a report line and have no group at all are re-homed. Nodes
        /// that already belong to a group stay where they are.
        /// </summary>
        private void moveNullGroupReportLineCalcsToUnallocated(IProject diagram)
        {
            foreach (var report in diagram.Reports)
            {
                foreach (IReportLine reportLine in report.ReportLines)
                    if (reportLine.AssociatedSchematicNode != null && reportLine.AssociatedSchematicNode.Group == null)
                        reportLine.AssociatedSchematicNode.MoveToGroup(diagram.UnallocatedGroup);
            }
        }

        /// <summary>
        /// A node is expanded only when its formula text parses as a possible array input and it
        /// does not already hold multiple input values. Because of this, running the pass again
        /// skips nodes it has already converted. The ToList snapshot keeps ApplyMultipleInputs from
        /// changing the sequence while it is being filtered.
        /// </summary>
        private void checkForMultiInputValues(IProject diagram)
        {
            foreach (var eqnNode in diagram.EquationNodes().Where(x => (!string.IsNullOrEmpty(x.EquationOBXInternal)) && ParseValueArrayInputs.CouldBeArrayInput(x.EquationOBXInternal) && !x.HasMultipleInputValues()).ToList())
            {
                var parsedValues = ParseValueArrayInputs.ParsedValues(eqnNode.EquationOBXInternal);
                ParseValueArrayInputs.ApplyMultipleInputs(eqnNode, parsedValues);
            }
        }

        /// <summary>
        /// Sum-of-above nodes end up with an empty formula string. Nodes whose formula is already
        /// null or empty are left as they are.
        /// </summary>
        private void removeSumOfAboveFormulas(IProject diagram)
        {
            foreach (var sumOfAbove in diagram.EquationNodes().Where(x => x.IsSumOfAbove).ToList())
            {
                if (!string.IsNullOrEmpty(sumOfAbove.EquationOBXInternal)) sumOfAbove.EquationOBXInternal = "";
            }
        }

        /// <summary>
        /// Warns about reports that must be repeated per element of a segment dimension while only
        /// some of their lines vary by it. A null or empty collection gives no problems.
        /// </summary>
        private IEnumerable<IProblem> inconsistentArraysRepeatedReports(ObservableCollection<IReport> reports)
        {
            var ret = new List<IProblem>();
            if (reports != null && reports.Any())
            {
                // The segment dimensions come only from the first report's parent. The same list
                // is then applied to every report in the collection.
                var repeatDimensions = (reports.First().Parent.Dimensions).Where(x => x.AlternativesOrSegments == SubscriptTreatmentType.Segments).ToList();
                if (repeatDimensions.Any())
                {
                    foreach (var tDim in repeatDimensions)
                    {
                        foreach (var report in reports)
                        {
                            var reportLines = report.ReportLinesEquationsOnly().Where(x => !(x is IReportHeader)).ToList();
                            var totalRepeat = reportLines.Count;
                            // This counts the non-header lines that lack the dimension. Zero means
                            // every line varies by it, and a count equal to the total means none
                            // does; neither case is flagged. Example: 5 lines with 2 lacking the
                            // dimension gives a warning that names the first of those 2.
                            var diffRepeat = reportLines.Where(x => (x.HasDimensions == false) || (x.Dimensions.Contains(tDim) == false)).Count();
                            if ((diffRepeat != 0) && (diffRepeat != totalRepeat))
                            {
                                ret.Add(new Problem(Severity.Warning, report.Title, "This report has some items that vary by " + tDim + ", and so Openbox needs to create a separate report for each element of that. But some items on the report don't vary by this array, including " + reportLines.Where(x => (x.HasDimensions == false) || (x.Dimensions.Contains(tDim) == false)).First().Name + "\n\n  They need to vary by this array too.", "equation_consistency"));
                            }
                        }
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// Same move as moveSumOfAboveToUnallocated, but limited to subtotals whose top-level
        /// ancestor is the optimisation group. This version has no null check on the unallocated
        /// group.
        /// </summary>
        private void moveSumOfAboveOutOfInOptimisationSheet(IProject diagram)
        {
            var sumOfAboves = diagram.EquationNodes().Where(x => x.IsSumOfAbove).Where(x => x.UltimateParentGroup == diagram.OptimisationGroup).ToList();
            var unallocated = diagram.UnallocatedGroup;
            foreach (var sumOfAbove1 in sumOfAboves)
                sumOfAbove1.MoveToGroup(unallocated);
        }

        /// <summary>
        /// Returns an empty list for any input. The per-report overload below is not called from
        /// here.
        /// </summary>
        private IEnumerable<IProblem> sumOfAboveInconsistentArray(ObservableCollection<IReport> reports)
        {
            return new List<IProblem>();
        }

        /// <summary>
        /// With fewer than two subtotal lines, no comparison is possible and the result is empty.
        /// Otherwise each later subtotal is compared with the first one.
        /// </summary>
        private List<IProblem> sumOfAboveInconsistentArray(IReport report)
        {
            var sumOfAbove = report.ReportLines.Where(x => x.IsSumOfAbove).ToList();
            if (sumOfAbove.Count < 2)
            {
                return new List<IProblem>();
            }
            var res = new List<IProblem>();
            var first = sumOfAbove[0].AssociatedSchematicNode;
            var dims = first.Dimensions;
            for (var i = 1; i < sumOfAbove.Count; ++i)
            {
                var b = sumOfAbove[i];
                // object.Equals is used here, so the outcome depends on how the Dimensions type
                // defines equality. Example: with three subtotals where only the second differs,
                // one error is raised and it names the second.
                if (!Equals(b.AssociatedSchematicNode.Dimensions, dims))
                {
                    res.Add(new Problem(Severity.RegularError, b.AssociatedSchematicNode, 
                        $"The sub totals in this report are inconsistent. They do not all have the same arrays.\nFor example {first.Name} has these arrays: {dims}\nbut {b.PreferredName} has these arrays: {b.AssociatedSchematicNode.Dimensions}", "equation_consistency"));
                }
            }
            return res;
        }


        /// <summary>
        /// Forwards to every equation node found through diagram.Nodes, rather than through
        /// EquationNodes().
        /// </summary>
        private void removeNullReportLines(IProject diagram)
        {
            var equationNodes = diagram.Nodes.OfType<IEquationNode>().ToList();
            foreach (var en in equationNodes)
            {
                en.HACK_ForceDistinctReportLines();
            }
        }

        /// <summary>
        /// Raises an error when a report line item is a sum of above on more than one report. Lines
        /// with no ParentReport are not counted.
        /// </summary>
        private static IEnumerable<IProblem> sumOfAboveMultipleReports(IProject diagram)
        {
            var f = new List<IProblem>();
            foreach (var en in diagram.EquationNodes().Where(x => x.IsReportLineItem))
            {
                // This query is lazy. Count() and the following loop each run it again.
                var sumOfAbovePlaced = en.ReportLines.Where(x => (x.IsSumOfAbove) && (x.ParentReport != null));
                if (sumOfAbovePlaced.Count() > 1)
                {
                    var reportNames = new StringBuilder();
                    foreach (var rl in sumOfAbovePlaced)
                    {
                        reportNames.AppendLine(rl.ParentReport.Title);
                    }
                    f.Add(new Problem(Severity.RegularError, en, "This is calculated as the sum of above on these reports: " + reportNames + "\nBut you can only calculate it as the sum of above in one place.", null));
                }
            }
            return f;
        }

        /// <summary>
        /// Only the first candidate is reported, because the loop returns on its first pass. No
        /// candidates gives an empty list.
        /// </summary>
        private List<IProblem> checkForFlowsThatShouldBeCorkscrews(IProject diagram)
        {
            foreach (var badFlowCandidate in flowsThatArePreviousValuePlusSum(diagram.EquationNodes()).ToList())
            {
                return new List<IProblem> { new Problem(Severity.Warning, badFlowCandidate, "Has a formula that looks like a corkscrew, but it is not marked as a corkscrew", null) };
            }
            return new List<IProblem>();
        }

        /// <summary>
        /// The PREVIOUSVALUE() text test is a cheap filter that runs before the more costly
        /// StockEquationHandler parse.
        /// </summary>
        private IEnumerable<IEquationNode> flowsThatArePreviousValuePlusSum(IEnumerable<IEquationNode> eqnNodes)
        {
            var res = new List<IEquationNode>();

            foreach (var en in eqnNodes.Where(x => (string.IsNullOrEmpty(x.EquationOBXInternal) == false) && x.EquationOBXInternal.Contains("PREVIOUSVALUE()")).ToList())
            {
                var handler = new StockEquationHandler(en.EquationOBXInternal, en.Parent, true);
                // A node counts only when the parse finds a standard stock formula with at least
                // one inflow or outflow. A PREVIOUSVALUE() with no flows is not flagged.
                if (handler.HasStandardFormula)
                    if (handler.Inflows.Any() || handler.Outflows.Any())
                        res.Add(en);
            }
            return res;
        }

        /// <summary>
        /// First merges any top-level check or alert groups into the combined checks-and-alerts
        /// group, then reports alerts and checks that sit in the wrong subgroup.
        /// </summary>
        private List<IProblem> checkAlertInWrongPlace(IProject project)
        {
            if (project.TopLevelGroups == null) return new List<IProblem>();
            var checkAndAlertGroups = project.TopLevelGroups.Where(x => x.IsAlertsGroup || x.IsChecksGroup).ToList();
            if (checkAndAlertGroups.Any())
            {
                // if there are checks or alert groups outside of the checks and alerts group, move them in.
                // move their children
                var safeGroup = project.TopLevelGroups.Where(x => x.IsChecksAndAlertsGroup).FirstOrDefault();
                // If there is no combined group, the unallocated group is used instead. If both
                // are missing, the method returns with nothing moved and no problems raised.
                if (safeGroup == null) safeGroup = project.UnallocatedGroup;
                if (safeGroup == null) return new List<IProblem>();
                foreach (var alertTypeGroup in checkAndAlertGroups.ToList())
                {
                    // A group whose Children is null is neither emptied nor deleted.
                    if (alertTypeGroup.Children != null)
                    {
                        foreach (var child in alertTypeGroup.Children.ToList())
                        {
                            child.MoveToGroup(safeGroup);
                        }
                        project.Delete(alertTypeGroup); 
                        // The node is also removed from TopLevelNodes in case Delete left it
                        // there.
                        if (project.TopLevelNodes.Contains(alertTypeGroup))
                        {
                            project.TopLevelNodes.Remove(alertTypeGroup);
                        }
                    }
                }
            }
            // SingleOrDefault throws if more than one combined group exists. If none is found, the
            // result is a single warning.
            var checksAndAlertsGroup = project.TopLevelGroups.Where(x => x.IsChecksAndAlertsGroup).SingleOrDefault();
            if (checksAndAlertsGroup == null)
            {
                var p = new Problem(Severity.Warning, "Checks and alerts", "Could not find the model checks and alerts group", null);
                return new List<IProblem> { p };
            }

            // Each subgroup is looked up with SingleOrDefault, so two checks subgroups or two
            // alerts subgroups would throw.
            var checksGroup = checksAndAlertsGroup.Children.OfType<IGroupNode>().Where(x => x.IsChecksGroup).SingleOrDefault();
            var alertsGroup = checksAndAlertsGroup.Children.OfType<IGroupNode>().Where(x => x.IsAlertsGroup).SingleOrDefault();
            var problems = new List<IProblem>();
            if (checksGroup != null)
            {
                // The search includes nested subgroups, so an alert several levels deep inside the
                // checks group is still reported.
                var alerts = checksGroup.ChildrenEqnNodesIncludingSubGroups().Where(x => x.IsAlert);
                foreach (var alert in alerts)
                {
                    problems.Add(new Problem(Severity.Warning, alert, "You have an alert in the checks group. Please move it to the alerts group", null));
                }
            }
            if (alertsGroup != null)
            {
                var checks = alertsGroup.ChildrenEqnNodesIncludingSubGroups().Where(x => x.IsCheck);
                foreach (var check in checks)
                {
                    problems.Add(new Problem(Severity.Warning, check, "You have a check in the alerts group. Please move it to the checks group", null));
                }
            }
            return problems;
        }

        /// <summary>
        /// Returns false only when the user's answer to the prompt is neither Yes nor No. In every
        /// other case the result is true.
        /// </summary>
        private bool checkEverythingVisible(IProject diagram, List<IProblem> res)
        {
            // Sum-of-above nodes are left out, so their hidden state is never reported or changed.
            var hiddenNodes = diagram.EquationNodes().Where(x => x.Visible == false && x.IsSumOfAbove == false);
            if (hiddenNodes.Any())
            {
                // In this mode, hidden nodes are reported into the caller's list instead of
                // prompting the user.
                if (UIGlobals.SuppressAutoFix)
                {
                    foreach (var node in hiddenNodes.ToList())
                    {
                        res.Add(new Problem(Severity.Warning, node, node.Name + " is hidden on the diagram", "style"));
                    }

                    return true;
                }
                var t = Messaging.ShowAlertAllowAlwaysNever(UserMessageType.ShowAllItems, "", diagram);
                switch (t)
                {
                    case Microsoft.VisualBasic.MsgBoxResult.Yes:
                        // The ToList snapshot is needed because setting Visible would change the
                        // lazy filter's result while it is being enumerated.
                        foreach (var node in hiddenNodes.ToList())
                        {
                            node.Visible = true;
                        }
                        return true;
                    case MsgBoxResult.No:
                        return true;
                    default:
                        return false;
                }


            }

            return true;
        }

        /// <summary>
        /// For each name that does not end in "POS", looks for an item with the same name followed
        /// by " POS". Example: "Revenue" and "Revenue POS" produce one error, which is attached to
        /// "Revenue".
        /// </summary>
        private static List<IProblem> autoMergeXAndPos(IProject diag)
        {
            var res = new List<IProblem>();
            foreach (var eqn in diag.EquationNodes().Where(x => x.Name.EndsWith("POS") == false).ToList())
            {
                var findPosEq = diag.FindEqnNodeByName(eqn.Name + " POS", false);
                if (findPosEq != null)
                {
                    res.Add(new Problem(Severity.RegularError, eqn, "There is also an item called " + findPosEq.Name + " in the model.", null));
                }
            }

            return res;
        }

        /// <summary>
        /// Removes repeated entries by equality and keeps the first one found. The inner loop runs
        /// backwards, so RemoveAt never shifts entries that have not been checked yet. Example:
        /// [A,B,A,A] becomes [A,B].
        /// </summary>
        private void removeDuplicateTLGs(IProject diagram)
        {
            var nodes = diagram.TopLevelNodes;
            for (int i = 0; i < nodes.Count - 1; i++)
            {
                for (int j = nodes.Count - 1; j > i; j--)
                {
                    if (nodes[i] == nodes[j]) nodes.RemoveAt(j);
                }
            }
        }

        /// <summary>
        /// Calls the counterflow refresh on each equation node. There is no result to report.
        /// </summary>
        private void updateAllCounterflows(IProject diag)
        {
            foreach (var node in diag.EquationNodes())
            {
                node.OnCounterFlowUpdate();
            }
        }

        /// <summary>
        /// Every table section is passed to the overload below, which throws for any group whose
        /// SheetXAxis is not Table.
        /// </summary>
        private IEnumerable<IProblem> tableSectionsWithWrongDimensions(IProject diag)
        {
            var res = new List<IProblem>();
            foreach (var t in diag.TableSections)
            {
                res.AddRange(tableSectionsWithWrongDimensions(t));
            }
            return res;
        }

        /// <summary>
        /// Looks for nodes within a group that has an array <see cref="IGroupNode.SheetXAxis"/> == <see cref="SheetXAxisType.Table"/> (i.e. a table input)
        /// </summary>
        private IEnumerable<IProblem> tableSectionsWithWrongDimensions(IGroupNode tableInputSection)
        {
            // This is a precondition: callers must pass only table sections.
            if (tableInputSection.SheetXAxis != SheetXAxisType.Table)
                throw new InvalidOperationException();
            var res = new List<IProblem>();
            var dimensions = tableInputSection.DimensionsAcross;
            foreach (var node in tableInputSection.ChildrenEqnNodesIncludingSubGroups())
            {
                // A node with no dimensions gets a single error and is skipped, so it does not
                // also get one error per dimension across.
                if (!node.HasDimensions)
                {
                    res.Add(new Problem(Severity.RegularError, node, "This item is on a sheet that has an array across the top, but the item itself does not vary by any array. Please move the item and try again.", null));
                    continue;
                }
                // Each dimension across that the node lacks adds its own error. Example: with
                // Region and Product across and a node that varies only by Region, one error is
                // raised and it names Product.
                foreach (var dim in dimensions)
                {
                    if (!node.Dimensions.Contains(dim))
                    {
                        res.Add(new Problem(Severity.RegularError, node, "This item is on a sheet that has " + dim.Name + " across the top, but it does not vary by " + dim.Name, null));
                    }
                }
            }


            return res;
        }


        /// <summary>
        /// The search starts at the inputs group. If there is no inputs group, there are no
        /// problems.
        /// </summary>
        private static IEnumerable<IProblem> tableInputsThatArentConstant(IProject diag, FormulaConstancy constancy)
        {
            var group = diag.InputsGroup;
            if (group == null) return new List<IProblem>();
            return tableInputsThatArentConstant(group, constancy);
        }

        /// <summary>
        /// A group with no time axis and at least one dimension across counts as a table input.
        /// Every equation node inside it, including nested ones, must pass treatAsConstant.
        /// </summary>
        private static IEnumerable<IProblem> tableInputsThatArentConstant(IGroupNode group, FormulaConstancy constancy)
        {
            var res = new List<IProblem>();
            // Recursion stops at the first table-input group on each branch. Above that point only
            // child groups are visited, so equation nodes sitting directly in a non-table group
            // are not checked.
            if (group.TimeAxis == TimeAxis.None
                && group.DimensionsAcross != null && group.DimensionsAcross.Any()
            )
            {
                var notValid = group.ChildrenEqnNodesIncludingSubGroups().Where(x => !treatAsConstant(constancy, x));
                if (notValid.Any())
                {
                    res.AddRange(notValid.Select(x => new Problem(Severity.RegularError, x, x.Name + " is a table input and should be a constant, but is not.", null)));
                }
            }
            else
                foreach (var child in group.Children.OfType<IGroupNode>())
                {
                    res.AddRange(tableInputsThatArentConstant(child, constancy));
                }
            return res;
        }

        /// <summary>
        /// XIRR is the only function checked, so this gives at most one problem.
        /// </summary>
        private IEnumerable<IProblem> varyingFunctions(IProject diag)
        {
            var res = new List<IProblem>();
            var xt = varyingFunctions(diag, "XIRR", "The Excel XIRR function has an issue that it incorrectly returns #NUM where the first cashflow is zero. The XIRR function in Openbox does not have this issue. ");
            if (xt != null)
                res.Add(xt);
            return res;
        }

        /// <summary>
        /// The substring test is only a filter. The node counts only if the cached parse tree,
        /// built with the invariant culture, holds a call to that function, so text that merely
        /// contains the name does not count. The first matching node wins; otherwise the result is
        /// null.
        /// </summary>
        private static IProblem varyingFunctions(IProject diag, string fn, string explanation)
        {
            foreach (var node in diag.EquationNodes().Where(x =>
                         !string.IsNullOrEmpty(x.EquationOBXInternal) && x.EquationOBXInternal.Contains(fn))
                     )
            {
                var parser = ParserCached.ParserTreeFor(node.EquationOBXInternal, CultureInfo.InvariantCulture);
                if (ParseTree.findChildNodeWithFunctionOfName(parser, fn) != null)
                {
                    return new Problem(Severity.Warning, node,
                        UserChoices.UserText(UserMessageType.FunctionThatIsDifferentInExcel, fn, node.Name, explanation), null);
                }
            }
            return null;
        }

        /// <summary>
        /// Produces one warning per stock node passed in.
        /// </summary>
        private IEnumerable<IProblem> warnAboutNonStandardFormulas(IEnumerable<IStockNode> nonStd, IProject proj)
        {
            var probs = new List<IProblem>();
            foreach (var node in nonStd)
            {
                probs.Add(new Problem(Severity.Warning, node, "The formula for " + node.Name + " is not a standard balance formula.", null));
            }

            return probs;
        }

        /// <summary>
        /// Produces one warning per node with invalid units. The message comes from
        /// NodeLevelFindings and is filed under the "units" category.
        /// </summary>
        private IEnumerable<IProblem> invalidUnits(IProject diagram)
        {
            var res = new List<IProblem>();
            foreach (var node in diagram.EquationNodes().Where(x => x.UnitsValid == false))
            {
                res.Add(
                    new Problem(Severity.Warning, node,
                        NodeLevelFindings.UnitsMessage(node), "units"
                    ));
            }
            return res;
        }

        /// <summary>
        /// Puts each name on its own line followed by a comma, then trims trailing whitespace and
        /// the final comma. Example: A and B give "A," and "B" on separate lines. No nodes gives an
        /// empty string.
        /// </summary>
        private static string commaSeparatedList(IEnumerable<IEquationNode> nodes)
        {
            var sb = new StringBuilder();
            foreach (var node in nodes)
            {
                sb.AppendLine(node.Name + ",");
            }
            return sb.ToString().TrimEnd().TrimEnd(',');
        }

        /// <summary>
        /// Affects only balance nodes whose formula contains the text from begSelfRefText for that
        /// node. Replace rewrites every occurrence to BEG(). The ToList snapshot is taken before
        /// any formula is edited.
        /// </summary>
        private void checkForSelfRegInBEG(List<IEquationNode> eqnNodes)
        {
            foreach (var eqn in eqnNodes.Where(x => x.IsBalance && !string.IsNullOrEmpty(x.EquationOBXInternal) && x.EquationOBXInternal.Contains(begSelfRefText(x))).ToList())
            {
                eqn.EquationOBXInternal = eqn.EquationOBXInternal.Replace(begSelfRefText(eqn), "BEG()");
            }
        }
    }
}

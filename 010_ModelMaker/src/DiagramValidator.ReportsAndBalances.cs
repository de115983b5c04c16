/*
 * Runs static checks and repairs over a project model during validation. Checker methods return
 * IProblem lists (errors, warnings, info) about optimisation copy/paste pairs, report sums that
 * mix balances with non-balances, balances on the Time sheet, BEG() usage, counterflows,
 * report/sheet name clashes and the financial year end month. Other methods edit the model in
 * place: they trim names and offer to merge near-duplicates, delete empty sections and sheets,
 * drop orphaned report lines and dead links, add missing variables for report lines, restore
 * node-to-line back-links and refresh colours. UIGlobals.SuppressAutoFix turns several repairs
 * into warnings, and UIGlobals.SuppressAlerts lets some prompts resolve without asking. A null or
 * false return from the interactive methods means the user cancelled.
 */
using FenbeRo;
using OpenBoxScripting;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.VisualBasic;

namespace ModelMaker
{
    public partial class DiagramValidator : IDiagramValidator
    {
        #region Optimisation

        /// <summary>
        /// The general error is added before any matching is done, so the result is never empty.
        /// One further error is added for each copy item with no paste partner, and for each paste
        /// item with no copy partner.
        /// </summary>
        static private IEnumerable<IProblem> differentNumberOfCopyPasteVars(List<IEquationNode> copyVars, List<IEquationNode> pasteVars)
        {
            // This general problem has no node attached, so it cannot point at a single item.
            List<IProblem> res = new List<IProblem> { new Problem(Severity.RegularError, "Optimisation block", "The optimisation block has a different number of copy and paste items", null) };
            foreach (var copy in copyVars)
            {
                // The partner name is built by stripping the copy suffix and then applying the
                // standard paste naming. The comparison is an exact, case-sensitive string match,
                // and Any() means duplicate paste names still count as a match.
                string expectedName = AssociatedOptimisationNodes.StandardPasteName(trimCopySuffix(copy.Name));
                if (!pasteVars.Where(x => x.Name == expectedName).Any())
                {
                    res.Add(new Problem(Severity.RegularError, copy, copy.Name + " does not have a corresponding item in the 'paste' block.", null));
                }
            }
            foreach (var paste in pasteVars)
            {
                // This is the mirror image of the check above: the paste suffix is stripped and
                // the standard copy name is applied.
                string expectedName = AssociatedOptimisationNodes.StandardCopyName(trimPasteSuffix(paste.Name));
                if (!copyVars.Where(x => x.Name == expectedName).Any())
                {
                    res.Add(new Problem(Severity.RegularError, paste, paste.Name + " does not have a corresponding item in the 'copy' block.", null));
                }
            }
            return res;
        }


        /// <summary>
        /// Makes the paste item's dimensionality follow the copy item. The paste item gets a
        /// Clone() of the copy's dimensions, or a new empty MMDimensions when the copy has none.
        /// </summary>
        private static void ensureSameDims(IEquationNode copyVar, IEquationNode pasteVar)
        {
            if (copyVar.HasDimensions)
            {
                pasteVar.Dimensions = copyVar.Dimensions.Clone();
            }
            else
            {
                pasteVar.Dimensions = new MMDimensions();
            }
        }

        #endregion

        #region reports

        /// <summary>
        /// A null collection yields an empty list. Otherwise the per-report results are
        /// concatenated in report order.
        /// </summary>
        static private IEnumerable<IProblem> checkForSumOfBalancesAndNonBalances(ObservableCollection<IReport> reports)
        {
            List<IProblem> res = new List<IProblem>();
            if (reports != null)
            {
                foreach (IReport report in reports)
                {
                    res.AddRange(checkForSumOfBalancesAndNonBalances(report));
                }
            }
            return res;
        }

        /// <summary>
        /// Only lines flagged as sum-of-above are examined. Each non-empty message becomes a
        /// Warning attached to that line's schematic node.
        /// </summary>
        static private IEnumerable<IProblem> checkForSumOfBalancesAndNonBalances(IReport report)
        {
            List<IProblem> res = new List<IProblem>();
            foreach (IReportLine reportLine in report.ReportLines.Where(x => x.IsSumOfAbove))
            {
                string warning = isSumOfBalancesAndNonBalances(reportLine);
                if (!string.IsNullOrEmpty(warning))
                {
                    res.Add(new Problem(Severity.Warning, reportLine.AssociatedSchematicNode, warning, null));
                }
            }
            return res;
        }
        /// <summary>
        /// Returns an empty string when there is nothing to warn about. Example: if A (balance) and
        /// B (input) are summed, every item is in the tolerated set, so no warning. If A (balance)
        /// and C (an ordinary calculation) are summed, the message lists A as a balance and C as a
        /// non-balance.
        /// </summary>
        static private string isSumOfBalancesAndNonBalances(IReportLine reportLine)
        {
            if (!reportLine.IsSumOfAbove)
            {
                return "";
            }
            List<IReportLine> summed = SumOfAboveHandler.GetItemsAbove(reportLine, false);
            if (!summed.Any())
            {
                return "";
            }
            int balancesCount = 0;
            foreach (IReportLine item in summed)
            {
                // A node counts as a balance if either the corkscrew or the non-corkscrew balance
                // flag is set.
                if (item.AssociatedSchematicNode.IsBalanceButNotCorkscrew || item.AssociatedSchematicNode.IsBalance)
                {
                    balancesCount++;
                }
            }
            if (balancesCount == 0)
            {
                return "";
            }
            // Inputs and placeholders may sit alongside balances without a warning. Only a summed
            // item outside all four categories triggers the message.
            if (summed.Where(x => x.AssociatedSchematicNode.IsBalanceButNotCorkscrew || x.AssociatedSchematicNode.IsBalance || x.AssociatedSchematicNode.IsInput || x.AssociatedSchematicNode.IsPlaceholder).Count()
                == summed.Count())
            {
                return "";
            }
            return reportLine.PreferredName + " is the sum of balances ( " + listOfNames(summed, true) + " ) and non-balances ( "
                + listOfNames(summed, false) + " ). It doesn't usually make sense to add balances to non-balances. Are you sure you want to do this?";
        }

        /// <summary>
        /// Keeps items whose balance test equals the flag, so passing false lists everything else,
        /// inputs and placeholders included. The test reads IsBalance from the report line itself
        /// but IsBalanceButNotCorkscrew from its node. Names are joined with " , ", e.g. "A , C".
        /// </summary>
        static private string listOfNames(List<IReportLine> summed, bool balances)
        {
            StringBuilder res = new StringBuilder();
            foreach (IReportLine item in summed.Where(x => (x.IsBalance || x.AssociatedSchematicNode.IsBalanceButNotCorkscrew) == balances))
            {
                if (res.Length != 0)
                {
                    res.Append(" , ");
                }
                res.Append(item.PreferredName);
            }
            return res.ToString();
        }
        # endregion

        /// <summary>
        /// Does nothing unless the model has multiple timelines. In that case it raises one Info
        /// for each balance whose top-level parent group is the time-and-flags group.
        /// </summary>
        static private IEnumerable<IProblem> checkTimeSheetForBalances(IProject diag)
        {
            List<IProblem> res = new List<IProblem>();
            if (diag.HasMultipleTimelines)
            {
                foreach (IEquationNode item in diag.EquationNodes().Where(x => x.UltimateParentGroup != null && x.UltimateParentGroup.IsTimeAndFlagsGroup && x.IsBalance))
                {
                    res.Add(new Problem(Severity.Info, item, "Openbox does not yet support balances on the Time sheet where a model has multiple timelines" , null));
                }
            }
            return res;
        }

        /// <summary>
        /// Detects names that differ only by surrounding whitespace or punctuation. It then fixes,
        /// reports or collects them as merge candidates for considerMergingItems. Returns whatever
        /// that method returns: null, or the node to focus on.
        /// </summary>
        private static INode removeLeadingTrailingWhiteSpaceInNames(IProject diagram, List<IProblem> res)
        {
            List<EqnPair> maybeToMerge = new List<EqnPair>();
            List<IEquationNode> eqNodes = diagram.EquationNodes().ToList();
            List<IEquationNode> alreadyMatched = new List<IEquationNode>();
            Dictionary<IEquationNode, string> namesExceptSpaceAndSymbols = generateNamesExceptSpaceAndSymbols(eqNodes);
            foreach (IEquationNode item in eqNodes)
            {
                string oldName = item.Name.Trim();
                string oldNameExcept = namesExceptSpaceAndSymbols[item];
                // Example: "Cost-of-sales" and "Cost of sales" share the key "Costofsales", so the
                // first is paired with the second and marked matched. When the loop reaches "Cost
                // of sales", the first is excluded as already matched, so no reverse pair is made.
                // Nodes already named exactly the trimmed name are excluded here and handled by
                // the whitespace branch below.
                var equalName = eqNodes.Where(x => item != x && x.Name != oldName && x != item && !alreadyMatched.Contains(x) && oldNameExcept == namesExceptSpaceAndSymbols[x]);
                if (equalName.Any())
                {
                    maybeToMerge.Add(new EqnPair(item, equalName.First()));
                    alreadyMatched.Add(item);
                    // A paired node skips the whitespace check, so it is renamed only through the
                    // merge prompt.
                    continue;
                }
                if (item.Name != oldName)
                {
                    // Looks for another node already using the trimmed name. If none exists, or
                    // the lookup finds this node, trimming cannot create a duplicate.
                    IEquationNode existing = diagram.FindEqnNodeByName(oldName, false);
                    if (existing == null || item == existing)
                    {
                        // With auto-fix suppressed, a "style" warning is recorded instead of
                        // renaming.
                        if (UIGlobals.SuppressAutoFix)
                        {
                            res.Add(new Problem(Severity.Warning, item, "'" + item.Name + "' has leading or trailing white space in its name", "style"));

                        }
                        else
                        {
                            item.Name = oldName;
                        }
                    }
                    else
                    {
                        maybeToMerge.Add(new EqnPair(item, existing));
                    }
                }
            }
            return considerMergingItems(maybeToMerge, diagram);
        }

        /// <summary>
        /// Precomputes each node's punctuation-free key once, so the pairwise comparison loop does
        /// not rerun the regex for every pair.
        /// </summary>
        private static Dictionary<IEquationNode, string> generateNamesExceptSpaceAndSymbols(List<IEquationNode> eqNodes)
        {
            Dictionary<IEquationNode, string> namesExceptSpaceAndSymbols = new Dictionary<IEquationNode, string>();
            foreach (IEquationNode item in eqNodes)
            {
                namesExceptSpaceAndSymbols.Add(item, nameExceptSpaceAndSymbols(item.Name));
            }
            return namesExceptSpaceAndSymbols;
        }

        /// <summary>
        /// Removes whitespace anywhere in the name, not just at the ends, plus hyphens, question
        /// marks, exclamation marks, full stops and commas. Case is kept, e.g. "Net profit?"
        /// becomes "Netprofit".
        /// </summary>
        private static string nameExceptSpaceAndSymbols(string name1)
        {
            return Regex.Replace(name1, @"[\s\-?!.,]", "");
        }

        /// <summary>
        /// Handles pairs in order. Cancel stops at once and returns that pair's first node, leaving
        /// later pairs untouched. Returning null means there was nothing to do or every pair was
        /// handled. With auto-fix suppressed, nothing is changed and the first candidate is
        /// returned.
        /// </summary>
        private static INode considerMergingItems(List<EqnPair> itemsMaybeToMerge, IProject diagram)
        {
            if (!itemsMaybeToMerge.Any())
            {
                return null;
            }
            if (UIGlobals.SuppressAutoFix)
            {
                return itemsMaybeToMerge.First().node1;
            }
            foreach (EqnPair item in itemsMaybeToMerge)
            {
                // The new name is derived from the second node's name through UnusedName. The
                // three strings fill the placeholders in the user message.
                string newName = diagram.UnusedName(true, item.node2.Name);
                string[] formatting = new string[] { item.node1.Name, item.node2.Name, newName };
                if (item.IsSameExceptLeadingTrailingWhiteSpace)
                {
                    switch (Messaging.ShowAlertAllowAlwaysNever(UserMessageType.TwoItemsSameName, formatting, diagram))
                    {
                        case MsgBoxResult.Yes:
                            // The first node gets the unused name before DoMerge, so it no longer
                            // shares a name with node2 during the merge. Any merge error text is
                            // shown to the user rather than thrown.
                            item.node1.Name = newName;
                            MergeHelper mergeHelper = new MergeHelper();
                            string mergeError = "";
                            mergeHelper.DoMerge(item.node1, item.node2, ref mergeError);
                            if (!string.IsNullOrEmpty(mergeError))
                            {
                                Messaging.ShowAlert(mergeError);
                            }
                            break;
                        case MsgBoxResult.No:
                            item.node1.Name = newName;
                            break;
                        case MsgBoxResult.Cancel:
                            return item.node1;
                        default:
                            // Any dialog result other than Yes, No or Cancel is treated as
                            // invalid.
                            throw new InvalidOperationException();
                    }
                    continue;
                }
                // Whitespace-only clashes are prompted above even under SuppressAlerts.
                // Punctuation-only clashes are skipped silently when alerts are suppressed, so
                // both names stay unchanged.
                if (UIGlobals.SuppressAlerts)
                {
                    continue;
                }
                switch (Messaging.ShowAlertAllowAlwaysNever(UserMessageType.TwoItemsSameExceptPunctuation, formatting, diagram))
                {
                    // No leaves both items exactly as they are, with no rename, unlike No in the
                    // whitespace case.
                    case MsgBoxResult.No:                        
                        break;
                    case MsgBoxResult.Yes:
                        item.node1.Name = newName;
                        MergeHelper mergeHelper = new MergeHelper();
                        string mergeError = "";
                        mergeHelper.DoMerge(item.node1, item.node2, ref mergeError);
                        if (!string.IsNullOrEmpty(mergeError))
                        {
                            Messaging.ShowAlert(mergeError);
                        }
                        break;
                    case MsgBoxResult.Cancel:
                        return item.node1;
                    default:
                        throw new InvalidOperationException();
                }
            }
            return null;
        }

        /// <summary>
        /// Raises one warning per node with vertical counterflows, naming only the first item it
        /// refers to.
        /// </summary>
        private static IEnumerable<IProblem> verticalCounterflowIssues(IProject diagram)
        {
            List<IProblem> res = new List<IProblem>();
            foreach (IEquationNode node in diagram.EquationNodes())
            {
                var vflows = node.VerticalCounterflows;
                if (vflows != null && vflows.Any())
                {
                    res.Add(new Problem(Severity.Warning, node, "This item has a counterflow because it refers to " + vflows.First().Name + " which is below it on the sheet. We recommend re-ordering them.", null));
                }
            }
            return res;
        }




        /// <summary>
        /// Compares upper-cased names, so "Sales" and "SALES" clash. FirstOrDefault finishes
        /// enumerating before RemoveNode is called, so the removal does not disturb the search. The
        /// message shows the upper-cased report title.
        /// </summary>
        private static IEnumerable<IProblem> reportNamesSameAsSheets(IProject diagram)
        {
            ObservableCollection<INode> topLevelNodes = diagram.TopLevelNodes;
            List<IProblem> res = new List<IProblem>();
            foreach (IReport report in diagram.Reports)
            {
                string reportName = report.Title.ToUpper();
                INode sameName = topLevelNodes.Where(x => x.Name.ToUpper() == reportName).FirstOrDefault();
                if (sameName != null)
                {
                    if (sameName is IGroupNode sec && !sec.Children.Any()) // then it's an empty section which by default would always be named the same as the report
                    {
                        diagram.RemoveNode(sameName, true, true);
                    }
                    else
                    {
                        res.Add(new Problem(Severity.Info, sameName, "There is a report called " + reportName + " and a sheet with the same name. Because they will both be converted to Excel sheets, they must have different names. Please rename one of them", null));
                    }
                }
            }
            return res;
        }

        /// <summary>
        /// Takes a snapshot of the top-level groups, then checks each non-empty sheet's direct
        /// child groups (not deeper ones) and each empty sheet. Built-in items are skipped. Cancel
        /// returns false at once, and deletions already made stay in place. Otherwise the method
        /// returns true.
        /// </summary>
        private static bool askToDeleteEmptyGroupsAndSections(IProject diagram, List<IProblem> res)
        {
            foreach (IGroupNode sheet in diagram.TopLevelGroups.ToList())
            {
                if (sheet.HasChildren)
                {
                    // The child list is copied so that removing a group inside the loop does not
                    // modify the collection being enumerated.
                    foreach (IGroupNode group in sheet.Children.OfType<IGroupNode>().ToList())
                    {
                        if (!group.HasChildren && !group.IsBuiltIn)
                        {
                            bool deleteIt = false;
                            // Three modes: with auto-fix suppressed, only a "style" warning is
                            // added; with alerts suppressed, the item is deleted without asking;
                            // otherwise the user is asked. A dialog result with no matching case
                            // leaves deleteIt false.
                            if (UIGlobals.SuppressAutoFix)
                            {
                                res.Add(new Problem(Severity.Warning, group, "Section '" + group.Name + "' is empty", "style"));
                            }
                            else if (UIGlobals.SuppressAlerts)
                            {
                                deleteIt = true;
                            }
                            else
                            {
                                switch (Messaging.ShowAlertAllowAlwaysNever(UserMessageType.EmptySection, group.Name, group.Parent))
                                {
                                    case MsgBoxResult.Yes:
                                        deleteIt = true;
                                        break;
                                    case MsgBoxResult.No:
                                        deleteIt = false;
                                        break;
                                    case MsgBoxResult.Cancel:
                                        return false;
                                }
                            }
                            if (deleteIt)
                            {
                                diagram.RemoveNode(group, true, false);
                            }
                        }
                    }
                }
                else
                {
                    // The sheet itself has no children here, so the same three-way choice applies
                    // to the whole sheet.
                    if (!sheet.IsBuiltIn)
                    {
                        bool deleteIt = false;
                        if (UIGlobals.SuppressAutoFix)
                        {
                            res.Add(new Problem(Severity.Warning, sheet, "Sheet '" + sheet.Name + "' is empty", "style"));
                        }
                        else if (UIGlobals.SuppressAlerts)
                        {
                            deleteIt = true;
                        }
                        else
                        {
                            switch (Messaging.ShowAlertAllowAlwaysNever(UserMessageType.EmptySection, sheet.Name, sheet.Parent))
                            {
                                case MsgBoxResult.Yes:
                                    deleteIt = true;
                                    break;
                                case MsgBoxResult.No:
                                    deleteIt = false;
                                    break;
                                case MsgBoxResult.Cancel:
                                    return false;
                            }
                        }
                        if (deleteIt)
                        {
                            diagram.RemoveNode(sheet, true, false);
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Removes every non-header line that has no schematic node. The lines are copied first so
        /// RemoveLine does not alter the sequence being enumerated.
        /// </summary>
        private static void scrubReportLinesWithNoSchematic(IProject diagram)
        {
            foreach (IReport report in diagram.Reports)
            {
                foreach (IReportLine item in report.ReportLines.Where(x => !(x is IReportHeader) && x.AssociatedSchematicNode == null ).ToList())
                {
                    report.RemoveLine(item, false);
                }
            }
        }

        #region corkscrew



        /// <summary>
        /// Any stock node with a non-empty formula that lacks the literal text "BEG()" is an error.
        /// Empty formulas are skipped, and the check is a case-sensitive substring match.
        /// </summary>
        private static IEnumerable<IProblem> checkForBalancesThatDontUseBEG(IProject diagram)
        {
            List<IProblem> res = new List<IProblem>();
            foreach(IStockNode item in diagram.EquationNodes().OfType<IStockNode>())
            {
                if (!string.IsNullOrEmpty(item.EquationOBXInternal) && !item.EquationOBXInternal.Contains("BEG()"))
                {
                    res.Add(new Problem(Severity.RegularError, item, "This is shown as a corkscrew but it does not contain a reference to BEG() - the opening balance.", null));
                }
            }
            return res;
        }

        /// <summary>
        /// The converse check: any non-stock node whose formula contains "BEG()" is reported as an
        /// error.
        /// </summary>
        private static IEnumerable<IProblem> checkForItemsThatUseBegButArentBalances(IEnumerable<IEquationNode> eqnNodes)
        {
            List<IProblem> res = new List<IProblem>();
            foreach (IEquationNode item in eqnNodes.Where(x=> !(x is IStockNode)))
            {
                if (!string.IsNullOrEmpty(item.EquationOBXInternal) && item.EquationOBXInternal.Contains("BEG()"))
                {
                    res.Add(new Problem(Severity.RegularError, item, "The formula for " + item.Name + " contains BEG(), but " + item.Name + " is not a balance.", null));
                }
            }
            return res;
        }

        /// <summary>
        /// Builds the self-reference text from the equation-format name, e.g. a node whose equation
        /// name is Cash gives "BEG(Cash)".
        /// </summary>
        private static string begSelfRefText(IEquationNode item)
        {
            return "BEG(" + item.VarNameInEquationFormat + ")";
        }
        #endregion


        /// <summary>
        /// For each non-header line, the negation marker is stripped from the line name before
        /// looking the variable up. A missing variable is created, named and linked to the line,
        /// and reported as an error. Only the line's side of the link is set here;
        /// checkSchematicItemsPointBackToReportLines adds the node's back-link if it runs
        /// afterwards.
        /// </summary>
        private static List<IProblem> addMissingSchematicItems(IProject diagram)
        {
            List<IProblem> res = new List<IProblem>();
            foreach (IReport item in diagram.Reports)
            {
                foreach (IReportLine line in item.ReportLines.Where(x => !(x is IReportHeader)).ToList())
                {
                    string varName = ReportBase.GetUnnegatedName(line.Name);
                    if (diagram.FindEqnNodeByName(varName, false) == null)
                    {
                        IEquationNode newNode = UINext.Compatibility.ProjectReportHandler.Instance.AddVariable();
                        newNode.Name = varName;
                        line.AssociatedSchematicNode = newNode;
                        res.Add(new Problem(Severity.RegularError, newNode, "A report referred to " + varName +" which did not exist in the model. It has been added.", null));
                    }
                }
            }
            return res;
        }


        private static void scrubLinksToNonExistentReports(IProject diagram)
        {
            foreach (IEquationNode item in diagram.EquationNodes())
            {
                // Each node removes its own links to missing reports. Any returned text produces
                // one alert per affected node.
                string toRemove = item.ScrubLinksToNonExistentReports();
                if (!string.IsNullOrEmpty(toRemove))
                {
                    Messaging.ShowAlert(toRemove);
                }
            }
        }

        /// <summary>
        /// For every node, removes incoming links that are null or lack an origin or parent, and
        /// outgoing links that are null or lack a destination or parent. Both link lists are copied
        /// first so removal does not change the lists being walked.
        /// </summary>
        private static void removeDeadLinks(IProject diagram)
        {
            foreach (IEquationNode item in diagram.EquationNodes())
            {
                List<IMMLink> inLinks = item.GetAllIncomingLinks().ToList();
                if (inLinks.Any())
                {
                    for (int ix = inLinks.Count - 1; ix >= 0; ix--)
                    {
                        IMMLink link = inLinks[ix];
                        if (link == null || link.Origin == null || link.Parent == null)
                        {
                            item.RemoveIncomingLink(link);
                        }
                    }
                }
                List<IMMLink> toLinks = item.GetAllOutgoingLinks().ToList();
                if (toLinks.Any())
                {
                    for (int ix = toLinks.Count - 1; ix >= 0; ix--)
                    {
                        IMMLink link = toLinks[ix];
                        if (link == null || link.Destination == null || link.Parent == null)
                        {
                            item.RemoveOutgoingLink(link);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// A missing financial-year node or primary timeline counts as valid. A formula that does
        /// not parse as an integer, such as "" or "=3+3", is invalid. Otherwise the month only
        /// matters when some report is yearly on a financial-year basis. Example: 13 passes with no
        /// such report, but fails with one, because no period can end in month 13.
        /// </summary>
        static private bool financialYearEndMonthValid(IProject diagram)
        {
            // Check it's between 1 and 12 since there's no other enforcement of that. Incidentally this is used as EquationOBXInternal because it saves a load of special processing right throughout the code which assumes an item like financial year end is a text input that can contain either calculations or numbers.
            IEquationNode fye = diagram.FindStandardNode(StandardNameEnum.FinancialYearFunction, false, false);
            if (fye == null)
            {
                return true;
            }
            int endMonth;
            if (Int32.TryParse(fye.EquationOBXInternal, out endMonth))
            {
                ITimeNode pt = diagram.TimeNode(TimeAxis.Primary);
                if (pt == null)
                {
                    return true;
                }
                return !anyReportsOnFinancialYearBasis(diagram.Reports) || finYearEndMonthOK(endMonth, pt);
            }
            return false;
        }

        /// <summary>
        /// A null collection counts as no reports. Returns true at the first report that is yearly
        /// and based on the financial year end.
        /// </summary>
        private static bool anyReportsOnFinancialYearBasis(ObservableCollection<IReport> reports)
        {
            if (reports == null)
            {
                return false;
            }
            foreach (IReport item in reports)
            {
                if (item.TimeStep == timeStep.Year && item.YearEndBasis == PeriodEndBasis.FinancialYearEnd)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// True if the end date of any period from 1 to NumberOfPeriods falls in endMonth. Because
        /// this is a do-while, period 1 is tested even when NumberOfPeriods is zero. Example: on a
        /// monthly timeline starting in January, endMonth 6 matches at period 6.
        /// </summary>
        private static bool finYearEndMonthOK(int endMonth, ITimeNode primaryTime)
        {
            int periods = primaryTime.NumberOfPeriods;
            int period = 1;
            do
            {
                if (DateAndTime.Month(primaryTime.EndOfPeriodX(period)) == endMonth)
                {
                    return true;
                }
                period++;
            }
            while (period <= periods);
            return false;
        }

        /// <summary>
        /// Each colour update is wrapped separately, so a failure on one node is sent to telemetry
        /// and the remaining nodes are still updated. A null sequence does nothing.
        /// </summary>
        private static void updateAllNodeColours(IEnumerable<IEquationNode> pNodes)
        {
            if (pNodes == null)
            {
                return;
            }
            foreach (IEquationNode item in pNodes)
            {
                try
                {
                    item.UpdateColour();
                }
                catch (Exception e)
                {
                    Telemetry.SubmitIssue("Could not update the colour for " + item.Name + " because " + e.Message, null);
                }
            }
        }

        /// <summary>
        /// Makes links two-way: when a line's node does not list that line, the line is added to
        /// the node's ReportLines and the repair is logged to telemetry. Null report or line
        /// collections are skipped.
        /// </summary>
        private static void checkSchematicItemsPointBackToReportLines(IProject diagram)
        {
            if (diagram.Reports == null)
            {
                return;
            }
            foreach (IReport report in diagram.Reports)
            {
                if (report.ReportLines != null)
                {
                    foreach (IReportLine line in report.ReportLines)
                    {
                        IEquationNode equationNode = line.AssociatedSchematicNode; // will be null for ReportHeaders
                        if (equationNode != null && !equationNode.ReportLines.Contains(line))
                        {
                            Telemetry.SubmitIssue("Needed to add a link to the report line " + equationNode.Name, null);
                            equationNode.ReportLines.Add(line);
                        }
                    }
                }
            }
        }


    }
}

/*
 * Checks and repairs a project's sheets, reports, top-level groups and formulas. Methods returning
 * problem lists only report name clashes, invalid names, missing sheets, misuse of BEG, balances
 * with several flags and mismatched copy/paste blocks, while the void methods change the project
 * in place. The repairs re-link parentless top-level groups and report-line nodes, put the
 * built-in groups at the first three top-level positions, merge duplicate built-in groups,
 * re-parent reports and clear actuals, opening-balance and incoming links the formulas no longer
 * support. No state is shared between calls except the project passed in.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using FenbeRo;

namespace ModelMaker
{
    public partial class DiagramValidator: IDiagramValidator
    {
        /// <summary>
        /// Returns an empty list when there is no template book. Otherwise report titles and
        /// top-level node names are compared with each original template sheet name, ignoring case
        /// through upper-invariant forms. A template sheet "Inputs" and a top-level group "INPUTS"
        /// give one Info problem whose subject is the sheet name string. Each template sheet gives
        /// at most one problem, however many names match it.
        /// </summary>
        private IEnumerable<IProblem> sheetNameClashes(IEnumerable<IReport> reports, IEnumerable<IGroupNode> topLevelNodes, XLTemplateBook templateBook)
        {
            List<Problem> problems = new List<Problem>();
            if (templateBook == null)
            {
                return problems;
            }
            List<string> existingNames = new List<string>();
            existingNames.AddRange(reports.Select(x => x.Title.ToUpperInvariant()));
            existingNames.AddRange(topLevelNodes.Select(x => x.Name.ToUpperInvariant()));

            foreach (string tlgName in templateBook.OriginalSheets)
            {
                if (existingNames.Contains(tlgName.ToUpperInvariant()))
                {
                    problems.Add(new Problem(Severity.Info, tlgName, "The template book already contains a sheet called '" + tlgName + "', so the report or sheet called that will be built on a sheet named '" + tlgName + "_2' instead.", null));
                }
            }
            return problems;
        }

        private void removeBadActualsLinks(IProject diagram)
        {
            // Actuals links whose target has no parent are handled here. If the formula still
            // names the target, the target is added to this diagram's nodes and moved to
            // Unallocated. Otherwise the link is dropped. The list is materialised
            // because both branches change the state the Where clause reads.
            IEnumerable<IEquationNode> equationsWithGarbageLinks = diagram.EquationNodes().Where(x => x.Actuals != null && x.Actuals.Parent == null).ToList();
            foreach (IEquationNode equationNode in equationsWithGarbageLinks)
            {
                // A target still named in the formula is kept and rehomed rather than unlinked.
                if (formulaContainsRefTo(equationNode, equationNode.Actuals))
                {
                    diagram.Nodes.Add(equationNode.Actuals);
                    equationNode.Actuals.MoveToGroup(diagram.UnallocatedGroup);
                    continue;
                }
                equationNode.Actuals = null;
            }
        }

        /// <summary>
        /// Plain substring test of the target's formula-format name against the stored formula. A
        /// null or empty formula never counts as a reference.
        /// </summary>
        private static bool formulaContainsRefTo(IEquationNode item, IEquationNode actuals)
        {
            string originalFormula = item.EquationOBXInternal;
            if (string.IsNullOrEmpty(originalFormula))
            {
                return false;
            }
            return originalFormula.Contains(actuals.VarNameInEquationFormat);
        }

        /// <summary>
        /// Reports whose Parent is a different object (reference comparison on the interface) are
        /// forced onto this diagram. Reports already pointing at it are left alone.
        /// </summary>
        private static void checkReportsOnRightDiagram(IProject diagram, ObservableCollection<IReport> reports)
        {
            foreach (IReport report in reports)
            {
                if (report.Parent != diagram)
                {
                    report.ForceParent(diagram);
                }
            }
        }

        /// <summary>
        /// The three calls run in this order so each later Move only shifts nodes to the right of
        /// the slots already filled. Top level [A, Inputs, B, Unallocated, Time] becomes
        /// [Unallocated, A, Inputs, B, Time], then [Unallocated, Inputs, A, B, Time], then
        /// [Unallocated, Inputs, Time, A, B].
        /// </summary>
        private static void moveBuiltInTLGsToLeft(IProject diagram)
        {
            if (diagram.TopLevelNodes == null || !diagram.TopLevelNodes.Any())
            {
                return;
            }
            moveBuiltInGroupIfNecessaryAndMergeDuplicates(diagram, x => x.IsUnallocatedGroup, y => NodeFactory.Instance.UnallocatedGroupNode(y), 0);
            moveBuiltInGroupIfNecessaryAndMergeDuplicates(diagram, x => x.IsInputsGroup, y => NodeFactory.Instance.InputGroupNode(y),1);
            moveBuiltInGroupIfNecessaryAndMergeDuplicates(diagram, x => x.IsTimeAndFlagsGroup, y => NodeFactory.Instance.FactorsGroupNode(y), 2);
        }

        /// <summary>
        /// The search runs over all of proj.Nodes, not just the top level, so a built-in group that
        /// has fallen off the top level is found and inserted at correctIndex. When there are two
        /// or more matching groups, a single new group from tlgMaker replaces them. The query stays
        /// deferred, so it reflects nodes removed during merging.
        /// </summary>
        private static void moveBuiltInGroupIfNecessaryAndMergeDuplicates(IProject proj, Func<IGroupNode, bool> fIdentifyGroup, Func<IProject, IGroupNode> tlgMaker, int correctIndex)
        {
            IEnumerable<IGroupNode> groupsOfThisType = proj.Nodes.OfType<IGroupNode>().Where(x => fIdentifyGroup(x));
            if (!groupsOfThisType.Any())
            {
                return;
            }
            IGroupNode tlg;
            if (groupsOfThisType.Count() > 1)
            {
                tlg = mergeBuiltInTLGs(tlgMaker, groupsOfThisType, proj);
            }
            else
            {
                tlg = groupsOfThisType.First();
            }

            ObservableCollection<INode> topLevelNodes = proj.TopLevelNodes;
            if (!topLevelNodes.Contains(tlg))
            {
                topLevelNodes.Insert(correctIndex, tlg);
            }
            else
            {
                int currentIndex = proj.TopLevelNodes.IndexOf(tlg);
                if (currentIndex != correctIndex)
                {
                    topLevelNodes.Move(currentIndex, correctIndex);
                }
            }
        }

        /// <summary>
        /// The list is re-evaluated on each pass. Only groups that contain no other group from the
        /// list are emptied and removed, so nested duplicates go innermost first. If Inputs group A
        /// holds Inputs group B, the first pass handles B only, and A is handled once B has left
        /// A's children and proj.Nodes. When groupList is the caller's deferred query over
        /// proj.Nodes, removed groups drop out of it, which lets the loop end. The merged group
        /// itself is always skipped.
        /// </summary>
        private static IGroupNode mergeBuiltInTLGs(Func<IProject, IGroupNode> tlgMaker,
            IEnumerable<IGroupNode> groupList, IProject proj)
        {
            IGroupNode merged = tlgMaker(proj);
            ObservableCollection<INode> topLevelNodes = proj.TopLevelNodes;

            List<IGroupNode> stillToBeDone;
            do
            {
                stillToBeDone = groupList.Where(x => !containsAnotherGroupMember(x, groupList)
                    && !x.Equals(merged)).ToList();
                foreach (IGroupNode group in stillToBeDone)
                {
                    if (group.HasChildren)
                    {
                        // Copied first so the loop does not depend on changes MoveToGroup may make
                        // to Children.
                        foreach (INode child in group.Children.ToList())
                        {
                            child.MoveToGroup(merged);
                        }
                    }
                    if (topLevelNodes.Contains(group))
                    {
                        topLevelNodes.Remove(group);
                    }

                    proj.Nodes.Remove(group);
                    // Also detaches the group from its enclosing group, which is what lets an
                    // outer duplicate stop counting as containing it on the next pass.
                    group.Group?.Children.Remove(group);
                }
            } while (stillToBeDone.Any());
            return merged;
        }

        private static bool containsAnotherGroupMember(IGroupNode x, IEnumerable<IGroupNode> groupList)
        {
            foreach (IGroupNode possibleContained in groupList)
            {
                if (aContainsB(x, possibleContained))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Depth-first search through child groups. Direct children are checked first, then each
        /// child that is itself a group is searched recursively. A group with no children contains
        /// nothing.
        /// </summary>
        private static bool aContainsB(IGroupNode a, IGroupNode b)
        {
            if (!a.Children.Any())
            {
                return false;
            }
            if (a.Children.Contains(b))
            {
                return true;
            }
            foreach (IGroupNode child in a.Children.OfType<IGroupNode>())
            {
                if (aContainsB(child, b))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Each stock's formula is parsed for its opening balance. Unparseable formulas are
        /// skipped. When variable names are found, any function other than BEG or PREVIOUSVALUE
        /// gives a warning naming the first such function. Otherwise the opening link is re-pointed
        /// to the first named variable unless it already names one of them. Variables ["Opening"]
        /// with functions ["BEG"] links the node called Opening. A formula with no variable names
        /// clears the link.
        /// </summary>
        private static List<IProblem> updateInitialBalancesIfNeeded(IProject diagram)
        {
            List<IProblem> problems = new List<IProblem>();
            foreach (IStockNode stock in diagram.Nodes.OfType<IStockNode>().ToList())
            {
                OpeningBalanceDetails balanceDetails = StockEquationHandler.GetBalanceNameFromStockFormula(stock);

                if (!balanceDetails.Valid)
                {
                    continue;
                }
                if (balanceDetails.VariableNames.Any())
                {
                    IEnumerable<string> illegalFunctions =
                        balanceDetails.Functions.Where(x => x != "BEG" && x != "PREVIOUSVALUE");
                    if (illegalFunctions.Any())
                    {
                        problems.Add(new Problem(Severity.Warning, stock,
                            "The opening or actuals for a corkscrew must be just the name of another calculation or input, and not include functions such as " + illegalFunctions.First(), null));
                    }
                    else if (stock.InitialOpeningVariable == null || !balanceDetails.VariableNames.Contains(stock.InitialOpeningVariable.Name))
                    {
                        stock.InitialOpeningVariable = diagram.FindEqnNodeByName(balanceDetails.VariableNames.First(), false);
                    }
                    continue;
                }
                if (stock.InitialOpeningVariable != null)
                {
                    stock.InitialOpeningVariable = null;
                }
            }
            return problems;
        }

        /// <summary>
        /// For v411, we want to prevent there being nodes at the top level listed in the diagram's collection, 
        /// which have a non-null Group property
        /// </summary>
        private static void checkTLGsAreReallyTLGs(IProject diagram)
        {
            // Materialised so the removals below do not modify the observable collection while it
            // is being enumerated.
            List<INode> nodesWithGroupsStillSetToSomething = diagram.TopLevelNodes.Where(x => x.Group != null).ToList();
            if (nodesWithGroupsStillSetToSomething.Any())
            {
                foreach (INode node in nodesWithGroupsStillSetToSomething)
                {
                    diagram.TopLevelNodes.Remove(node);
                }
            }
        }

        /// <summary>
        /// Top-level nodes with no Parent are first added to Nodes. Every parentless group in Nodes
        /// is then appended to the top level, except empty built-in checks or alerts groups, which
        /// are deleted instead. Finally the unallocated, inputs and factors groups are put back
        /// into Nodes when they exist but are missing.
        /// </summary>
        private static void relinkFloatingTLGs(IProject project)
        {
            if (project.TopLevelNodes == null)
            {
                return;
            }
            foreach (INode node in project.TopLevelNodes.Where(x => x.Parent == null).ToList())
            {
                project.Nodes.Add(node);
            }
            // Materialised because project.Delete and the additions change the collections being
            // filtered.
            foreach (IGroupNode group in project.Nodes.OfType<IGroupNode>().Where(x => x.Parent == null).ToList())
            {
                if (group.IsBuiltIn)
                {
                    if (group.IsChecksGroup || group.IsAlertsGroup)
                    {
                        if (!group.HasChildren)
                        {
                            project.Delete(group);
                            continue;
                        }
                    }
                }
                project.TopLevelNodes.Add(group);
            }
            if (project.UnallocatedGroup != null && !project.Nodes.Contains(project.UnallocatedGroup))
            {
                project.Nodes.Add(project.UnallocatedGroup);
            }
            if (project.InputsGroup != null && !project.Nodes.Contains(project.InputsGroup))
            {
                project.Nodes.Add(project.InputsGroup);
            }
            if (project.FactorsGroup != null &&
                !project.Nodes.Contains(project.FactorsGroup))
            {
                project.Nodes.Add(project.FactorsGroup);
            }
        }

        /// <summary>
        /// More precedents than variables in the formula means surplus links. A formula using 2
        /// variables with 3 incoming links has all of them removed, and the node is then passed to
        /// EquationConsistentWithDiagram. A null variable list counts as 0, so any precedent
        /// triggers this.
        /// </summary>
        private void removeDuplicateLinks(IProject diagram)
        {
            foreach (IEquationNode node in diagram.EquationNodes().ToList())
            {
                List<IEquationNode> incomingLinks = node.Precedents;
                int variableCount = node.VariablesUsedInEquation?.Count ?? 0;

                if (incomingLinks.Count > variableCount)
                {
                    node.RemoveAllIncomingLinks();
                    EquationConsistentWithDiagram(node);
                }
            }
        }

        /// <summary>
        /// Returns an empty list for null input. A sheet name that is too long gets only the length
        /// message, because the continue skips the general validity check and so avoids two
        /// warnings for one sheet.
        /// </summary>
        private static IEnumerable<IProblem> invalidSheetNames(
            IEnumerable<IGroupNode> sheets)
        {
            if (sheets == null)
            {
                return new List<IProblem>();
            }
            List<IProblem> problems = new List<IProblem>();
            foreach (IGroupNode sheet in sheets)
            {
                if (ReportBase.NameIsTooLong(sheet.Name))
                {
                    problems.Add(new Problem(Severity.Warning, sheet, sheet.Name + " is not a valid worksheet name in Excel. Sheet names must be between 1 and 31 characters long. The word 'History' is also not allowed.", null));
                    continue;
                }                
                if (!ReportBase.IsValidName(sheet.Name))
                {
                    problems.Add(new Problem(Severity.Warning, sheet,
                        UserChoices.UserText(UserMessageType.SheetNameNotValid, sheet.Name), null));
                }
            }
            return problems;
        }

        /// <summary>
        /// Unlike sheets, a report gets one combined message for either failure, and the problem's
        /// subject is the title string rather than the report object.
        /// </summary>
        private static IEnumerable<IProblem> invalidReportNames(
            ObservableCollection<IReport> reports)
        {
            if (reports == null)
            {
                return new List<IProblem>();
            }
            List<IProblem> problems = new List<IProblem>();
            foreach (IReport report in reports)
            {
                if (ReportBase.NameIsTooLong(report.Title) || !ReportBase.IsValidName(report.Title))
                {
                    problems.Add(new Problem(Severity.Warning, report.Title,
                        report.Title + " is not a valid worksheet name in Excel. Sheet names must be between 1 and 31 characters long, may not start or end with a single quote (') character, and may not contain any of the following characters:[ ] * / : ? or \\ . \n The word 'History' is also not allowed.", null));
                }
            }

            return problems;
        }

        /// <summary>
        /// Stops at the first missing sheet, checking inputs before time, so at most one problem is
        /// returned. The inputs group comes from the project property and the time-and-flags group
        /// from the top-level groups. Missing Model Constants or Headers sections are created
        /// silently, and a matching group anywhere in Nodes is enough to prevent that.
        /// </summary>
        private static IEnumerable<IProblem> modelConstantsEtcExist(IProject diagram)
        {
            List<IProblem> problems = new List<IProblem>();
            IGroupNode inputsGroup = diagram.InputsGroup;

            IGroupNode timeAndFlagsGroup = diagram.TopLevelGroups.Where(x => x.IsTimeAndFlagsGroup).FirstOrDefault();
            if (inputsGroup == null)
            {
                problems.Add(new Problem(Severity.Warning, "Inputs", "The model does not contain an Inputs sheet.", null));
                return problems;
            }
            if (timeAndFlagsGroup == null)
            {
                problems.Add(new Problem(Severity.Warning, "Time", "The model does not contain a Time sheet.", null));
                return problems;
            }
            IGroupNode modelConstantsGroup = diagram.Nodes.OfType<IGroupNode>().Where(x => x.IsModelConstantsGroup).FirstOrDefault();
            IGroupNode headerGroup = diagram.Nodes.OfType<IGroupNode>().Where(x => x.IsHeaderGroup).FirstOrDefault();
            if (modelConstantsGroup == null)
            {
                addSubGroup(inputsGroup, "Model Constants");
            }
            if (headerGroup == null)
            {
                addSubGroup(timeAndFlagsGroup, "Headers");
            }
            return problems;
        }

        /// <summary>
        /// The new group is created against the parent group's project and then moved under the
        /// parent group with the given name.
        /// </summary>
        private static IGroupNode addSubGroup(IGroupNode parentGroup, string sectionName)
        {
            IGroupNode modelConstantsGroup = NodeFactory.Instance.GroupNode(parentGroup.Parent);
            modelConstantsGroup.Name = sectionName;
            modelConstantsGroup.MoveToGroup(parentGroup);
            return modelConstantsGroup;
        }

        /// <summary>
        /// Only the first case-insensitive "BEG(" in each formula is examined. The first ")", "["
        /// and "]" after it must all be found, with the bracket after both square brackets. For
        /// "BEG([Sales])+1" the positions are 0, 4, 10 and 11, giving the name "Sales". If "Sales"
        /// exists and is not a stock, the formula is rewritten to use the previous value when
        /// alerts are suppressed or the node is a balance but not a corkscrew. Otherwise a warning
        /// is added. Unknown names are ignored.
        /// </summary>
        private static IEnumerable<IProblem> checkForBEGAppliedToNonBalances(IProject proj)
        {
            List<IProblem> problems = new List<IProblem>();
            List<IEquationNode> nodes = proj.EquationNodes().Where(x => !string.IsNullOrEmpty(x.EquationOBXInternal)).ToList();
            string searchString = "BEG" + "(";
            foreach (IEquationNode node in nodes)
            {
                string formula = node.EquationOBXInternal;
                int beginStart = formula.IndexOf(searchString, StringComparison.InvariantCultureIgnoreCase);
                if (beginStart >= 0)
                {
                    int rightBracket = formula.IndexOf(")", beginStart);
                    int leftSquare = formula.IndexOf("[", beginStart);
                    int rightSquare = formula.IndexOf("]", beginStart);
                    if (rightBracket >= leftSquare && rightBracket >= rightSquare && leftSquare >= 0 && rightSquare >= 0)
                    {
                        string refdEqnName = formula.Substring(leftSquare + 1, rightSquare - leftSquare - 1);
                        IEquationNode refdEqn = proj.FindEqnNodeByName(refdEqnName, false);
                        if (refdEqn != null && !(refdEqn is IStockNode))
                        {
                            if (UIGlobals.SuppressAlerts || node.IsBalanceButNotCorkscrew)
                            {
                                node.EquationOBXInternal = StockEquationHandler.ReplaceBEGWithPreviousValue(node.EquationOBXInternal, refdEqnName);
                            }
                            else
                            {
                                problems.Add(new Problem(Severity.Warning, node, "'" + node.Name + "' contains a reference to the opening balance of '" + refdEqn.Name
                                    + "' but '" + refdEqn.Name + "' is not a corkscrew.\r\n"
                                    + "\rDid you mean to use the PREVIOUSVALUE function instead of BEG?", null));
                            }
                        }
                    }
                }
            }
            return problems;
        }


        /// <summary>
        /// Duplicates are removed in place on each dimensioned equation node's own dimension
        /// collection.
        /// </summary>
        private static void checkForDuplicateDimensions(IProject diagram)
        {
            IEnumerable<IEquationNode> nodesWithDimensions = diagram.EquationNodes().Where(x => x.HasDimensions).ToList();
            foreach (IEquationNode node in nodesWithDimensions)
            {
                node.Dimensions.RemoveDuplicates();
            }
        }

        /// <summary>
        /// Report-line nodes whose Parent is not this diagram are re-parented, placed in a group
        /// and added to Nodes if they are absent. The lookups group is the first top-level node
        /// whose name starts with "Report l", matched case-sensitively. It is found once per
        /// affected report and is null if absent or not a group.
        /// </summary>
        private static void checkForReportLinesWithSchematicNodesWithNoParent(IProject diagram)
        {
            if (diagram.Reports == null)
            {
                return;
            }
            foreach (IReport report in diagram.Reports)
            {
                List<IReportLine> orphans = report.ReportLines.Where(x => x.AssociatedSchematicNode != null && x.AssociatedSchematicNode.Parent != diagram).ToList();
                if (orphans.Any())
                {
                    IGroupNode reportLookupsTLG = diagram.TopLevelNodes
                        .Where(x => x.Name.StartsWith("Report l")).FirstOrDefault() as IGroupNode;
                    foreach (IReportLine orphan in orphans)
                    {
                        orphan.AssociatedSchematicNode.Parent = diagram;
                        moveToAppropriateGroup(orphan.AssociatedSchematicNode, reportLookupsTLG, diagram.UnallocatedGroup, orphan.ParentReport);
                        if (!diagram.Nodes.Contains(orphan.AssociatedSchematicNode))
                        {
                            diagram.Nodes.Add( orphan.AssociatedSchematicNode);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Formulas starting with "LOOKUP" (case-sensitive) go to the lookups group when it exists.
        /// Every other node, including one with an empty formula, goes to the unallocated group.
        /// </summary>
        private static void moveToAppropriateGroup(IEquationNode node,  IGroupNode reportLookupsTLG, IGroupNode unallocatedGroup, IReport parentReport)
        {
            if (!string.IsNullOrEmpty(node.EquationOBXInternal) && node.EquationOBXInternal.StartsWith("LOOKUP")
                && reportLookupsTLG != null)
            {
                node.MoveToGroup(reportLookupsTLG);
            }
            else
            {
                node.MoveToGroup(unallocatedGroup);
            }
        }

        /// <summary>
        /// If the balance depends on multiple flags, then there is a small chance that this would work fine.
        /// However, if the flags are in one claim, eg +100 and -100 (net subsidy claim), and a balance depends
        /// on both, we will always miss month 0. So we prevent it entirely. 
        /// </summary>
        private static List<IProblem> checkBalancesForTooManyFlags(IProject diagram)
        {
            // Balances but not corkscrews are exempt. Only the first offending stock is reported,
            // so at most one warning comes back however many balances fail.
            IEnumerable<IStockNode> problemBalances = diagram.Nodes.OfType<IStockNode>()
                .Where(x => !x.IsBalanceButNotCorkscrew && hasMultipleFlagPrecedents(x));
            if (problemBalances.Any())
            {
                return new List<IProblem>() { new Problem(Severity.Warning, problemBalances.First(), "A balance should only depend on a single flag", null) };
            }
            return new List<IProblem>();
        }

        /// <summary>
        /// Counts precedents flagged IsFlag. Exactly one flag, or none, passes, and a stock with no
        /// precedents never fails.
        /// </summary>
        private static bool hasMultipleFlagPrecedents(IStockNode x)
        {
            if (x.HasPrecedents)
            {
                IEnumerable<IEquationNode> flagPredecessors = x.Precedents.Where(y => y.IsFlag);
                return flagPredecessors.Count() > 1;
            }
            return false;
        }

        /// <summary>
        /// Within optimisation groups, nodes with precedents are treated as copy items and nodes
        /// without as paste items. Both lists are sorted by name and paired by index. With equal
        /// counts, "Rate_copy" and "Rate_paste" both trim to "Rate" and go to ensureSameDims. A
        /// name mismatch gives a warning for that pair instead. Unequal counts are handed to
        /// differentNumberOfCopyPasteVars.
        /// </summary>
        private static IEnumerable<IProblem> checkCopyPasteBlocksHaveSameDimensionsAndNoOfVars(IProject diagram)
        {
            IEnumerable<IEquationNode> nodesInAnOptimisationGroup = diagram.EquationNodes().Where(x => x.Group != null && x.Group.IsOptimisationGroup);
            if (!nodesInAnOptimisationGroup.Any())
            {
                return new List<IProblem>();
            }
            List<IEquationNode> copyNodes = nodesInAnOptimisationGroup.Where(x => x.HasPrecedents).OrderBy(x => x.Name).ToList();
            List<IEquationNode> pasteNodes = nodesInAnOptimisationGroup.Where(x => !x.HasPrecedents).OrderBy(x => x.Name).ToList();
            if (copyNodes.Count != pasteNodes.Count)
            {
                return differentNumberOfCopyPasteVars(copyNodes, pasteNodes);
            }
            List<IProblem> problems = new List<IProblem>();
            for (int i = 0; i < copyNodes.Count; i++)
            {
                string copyNodeName = trimCopySuffix(copyNodes[i].Name);
                string pasteNodeName = trimPasteSuffix(pasteNodes[i].Name);
                if (copyNodeName != pasteNodeName)
                {
                    problems.Add(new Problem(Severity.Warning, copyNodes[i], "In the optimisation block, the copy and paste items must have the same names (except for the copy/ paste suffix). The names don't match for " + copyNodeName, null));
                }
                else
                {
                    ensureSameDims(copyNodes[i], pasteNodes[i]);
                }
            }
            return problems;
        }

        private static string trimCopySuffix(string fullName)
        {
            // Only the length of "_copy" (5 characters) is cut, and the suffix text is not
            // checked. "Rate_copy" becomes "Rate". A name shorter than 5 characters is kept whole.
            return fullName.Length < "_copy".Length ? fullName : fullName.Substring(0, fullName.Length - "_copy".Length);
        }

        /// <summary>
        /// Cuts the length of "_paste" (6 characters) without checking the text, so "Rate_paste"
        /// becomes "Rate". A name shorter than 6 characters is kept whole.
        /// </summary>
        private static string trimPasteSuffix(string fullName)
        {
            return fullName.Length < "_paste".Length ? fullName : fullName.Substring(0, fullName.Length - "_paste".Length);
        }
    }
}

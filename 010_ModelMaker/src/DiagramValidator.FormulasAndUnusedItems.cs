/*
 * Validates a project's formulas against its diagram and cleans up unused items. Formula text goes
 * through staticValidateNode, which first reconciles the diagram links through
 * EquationConsistentWithDiagram, then either stores a date input as a day number or converts the
 * text to the internal culture, parses it, checks function argument counts and corrects name case
 * through EquationCaseCorrector. isUsed decides whether a node earns its place, and that result
 * drives both the interactive unused-item dialog and the bulk removal of unused formulas and empty
 * groups. breakCircularRefAt splits a node into an optimisation pair and relies on the same
 * consistency and grouping helpers. The static _autoDeleteAdditionalLinks and _autoAddMissing
 * flags are shared by every caller, while _ignoreAllUnused belongs to one validator instance.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Microsoft.VisualBasic;
using ModelMaker.Units;
using ModelMaker.UI_Interfaces.UserMessages;
using FenbeRo;
using ModelMaker.Undo;
using UIGlobalsBase;
using UINext.Views;


namespace ModelMaker
{
    public partial class DiagramValidator : IDiagramValidator
    {

        private partial class EquationCaseCorrector
        {
            /// <summary>
            /// Parsed formula whose tokens are rebuilt with corrected capitalisation.
            /// </summary>
            private Parser.ParseTree _myTree;
            /// <summary>
            /// Equation nodes of the project, used to match names in the formula; an empty list
            /// when no project is given.
            /// </summary>
            private List<IEquationNode> _diagEqnNodes;

            /// <summary>
            /// The project's nodes are copied into a list when the corrector is created, so nodes
            /// added to the project afterwards are not matched.
            /// </summary>
            public EquationCaseCorrector(Parser.ParseTree pTree, IProject pDiag)
            {
                _myTree = pTree;
                _diagEqnNodes = pDiag?.EquationNodes().ToList() ?? new List<IEquationNode>();
            }

            /// <summary>
            /// Rebuilds the whole tree's text, starting at the root, against the node list taken in
            /// the constructor.
            /// </summary>
            public string CorrectedCapitalisation(bool addSpaces)
            {
                return correctCapOfSubTree(_myTree, _diagEqnNodes, addSpaces);
            }

            /// <summary>
            /// Puts the whitespace that tokenWhiteSpace reports for the node before the token text,
            /// so a rebuilt formula keeps its original spacing.
            /// </summary>
            private static string tokenWithSkippedWhiteSpace(Parser.ParseNode pNode)
            {
                return tokenWhiteSpace(pNode) + pNode.Token.Text;
            }
        }

        /// <summary>
        /// Breaks a cycle in two splits. The original node becomes "intermediate" with formula "0",
        /// so it no longer references anything. Its first split copy becomes the optimisation
        /// partner. A second split of that copy becomes newNode, which takes back the original name
        /// and group. newNode's report lines are replaced by the original node's report lines. The
        /// two halves of the pair point at each other through OptimisationNodePair.
        /// </summary>
        internal static void breakCircularRefAt(IEquationNode pWhereToBreak, Func<IEquationNode, IEquationNode> splitNodeFunc)
        {
            IEquationNode newNode;
            IProject diag = pWhereToBreak.Parent;

            //Report lines
            List<IReportLine> reportLinesToApply = new List<IReportLine>();
            // The report lines are copied into a separate list before any split, because newNode's
            // own lines are cleared near the end; a null collection means there is nothing to
            // transfer.
            if (pWhereToBreak.ReportLines != null)
            {
                foreach (var rpt in pWhereToBreak.ReportLines)
                {
                    reportLinesToApply.Add(rpt);
                }
            }

            // The group is read now because moveAllOptimisationNodesToOptGroup can move nodes
            // later, and newNode is returned to this group at the end.
            var originalRefGroup = pWhereToBreak.Group;

            // The name is captured before splitting, since the split nodes are renamed through
            // UpdateNames before newNode takes this name back.
            var originalName = pWhereToBreak.Name;
            IEquationNode intermediateOptNode = splitNodeFunc(pWhereToBreak);
            IEquationNode intermediate = pWhereToBreak;
            // A constant formula on the original node is what cuts the circular reference at this
            // point.
            intermediate.EquationOBXInternal = "0";
            // The second split starts from the optimisation partner, not from the original node.
            newNode = splitNodeFunc(intermediateOptNode);


            //Re-name things to keep math working correctly
            newNode.AssociatedOptimisationNodes = new AssociatedOptimisationNodes(intermediateOptNode, intermediate);
            // Names for the pair are derived from the original name before newNode reclaims that
            // name.
            newNode.AssociatedOptimisationNodes.UpdateNames(originalName);

            // The pair is linked in both directions; moveAllOptimisationNodesToOptGroup follows
            // this link to keep partners in the historics group together.
            intermediateOptNode.OptimisationNodePair = intermediate;
            intermediate.OptimisationNodePair = intermediateOptNode;
            newNode.Name = originalName;
            // The partner's formula becomes a plain reference to newNode, written in the internal
            // variable-name format.
            intermediateOptNode.EquationOBXInternal = NodeFactory.Instance.varNameInternalFormat(newNode.Name);

            // Each of the three nodes is reconciled with the default static flags, so unless those
            // flags have been changed, links are added or removed without prompting.
            EquationConsistentWithDiagram(newNode);
            EquationConsistentWithDiagram(intermediateOptNode);
            EquationConsistentWithDiagram(intermediate);

            // Splitting can leave repeated dimension entries on the two optimisation nodes.
            removeDuplicateDimensions(intermediateOptNode);
            removeDuplicateDimensions(intermediate);

            //Put all in the right group
            moveAllOptimisationNodesToOptGroup(diag);

            //Finally, set the right group for the primary portion of the solution
            newNode.MoveToGroup(originalRefGroup);

            //Transfer Reports
            newNode.ReportLines.Clear();
            // Each line is re-pointed at newNode before being added directly to its collection.
            foreach (var r in reportLinesToApply)
            {
                r.AssociatedSchematicNode = newNode;
                newNode.ReportLines.Add(r);   //instead of using LinkNode()
            }
        }

        /// <summary>
        /// Creates the optimisation group if the project lacks one. It then moves the partner of
        /// any optimisation node that sits in a historics section into the historics group.
        /// Finally, it moves every optimisation node whose top-level group is not the optimisation
        /// group into that group.
        /// </summary>
        private static void moveAllOptimisationNodesToOptGroup(IProject diag)
        {
            var optGroup = diag.OptimisationGroup;
            if (optGroup == null)
            {
                // The group is created on demand and then read back from the project.
                diag.MakeOptimisationGroupIfNeeded();
                optGroup = diag.OptimisationGroup;
            }
            var histGroup = diag.HistoricsGroup;
            var allOptNodes = diag.EquationNodes().Where(x => x.IsOptimisationNode).ToList();
            var nodesInHistoricsGroup = allOptNodes.Where(x => x.Group != null && x.Group.IsHistoricsSection == true).ToList();
            foreach (var item in nodesInHistoricsGroup)
            {
                var NodePair = item.OptimisationNodePair;
                if (NodePair != null && !NodePair.Group.IsHistoricsSection)
                {
                    NodePair.MoveToGroup(histGroup);
                }
            }
            foreach (var item in allOptNodes)
            {
                // The comparison is against the ultimate parent, so a node already inside a
                // subgroup of the optimisation group stays where it is.
                if (item.Group.UltimateParentGroup != optGroup)
                {
                    item.MoveToGroup(optGroup);
                }
            }
        }

        private static void removeDuplicateDimensions(IEquationNode pNode)
        {
            // Nodes without dimensions are left untouched.
            if (!pNode.HasDimensions)
            {
                return;
            }
            pNode.Dimensions.RemoveDuplicates();
        }

        /// <summary>
        /// A node counts as used if it is a report line item, check, alert, flag or header, or if
        /// it has dependents, is the built-in time node, or sits under the optimisation group. An
        /// opening balance that is not already used by one of these tests counts only when some
        /// stock names it as InitialOpeningVariable. A balance counts when another formula
        /// references it by name.
        /// </summary>
        private static bool isUsed(IEquationNode pNode)
        {
            if (pNode.IsReportLineItem || (pNode.IsCheck)
                || (pNode.IsAlert) || (pNode.IsFlag) || (pNode.IsHeader)
                    || (pNode.HasDependents) || (pNode.IsBuiltInTimeNode)
                        || ((pNode.UltimateParentGroup != null)
                            && (pNode.UltimateParentGroup.IsOptimisationGroup)))
            {
                return true;
            }
            if (pNode.IsOpeningBalance)
            {
                // Returns directly, so an opening balance never reaches the balance test below.
                return stockExistsThatUsesOpening(pNode);
            }
            if (pNode.IsBalance && anyFormulasUseOpening(pNode))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// The explicit interface members forward to the static overloads, so interface callers get
        /// the default auto-correct flags.
        /// </summary>
        bool IDiagramValidator.EquationConsistentWithDiagram(IEquationNode node)
        {
            return EquationConsistentWithDiagram(node);
        }

        bool IDiagramValidator.EquationConsistentWithDiagram(IEquationNode node, string eqnText)
        {
            return EquationConsistentWithDiagram(node, eqnText);
        }

        /// <summary>
        /// Returns true when validation may go on. The checks run in a fixed order. The
        /// instance-wide ignore flag comes first, then the used test. After that, an unused node
        /// returns false under SuppressAutoFix, or true under SuppressAlerts. A stored "ignore"
        /// choice also returns true. Only if none of these apply is the dialog shown.
        /// </summary>
        private bool testUsedOrReportLineOrHeaderOrCheck(IEquationNode pNode, IProject diag)
        {
            if (pNode == null)
            {
                throw new ArgumentNullException("pNode");
            }
            if (_ignoreAllUnused)
            {
                return true;
            }
            if (!isUsed(pNode))
            {
                if (UIGlobals.SuppressAutoFix)
                { //cancelled upgrade from OBXFile1 - user doesn't need to know this here, since here it's only used for numbers and text
                    return false; ;
                }
                if (UIGlobals.SuppressAlerts)
                { //mvg link check form
                    return true;
                }
                // The value 2 is the same one stored by the IgnoreAllInModel choice below, so once
                // the user picks it the dialog no longer appears for this project.
                if (diag.MessagesChoice(UserMessageType.UnusedItems.ToString()) == 2)
                { //ignore
                    return true;
                }
                return askAboutUnusedItem(pNode, diag);
            }
            return true;
        }

        /// <summary>
        /// The unused-item dialog (WPF), in a method of its own so that the check above runs where WPF
        /// is missing (Mono) when alerts are suppressed.
        /// </summary>
        private bool askAboutUnusedItem(IEquationNode pNode, IProject diag)
        {
            // Only a dialog result of true acts on the user's choice. A closed or cancelled
            // dialog, or the Unknown choice, returns false. The other choices return true after
            // their action.
            UnusedItemForm uiHandler = new UnusedItemForm(pNode, diag);
            bool? dr = uiHandler.ShowDialog();
            if (dr == true)
            {
                switch (uiHandler.UserChoice)
                {
                    case UnusedButtonPressed.AddToReport:
                        addToReport(pNode, uiHandler.ReportToAddTo);
                        break;
                    case UnusedButtonPressed.Delete:
                        removeUnusedNode(pNode);
                        break;
                    case UnusedButtonPressed.Unknown:
                        return false;
                    case UnusedButtonPressed.Ignore:
                        break;
                    case UnusedButtonPressed.IgnoreAllForNow:
                        // Applies only to this validator instance, unlike the next case, which
                        // also stores the choice in the project.
                        _ignoreAllUnused = true;
                        break;
                    case UnusedButtonPressed.IgnoreAllInModel:
                        _ignoreAllUnused = true;
                        diag.SetMessagesChoice(UserMessageType.UnusedItems.ToString(), 2);
                        break;
                    default:
                        // An unrecognised choice is logged before the exception is thrown.
                        Telemetry.SubmitIssue("Unknown choice of action " + uiHandler.UserChoice.ToString(), pNode);
                        throw new InvalidOperationException();
                }
            }
            else
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// One pass removes unused formulas and then empty groups. Removing nodes can empty further
        /// groups, or can leave other nodes with no dependents. With iterate set, the method
        /// recurses until a pass deletes nothing, and the returned list gathers the items from
        /// every pass. For example, if A is used only by B and B is unused, the first pass removes
        /// B; if that leaves A with no dependents, the next pass removes A.
        /// </summary>
        public static List<INode> removeUnusedFormulasOrBlankGroups(IProject diagram, bool iterate)
        {
            List<INode> deletedItems = new List<INode>();
            List<IEquationNode> deletedFormulaNodes = removeUnusedFormulas(diagram);
            List<IGroupNode> deletedGroupNodes = removeEmptyGroups(diagram);
            deletedItems.AddRange(deletedFormulaNodes);
            deletedItems.AddRange(deletedGroupNodes);
            if (iterate)
            {
                if (deletedFormulaNodes.Any() || deletedGroupNodes.Any())
                { //then maybe another order has become unused
                    deletedItems.AddRange(removeUnusedFormulasOrBlankGroups(diagram, true));
                }
            }
            return deletedItems;
        }

        private static List<IEquationNode> removeUnusedFormulas(IProject diagram)
        {
            // The list is built before any deletion, so the project's node collection is not
            // changed while the query is being enumerated.
            List<IEquationNode> toDelete = diagram.EquationNodes().Where(x => !isUsed(x)).ToList();
            foreach (var item in toDelete)
            {
                removeUnusedNode(item);
            }
            return toDelete;
        }

        private static List<IGroupNode> removeEmptyGroups(IProject diagram)
        {
            // Only groups with no children at all are removed in this pass; groups emptied by this
            // pass are caught by the next iteration.
            List<IGroupNode> toDelete = diagram.Nodes.OfType<IGroupNode>().Where(x => !x.HasChildren).ToList();
            foreach (var item in toDelete)
            {
                removeUnusedNode(item);
            }
            return toDelete;
        }

        /// <summary>
        /// Nodes with no parent diagram are skipped. The parent group is read before removal, and
        /// the child is taken out of it explicitly if RemoveNode left it there. A node with no
        /// parent group, such as a top-level group, has nothing to be taken out of.
        /// </summary>
        private static void removeUnusedNode(INode asNode)
        {
            // The parent is cast to the concrete Models.Project, so a parent of any other IProject
            // type throws InvalidCastException.
            Telemetry.SubmitLog("Trying to remove unused node " + asNode.Name);
            var curDiag = (Models.Project)asNode.Parent;
            if (curDiag != null)
            {
                var parentGroup = asNode.Group;
                curDiag.RemoveNode(asNode, true, true);
                if (parentGroup != null && parentGroup.Children.Contains(asNode))
                {
                    parentGroup.Children.Remove(asNode);
                }
            }
        }

        /// <summary>
        /// Looks for the node's name in its internal bracketed format as a plain substring of every
        /// other formula's internal text. Formulas of nodes with the same name, including the node
        /// itself, are ignored, with null names compared as empty.
        /// </summary>
        private static bool anyFormulasUseOpening(IEquationNode pNode)
        {
            IProject diag = pNode.Parent;
            var pNodeNameBrackets = VariableNode.varNameInternalFormat(pNode.Name);
            return diag.EquationNodes().Where(x => !String.IsNullOrEmpty(x.EquationOBXInternal) && (x.EquationOBXInternal).Contains(pNodeNameBrackets)).Any(tNode => (tNode.Name ?? "") != (pNode.Name ?? ""));
        }

        private static void addToReport(IEquationNode eqnNode, IReport reportToAddAutoCreatedTo)
        {
            // The node and the report are cast to their concrete types; the line is made visible
            // after being added to the report.
            ReportLine newLine = new ReportLine((VariableNode)eqnNode, (Report)reportToAddAutoCreatedTo);
            reportToAddAutoCreatedTo.AddLine(newLine);
            newLine.Visible = true;
        }

        private static bool stockExistsThatUsesOpening(IEquationNode pNode)
        {
            IProject diag = pNode.Parent;
            // Without a parent project there are no stocks to search, so the opening balance is
            // treated as unused.
            if (diag == null)
            {
                return false; //pasting partial OBX into existing
            }
            return diag.Nodes.OfType<IStockNode>().Any(x => x.InitialOpeningVariable == pNode);
        }

        /// <summary>
        /// Reports only the first offending name. Unused precedents are checked before missing
        /// ones, so at most one message is produced, and an empty string means no inconsistency is
        /// recorded.
        /// </summary>
        private static string reportEqnDiagInconsistencies(IEquationNode iNode)
        {
            if ((iNode.InPrecedentsButNotInEquation != null)
                    && (iNode.InPrecedentsButNotInEquation.Count > 0))
            {
                return "The formula for " + iNode.Name + " does not use all the precedents shown on the diagram, including "
                    + iNode.InPrecedentsButNotInEquation[0] + ". Please recheck.";
            }
            if ((iNode.InEquationButNotInPrecedents != null)
                    && (iNode.InEquationButNotInPrecedents.Count > 0))
            {
                return "Some variables used in the formula for " + iNode.Name +
                    ", including " + iNode.InEquationButNotInPrecedents[0] + ", are not shown as precedents on the diagram.";
            }
            return "";
        }

        /// <summary>
        /// Holds two distinct, non-null equation nodes; both null and identical references are
        /// rejected when the pair is built.
        /// </summary>
        private class EqnPair
        {
            internal readonly IEquationNode node1, node2;

            internal EqnPair(IEquationNode node1, IEquationNode node2)
            {
                this.node1 = node1 ?? throw new ArgumentNullException("node1");
                this.node2 = node2 ?? throw new ArgumentNullException("node2");
                if (node1 == node2)
                {
                    throw new ArgumentException("Can't have a pair of the same node");
                }
            }

            /// <summary>
            /// Names are compared after trimming and upper-casing with the invariant culture. For
            /// example, " Sales " and "sales" match, and an empty name matches a null, empty or
            /// whitespace-only name.
            /// </summary>
            public bool IsSameExceptLeadingTrailingWhiteSpace
            {
                get
                {
                    if (node1 == null || node2 == null)
                    {
                        return false;
                    }
                    var name1 = node1.Name;
                    var name2 = node2.Name;
                    if (string.IsNullOrEmpty(name1))
                    {
                        if (string.IsNullOrEmpty(name2))
                        {
                            return true;
                        }
                        else
                        {
                            return string.IsNullOrEmpty(name2.ToUpperInvariant().Trim());
                        }
                    }
                    return name1.ToUpperInvariant().Trim() == name2.ToUpperInvariant().Trim();
                }
            }

            /// <summary>
            /// Returns whatever message DoMerge writes into its ref parameter, or an empty string
            /// if it writes none.
            /// </summary>
            internal string Merge()
            {
                MergeHelper merger = new MergeHelper();
                string message = "";
                merger.DoMerge(node1, node2, ref message);
                return message;
            }
        }

        /// <summary>
        /// Units are upper-cased with the current culture, and " PER " becomes "/", so "kg per m"
        /// is stored as "KG/M". The result is valid if the formula parser accepts it without
        /// errors. It is then added to the project's unit names, and a Unit holding both the
        /// normalised and the original text is returned. On failure the user is alerted and null is
        /// returned.
        /// </summary>
        public IUnit ValidateUnitsNew(string newUnitText, IEquationNode tNode)
        {
            //change to uppercase, so all cases will match "Kg"
            String newUnitsText = newUnitText.ToUpper().Replace(" PER ", "/");
            if (ParserCache.ParserTreeFor(newUnitsText).Errors.Count == 0)
            {
                addUnitsToList(tNode.Parent, newUnitsText);
                return new Unit(newUnitsText, newUnitText);
            }
            Messaging.ShowAlert("That is not a valid unit.", MsgBoxStyle.Exclamation);
            return null;
        }

        private static void addUnitsToList(IProject pDiag, string unitsToAdd)
        {
            // Keeps the project's unit name list free of exact duplicates.
            if (!pDiag.UnitNamesInModel.Contains(unitsToAdd))
            {
                pDiag.UnitNamesInModel.Add(unitsToAdd);
            }
        }

        /// <summary>
        /// Validate a node's EquationOBXInternal and update it to its internal form
        /// </summary>
        /// <param name="tNode">The node</param>
        /// <returns>An indication if the EquationOBXInternal corresponds to a valid equation</returns>
        public static bool ValidateNode(IEquationNode tNode)
        {
            // Validates the node's own stored formula, with no alert, no added spaces and no
            // automatic creation of new variables.
            return staticValidateNode(tNode, tNode.EquationOBXInternal);
        }

        public bool ValidateNode(IEquationNode tNode, string eqn, bool showAlert, bool addSpacesInFormula, bool autoAddNewPrecedents)
        {
            return staticValidateNode(tNode, eqn, showAlert, addSpacesInFormula, autoAddNewPrecedents);
        }

        /// <summary>
        /// The steps run in order. A null node throws, and an empty formula clears the stored text
        /// and succeeds. Every leading '=' is removed. The diagram links are reconciled, with link
        /// deletion and addition forced on. A date input or placeholder is then stored as a day
        /// number. Anything else is parsed and stored in internal form. A plain number on a
        /// percent-unit node gets a "%" suffix.
        /// </summary>
        private static bool staticValidateNode(IEquationNode tNode, string eqn, 
            bool showAlert = false, bool addSpacesInFormula = false, bool autoAddNewPrecedents = false)
        {
            if (tNode is null)
            {
                throw new ArgumentNullException("tNode");
            }
            //If only change is to ModelLink formula, then we don't need to check again for formula
            if (String.IsNullOrEmpty(eqn))
            {
                // An empty formula is accepted as is, without touching the diagram links.
                tNode.EquationOBXInternal = "";
                return true;
            }

            eqn = eqn.TrimStart(new[] { '=' });

            //If any formulas are inconsistent due to a lack/overspec of links, OBXConvertor had turned off the checks
            //so this doesn't allow the upgrade to prevent the presentation
            if (!EquationConsistentWithDiagram(tNode,eqn,true,true,autoAddNewPrecedents))
            {
                return false;
            }

            if ((tNode.IsInput || tNode.IsPlaceholder) && tNode.IsDate)
            {
                if (DateTime.TryParse(eqn, CultureInfo.CurrentCulture, DateTimeStyles.None, out var date))
                {
                    // The OLE Automation date is truncated to whole days, so 1 January 2020 at any
                    // time is stored as "43831".
                    tNode.EquationOBXInternal = ((int)date.ToOADate()).ToString(CultureInfo.InvariantCulture);
                    return true;
                }
            }

            // Text that failed the date parse also falls through to the normal formula parse.
            String validatedEqn = privValidateEquationAndConvertToInternal(eqn, tNode.Parent, addSpacesInFormula);
            if (string.IsNullOrEmpty(validatedEqn))
            {
                validatedEqn = suggestFormulaCorrections(eqn);
            }
            if (!string.IsNullOrEmpty(validatedEqn))
            {
                // For example, "5" on a node whose units are percent becomes "5%"; isNumber parses
                // with the current culture.
                if (tNode.Units != null && tNode.Units.IsPercent && isNumber(validatedEqn) && !validatedEqn.EndsWith("%"))
                {
                    validatedEqn += "%";
                }
                tNode.EquationOBXInternal = validatedEqn;
                // A formula ending in "%" on an input or placeholder replaces the node's units
                // with a new "%" unit.
                if (validatedEqn.EndsWith("%"))
                {
                    if (tNode.IsInput || tNode.IsPlaceholder)
                    {
                        setUnitsAndFormatToPercent(tNode);
                    }
                }
                return true;
            }
            // The alert is shown only when asked for; the false result alone backs the caller out.
            if (showAlert)
            {
                Messaging.ShowAlert("That formula is not valid. Please recheck.", MsgBoxStyle.Exclamation);
            }
            return false;
        }

        private static bool isNumber(string validatedEqn)
        {
            double returnVal;
            return double.TryParse(validatedEqn, out returnVal);
        }

        private static void setUnitsAndFormatToPercent(IEquationNode tNode)
        {
            tNode.Units = new Unit("%");
        }

        /// <summary>
        /// Collects the index just after every occurrence of the name, searching from one past each
        /// previous match. For example, "SUM(A)+SUM(B)" with "SUM" gives 3 and 10.
        /// </summary>
        private static List<int> containsFunctionNoFollowingBracket(string eqn, string functionName)
        {
            List<int> eqnPositions = new List<int>();

            int indexOpen = -1;
            do
            {
                indexOpen = eqn.IndexOf(functionName, indexOpen + 1);
                if (indexOpen != -1)
                {
                    //index is start of string = increase by one
                    //assume there's always a bracket and it's at the correct place
                    eqnPositions.Add(indexOpen + functionName.Length);
                }
            }
            while (indexOpen != -1);
            return eqnPositions;
        }

        private static string suggestFormulaCorrections(string eqn)
        {
            return "";
        }

        public string ValidateEquationAndConvertToInternal(string localisedEqnText, object pDiag, bool addSpaces)
        {
            return privValidateEquationAndConvertToInternal(localisedEqnText, pDiag, addSpaces);
        }

        /// <summary>
        /// Converts the text from the user's language and culture to the default internal settings,
        /// then parses it with the cached parser. The corrected text is returned only if the tree
        /// has no errors and every function is known and has a valid argument count. An empty
        /// string signals failure, which callers treat as invalid.
        /// </summary>
        private static string privValidateEquationAndConvertToInternal(string localisedEqnText, object pDiag, bool addSpaces)
        {
            LocalizationSettings localSets = new LocalizationSettings(AppContainer.LanguageSetting, CultureInfo.CurrentCulture);
            LocalizationSettings internalSet = new LocalizationSettings();
            var eqnTextConvertedForParsing = ModelMaker.VariableNode.ChangeEquationsCulture(localisedEqnText, localSets, internalSet);
            var tree = Parser.ParserCached.ParserTreeFor(eqnTextConvertedForParsing);
            // The argument check runs only on an error-free tree, and it can show an alert.
            if (!tree.Errors.Any() && functionsHaveCorrectNoOfArgs(tree))
            {
                // A null project is allowed, in which case no node names are matched.
                var corrector = new EquationCaseCorrector(tree, (IProject)pDiag);
                return corrector.CorrectedCapitalisation(addSpaces);
            }
            return "";
        }

        private static bool functionsHaveCorrectNoOfArgs(Parser.ParseNode pNode)
        {
            // Sends any problem to the user as an exclamation alert.
            return functionsHaveCorrectNoOfArgs(pNode, message => Messaging.ShowAlert(message, MsgBoxStyle.Exclamation));
        }

        /// <summary>As above, the bad function's message going to <paramref name="report"/> (validation
        /// lists it as a problem).</summary>
        private static bool functionsHaveCorrectNoOfArgs(Parser.ParseNode pNode, Action<string> report)
        {
            // Walks the tree depth first and stops at the first bad function, so at most one
            // message is reported. The function name is taken from the node's first child and
            // upper-cased before lookup.
            if (pNode.Token.Type == Parser.TokenType.FnWithArgs)
            {
                var ftName = pNode.Nodes[0].Token.Text.ToUpperInvariant();
                if (Functions.FunctionsInfo.FunctionDetails(ftName) == null)
                {
                    report("The function " + ftName + " is not recognised.");
                    return false;
                }
                if (!Parser.ArgNumberChecker.CheckArgs(pNode))
                {
                    report("The function " + ftName + " has the wrong number of arguments.");
                    return false;
                }
            }
            if (pNode.Nodes != null)
            {
                foreach (var item in pNode.Nodes)
                {
                    if (!functionsHaveCorrectNoOfArgs(item, report))
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        public static bool EquationConsistentWithDiagram(IEquationNode node)
        {
            // Checks the node's EquationToParse with the shared default flags.
            return EquationConsistentWithDiagram(node, node.EquationToParse);
        }

        public static void MakeEquationConsistentWithDiagram(IEquationNode node)
        {
            // Forces deletion of extra links, addition of missing links and creation of new
            // variables; the result is discarded.
            EquationConsistentWithDiagram(node, true);
        }

        public static bool EquationConsistentWithDiagram(IEquationNode node, bool autoCorrect)
        {
            return EquationConsistentWithDiagram(node, node.EquationToParse, autoCorrect, autoCorrect, autoCorrect);
        }

        public static bool EquationConsistentWithDiagram(IEquationNode node, string eqnText)
        {
            // Both static flags start as true, so this overload adds and removes links without
            // prompting; _autoAddMissing controls both link addition and variable creation.
            return EquationConsistentWithDiagram(node, eqnText, _autoDeleteAdditionalLinks, _autoAddMissing, _autoAddMissing);
        }

        private static bool _autoDeleteAdditionalLinks = true;
        private static bool _autoAddMissing = true;

        /// <summary>
        /// Only adds missing precedent links. Extra links are left in place, and the names returned
        /// for variables not yet in the project are not acted on here.
        /// </summary>
        public static void MakeEquationLinksConsistentWithDiagram(IEquationNode node)
        {
            if (node == null)
            {
                throw new ArgumentNullException("node");
            }
            var cons = new DiagramEquationConsistency(node, node.VariablesThatMustBeInEquation, node.VariablesThatCanBeInEquation, node.EquationToParse);
            if (!cons.Consistent)
            {
                if (cons.InEquationButNotInPrecedents.Count > 0)
                {
                    IProject dia = ((Node)node).Parent;
                    cons.AddMissingPrecedentLinks(dia);
                }
            }
        }

        /// <summary>
        /// Missing precedents are handled first, either automatically or after a Yes/No/Cancel
        /// prompt. Links are then added, and any names returned for variables not yet in the
        /// project are created after a further prompt unless autoAddNewVariables is set. Precedents
        /// that the formula does not use are handled after that, automatically or by prompt. Any
        /// answer other than Yes returns false.
        /// </summary>
        public static bool EquationConsistentWithDiagram(IEquationNode node, string eqnText, bool autoDelete, bool autoAddPrecedentLinks, bool autoAddNewVariables)
        {
            if (node == null)
            {
                throw new ArgumentNullException("node");
            }
            //If any formulas are inconsistent due to a lack/overspec of links, OBXConvertor had turned off the checks
            //so this doesn't allow the upgrade to prevent the presentation
            var cons = new DiagramEquationConsistency(node, node.VariablesThatMustBeInEquation, node.VariablesThatCanBeInEquation, eqnText);
            if (cons.Consistent)
            {
                return true;
            }
            if (cons.InEquationButNotInPrecedents.Count > 0)
            {
                if (autoAddPrecedentLinks || (Messaging.ShowAlert("Some variables used in this formula are not shown as precedents on the diagram. Would you like to add them as precedents on the diagram?",
                    MsgBoxStyle.YesNoCancel) == MsgBoxResult.Yes))
                {
                    List<string> newVars;
                    IProject dia = ((Node)node).Parent;
                    // With no parent project, no links are added; the user is alerted only in the
                    // prompting mode, and the check then goes on to the unused-link step.
                    if (dia == null)
                    {
                        //pasting into a diag
                        if (!autoAddPrecedentLinks)
                        {
                            Messaging.ShowAlert("There was a problem with '" + node.Name + "'. Please run model validation (shift+F9) to resolve it.");
                        }
                    }
                    else
                    {
                        newVars = cons.AddMissingPrecedentLinks(dia);
                        if (newVars.Count > 0)
                        {
                            // The always/never prompt is keyed on the first new name only, though
                            // all of the names are passed on for creation.
                            if (autoAddNewVariables || Messaging.ShowAlertAllowAlwaysNever(
                                    UserMessageType.AddNewVariables, newVars[0], dia) == MsgBoxResult.Yes)
                            {
                                // AddMissingVariables returning false means the user cancelled,
                                // which backs out of the entry.
                                var cancel = !DiagramEquationConsistency.AddMissingVariables(node, newVars, dia, autoAddNewVariables);
                                if (cancel)
                                {
                                    return false;
                                }
                            }
                            else
                            {
                                return false;
                            }
                        }
                    }
                }
                else
                {
                    return false; //False results in backing out of entry, no matter what param passed in
                }
            }
            if (cons.InPrecedentsButNotInEquation.Count > 0)
            {
                if (autoDelete || (Messaging.ShowAlert("The formula does not use all the precedents shown on the diagram. Would you like to break the links to unused precedents?",
                    MsgBoxStyle.YesNoCancel) == MsgBoxResult.Yes))
                {
                    cons.RemoveUnusedLinks();
                }
                else
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// For every group on the secondary time axis, this maps each equation node to its
        /// non-constant precedents that lie on the primary axis. Where a node is found through more
        /// than one group, the first list found is kept.
        /// </summary>
        private static Dictionary<IEquationNode, List<IEquationNode>> secondaryVarsReferToPrimary(IProject diag, FormulaConstancy constancy)
        {
            var timeGroups = diag.Nodes.OfType<IGroupNode>().Where(x => x.TimeAxis == TimeAxis.Secondary).ToList();
            var matched = new Dictionary<IEquationNode, List<IEquationNode>>();
            if (timeGroups.Any())
            {
                foreach (var item in timeGroups)
                {
                    var foundItems = secondaryVarsReferToPrimary(item, constancy);
                    foreach (var ite in foundItems)
                    {
                        if (!matched.ContainsKey(ite.Key))
                        {
                            matched.Add(ite.Key, ite.Value);
                        }
                    }
                }
            }
            return matched;
        }

        /// <summary>
        /// Direct children are tested first, then child groups are searched recursively. A node is
        /// added only when precedentsInPrimary returns a list, not null.
        /// </summary>
        private static Dictionary<IEquationNode, List<IEquationNode>> secondaryVarsReferToPrimary(IGroupNode pGroup, FormulaConstancy constancy)
        {
            var matched = new Dictionary<IEquationNode, List<IEquationNode>>();
            List<IEquationNode> primary = new List<IEquationNode>();
            foreach (var item in pGroup.Children)
            {
                var asEqnNode = item as IEquationNode;
                if (asEqnNode != null)
                {
                    primary = precedentsInPrimary(asEqnNode, constancy);
                    if (primary != null)
                        matched.Add(asEqnNode, primary);
                }
                var asGroup = item as IGroupNode;       //recurse to drill down through each set of lists
                if (asGroup != null)
                {
                    var foundItems = secondaryVarsReferToPrimary(asGroup, constancy);
                    if (foundItems.Any())
                    {
                        foreach (var ite in foundItems)
                        {
                            if (!matched.ContainsKey(ite.Key))
                            {
                                matched.Add(ite.Key, ite.Value);
                            }
                        }
                    }
                }
            }
            return matched;
        }

        /// <summary>
        /// Works out constancy for the whole diagram and stores the result both on this validator
        /// and in the global FormulaConstancy.InUse, then sets InFlows and OutFlows to null on
        /// every stock.
        /// </summary>
        private void useWorkedOutConstancy(IProject diagram)
        {
            WorkedOutConstancy = FormulaConstancy.WorkOut(diagram);

            FormulaConstancy.InUse = WorkedOutConstancy;

            //constancy is set in DiagramNode.BuildPixelMap, but this function is not always called, so set these here
            //Don't need to worry about undo - formula recalc'd further in
            var allStocks = diagram.Nodes.OfType<IStockNode>().ToList();
            foreach (var item in allStocks)
            {
                item.InFlows = null;
                item.OutFlows = null;
            }
        }

        /// <summary>
        /// Without a computed constancy, this falls back to the node's own IsConstant flag.
        /// </summary>
        private static bool treatAsConstant(FormulaConstancy constancy, IEquationNode item)
        {
            if (constancy != null)
            {
                return constancy.IsConstantOrStoredFlag(item);
            }
            else
            {
                return item.IsConstant;
            }
        }

        /// <summary>
        /// Returns null, not an empty list, when no precedent qualifies. For example, with
        /// precedents A (constant, primary) and B (non-constant, primary), the result is [B].
        /// </summary>
        private static List<IEquationNode> precedentsInPrimary(IEquationNode tNode, FormulaConstancy constancy)
        {
            var precs = new List<IEquationNode>();
            if (tNode.HasPrecedents)
            {
                foreach (var item in tNode.Precedents)
                {
                    if (!treatAsConstant(constancy, item))
                    {
                        if ((item.UltimateParentGroup.TimeAxis == TimeAxis.Primary))
                        {
                            precs.Add(item);
                        }
                    }
                }
            }
            if (precs.Any())
            {
                return precs;
            }

            return null;
        }
    }

}

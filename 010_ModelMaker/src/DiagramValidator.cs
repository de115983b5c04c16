/*
 * Checks a project's diagram for problems and returns them as a list of IProblem entries, each
 * with a severity, the node at fault, a message and a category. Besides collecting constant report
 * lines, it looks at the Headers group, equation names that repeat, group names that repeat,
 * circular and self references, and formula syntax. Some checks also change the model: duplicate
 * equation nodes may be removed and a circular reference may be split, in some cases after asking
 * the user. The public ValidateDiagram overloads pass their flags on to validateDiagram and
 * restore the static FormulaConstancy.InUse setting afterwards, however the run ends.
 */
using ExcelApi;
using ExcelInterfaces;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.ApplicationServices;
using ModelMaker.UDFs;
using ModelMaker.Views;
using FenbeRo;
using Syncfusion.Windows.Tools.Controls;
using System;
using System.Collections.Generic;
using System.Data;
using System.Dynamic;
using System.Linq;
using UINext;
using UINext.Views;
using TextBox = System.Windows.Controls.TextBox;

namespace ModelMaker
{
    public partial class DiagramValidator : IDiagramValidator
    {
        private bool _ignoreAllUnused;
        /// <summary>
        /// Gathers every report line flagged IsConstant across all reports of the project.
        /// Dashboards are skipped unless includeDashboards is true. A project with no reports gives
        /// an empty list.
        /// </summary>
        public static List<IReportLine> ConstantsOnReports(IProject pDiag, bool includeDashboards)
        {
            List<IReportLine> res = new List<IReportLine>();
            foreach (IReport r in pDiag.Reports)
            {
                if (!(r is IDashboard) || includeDashboards)
                {
                    res.AddRange(r.ReportLines.Where(x => x.IsConstant));
                }
            }
            return res;
        }

        /// <summary>
        /// Returns an empty string when the headers are acceptable, or else one error message. The
        /// limit is ModelMakerOptions.Instance.FirstInputFunctionRow minus pOptions.TimeRow minus
        /// 1. For example, FirstInputFunctionRow 10 and TimeRow 4 allow 5 header equations, so a
        /// sixth is rejected. The count check runs before the sub-section check, so a group that
        /// breaks both rules reports only the count. A single Headers group with no children
        /// passes.
        /// </summary>
        private static string tooManyHeaders(IProject pDiag, ModelMakerOptions pOptions)
        {
            var headersGns = pDiag.Nodes.OfType<IGroupNode>().Where(x => x.IsHeaderGroup);
            if (headersGns == null || !headersGns.Any())
            {
                return "";
            }
            if (headersGns.Count() == 1)
            {
                IGroupNode headersGn = headersGns.First();
                if (headersGn.HasChildren)
                {
                    if (headersGn.Children.OfType<IEquationNode>().Count() > 
                        ModelMakerOptions.Instance.FirstInputFunctionRow - pOptions.TimeRow - 1)
                    {
                        return "There are too many headers in the Headers group - the options chosen only allow for " +
                            (ModelMakerOptions.Instance.FirstInputFunctionRow - pOptions.TimeRow - 1).ToString();
                    }
                    if (headersGn.Children.OfType<IGroupNode>().Any())
                    {
                        return "The header section cannot have sub-sections within it";
                    }
                    return "";
                }
                return "";
            }
            return "There is more than one section called 'Headers'. There can be only one.";
        }

        /// <summary>
        /// Groups equation nodes by upper-cased name, so "Revenue" and "REVENUE" count as
        /// duplicates. Nodes marked for deletion are collected over all groups first and removed
        /// only at the end. This way eqnNodes still holds every node while the later groups are
        /// being decided.
        /// </summary>
        static List<IProblem> duplicateNames(IProject proj)
        {
            List<IProblem> res = new List<IProblem>();
            List<IEquationNode> nodesToDelete = new List<IEquationNode>();
            List<IEquationNode> eqnNodes = proj.EquationNodes().ToList();
            foreach (var item in
            (from x in eqnNodes where true group x by x.Name.ToUpper() into g where g.Count() > 1 select g).ToList())
            {
                nodesToDelete.AddRange(getNodesToDeleteForThisName(ref res, eqnNodes, item));
            }
            if (nodesToDelete.Any())
            {
                for(var i = nodesToDelete.Count-1; i>=0; i--)
                {
                    proj.RemoveNode(nodesToDelete[i], true, false);
                }
            }
            return res;
        }

        /// <summary>
        /// Keeps the first node of the group, in eqnNodes order, as the survivor. With
        /// SuppressAutoFix set, nothing is deleted and a critical error is reported. Otherwise,
        /// placeholder duplicates the user agrees to delete are marked, with the survivor excluded.
        /// If every node in the group has the same formula, all the others are marked too. If the
        /// formulas differ, a critical error is added, but any placeholders already accepted are
        /// still returned for deletion.
        /// </summary>
        private static List<IEquationNode> getNodesToDeleteForThisName(ref List<IProblem> problems,
            IEnumerable<IEquationNode> eqnNodes, IGrouping<string, IEquationNode> item)
        {
            IEquationNode goodNode = item.First();
            List<IEquationNode> res = new List<IEquationNode>();
            if (UIGlobals.SuppressAutoFix)
            {
                problems.Add(new Problem(Severity.CriticalError, goodNode, "There is more than one item called " + goodNode.Name + ". Two formulas can't have the same name.", "references"));
                return res;
            }
            res.AddRange(getPlaceHolderDuplicatesThatUserHappyToDelete(eqnNodes, goodNode.Name).Where(x => x != goodNode));
            var items = item.ToList();
            if (allItemsHaveSameFormula(items))
            {
                for (var idx = 1; idx < item.Count(); idx++)
                {
                    var nd = items[idx];
                    if (!res.Contains(nd)) res.Add(nd);
                    // Report lines are moved onto the survivor before the duplicate is removed, so
                    // reports keep a node to show. The loop runs over a copy of the lines, and the
                    // collection is cleared after it.
                    if (nd.IsReportLineItem)
                    {
                        foreach (var rln in nd.ReportLines.ToArray())
                        {
                            rln.AssociatedSchematicNode = goodNode;
                        }
                        nd.ReportLines.Clear();
                    }
                }
            }
            else
            {
                problems.Add(new Problem(Severity.CriticalError, goodNode, "There is more than one item called " + goodNode.Name + ". Two formulas can't have the same name.", "references"));
            }

            return res;
        }

        /// <summary>
        /// Compares the formula strings exactly, including case. The caller passes only groups of
        /// two or more nodes, so First always has an element.
        /// </summary>
        private static bool allItemsHaveSameFormula(List<IEquationNode> nodes)
        {
            var form = nodes.First().EquationOBXInternal;
            foreach(var n in nodes)
            {
                if (n.EquationOBXInternal != form) return false;
            }
            return true;
        }

        private static List<IEquationNode> getPlaceHolderDuplicatesThatUserHappyToDelete(IEnumerable<IEquationNode> nodes, string v)
        {
            // Matches names without regard to case. The survivor is included if it is a
            // placeholder, which is why the caller filters it out.
            var placeHolderItems = nodes.Where(x => (x.Name.ToUpper() ?? "") == v.ToUpper() && x.IsPlaceholder);
            if (placeHolderItems.Any())
            {
                // The user is prompted only when at least one placeholder matches. Any answer
                // other than Yes keeps all of them.
                if (Messaging.ShowAlertAllowAlwaysNever(UserMessageType.DeleteDuplicatePlaceholders, v, nodes.First().Parent)
                    == MsgBoxResult.Yes)
                {
                    return placeHolderItems.ToList();
                }
                else
                {
                    return new List<IEquationNode>();
                }
            }
            return new List<IEquationNode>();
        }

        static List<IProblem> CircularRefsFound(IEnumerable<IEquationNode> eqnNodes, UINext.Compatibility.ISchematicReportHandler diagHandler,
            bool allowIgnore, bool autoBreakCircularReferences)
        {
            // Johnson's algorithm lists the elementary cycles of the dependency graph, and only
            // the shortest one is handled on each call. That is why each break adds a warning to
            // rerun validation.
            List<IEquationNode> smallestRefFound = getShortestCycleOrNull(new JohnsonCycleAlgorithm().Cycles(eqnNodes));
            IEquationNode er = null;
            List<IProblem> res = new List<IProblem>();
            if (smallestRefFound != null)
            {
                er = smallestRefFound.First();
                // Without a handler, nothing can be split, so the cycle is only reported.
                if (diagHandler == null)
                {
                    res.Add(new Problem(Severity.CriticalError, er, "The model contains a circular reference at " + er.Name, "references"));
                }
                else
                {
                    bool? userChoseDontBreak = false;
                    IEquationNode nodeToBreakAt;
                    // When alerts are suppressed but auto-break is off, userChoseDontBreak becomes
                    // false and the cycle is reported as a critical error. With auto-break on, the
                    // split happens at the cycle's first node.
                    if (UIGlobals.SuppressAlerts || autoBreakCircularReferences)
                    {
                        userChoseDontBreak = autoBreakCircularReferences;
                        nodeToBreakAt = er;
                    }
                    else
                    {
                        List<IProblem> answered = askAboutCircularRef(smallestRefFound, allowIgnore, out userChoseDontBreak, out nodeToBreakAt);
                        if (answered != null)
                        {
                            return answered;
                        }
                    }
                    // A true value here, from the auto-break flag or from the dialog, leads to
                    // splitting the node. False or null reports the cycle instead.
                    if (userChoseDontBreak == true)
                    {
                        breakCircularRefAt(nodeToBreakAt, diagHandler.SplitNodes);
                        res.Add(new Problem(Severity.Warning, nodeToBreakAt, "You must rerun validation after breaking a circular reference", "references"));
                    }
                    else
                    {
                        res.Add(new Problem(Severity.CriticalError, er, "The model contains a circular reference at " + er.Name, "references"));
                    }
                }
            }
            // Self-reference checks are added on every path that does not return early.
            res.AddRange(selfReferenceIssues(eqnNodes));
            return res;
        }

        /// <summary>
        /// The circular-reference dialog (WPF), in a method of its own so that CircularRefsFound runs
        /// where WPF is missing (Mono) when alerts are suppressed. Returns the problems to return at
        /// once, or null to go on and break at nodeToBreakAt if userChoseDontBreak is true.
        /// </summary>
        private static List<IProblem> askAboutCircularRef(List<IEquationNode> smallestRefFound, bool allowIgnore, out bool? userChoseDontBreak, out IEquationNode nodeToBreakAt)
        {
            nodeToBreakAt = null;
            CircularRefHandler circularRefHandlerBox = new CircularRefHandler(smallestRefFound, allowIgnore, new VBAUDFGenerator(1000, 0.00001));
            // ShowDialog returns a nullable bool, so a dialog closed without a choice gives null.
            // The caller treats null as "don't break".
            userChoseDontBreak = circularRefHandlerBox.ShowDialog();
            // An inserted UDF takes priority over the ignore choice.
            if (circularRefHandlerBox.UDFInserted)
            {
                return new List<IProblem> { new Problem(Severity.Warning, "Circularity", "You must rerun validation after breaking a circular reference", "references") };
            }
            if (circularRefHandlerBox.UserChoseToIgnore)
            {
                if (allowIgnore)
                {
                    return new List<IProblem>();
                }
                else
                {
                    throw new InvalidOperationException("Tried to ignore circular reference but this is not allowed");
                }
            }
            nodeToBreakAt = circularRefHandlerBox.BreakHere;
            return null;
        }

        /// <summary>
        /// Ties go to the earliest cycle, because only a strictly shorter cycle replaces the
        /// current one. For example, cycles of lengths 4, 2 and 2 give the first 2-cycle.
        /// </summary>
        private static List<IEquationNode> getShortestCycleOrNull(IEnumerable<List<IEquationNode>> enumerable)
        {
            if (enumerable == null || !enumerable.Any())
            {
                return null;
            }
            List<IEquationNode> res = enumerable.First();
            foreach (var i in enumerable)
            {
                if (i.Count < res.Count)
                {
                    res = i;
                }
            }
            return res;
        }

        private static IEnumerable<IProblem> selfReferenceIssues(IEnumerable<IEquationNode> eqnNodes)
        {
            List<IProblem> selfRefProblems = new List<IProblem>();

            // The substring test is only a quick filter. A formula for "Cost" that reads
            // "TotalCost+1" passes it, but the exact variable-name comparison below then finds no
            // match.
            var selfReferencers = eqnNodes.Where(x => x.EquationOBXInternal != null && x.EquationOBXInternal.Contains(x.Name)).ToList();
            if (selfReferencers.Any())
            {
                foreach (var selfReferencer in selfReferencers)
                {
                    foreach (var variable in selfReferencer.VariablesUsedInEquation)
                    {
                        // Names are compared exactly. One problem is added for each matching entry
                        // in VariablesUsedInEquation.
                        if ((variable.VariableName ?? "") == (selfReferencer.Name ?? ""))
                        {
                            selfRefProblems.Add(new Problem(Severity.CriticalError, selfReferencer, selfReferencer.Name + " refers to itself in its formula", "references"));
                        }
                    }
                }
            }
            return selfRefProblems;
        }

        public static List<IProblem> InconsistentEquations(IEnumerable<IEquationNode> eqnNodes)
        {
            List<IProblem> res = new List<IProblem>();
            List<IEquationNode> listOfEqnNodes = eqnNodes.ToList();
            foreach (IEquationNode EqN in listOfEqnNodes)
            {
                // Input and placeholder nodes that hold several input values skip the syntax
                // checks. Every other node has its formula validated.
                if ((!EqN.IsInput && !EqN.IsPlaceholder) || !EqN.HasMultipleInputValues())
                {
                    if (!EqN.EquationValid)
                    {
                        res.Add(new Problem(Severity.CriticalError, (Node)EqN, "The formula for " + EqN.Name + " is not valid: " + EqN.EquationLocal, "syntax"));
                    }
                    // A formula that did not come through the formula bar (Paste Scope, bratelix) gets the
                    // function checks made there.
                    else if (!string.IsNullOrEmpty(EqN.EquationOBXInternal))
                    {
                        // Each message about a wrong argument count becomes its own critical error
                        // for this node.
                        functionsHaveCorrectNoOfArgs(Parser.ParserCached.ParserTreeFor(EqN.EquationToParse), message => res.Add(new Problem(Severity.CriticalError, (Node)EqN, message, "syntax")));
                    }
                }
                // This diagram-consistency check runs for every node, whatever the outcome of the
                // syntax checks, and gives only a warning.
                if (!EquationConsistentWithDiagram(EqN))
                {
                    res.Add(new Problem(Severity.Warning, (Node)EqN, reportEqnDiagInconsistencies(EqN), "equation_consistency"));
                }
            }
            return res;
        }

        /// <summary>
        /// Compares every pair once, so three sheets sharing a name give three problems. Names are
        /// compared exactly, with null treated as "". A top-level group and a nested group with the
        /// same name are never reported.
        /// </summary>
        static List<IProblem> duplicateGroupNames(IEnumerable<IGroupNode> allGroupNodes)
        {
            List<IProblem> res = new List<IProblem>();
            for (int i = 0; i <= allGroupNodes.Count() - 1; i++)
            {
                for (int j = i + 1; j <= allGroupNodes.Count() - 1; j++)
                {
                    if ((allGroupNodes.ElementAt(i).Name ?? "") == (allGroupNodes.ElementAt(j).Name ?? ""))
                    {
                        if (allGroupNodes.ElementAt(i).IsTopLevelNode)
                        {
                            if (allGroupNodes.ElementAt(j).IsTopLevelNode)
                            {
                                res.Add(new Problem(Severity.CriticalError,
                                (Node)allGroupNodes.ElementAt(i),
                                "There is more than one sheet called " + allGroupNodes.ElementAt(i).Name,
                                "style"));
                            }
                        }
                        else if (!allGroupNodes.ElementAt(j).IsTopLevelNode)
                        {
                            // Nested groups clash only when their parents have the same fully
                            // qualified name.
                            if ((allGroupNodes.ElementAt(i).Group.FullyQualifiedName ?? "") == (allGroupNodes.ElementAt(j).Group.FullyQualifiedName ?? ""))
                            {
                                res.Add(new Problem(Severity.CriticalError,
                                    (Node)allGroupNodes.ElementAt(i),
                                    "There are two sections on sheet " + allGroupNodes.ElementAt(j).Group.FullyQualifiedName + " with the same name: " + allGroupNodes.ElementAt(i).Name,
                                    "style"));
                            }
                        }
                    }
                }
            }
            return res;
        }
        #region Public_Methods
        public List<IProblem> ValidateDiagram(IProject Diagram, object diagramHandler, ModelMakerOptions options,
            bool ignoreLongTLGNames, bool fixBlank, bool autoAddStandardTimeNodes, bool autoBreakCircularity)
        {
            // This shorter overload always warns about unused or unallocated items and moves flags
            // to the time sheet. It also sets exportingComponent to false.
            return ValidateDiagram(Diagram, diagramHandler, options, ignoreLongTLGNames, true, fixBlank, true, false, autoAddStandardTimeNodes, autoBreakCircularity);
        }

        private int circularityLoops=0;
        private const int circularityMaxLoops = 10;

        /// <summary>
        /// Reset to null at the start of each ValidateDiagram call.
        /// </summary>
        public FormulaConstancy WorkedOutConstancy { get;private set; }

        public List<IProblem> ValidateDiagram(IProject Diagram, object diagramHandler, ModelMakerOptions options,
            bool ignoreLongTLGNames,
            bool warnAboutUnusedOrUnallocated, bool fixBlank, bool moveFlagsToTimeSheet, bool exportingComponent,
            bool autoAddStandardTimeNodes, bool autoBreakCircularity)
        {
            // The static setting is saved first, and the finally block puts it back even if
            // validation throws. Any change made during validation therefore does not outlast the
            // call.
            var prevWayofFormulaConstancy = FormulaConstancy.InUse;
            WorkedOutConstancy = null;
            try
            {
                return validateDiagram(Diagram, diagramHandler, options, ignoreLongTLGNames, warnAboutUnusedOrUnallocated, fixBlank, moveFlagsToTimeSheet, exportingComponent,
                autoAddStandardTimeNodes, autoBreakCircularity);
            }
            finally
            {
                FormulaConstancy.InUse = prevWayofFormulaConstancy;
            }
        }
        #endregion
    }
}

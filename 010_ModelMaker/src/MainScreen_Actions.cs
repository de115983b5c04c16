/*
 * Implements commands that change what kind of thing a model item is: balance, flow, flag, report
 * line or heading. It also covers totals over a dimension, the time settings dialog, export, and
 * moving placeholders into input sections. Node conversions remove the old node and build a
 * replacement with the same name and units in the same group, then point the old node's report
 * lines at it so reports keep their place. Each conversion runs in one undo composite that is
 * closed in finally, and exceptions are reported to telemetry instead of thrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using FenbeRo;
using UINext;
using UINext.Compatibility;
using ModelMaker.Commands;
using ModelMaker.ErrorsEtc;
using ModelMaker.Models;
using ModelMaker.Undo;
using ModelMaker.Utilities;
using Microsoft.VisualBasic;
using UINext.Views;
using UINext.Views.Windows;

namespace ModelMaker
{
    public partial class MainScreen
    {
        /// <summary>
        /// Names of variables whose constants are to be ignored. They are passed by ref to the
        /// calculation handler and the Excel builder, which may hand back a different list, and
        /// ResetIgnoreList empties them.
        /// </summary>
        public System.Collections.Generic.List<string> varsWithConstantsToIgnore { get; private set; } = new System.Collections.Generic.List<string>();

        /// <summary>
        /// Given to the time form as a callback, so it can warn that enabling the secondary axis
        /// means validating again.
        /// </summary>
        private void showSecondaryMessage()
        {
            Messaging.ShowAlertAllowHideAlways(UserMessageType.NeedToRevalidateIfEnablingSecondaryAxis, Project);
        }


        /// <summary>
        /// Opens the time dialog with the secondary axis when the model has one. The undo group is
        /// closed with false after the new time nodes are applied, and with true when the dialog is
        /// cancelled.
        /// </summary>
        public void ShowTimeSettings()
        {
            var timeNodes = getTimeNodes(Project);
            var timeNode = timeNodes[TimeAxis.Primary];
            UndoManager.Instance.PushComposite("ShowTimeSettingsForm");
            if (timeNodes.ContainsKey(TimeAxis.Secondary))
            {
                var timeFormScope = new TimeForm(timeNode, timeNodes[TimeAxis.Secondary], Project.UseHybridTimeline, NodeFactory.Instance, showSecondaryMessage);
                if (timeFormScope.ShowDialog() == true)
                {
                    UpdateTime(Project, timeFormScope.TimeNodes, timeFormScope.UseHybridTimeline);
                    UndoManager.Instance.PopComposite(false);
                }
                else
                {
                    UndoManager.Instance.PopComposite(true);
                }
            }
            else
            {
                var timeFormScope = new TimeForm(timeNode, NodeFactory.Instance, showSecondaryMessage);
                if (timeFormScope.ShowDialog() == true)
                {
                    UpdateTime(Project, timeFormScope.TimeNodes, timeFormScope.UseHybridTimeline);
                    UndoManager.Instance.PopComposite(false);
                }
                else
                {
                    UndoManager.Instance.PopComposite(true);
                }
            }
        }


        public void cmdShowTimeSettingsForm()
        {
            ShowTimeSettings();
        }

        #region Other tools
        /// <summary>
        /// With the reports view focused, exports the active report and refuses when none is
        /// selected. Otherwise exports the whole model with the current ignore list. A description
        /// is asked for unless alerts are suppressed, in which case a fixed text is used;
        /// cancelling the description dialog exports nothing.
        /// </summary>
        public void cmdDoExport()
        {
            var bridge = ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>();
            var handler = bridge.MainWindowServiceProvider;
            if (handler == null)
            {
                Messaging.ShowAlert("An unexpected error has occurred. Please save the model, then close and re-open OpenBox", MsgBoxStyle.Critical);
                return;
            }
            // we still need the form open to know whether to export a report or everything
            if (handler.FocusOnReportView)
            {
                var cmd = new ReportExporter();
                if (this.ActiveReportPage == null)
                {
                    Messaging.ShowAlert("It looks like you are trying to export a report, but there is no report selected");
                    return;
                }
                cmd.Execute(ActiveReportPage);
                return;
            }

            var opsToUse = ModelMakerOptions.Instance;
            var cmdMainExporter = new Exporter(_project, _schematicReportHandler, opsToUse, this.varsWithConstantsToIgnore);
            if (cmdMainExporter.CanExecute(null))
            {
                var descForm = new DescriptionForm();
                if (UIGlobals.SuppressAlerts)
                {
                    cmdMainExporter.Execute("dummy");
                }
                else
                {
                    if (descForm.ShowDialog() == true)
                    {
                        cmdMainExporter.Execute(descForm.DescriptionText);
                    }
                }
            }
        }
        #endregion

        /// <summary>
        /// Moves the selected inputs and placeholders when there are any. With no selection at all,
        /// every placeholder moves. When groups are selected, only placeholders inside groups whose
        /// top-level ancestor is not the inputs group move. Any other selection also moves every
        /// placeholder.
        /// </summary>
        public void PlaceholdersToInputs(bool moveToInputGroupOfSameName)
        {
            var eqnNodes = Project.SelectedEquationNodes.Where(x => x.IsInput || x.IsPlaceholder);

            if (eqnNodes.Any())
            {
                MoveEqnNodesToInputs(eqnNodes.ToList(), moveToInputGroupOfSameName);
                return;
            }

            // otherwise, nothing is selected
            if (Project.Selection == null)
            {
                cmdMoveAllPlaceholdersToInputs(null, moveToInputGroupOfSameName);
                return;
            }

            // if we get this far then something is selected
            var selectedGrps = Project.Selection.OfType<IGroupNode>().ToList();
            if (selectedGrps.Any())
            {
                foreach (var grp in selectedGrps)
                {
                    var uParent = grp.UltimateParentGroup;
                    if (uParent != null && !uParent.IsInputsGroup)
                    {
                        cmdMoveAllPlaceholdersToInputs(grp, moveToInputGroupOfSameName);
                    }
                }
            }
            else
            {
                cmdMoveAllPlaceholdersToInputs(null, moveToInputGroupOfSameName);
            }
        }

        #region Change to X
        /// <summary>
        /// Converts each deletable equation node that is not already some kind of balance into a
        /// balance with the same name, units, group and report lines. The formula is copied only if
        /// the user agrees. Returns the new balances; it returns null and shows an alert when no
        /// node qualifies, and a partial list if an exception stops the loop.
        /// </summary>
        public IList<IStockNode> CmdChangeToBalance(IEnumerable<INode> selection)
        {
            if (selection is null)
            {
                return null;
            }

            var validNodes = new List<IEquationNode>();

            var changedNodes = new List<IStockNode>();

            foreach (var node in selection.OfType<IEquationNode>())
            {
                // Deletable nodes only, and none already a balance, opening balance or
                // non-corkscrew balance.
                if (node.Deletable && !(node.IsBalance | node.IsOpeningBalance | node.IsBalanceButNotCorkscrew))
                {
                    validNodes.Add(node);
                }
            }
            if (validNodes.Count == 0)
            {
                Messaging.ShowAlert("None of the selected nodes is suitable for this action!", MsgBoxStyle.Exclamation);
                return null;
            }

            UndoManager.Instance.PushComposite("ChangeToBalance");
            try
            {
                // Walks backwards, so the balance made from the first valid node is created last
                // and gets selected below.
                for (var i = validNodes.Count - 1; i >= 0; i += -1)
                {
                    var validNode = validNodes[i];
                    var vname = validNode.Name;
                    var grp = validNode.Group;
                    var formula = validNode.EquationOBXInternal;

                    FeatureAndEventReporter.FeatureUsed("Change a node to a balance");
                    var newBalance = Project.AddNewBalance(validNode);

                    // safe removal 
                    Project.RemoveNode(validNode, true, false);

                    newBalance.Name = vname;

                    newBalance.Units = validNode.Units;
                    changedNodes.Add(newBalance);

                    // add all report lines, reports cleared, so no need to remove similar reports
                    for (var j = 0; j < validNode.ReportLines.Count; j++)
                    {
                        // The old node's report lines are pointed at the balance before the list
                        // is cleared, so clearing drops no lines.
                        validNode.ReportLines[j].AssociatedSchematicNode = newBalance;
                    }

                    // Clear the reports report lines after assigning to the balance to prevent the report lines being accidentally deleted
                    validNode.ReportLines.Clear();

                    // if the 'variable' node has a formula, ask the user whether they want to apply the formula to the newly-converted balance node
                    if (!string.IsNullOrEmpty(formula))
                    {
                        if (Messaging.ShowAlertAllowAlwaysNever(UserMessageType.SwitchingToBalanceButThereIsAFormula, new[] { vname, formula }, validNode.Parent) == Microsoft.VisualBasic.MsgBoxResult.Yes)
                        {
                            newBalance.EquationOBXInternal = formula;
                        }
                    }

                    // move into the old group to preserve structure (really don't want to to change the model older)
                    if (grp != null)
                    {
                        newBalance.MoveToGroup(grp, true);
                    }
                }

                // Selects the last balance made, the one converted from the first valid node.
                SchematicReportHandler.OnSelectedEquationNodeUpdated(changedNodes.Last());
            }
            catch (Exception exc)
            {
                Telemetry.ReportException(exc, null, true);
            }
            finally
            {
                UndoManager.Instance.PopComposite(false);
            }
            return changedNodes;
        }

        /// <summary>
        /// Converts selected deletable balances into flows in one undo group. The user is told when
        /// nothing is selected or no balance is among the selection.
        /// </summary>
        public void CmdChangeToFlow(IEnumerable<INode> selection)
        {
            if (selection is null)
            {
                Messaging.ShowAlert("You haven't selected anything.");
                return;
            }
            var validNodes = new List<IEquationNode>();

            foreach (var node in selection.OfType<IEquationNode>())
            {
                if (node.Deletable && node is IStockNode)
                {
                    validNodes.Add(node);
                }
            }
            if (validNodes.Count == 0)
            {
                Messaging.ShowAlert("You need to select the balances you want to change into flows.", Microsoft.VisualBasic.MsgBoxStyle.Exclamation);
                return;
            }
            UndoManager.Instance.PushComposite("ChangeToFlow");

            try
            {
                changeToFlows(validNodes);
            }
            catch (Exception exception)
            {
                Telemetry.ReportException(exception, null, true);
            }
            finally
            {
                UndoManager.Instance.PopComposite(false);
            }
        }

        /// <summary>
        /// Converts each node from the last to the first. changedNodes.Last() is then the
        /// replacement for validNodes[0], and that node is selected. An empty or null list returns
        /// an empty list.
        /// </summary>
        private List<IEquationNode> changeToFlows(List<IEquationNode> validNodes)
        {
            if (validNodes is null || !validNodes.Any())
            {
                return new List<IEquationNode>();
            }
            var changedNodes = new List<IEquationNode>();

            for (var i = validNodes.Count - 1; i >= 0; i += -1)
            {
                var tnode = validNodes[i];
                changedNodes.Add(changeToFlows(tnode));
            }

            SchematicReportHandler.OnSelectedEquationNodeUpdated(changedNodes.Last());
            return changedNodes;
        }

        /// <summary>
        /// A separate list of the same line objects, so they can be re-pointed after the node they
        /// belong to is removed.
        /// </summary>
        private static List<IReportLine> cloneLines(IList<IReportLine> lines)
        {
            var res = new List<IReportLine>();

            foreach (var line in lines)
            {
                res.Add(line);
            }
            return res;
        }


        /// <summary>
        /// Removes the node, then adds a variable with its name, formula and units. Its former
        /// report lines are pointed at the new variable, which goes into the old group when there
        /// was one.
        /// </summary>
        private IEquationNode changeToFlows(IEquationNode tnode)
        {
            var oldLines = cloneLines(tnode.ReportLines);
            var vname = tnode.Name;
            var grp = tnode.Group;
            var formula = tnode.EquationOBXInternal;

            // safe removal 
            Project.RemoveNode(tnode, true, false);

            FeatureAndEventReporter.FeatureUsed("Add a variable node");
            var VarNode = SchematicReportHandler.AddVariable();
            VarNode.Name = vname;
            VarNode.EquationOBXInternal = formula;
            VarNode.Units = tnode.Units;

            if (oldLines != null)
            {
                foreach (var line in oldLines)
                {
                    line.AssociatedSchematicNode = VarNode;
                }
            }

            // move into the old group to preserve structure (really don't want to to change the model older)
            if (grp != null)
            {
                VarNode.MoveToGroup(grp);
            }
            return VarNode;
        }


        /// <summary>
        /// Needs exactly one selected node, and it must be a deletable placeholder. The node is
        /// renamed first so that UnusedName can return its current name. If the flag dialog
        /// produces a flag, the node is removed and the flag created, and the node's report lines
        /// move to the flag's variable of the same name. A cancelled dialog puts the old name back.
        /// </summary>
        public void CmdChangeToFlag(IList<INode> selection)
        {
            if (selection is null)
            {
                return;
            }
            if (selection.Count != 1)
            {
                Messaging.ShowAlert("Select only one node!", MsgBoxStyle.Exclamation);
                return;
            }

            var validNodes = new List<IEquationNode>();

            foreach (var node in selection.OfType<IEquationNode>())
            {
                if (node.Deletable && node.IsPlaceholder)
                {
                    //Flags must be placeholders
                    validNodes.Add(node);
                }
            }
            if (validNodes.Count == 0)
            {
                Messaging.ShowAlert("The selected node is not suitable for this action!", MsgBoxStyle.Exclamation);
                return;
            }
            try
            {
                UndoManager.Instance.PushComposite("ChangeToFlag");
                for (var i = validNodes.Count - 1; i >= 0; i += -1)
                {
                    var tnode = validNodes[i];
                    var vname = tnode.Name;
                    tnode.Name = "ajfdghdslkfjgh";

                    //Ensure name is unused
                    var unused = Project.UnusedName(true, vname);
                    // The flag name is the unused name with the flag suffix added if it lacks one.
                    var newName = FactorFactory.AppendFlagIfNecessary(unused);

                    var addFlag = new AddNewFlag(Project, false, new FactorFactory(ModelMakerOptions.LibraryLocation),
                                                new FlagDescription(unused, Project), unused);
                    addFlag.ShowDialog();
                    var flagToCreate = addFlag.FlagToCreate;
                    if (flagToCreate != null)
                    {
                        tnode.Name = newName;
                        var grp = tnode.Group;
                        Project.RemoveNode(tnode, true, false);

                        var flagNode = SchematicReportHandler.AddFlag(flagToCreate);

                        foreach (var variable in flagNode.Children.OfType<IEquationNode>())
                        {
                            if ((variable.Name??"") == (newName ?? ""))
                            {
                                for (int reportLineIndex = 0, loopTo = tnode.ReportLines.Count - 1; reportLineIndex <= loopTo; reportLineIndex++)
                                {
                                     // Re-points lines still held by the removed node to the
                                     // flag's matching variable.
                                     tnode.ReportLines[reportLineIndex].AssociatedSchematicNode = variable;
                                }
                            }
                        }

                        if (grp != null)
                        {
                            flagNode.MoveToGroup(grp);
                        }
                    }
                    else
                    {
                        tnode.Name = vname;
                    }
                }
            }
            catch (Exception exc)
            {
                Telemetry.ReportException(exc, null, true);
            }
            finally
            {
                UndoManager.Instance.PopComposite(false);
            }
        }


        /// <summary>
        /// Turns each selected header into an ordinary report line at the same position. The line
        /// reuses an existing node of the same name, or gets a new one when there is none.
        /// </summary>
        public void CmdChangeToReportLine(IEnumerable<IReportHeader> selection)
        {
            if (selection is null)
            {
                return;
            }

            var headers = selection.ToList();
            UndoManager.Instance.PushComposite("ChangeToReportLine");
            try
            {
                for (var i = headers.Count - 1; i >= 0; i += -1)
                {
                    var lin = (IReportLine)headers[i];
                    var vname = lin.Name;
                    var rep = lin.ParentReport;

                    // need to get the current index before deleting the item 
                    var existingLineIndex = rep.ReportLines.IndexOf(lin);
                    rep.RemoveLine(lin, false);

                    var otherScheNode = Project.FindEqnNodeByName(vname, false); // try to find an existing node
                    IReportLine newLine;
                    if (otherScheNode is null)
                    {
                        newLine = _schematicReportHandler.AddReportLine(vname, false, false, rep, true);
                    }
                    else
                    {
                        newLine = _schematicReportHandler.AddReportLine(false, false, otherScheNode, rep);
                    }

                    // as adding to the report adds it to the END, it needs moving the the right place afterwards (the same place)
                    rep.ReportLines.Remove(newLine);
                    rep.ReportLines.Insert(existingLineIndex, newLine);                    
                }
            }
            catch (Exception exc)
            {
                Telemetry.ReportException(exc, null, true);
            }
            finally
            {
                UndoManager.Instance.PopComposite(false);
            }
        }

        /// <summary>
        /// Turns report lines into headings of the given level at their current positions. A line
        /// whose node has dependents aborts the whole command before anything changes. When a line
        /// is the node's only report line, the user may also remove the node, and Cancel stops the
        /// remaining conversions.
        /// </summary>
        public void CmdChangeToReportHeaderSubheader(IEnumerable<IReportLine> selection, int headerLevel)
        {
            if (selection is null)
            {
                return;
            }

            var validNodes = new List<IReportLine>();

            foreach (var otherNode in selection)
            {
                if (otherNode.AssociatedSchematicNode != null && otherNode.AssociatedSchematicNode.HasDependents)
                {
                    Messaging.ShowAlert(otherNode.PreferredName + " has dependents including " + otherNode.AssociatedSchematicNode.Dependents.First().Name + ". You cannot convert it to a header or sub-header.");
                    return;
                }
                validNodes.Add(otherNode);
            }

            if (validNodes.Count == 0)
            {
                Messaging.ShowAlert("You have not selected anything that can be changed to a heading.", MsgBoxStyle.Exclamation);
                return;
            }

            UndoManager.Instance.PushComposite("ChangeToHeaderSubheader");
            try
            {
                for (var i = validNodes.Count - 1; i >= 0; i += -1)
                {
                    var tnode = validNodes[i];
                    var vname = tnode.Name;
                    var rep = tnode.ParentReport;

                    // True only when this line is the node's single report line.
                    if (tnode.AssociatedSchematicNode != null && tnode.AssociatedSchematicNode.ReportLines.Any() && tnode.AssociatedSchematicNode.ReportLines.Count == 1)
                    {
                        switch (Messaging.ShowAlert("'" + vname + "' is not used on any report any more. Do you want to remove it from the calculations?", MsgBoxStyle.YesNoCancel))
                        {
                            case MsgBoxResult.No:
                                {
                                    break;
                                }

                            case MsgBoxResult.Yes:
                                {
                                    Project.RemoveNode(tnode.AssociatedSchematicNode, true, false);
                                    break;
                                }

                            case MsgBoxResult.Cancel:
                                {
                                    return;
                                }

                            default:
                                {
                                    throw new InvalidOperationException();
                                }
                        }
                    }
                    // The header is created at the index the line occupied, so the report order is
                    // kept.
                    var headerIndex = rep.ReportLines.IndexOf(tnode);
                    rep.RemoveLine(tnode, false);

                    var newHeader = NodeFactory.Instance.ReportHeader(rep, headerLevel, headerIndex);
                    newHeader.Name = vname;
                }
            }
            catch (Exception exc)
            {
                Telemetry.ReportException(exc, null, true);
            }
            finally
            {
                UndoManager.Instance.PopComposite(false);
            }
        }

        // specific implementation that updates equation Node, not about the selected node
        public void CmdTotal(IEnumerable<IEquationNode> itemsToTotal)
        {
            if (itemsToTotal is null || !itemsToTotal.Any())
            {
                return;
            }

            // check that the model has a dimension/ subscript
            if (Information.IsNothing(Project.Dimensions) || Project.Dimensions.Count == 0)
            {
                Messaging.ShowAlert("The model has no dimensions!", MsgBoxStyle.Exclamation);
                return;
            }

            MMDimension selectedDimension = null;
            string selectedFunction = null;
            using (var addTotal = new AddTotal(Project.Dimensions, namesOf(itemsToTotal)))
            {
                addTotal.ShowDialog();
                selectedDimension = addTotal.SelectedDimension;
                selectedFunction = addTotal.SelectedFunction;
            }

            if (Information.IsNothing(selectedDimension) || Information.IsNothing(selectedFunction))
            {
                return;
            }

            UndoManager.Instance.PushComposite("AddTotal");
            try
            {
                // ToList forces the lazy Select, so every item is totalled here.
                itemsToTotal.Select(x => addTotalForOneItem(selectedDimension, selectedFunction, x)).ToList();
            }
            catch (Exception exc)
            {
                Telemetry.ReportException(exc, null, true);
            }
            finally
            {
                UndoManager.Instance.PopComposite(false);
            }
        }

        /// <summary>
        /// Joins the names as "A, B, C". It needs at least one item, which CmdTotal guarantees.
        /// </summary>
        private static string namesOf(IEnumerable<IEquationNode> itemsToTotal)
        {
            var sb = new StringBuilder();

            var itemList = itemsToTotal.ToList();
            sb.Append(itemList[0].Name);
            for (var i = 1; i < itemList.Count; i++)
            {
                sb.Append(", ");
                sb.Append(itemList[i].Name);
            }

            return sb.ToString();
        }

        /// <summary>
        /// Returns false if the split yields nothing. For a stock node, the split-off node becomes
        /// the total: for function F, node Revenue and dimension Region it is named "Revenue total"
        /// and reads F + OVER([Revenue],"Region"). For any other node, the original becomes the
        /// total under the "total" name, and the split-off node takes the old name as the detail.
        /// Both nodes are then checked against the diagram.
        /// </summary>
        private bool addTotalForOneItem(MMDimension selectedDimension, string selectedFunction, IEquationNode tNode)
        {
            if (tNode is IStockNode)
            {
                var splitter = new NodeSplitter(new DiagramValidator());
                var oldName = tNode.Name;
                var oldParent = tNode.Parent;
                var changedInput = splitter.SplitNode(tNode);

                if (changedInput is null)
                {
                    return false;
                }

                changedInput.MoveToGroup(tNode.Group, tNode.Group.Children.IndexOf(tNode)); //Must keep the orders the same, otherwise messes up the output
                changedInput.EquationOBXInternal = string.Format("{0}OVER([{1}],\"{2}\")",
                                                                selectedFunction, oldName, selectedDimension.Name);

                changedInput.Name = oldParent.UnusedName(true, oldName + " total");
                tNode.Name = oldName;
                DiagramValidator.EquationConsistentWithDiagram(changedInput);
                DiagramValidator.EquationConsistentWithDiagram(tNode);

                return true;
            }
            var splitter2 = new NodeSplitter(new DiagramValidator());
            var oldName2 = tNode.Name;
            var oldParent2 = tNode.Parent;
            var changedInput2 = splitter2.SplitNode(tNode);

            if (changedInput2 is null)
            {
                return false;
            }

            changedInput2.MoveToGroup(tNode.Group, tNode.Group.Children.IndexOf(tNode)); //Must keep the orders the same, otherwise messes up the output
            tNode.EquationOBXInternal = string.Format("{0}OVER([{1}],\"{2}\")", selectedFunction, changedInput2.Name, selectedDimension.Name);
            tNode.Name = oldParent2.UnusedName(true, oldName2 + " total");

            changedInput2.Name = oldName2;
            DiagramValidator.EquationConsistentWithDiagram(changedInput2);
            DiagramValidator.EquationConsistentWithDiagram(tNode);

            return true;
        }
        #endregion
    }
}

using System;
using System.Collections.Generic;
using System.Linq;

using FenbeRo;

namespace ModelMaker
{
    /// <summary>
    /// A class that allows the merging of two nodes. Requests from the user for which formula to keep come through the FormulaChoiceRequired delegate.
    /// </summary>
    /// <remarks></remarks>
    internal class MergeHelper
        : IMergeHelper
    {
        public delegate void FormulaChoiceRequiredEventHandler(IEquationNode node1, IEquationNode node2, ref MergeEventArgs choices);

        public event IMergeHelper.FormulaChoiceRequiredEventHandler FormulaChoiceRequired;

        /// <summary>
        /// Returns the kept node, or null with whyCantMerge set when the pair is incompatible or
        /// the user cancels the formula choice. Both nodes must share the same parent model.
        /// </summary>
        public IEquationNode DoMerge(IEquationNode var1, IEquationNode var2, ref string whyCantMerge)
        {
            if (var1.Parent != var2.Parent)
            {
                whyCantMerge = "Can't merge two items that are in different models";
                return null;
            }

            if (var1.IsSumOfAbove && var2.IsSumOfAbove)
            {
                whyCantMerge = "Can't merge two items that are both sub-totals";
                return null;
            }

            // One can't be a balance and the other not, unless the one that's not is an input.
            if (isBalanceOrAggregate(var1))
            {
                // A balance may only merge with another balance, or with a placeholder or input
                // that carries no formula of its own.
                if (!isBalanceOrAggregate(var2) && !(isPlaceholderOrInput(var2)))
                {
                    whyCantMerge = var1.Name + " is a balance but " + var2.Name + " is not, and so they cannot be merged";
                    return null;
                }
            }
            else if (isBalanceOrAggregate(var2) && !(isPlaceholderOrInput(var2)) && !(isPlaceholderOrInput(var1)))
            {
                whyCantMerge = var2.Name + " is a balance but " + var1.Name + " is not, and so they cannot be merged";
                return null;
            }

            IEquationNode precedent, dependent;
            //If both are report line items then they might have flips. In this case we don't copy it.
            List<IReportLine> bothListReportLines = new List<IReportLine>();
            // Both sets of report lines are collected before anything changes, because
            // backendMerge rewrites them. They are reattached to the result afterwards so per-line
            // sign flips are kept rather than copied from one node.
            if (var1.IsReportLineItem && var2.IsReportLineItem)
            {
                bothListReportLines.AddRange(var1.ReportLines);
                bothListReportLines.AddRange(var2.ReportLines);
            }

            if (var1.HasDimensions && var2.HasDimensions)
            {
                // Dimensions must match only when one side is a placeholder or input, since that
                // side takes on the other's array without a formula of its own.
                if (var1.IsPlaceholder || var2.IsPlaceholder || var1.IsInput || var2.IsInput)
                {
                    if (!var1.Dimensions.Equals(var2.Dimensions))
                    {
                        whyCantMerge = "Those two items have different arrays, and so cannot be merged.";
                        return null;
                    }
                }
            }

            // Check if either node is sum of above
            IEquationNode sumOfAboveNodeSansFormula = null;
            IEquationNode sumOfAboveNodeWithFormula = null;
            // When a sub-total merges with a calculated item, the sub-total loses its sum-of-above
            // report lines here. They are restored onto the other node after the groups are
            // resolved.
            if (var1.IsSumOfAbove)
            {
                if (!isPlaceholderOrInput(var2))
                {
                    setAllReportLinesToNotSumOfAbove(var1);
                    sumOfAboveNodeWithFormula = var1;
                    sumOfAboveNodeSansFormula = var2;
                }
            }
            else if (var2.IsSumOfAbove && !(isPlaceholderOrInput(var1)))
            {
                setAllReportLinesToNotSumOfAbove(var2);
                sumOfAboveNodeWithFormula = var2;
                sumOfAboveNodeSansFormula = var1;
            }

            if (var1.HasPrecedents)
            {
                if (var2.HasPrecedents)
                {
                    // two formulaes: ask user which one to keep
                    MergeEventArgs choices = new MergeEventArgs();
                    // With no subscriber, choices stays non-null and var2 becomes the precedent,
                    // because its reference is not equal to var1.
                    FormulaChoiceRequired?.Invoke(var1, var2, ref choices);
                    // A handler signals Cancel by setting the ref argument to null.
                    if (choices == null)
                    {
                        // user selected Cancel
                        return null;
                    }

                    // Copying the equation across would make for an infinite loop in the case of Stock.
                    if (choices.VarThatTakesPrecedenceForEquation == var1)
                    {
                        precedent = var1;
                        dependent = var2;
                    }
                    else
                    {
                        precedent = var2;
                        dependent = var1;
                    }

                    // The dependent takes the chosen formula, so backendMerge copying the
                    // dependent's equation back onto the precedent leaves the chosen formula in
                    // place. The dependent is also renamed to a free name so choices.NewName
                    // cannot clash with it.
                    dependent.EquationOBXInternal = precedent.EquationOBXInternal;
                    dependent.Name = dependent.Parent.UnusedName(true, "sakjgksjgsdjkfgsd");

                    precedent.Name = choices.NewName;
                }
                else
                {
                    precedent = var1;
                    dependent = var2;
                }
            }
            else
            {
                // If var1 has no precedents, var2 is kept. This also covers the case where neither
                // node has a formula.
                precedent = var2;
                dependent = var1;
            }

            // The kept node follows the dependent's group unless it is already in a real group.
            // The unallocated group never pulls the dependent out.
            if (precedent.IsReportLineItem && precedent.Group != null)
            {
                if (!(precedent.Group.IsUnallocatedGroup))
                {
                    moveToOtherGroup(precedent, dependent);
                }
            }

            // Add the sumOfAbove back in.
            if (sumOfAboveNodeWithFormula != null)
            {
                // I have to do it this way as assigning directly to dependent.IsSumOfAbove = true doesn't actually create the link in the ListReportLine. The whole setting of these 
                // flags is incredibly messy and needlessly error-prone.
                foreach (IReportLine line in sumOfAboveNodeWithFormula.ReportLines.ToList())
                {
                    // Reassigning AssociatedSchematicNode is what makes the link in the report
                    // line. Setting IsSumOfAbove directly on the node does not create it.
                    line.AssociatedSchematicNode = sumOfAboveNodeSansFormula;
                }
                string name = sumOfAboveNodeSansFormula.Name;
                // Writing a different name and then the original back forces any name-change
                // handling to run again. It leaves the name unchanged.
                sumOfAboveNodeSansFormula.Name = "KDJGDLSKJTUYEWJGHSLDJGHSD";
                sumOfAboveNodeSansFormula.Name = name;
            }

            // The nodes are passed as keep, then remove. The precedent survives and the dependent
            // is deleted from the model.
            IEquationNode result = backendMerge(precedent, dependent);

            if (result != null)
            {
                if (bothListReportLines.Any())
                {
                    // Report lines assigned during the merge are discarded and replaced by the
                    // full set saved from both nodes.
                    result.ReportLines.Clear();
                    foreach (IReportLine line in bothListReportLines)
                    {
                        line.AssociatedSchematicNode = result;
                    }
                }
            }

            return result;
        }

        private static bool isPlaceholderOrInput(IEquationNode var2)
        {
            return var2.IsPlaceholder || var2.IsInput;
        }

        private static bool isBalanceOrAggregate(IEquationNode var1)
        {
            return var1.IsBalance || var1.IsBalanceButNotCorkscrew;
        }

        /// <summary>
        /// This sets all report lines to not sum of above.
        /// </summary>
        /// <remarks>
        /// Why? If a sum of above has a nominal formula in it, and it has no name or single report line preferred name. Then it creates the Addition report line item, which we've now deleted. This removes all this.
        /// We can still label it I think. But this is safer.
        /// </remarks>
        private static void setAllReportLinesToNotSumOfAbove(IEquationNode var1)
        {
            // Flipping each line is expected to clear the node's flag. If the flag is still set
            // afterwards, the throw stops the merge before a half-converted sub-total is passed
            // on.
            if (var1.IsSumOfAbove)
            {
                foreach (IReportLine line in var1.ReportLines)
                {
                    line.IsSumOfAbove = false;
                }
                if (var1.IsSumOfAbove)
                {
                    throw new InvalidOperationException("Could not flip item back to not sum of above");
                }
            }
        }

        private static void moveToOtherGroup(IEquationNode varToMove, IEquationNode varInTargetGroup)
        {
            // The group is reached through the concrete GroupNode, because Children.Add is called
            // on that type.
            GroupNode targetGroup = varInTargetGroup.Group as GroupNode;

            if (targetGroup != null)
            {
                IGroupNode varToMoveGroup = targetGroup as IGroupNode;
                if (varToMoveGroup == null) return;
                bool allowChildren = varToMoveGroup.AllowAddChildren;
                // AllowAddChildren is switched on only for this one Add call and then restored to
                // its previous value.
                varToMoveGroup.AllowAddChildren = true;
                targetGroup.Children.Add(varToMove);
                varToMoveGroup.AllowAddChildren = allowChildren;
            }
        }

        /// <summary>
        /// Updates the links, returns true if it was able to fill in empty links fully. This is required when equations change, to fill in the missing links.
        /// </summary>
        /// <param name="pNode"></param>
        /// <returns></returns>
        /// <remarks></remarks>

        private static bool updateLinks(IEquationNode pNode)
        {
            var consistency = new DiagramEquationConsistency(pNode, pNode.VariablesThatMustBeInEquation, pNode.VariablesThatCanBeInEquation, pNode.EquationToParse);
            consistency.RemoveUnusedLinks();
            // Returns true when no names are missing from the precedents, or when every missing
            // precedent link could be added from the parent model.
            return !(consistency.InEquationButNotInPrecedents.Count > 0) || consistency.AddMissingPrecedentLinks(((Node)pNode).Parent).Count == 0;
        }

        private static void removeOpeningBalance(IEquationNode nodeToRemoveFrom, IEquationNode stockWithNewOpeningVar)
        {
            // A placeholder brings no opening balance, so the kept stock keeps its own.
            if (stockWithNewOpeningVar.IsPlaceholder) return;

            if (nodeToRemoveFrom is IStockNode)
            {
                Node openingBalToRemove = (Node)(((IStockNode)nodeToRemoveFrom).InitialOpeningVariable);
                if (openingBalToRemove == null)
                {
                    // Can happen when - a new item node is created, then removed, then re-added.
                    // It's removal causes a mergeVars because the item was on another stocks equation etc.
                    // It's prob true in other cases too.
                    return;
                }
                openingBalToRemove.Parent.RemoveNode(openingBalToRemove, true, true);

                // The kept stock's opening variable is removed first and then replaced with the
                // incoming stock's. Merging into a non-stock that is neither a placeholder nor an
                // input throws instead.
                if (stockWithNewOpeningVar is IStockNode)
                {
                    ((IStockNode)nodeToRemoveFrom).InitialOpeningVariable = ((IStockNode)stockWithNewOpeningVar).InitialOpeningVariable;
                }
                else if (!stockWithNewOpeningVar.IsPlaceholder && !stockWithNewOpeningVar.IsInput)
                {
                    throw new System.ArgumentException("You cannot merge a balance with a flow");
                }
            }
        }

        private static IEquationNode backendMerge(IEquationNode varToKeep, IEquationNode varToBeMerged)
        {
            if (varToKeep == null)
            {
                throw new ArgumentNullException("varToKeep");
            }
            if (varToBeMerged == null)
            {
                throw new ArgumentNullException("varToBeMerged");
            }

            // Merging a node with itself is reported and then treated as a no-op rather than an
            // error.
            if (varToKeep == varToBeMerged)
            {
                Telemetry.SubmitIssue("Tried to merge a node iwth itself: " + varToKeep.Name);
                return varToKeep;
            }


            //Also, put one in the right place
            IGroupNode groupToKeepIn;
            // The group is recorded before the merge, because removing the other node can change
            // which group is reachable. The kept node is moved into that group at the end.
            if (varToKeep.Group == null || varToKeep.Group.IsUnallocatedGroup)
            {
                groupToKeepIn = varToBeMerged.Group; //It can be the same as it might be an input and a placeholder.
            }
            else
            {
                groupToKeepIn = varToKeep.Group;
            }

            // A built-in time node must always survive a merge, so the arguments are swapped on
            // recursion. The caller's chosen name is then put back on the survivor.
            if (varToBeMerged.IsBuiltInTimeNode)
            {
                if (varToKeep.IsBuiltInTimeNode)
                {
                    throw new InvalidOperationException("Cannot merge two standard time calculations or inputs.");
                }

                string varToKeepName = varToKeep.Name; //This has to be done because merging x and y would otherwise merge y and x.
                IEquationNode backwardsMerge = backendMerge(varToBeMerged, varToKeep);

                backwardsMerge.Name = varToKeepName;

                return backwardsMerge;
            }
            if (varToKeep.Parent == null)
            {
                if (varToBeMerged == null)
                {
                    Telemetry.SubmitIssue("Could not merge two nodes, neither of which is on a diagram");
                    return varToKeep;
                }

                varToKeep.Parent = varToBeMerged.Parent;                
            }
            List<MMLink> linksThatNeedReplacing = new List<MMLink>();
            List<IEquationNode> nodesOutsideThisSubTreeToUpdate = new List<IEquationNode>();
            // Neighbours of both nodes are captured now, since the links are torn down below. They
            // are revalidated after the merge.
            nodesOutsideThisSubTreeToUpdate.AddRange(precsAndDeps(varToKeep));
            nodesOutsideThisSubTreeToUpdate.AddRange(precsAndDeps(varToBeMerged));
            if (!varToBeMerged.IsPlaceholder && !varToBeMerged.IsInput)
            {
                // An incoming placeholder or input has no formula worth keeping, so varToKeep
                // keeps its own equation.
                varToKeep.EquationOBXInternal = varToBeMerged.EquationOBXInternal; //If source var is input we want to keep the equation for the precedents etc, so we don't copy it.
            }
            removeOpeningBalance(varToKeep, varToBeMerged);

            foreach (MMLink outLink in varToBeMerged.GetAllOutgoingLinks().ToList())
            {
                if (outLink.Destination != null && outLink.Destination is IEquationNode) //Stock equations are links so we don't want to mess those up
                {
                    IEquationNode destination = (IEquationNode)outLink.Destination;
                    if (!string.IsNullOrEmpty(destination.EquationOBXInternal))
                    {
                        // Every occurrence of the old variable's equation-format name in a
                        // dependent formula is replaced textually by the kept node's name.
                        string eqn = destination.EquationOBXInternal.Replace(varToBeMerged.VarNameInEquationFormat, varToKeep.VarNameInEquationFormat);
                        destination.EquationOBXInternal = eqn;
                    }

                    linksThatNeedReplacing.Add(outLink);
                }
            }

            //give varToKeep report line, some will be overridden later
            if (varToBeMerged.IsReportLineItem)
            {
                List<IReportLine> relatedReportLines = varToBeMerged.ReportLines.ToList();
                string nameToBeUsed = varToKeep.Name;
                foreach (IReportLine line in relatedReportLines)
                {
                    // Reassigning AssociatedSchematicNode can reset the sign flag and preferred
                    // name, so both are read first. The sign is restored, and the kept node's name
                    // is written only where the line had no preferred name of its own.
                    bool lineHasPrefferedName = line.HasPreferredName;
                    string preferredName = line.PreferredName;
                    bool doesItNeedFlipping = line.SwitchSignForReport;
                    line.AssociatedSchematicNode = varToKeep;
                    line.PreferredName = lineHasPrefferedName ? preferredName : "";
                    line.SwitchSignForReport = doesItNeedFlipping;

                    if (!lineHasPrefferedName)
                    {
                        line.PreferredName = nameToBeUsed;
                    }
                }
                varToBeMerged.ReportLines.Clear();
            }

            // The links are only detached here. Updating the equations above lets later
            // consistency passes rebuild them against varToKeep.
            foreach (MMLink link in linksThatNeedReplacing)
            {
                // This used to do re-linking. But that seems like a bad idea, and certainly broke things when linking to input placeholders as they sometimes were external involved in circular links or not.
                // Now we're just removing links, and letting the backendAdd replace them.
                if (link.Origin != null)
                {
                    link.Origin.OutgoingLinks.Remove(link);
                }
                if (link.Destination != null)
                {
                    link.Destination.IncomingLinks.Remove(link);
                }
            }
            //remove that var
            if (!varToKeep.HasUnits)
            {
                varToKeep.Units = varToBeMerged.Units;
            }

            if (varToBeMerged.Parent != null)
            {
                // A stock's opening-balance variable is removed along with the stock so it is not
                // left behind as an orphan, unless it has been handed to the kept stock.
                IStockNode keptStock = varToKeep as IStockNode;
                IStockNode mergedStock = varToBeMerged as IStockNode;
                if (keptStock == null || mergedStock == null || keptStock.InitialOpeningVariable != mergedStock.InitialOpeningVariable)
                {
                    removeOpeningBalanceIfExists(varToBeMerged);
                }
                varToBeMerged.Parent.RemoveNode(varToBeMerged, true);
            }
            if (varToBeMerged.Group != null)
            {
                // EXT-78 - if varToBeMerged is in a model shape, we need to remove it from the list of children manually as the RemoveNode method doesn't do that
                // because of priorities etc.
                varToBeMerged.Group.RemoveChild(varToBeMerged);
            }
            // Hides errors - shouldn't have to do this.
            updateLinks(varToKeep);

            // Now, varToKeep is on the Diagam, but may not be totally inconsistent with it, namely it may have links made to it which are now part of its equaiton, but which didn't have links in its PRECEDENTS (or places
            // further upstream).
            // I could just update these equations, but that leaves us with the same problem for all the ones that have been updated this way.
            // Just too much ripple. So just to be safe, we're going to declare ourselves inconsistent with the Diagram.
            // Importantly, we're not throwing any changes to the user.
            foreach (IEquationNode node in nodesOutsideThisSubTreeToUpdate)
            {
                // A failure on one neighbour is logged and skipped so the rest are still checked.
                // The removed node is excluded.
                try
                {
                    if (node != varToBeMerged)
                    {
                        DiagramValidator.EquationConsistentWithDiagram(node);
                    }
                }
                catch (Exception exc)
                {
                    Telemetry.ReportException(exc);
                }
            }

            if (varToKeep.Group != null && varToKeep.Group.IsUnallocatedGroup && groupToKeepIn != null && !groupToKeepIn.IsUnallocatedGroup)
            {
                varToKeep.MoveToGroup(groupToKeepIn);
            }

            return varToKeep;
        }

        private static void removeOpeningBalanceIfExists(IEquationNode varToBeMerged)
        {
            IStockNode finalStock = varToBeMerged as IStockNode;
            if (finalStock != null)
            {
                IEquationNode initialBalToDelete = finalStock.InitialOpeningVariable;
                if (initialBalToDelete != null)
                {
                    if (initialBalToDelete.Parent != null)
                    {
                        initialBalToDelete.Parent.RemoveNode(initialBalToDelete, true);
                    }
                }
            }
        }

        private static IEnumerable<IEquationNode> precsAndDeps(IEquationNode pNode)
        {
            List<IEquationNode> precedentsAndDependents = new List<IEquationNode>();
            if (pNode.HasPrecedents)
            {
                addIfNotAlreadyThere(precedentsAndDependents, pNode.Precedents);
            }
            if (pNode.HasDependents)
            {
                addIfNotAlreadyThere(precedentsAndDependents, pNode.Dependents);
            }
            return precedentsAndDependents;
        }

        private static void addIfNotAlreadyThere(List<IEquationNode> pList, List<IEquationNode> itemsToAdd)
        {
            foreach (IEquationNode var in itemsToAdd)
            {
                if (!(pList.Contains(var)))
                {
                    pList.Add(var);
                }
            }
        }
    }
}

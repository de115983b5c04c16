/*
 * Moves the nodes currently selected in the KanBan tree into a target group or onto a report. Move
 * first gathers every selected node by walking KanBanViewModel.Instance depth-first. It then sends
 * each equation to MoveEquation and each group to MoveGroup. These per-node methods skip any move
 * that the target refuses or that would change nothing. Group moves rewire view-model Children and
 * Parent links and insert at the front of the target. Report moves leave the tree alone and append
 * a report line instead.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using UINext;

namespace UINext.ViewModels
{
    public class MoveServiceProvider
    {
        /// <summary>
        /// The target group's model decides whether the node's model may become its child.
        /// </summary>
        public bool AcceptsChild(GroupNodeViewModel groupToMoveTo, NodeViewModel nodeToMove)
        {
            return groupToMoveTo.Model.AcceptsChildNode(nodeToMove.Node);
        }
        
        public bool IsNodePartOfGroup(GroupNodeViewModel groupNode, NodeViewModel node)
        {
            // Only direct children count; a node nested deeper inside the group returns false.
            return groupNode.Children.Contains(node);
        }

        public void Move(GroupNodeViewModel groupToMoveTo)
        {
            // The list is built in full before any move, so moving nodes cannot change which ones
            // are visited.
            List<NodeViewModel> selectedNodes = GetSelectedNodes();

            foreach (var node in selectedNodes)
            {
                var equationNode = node as EquationNodeViewModel;
                if (equationNode != null)
                {
                    MoveEquation(groupToMoveTo, equationNode);
                    continue;
                }
                // A node that is neither an equation nor a group is skipped.
                var groupNode = node as GroupNodeViewModel;
                if (groupNode != null)
                {
                    MoveGroup(groupToMoveTo, groupNode);
                }
            }
        }

        public void Move(ReportViewModel reportToMoveTo)
        {
            List<NodeViewModel> selectedNodes = GetSelectedNodes();

            // Only equations go onto a report; selected groups are ignored.
            foreach (var node in selectedNodes)
            {
                var equationNode = node as EquationNodeViewModel;
                if (equationNode != null)
                {
                    MoveEquation(reportToMoveTo, equationNode);
                }
            }
        }

        public void MoveEquation(GroupNodeViewModel groupToMoveTo, EquationNodeViewModel equationToMove)
        {
            GroupNodeViewModel currentParent = equationToMove.Parent as GroupNodeViewModel;
            // An equation whose Parent is not a group stays where it is.
            if (currentParent == null)
            {
                return;
            }

            if (IsNodePartOfGroup(groupToMoveTo, equationToMove))
            {
                return;
            }

            if (!AcceptsChild(groupToMoveTo, equationToMove))
            {
                return;
            }

            // Each moved node is inserted at index 0, so a batch ends up in reverse order: if A is
            // selected before B, B ends above A in the target.
            currentParent.Children.Remove(equationToMove);
            groupToMoveTo.Children.Insert(0, equationToMove);
            equationToMove.Parent = groupToMoveTo;

            // Make parent foldable as it will have at least one child
            groupToMoveTo.Foldable = true;
        }

        public void MoveEquation(ReportViewModel reportToMoveTo, EquationNodeViewModel equationToMove)
        {
            // The equation keeps its place in the tree, and a new line built from its model is
            // appended. There is no check for an existing line, so moving the same equation again
            // adds another line.
            var rptLine = KanBanViewModel.Instance.MainWindowVM.mainScreenProxy.ReportAddItemFromEquationNode(reportToMoveTo.Model, equationToMove.Model);
            reportToMoveTo.Model.ReportLines.Add(rptLine);
        }

        public void MoveGroup(GroupNodeViewModel groupToMoveTo, GroupNodeViewModel groupToMove)
        {
            // Built-in groups are never moved.
            if (groupToMove.IsBuiltIn)
            {
                return;
            }

            if (IsNodePartOfGroup(groupToMoveTo, groupToMove))
            {
                return;
            }

            if (!AcceptsChild(groupToMoveTo, groupToMove))
            {
                return;
            }

            // A group's parent is either the KanBan root, whose TopLevelNodes holds it, or another
            // group. If it is neither, nothing is removed before the insert below.
            KanBanViewModel currentRootParent = groupToMove.Parent as KanBanViewModel;
            if (currentRootParent != null)
            {
                currentRootParent.TopLevelNodes.Remove(groupToMove);
            }
            else
            {
                GroupNodeViewModel currentGroupParent = groupToMove.Parent as GroupNodeViewModel;
                if (currentGroupParent != null)
                {
                    currentGroupParent.Children.Remove(groupToMove);
                }
            }

            groupToMoveTo.Children.Insert(0, groupToMove);
            groupToMove.Parent = groupToMoveTo;

            // Make parent foldable as it will have at least one child
            groupToMoveTo.Foldable = true;
        }

        private List<NodeViewModel> GetSelectedNodes()
        {
            List<NodeViewModel> selectedNodes = new List<NodeViewModel>();
            // The walk is depth-first, so a selected group comes before its selected descendants,
            // and both are listed when both are selected.
            foreach (var node in KanBanViewModel.Instance.TopLevelNodes)
            {
                if (node.Selected)
                {
                    selectedNodes.Add(node);
                }
                var group = node as GroupNodeViewModel;
                if (group != null)
                {
                    selectedNodes.AddRange(GetSelectedNodesInGroup(group));
                }
            }

            return selectedNodes;
        }

        private List<NodeViewModel> GetSelectedNodesInGroup(GroupNodeViewModel group)
        {
            List<NodeViewModel> selectedNodes = new List<NodeViewModel>();
            foreach (var node in group.Children)
            {
                if (node.Selected)
                {
                    selectedNodes.Add(node);
                }
                var subGroup = node as GroupNodeViewModel;
                if (subGroup != null)
                {
                    selectedNodes.AddRange(GetSelectedNodesInGroup(subGroup));
                }
            }
            return selectedNodes;
        }
    }
}

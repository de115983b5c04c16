using System.Collections.Generic;
using System.Linq;

namespace UINext.ViewModels
{
    /// <summary>
    /// Finds the neighbours of a node on the board, for the arrow keys and the move commands. The
    /// board's root holds the sheets side by side; each sheet lists its sections and items from
    /// top to bottom. Each finder gives null where there is no neighbour.
    /// </summary>
    public static class NodeViewModelMover
    {
        /// <summary>
        /// The node above within the same group. With crossGroups, the first node of a group
        /// finds the last node of the section above it, or else its own group (when that is not
        /// a sheet).
        /// </summary>
        public static NodeViewModel NodeAbove(NodeViewModel node, bool crossGroups)
        {
            var siblings = Siblings(node);
            if (siblings == null || node.IsTopLevelNode) return null;
            int index = siblings.IndexOf(node);
            if (index > 0) return siblings[index - 1];
            if (!crossGroups) return null;
            var group = (GroupNodeViewModel)node.Parent;
            if (Neighbour(group, -1) is GroupNodeViewModel above && above.Children.Count > 0)
                return above.Children[above.Children.Count - 1];
            return group.IsTopLevelNode ? null : group;
        }

        /// <summary>
        /// The node below within the same group. With crossGroups, the last node of a group finds
        /// the first node of the section below it.
        /// </summary>
        public static NodeViewModel NodeBelow(NodeViewModel node, bool crossGroups)
        {
            var siblings = Siblings(node);
            if (siblings == null || node.IsTopLevelNode) return null;
            int index = siblings.IndexOf(node);
            if (index >= 0 && index < siblings.Count - 1) return siblings[index + 1];
            if (!crossGroups) return null;
            var group = (GroupNodeViewModel)node.Parent;
            if (Neighbour(group, 1) is GroupNodeViewModel below && below.Children.Count > 0)
                return below.Children[0];
            return null;
        }

        public static NodeViewModel NodeToLeft(NodeViewModel node) => Across(node, -1);

        public static NodeViewModel NodeToRight(NodeViewModel node) => Across(node, 1);

        /// <summary>
        /// Where the group goes on the root when it moves left: a sheet takes the place of the
        /// sheet on its left (-1 for the first), a section becomes the sheet before its own.
        /// </summary>
        public static int IndexNodeToLeft(GroupNodeViewModel group)
        {
            var sheet = Sheet(group, out var sheets);
            if (sheets == null) return -1;
            int index = sheets.IndexOf(sheet);
            if (group.IsTopLevelNode) return index > 0 ? index - 1 : -1;
            return index;
        }

        /// <summary>
        /// As IndexNodeToLeft, to the right: a sheet swaps with the one on its right (-1 for the
        /// last), a section becomes the sheet after its own.
        /// </summary>
        public static int IndexNodeToRight(GroupNodeViewModel group)
        {
            var sheet = Sheet(group, out var sheets);
            if (sheets == null) return -1;
            int index = sheets.IndexOf(sheet);
            if (group.IsTopLevelNode) return index < sheets.Count - 1 ? index + 1 : -1;
            return index + 1;
        }

        /// <summary>
        /// The node in the same row of the neighbouring sheet, or that sheet itself when it has
        /// no such row (the node then goes to its end).
        /// </summary>
        private static NodeViewModel Across(NodeViewModel node, int step)
        {
            if (node == null) return null;
            var sheet = Sheet(node, out var sheets);
            if (sheets == null) return null;
            int index = sheets.IndexOf(sheet) + step;
            if (index < 0 || index >= sheets.Count) return null;
            var target = sheets[index] as GroupNodeViewModel;
            if (target == null || node.IsTopLevelNode) return target;
            int row = Siblings(node)?.IndexOf(node) ?? -1;
            return row >= 0 && row < target.Children.Count ? target.Children[row] : target;
        }

        /// <summary>
        /// The group before (step -1) or after (step 1) this one in its own parent.
        /// </summary>
        private static NodeViewModel Neighbour(NodeViewModel node, int step)
        {
            var siblings = Siblings(node);
            if (siblings == null) return null;
            int index = siblings.IndexOf(node) + step;
            return index >= 0 && index < siblings.Count ? siblings[index] : null;
        }

        private static IList<NodeViewModel> Siblings(NodeViewModel node)
        {
            switch (node?.Parent)
            {
                case GroupNodeViewModel group:
                    return group.Children;
                case KanBanViewModel kanBan:
                    return kanBan.TopLevelNodes;
                default:
                    return null;
            }
        }

        private static NodeViewModel Sheet(NodeViewModel node, out IList<NodeViewModel> sheets)
        {
            var sheet = node;
            while (sheet.Parent is GroupNodeViewModel parent)
            {
                sheet = parent;
            }
            sheets = (sheet.Parent as KanBanViewModel)?.TopLevelNodes;
            return sheet;
        }
    }
}

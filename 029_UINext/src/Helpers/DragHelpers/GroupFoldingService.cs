/*
 * Unfolds tree groups one at a time while a drag hovers over them, then collapses them again so
 * only the drop target's branch stays open. TryUnfoldNew waits for GroupHoverCounterService before
 * each unfold and records every group it opens in the shared static list.
 * closeAllExceptDropTargetAndParents refolds that list, reopens the target's chain and starts a
 * new list.
 */
using FenbeRo;
using System.Collections.Generic;

namespace UINext.Helpers.DragHelpers
{
    /// <summary>
    /// Contains static methods to fold and unfold the required group in the TreeView
    /// </summary>
    internal static class GroupFoldingService
    {
        public static bool Try_FoldOld_UnfoldNew(IGroupNode newGroup)
        {
            return TryUnfoldNew(newGroup);
        }

        #region static unfolding methods to unfold the new group 

        private static bool TryUnfoldNew(IGroupNode newGroup)
        {
            // ShouldWait returns false only after the same folded group has been asked about for
            // at least 500 ms, so every earlier call leaves the tree unchanged.
            if (GroupHoverCounterService.ShouldWait(newGroup))
                return false;

            var didUnfolding = false;

            if (newGroup != null && newGroup.Folded)
            {
                _updatedExpandedGroupNodes.Add(newGroup);
                newGroup.Folded = false;
                didUnfolding = true;
            }

            return didUnfolding;
        }

        public static void closeAllExceptDropTargetAndParents(IGroupNode dropTarget)
        {
            if (dropTarget == null)
                return;

            if (_updatedExpandedGroupNodes != null)
            {
                foreach (var n in _updatedExpandedGroupNodes)
                {
                    n.Folded = true;
                }
            }

            // This runs after the refolding, so a target or ancestor that was in the list ends up
            // open.
            openItemAndAllParents(dropTarget);

            _updatedExpandedGroupNodes = new List<IGroupNode>();

        }

        private static void openItemAndAllParents(IGroupNode dropTarget)
        {
            dropTarget.Folded = false;
            var parent = dropTarget.Group;
            if (parent != null)
                openItemAndAllParents(parent);

        }

        #endregion //static unfolding methods to unfold the new group
        
        private static List<IGroupNode>  _updatedExpandedGroupNodes = new List<IGroupNode>();
    }
}

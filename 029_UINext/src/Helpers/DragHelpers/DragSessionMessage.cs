using FenbeRo;
using System.Collections.Generic;


namespace UINext.Helpers.DragHelpers
{
    // Contains a list of all Expanded Nodes, created when the mouse enters the treeview, and restores the entire treeview to this list when the mouse exits
    public class DragSessionMessage
    {
        public DragSessionMessage(List<IGroupNode> expandedGroupNodes)
        {
            // The list is stored as given, not copied, so later changes made to it show up here.
            ExpandedGroupNodes = expandedGroupNodes;
        }
        public List<IGroupNode> ExpandedGroupNodes { get; set; } = null;
    }
}

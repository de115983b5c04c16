/*
 * Unfolds every folded group among a node's ancestors so the node can be seen. Ancestors that are
 * not groups are skipped.
 */
using FenbeRo;
using System.Linq;


namespace UINext.Helpers
{
    internal static class NodeHelpers
    {
        internal static void UnfoldAncestors(this INode node)
        {
            foreach (var parent in node.GetAncestors().OfType<IGroupNode>())
            {
                if (parent.Folded)
                {
                    parent.Folded = false;
                }
            }
        }
    }
}

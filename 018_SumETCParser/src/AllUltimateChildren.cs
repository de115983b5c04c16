/*
 * Collects the leaf nodes of an Irony parse tree, depth-first from left to right, by recursing
 * from the root.
 */
using Irony.Parsing;
using System.Collections.Generic;

internal class AllUltimateChildren
{
    static List<ParseTreeNode> _allChildren;
    public static List<ParseTreeNode> FindAllChildren(ParseTreeNode RootNode)
    {
        _allChildren = new List<ParseTreeNode>();
        addChildren(RootNode);
        return _allChildren;
    }

    private static void addChildren(ParseTreeNode pNode)
    {
        // A node whose ChildNodes is null or empty counts as a leaf, so a childless root comes
        // back alone.
        if (pNode.ChildNodes is null || pNode.ChildNodes.Count == 0)
        {
            _allChildren.Add(pNode);
            return;
        }
        foreach (object childNode in pNode.ChildNodes)
            addChildren((ParseTreeNode)childNode);
    }
}

using System.Collections.Generic;
using System.Linq;
using Telerik.WinControls.UI;

namespace Mitero.Library.Components
{
    /// <summary>
    /// Fills a tree of leaves under group nodes: each leaf is added under the path of group names
    /// given with it, and each group shows how many leaves lie under it.
    /// </summary>
    public class RadTreeHelper
    {
        private readonly RadTreeView _tree;
        private readonly Dictionary<RadTreeNode, string> _groupNames = new Dictionary<RadTreeNode, string>();

        public RadTreeHelper(RadTreeView tree)
        {
            _tree = tree;
        }

        /// <summary>Check boxes on every node, with no node selected.</summary>
        public void ShowCheckboxesWithoutSelection()
        {
            _tree.CheckBoxes = true;
            _tree.SelectedNode = null;
        }

        /// <summary>Empties the tree.</summary>
        public void Init()
        {
            _tree.Nodes.Clear();
            _groupNames.Clear();
        }

        /// <summary>Adds a leaf with the value under the group path (created when missing).</summary>
        public RadTreeNode AddNewNode(string text, object value, bool checkable, bool isChecked, params string[] groupPath)
        {
            var nodes = _tree.Nodes;
            foreach (var group in groupPath)
            {
                var node = nodes.FirstOrDefault(n => _groupNames.TryGetValue(n, out var name) && name == group);
                if (node == null)
                {
                    node = new RadTreeNode(group) { Checked = isChecked };
                    _groupNames[node] = group;
                    nodes.Add(node);
                }
                nodes = node.Nodes;
            }
            var leaf = new RadTreeNode(text) { Value = value, Checked = checkable && isChecked };
            nodes.Add(leaf);
            return leaf;
        }

        /// <summary>Sorts the groups and leaves by name and writes the leaf count after each group's name; expands all when asked.</summary>
        public void SortAndUpdateCount(bool expand)
        {
            SortAndCount(_tree.Nodes, expand);
        }

        private int SortAndCount(RadTreeNodeCollection nodes, bool expand)
        {
            nodes.Sort((a, b) => string.Compare(Name(a), Name(b), System.StringComparison.CurrentCultureIgnoreCase));
            int count = 0;
            foreach (var node in nodes)
            {
                if (_groupNames.TryGetValue(node, out var name))
                {
                    int leaves = SortAndCount(node.Nodes, expand);
                    node.Text = name + " (" + leaves + ")";
                    node.Expanded = expand;
                    count += leaves;
                }
                else count++;
            }
            return count;
        }

        private string Name(RadTreeNode node) => _groupNames.TryGetValue(node, out var name) ? name : node.Text;

        internal static IEnumerable<RadTreeNode> AllNodes(IEnumerable<RadTreeNode> nodes) =>
            nodes.SelectMany(n => new[] { n }.Concat(AllNodes(n.Nodes)));
    }
}

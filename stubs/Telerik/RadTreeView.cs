// Stand-in for Telerik UI for WinForms (Telerik.WinControls.UI): the tree view with check boxes that 009's selection
// filter fills. It keeps its nodes in memory and draws them as a plain list; no theme or rendering of Telerik's is rebuilt.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace Telerik.WinControls.UI
{
    public class RadTreeNode
    {
        public RadTreeNode() { Nodes = new RadTreeNodeCollection(this); }
        public RadTreeNode(string text) : this() { Text = text; }
        public string Text { get; set; } = "";
        public object Value { get; set; }
        public object Tag { get; set; }
        public string Name { get; set; }
        public bool Checked { get; set; }
        public bool Expanded { get; set; }
        public bool Visible { get; set; } = true;
        public RadTreeNode Parent { get; internal set; }
        public RadTreeNodeCollection Nodes { get; }
        public int Level => Parent == null ? 0 : Parent.Level + 1;
        public void Expand() => Expanded = true;
        public void Collapse() => Expanded = false;
        public override string ToString() => Text;
    }

    public class RadTreeNodeCollection : IEnumerable<RadTreeNode>
    {
        private readonly List<RadTreeNode> _nodes = new List<RadTreeNode>();
        private readonly RadTreeNode _owner;
        internal RadTreeNodeCollection(RadTreeNode owner) { _owner = owner; }
        public int Count => _nodes.Count;
        public RadTreeNode this[int index] => _nodes[index];
        public RadTreeNode this[string name] => _nodes.FirstOrDefault(n => n.Name == name || n.Text == name);
        public RadTreeNode Add(string text) { var n = new RadTreeNode(text); Add(n); return n; }
        public void Add(RadTreeNode node) { node.Parent = _owner; _nodes.Add(node); }
        public void Remove(RadTreeNode node) => _nodes.Remove(node);
        public void Clear() => _nodes.Clear();
        public void Sort(Comparison<RadTreeNode> comparison) => _nodes.Sort(comparison);
        public IEnumerator<RadTreeNode> GetEnumerator() => _nodes.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _nodes.GetEnumerator();
    }

    public class RadTreeView : Control
    {
        private readonly RadTreeNode _root = new RadTreeNode();
        private int _updates;
        public RadTreeNodeCollection Nodes => _root.Nodes;
        public string ThemeName { get; set; }
        public bool CheckBoxes { get; set; }
        /// <summary>
        /// TriStateMode is only stored here: checking a node changes no other node. In Telerik's
        /// tri-state mode, a check carries down to the children and the parent shows an
        /// indeterminate state.
        /// </summary>
        public bool TriStateMode { get; set; }
        public bool ShowLines { get; set; }
        public bool MultiSelect { get; set; }
        public bool ExpandOnClick { get; set; }
        /// <summary>
        /// In this stub a click selects nothing, and setting SelectedNode raises no event.
        /// Telerik's tree selects on click and raises its selection-changed events.
        /// </summary>
        public RadTreeNode SelectedNode { get; set; }
        public IEnumerable<RadTreeNode> CheckedNodes => All(Nodes).Where(n => n.Checked);

        public void BeginUpdate() => _updates++;
        public void EndUpdate() { if (_updates > 0) _updates--; if (_updates == 0) Invalidate(); }
        public IDisposable DeferRefresh() { BeginUpdate(); return new Deferral(this); }
        public void ExpandAll() { foreach (var n in All(Nodes)) n.Expanded = true; }
        public void CollapseAll() { foreach (var n in All(Nodes)) n.Expanded = false; }

        internal static IEnumerable<RadTreeNode> All(IEnumerable<RadTreeNode> nodes) => nodes.SelectMany(n => new[] { n }.Concat(All(n.Nodes)));

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            int y = 0;
            foreach (var n in Visible(Nodes))
            {
                TextRenderer.DrawText(e.Graphics, (CheckBoxes ? (n.Checked ? "[x] " : "[ ] ") : "") + n.Text, Font, new Point(4 + 16 * n.Level, y), ForeColor);
                y += Font.Height + 2;
            }
        }

        private static IEnumerable<RadTreeNode> Visible(IEnumerable<RadTreeNode> nodes) =>
            nodes.SelectMany(n => new[] { n }.Concat(n.Expanded ? Visible(n.Nodes) : Enumerable.Empty<RadTreeNode>()));

        private sealed class Deferral : IDisposable
        {
            private readonly RadTreeView _tree;
            public Deferral(RadTreeView tree) { _tree = tree; }
            public void Dispose() => _tree.EndUpdate();
        }
    }
}

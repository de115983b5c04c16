using System.Windows.Forms;
using Telerik.WinControls.UI;

namespace Mitero.Library.Components
{
    /// <summary>
    /// A tree view with a tool bar above it: check or uncheck all nodes, expand or collapse the
    /// selected one, and a filter box. The Mitero_* properties show or hide the tool bar's parts.
    /// </summary>
    public class TreeViewToolbar2 : UserControl
    {
        public RadTreeView TreeView { get; } = new RadTreeView { Dock = DockStyle.Fill };
        public ToolStrip ToolStrip { get; } = new ToolStrip { Dock = DockStyle.Top };
        public ToolStripButton ButtonCheckAll { get; } = new ToolStripButton("Check all");
        public ToolStripButton ButtonUncheckAll { get; } = new ToolStripButton("Uncheck all");
        public ToolStripButton ButtonCheckSelected { get; } = new ToolStripButton("Check selected");
        public ToolStripButton ButtonExpandSelected { get; } = new ToolStripButton("Expand");
        public ToolStripButton ButtonCollapseSelected { get; } = new ToolStripButton("Collapse");
        public ToolStripButton ButtonFilter { get; } = new ToolStripButton("Filter");
        public ToolStripSeparator ToolStripSeparator2 { get; } = new ToolStripSeparator();
        public ToolStripLabel ToolStripLabel { get; } = new ToolStripLabel("Filter:");
        public ToolStripTextBox TextBoxFilter { get; } = new ToolStripTextBox();

        public TreeViewToolbar2()
        {
            ToolStrip.Items.AddRange(new ToolStripItem[] { ButtonCheckAll, ButtonUncheckAll, ButtonCheckSelected, ButtonExpandSelected, ButtonCollapseSelected, ToolStripSeparator2, ToolStripLabel, TextBoxFilter, ButtonFilter });
            ButtonCheckAll.Click += (s, e) => Mitero_CheckAllNodes();
            ButtonUncheckAll.Click += (s, e) => SetChecked(false);
            ButtonCheckSelected.Click += (s, e) => { if (TreeView.SelectedNode != null) TreeView.SelectedNode.Checked = true; };
            ButtonExpandSelected.Click += (s, e) => TreeView.SelectedNode?.Expand();
            ButtonCollapseSelected.Click += (s, e) => TreeView.SelectedNode?.Collapse();
            Controls.Add(TreeView);
            Controls.Add(ToolStrip);
        }

        public bool Mitero_ExpandOnClick { get => TreeView.ExpandOnClick; set => TreeView.ExpandOnClick = value; }
        public bool Mitero_ShowCheckBox { get => TreeView.CheckBoxes; set => TreeView.CheckBoxes = value; }
        public bool Mitero_ShowCheckButtons { get => ButtonCheckAll.Visible; set { ButtonCheckAll.Visible = value; ButtonUncheckAll.Visible = value; } }
        public bool Mitero_ShowCheckSelectedButton { get => ButtonCheckSelected.Visible; set => ButtonCheckSelected.Visible = value; }
        public bool Mitero_ShowExpandSelected { get => ButtonExpandSelected.Visible; set { ButtonExpandSelected.Visible = value; ButtonCollapseSelected.Visible = value; } }
        public bool Mitero_ShowFilterButton { get => ButtonFilter.Visible; set => ButtonFilter.Visible = value; }
        public bool Mitero_ShowFilterTextBox { get => TextBoxFilter.Visible; set { TextBoxFilter.Visible = value; ToolStripLabel.Visible = value; } }

        /// <summary>Checks every node of the tree.</summary>
        public void Mitero_CheckAllNodes() => SetChecked(true);

        private void SetChecked(bool value)
        {
            foreach (var node in RadTreeHelper.AllNodes(TreeView.Nodes)) node.Checked = value;
            TreeView.Invalidate();
        }
    }
}

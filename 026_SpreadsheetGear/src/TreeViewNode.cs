/*
 * Exposes a WinForms tree node through ITreeViewNode by forwarding each explicit member to the
 * node's own properties, child collection and expand or collapse calls.
 */
using System.Runtime.CompilerServices;
using System.Windows.Forms;

internal class TreeViewNode : TreeNode, ITreeViewNode
{
	[SpecialName]
	bool ITreeViewNode.GetChecked()
	{
		return base.Checked;
	}

	[SpecialName]
	void ITreeViewNode.SetChecked(bool value)
	{
		if (base.Checked != value)
		{
			base.Checked = value;
		}
	}

	[SpecialName]
	bool ITreeViewNode.GetExpanded()
	{
		return base.IsExpanded;
	}

	[SpecialName]
	void ITreeViewNode.SetExpanded(bool value)
	{
		if (base.IsExpanded != value)
		{
			if (value)
			{
				base.Expand();
			}
			else
			{
				base.Collapse();
			}
		}
	}

	[SpecialName]
	int ITreeViewNode.GetChildCount()
	{
		return base.Nodes.Count;
	}

	[SpecialName]
	ITreeViewNode ITreeViewNode.GetParent()
	{
		// A top-level node, or a parent of another node type, yields null.
		return base.Parent as ITreeViewNode;
	}

	[SpecialName]
	object ITreeViewNode.GetTag()
	{
		return base.Tag;
	}

	[SpecialName]
	void ITreeViewNode.SetTag(object value)
	{
		base.Tag = value;
	}

	[SpecialName]
	string ITreeViewNode.GetText()
	{
		return base.Text;
	}

	[SpecialName]
	void ITreeViewNode.SetText(string value)
	{
		base.Text = value;
	}

	void ITreeViewNode.AddChild(ITreeViewNode child)
	{
		// The child is cast to TreeViewNode, so any other ITreeViewNode implementation is passed
		// as null.
		base.Nodes.Add(child as TreeViewNode);
	}

	ITreeViewNode ITreeViewNode.GetChild(int index)
	{
		return base.Nodes[index] as ITreeViewNode;
	}
}

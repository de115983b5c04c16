/*
 * Records which nodes of a WinForms TreeView are expanded or selected and can round-trip that
 * record through XML. Capture walks the live tree into a NodeState tree, and ToXml writes it as
 * nested elements named after the node names. FromXml rebuilds that tree, and Restore matches
 * states to live nodes by name and text, expands them and remembers the selected node. Only
 * expanded or selected nodes are recorded, and only the children of expanded ones.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using System.Xml;

internal class TreeViewState
{
	/// <summary>
	/// Holds one recorded node: its Name becomes the XML element name, and its children hold only
	/// recorded descendants.
	/// </summary>
	private class NodeState
	{
		private bool expanded;

		private bool selected;

		private string name;

		private string text;

		private List<NodeState> children;

		internal NodeState()
		{
			children = new List<NodeState>();
		}

		[SpecialName]
		internal bool IsExpanded()
		{
			return this.expanded;
		}

		[SpecialName]
		internal void SetExpanded(bool value)
		{
			this.expanded = value;
		}

		[SpecialName]
		internal bool IsSelected()
		{
			return this.selected;
		}

		[SpecialName]
		internal void SetSelected(bool value)
		{
			this.selected = value;
		}

		[SpecialName]
		internal string GetName()
		{
			return this.name;
		}

		[SpecialName]
		internal void SetName(string value)
		{
			this.name = value;
		}

		[SpecialName]
		internal List<NodeState> GetChildren()
		{
			return this.children;
		}

		[SpecialName]
		internal string GetText()
		{
			return this.text;
		}

		[SpecialName]
		internal void SetText(string value)
		{
			this.text = value;
		}
	}

	private List<NodeState> nodeStates;

	/// <summary>
	/// Only Restore sets this; it stays null when no recorded selected node matched.
	/// </summary>
	private TreeNode selectedNode;

	private const string _textAttr = "text";

	private const string _expandedAttr = "expanded";

	private const string _selectedAttr = "selected";

	internal TreeViewState()
	{
		this.nodeStates = new List<NodeState>();
	}

	[SpecialName]
	internal TreeNode GetSelectedNode()
	{
		return this.selectedNode;
	}

	/// <summary>
	/// Returns null for null or empty input and for any failure. Because ReadNodes casts every
	/// child to XmlElement, a leading XML declaration, comment or text node also ends in null.
	/// </summary>
	internal static TreeViewState FromXml(string xml)
	{
		if (xml != null && xml.Length > 0)
		{
			try
			{
				XmlDocument document = new XmlDocument
				{
					XmlResolver = null
				};
				document.LoadXml(xml);
				TreeViewState state = new TreeViewState();
				state.ReadNodes(document.ChildNodes, state.nodeStates);
				return state;
			}
			catch (Exception)
			{
			}
		}
		return null;
	}

	internal string ToXml()
	{
		string result = "";
		try
		{
			XmlDocument xmlDocument = new XmlDocument();
			xmlDocument.XmlResolver = null;
			xmlDocument.PreserveWhitespace = false;
			// A document allows one root, so only the first top-level record is written. With no
			// records DocumentElement is null and the caught exception yields "", as does a node
			// Name that is not a valid XML name.
			this.WriteNodes(xmlDocument, xmlDocument, this.nodeStates.GetRange(0, Math.Min(1, this.nodeStates.Count)));
			return xmlDocument.DocumentElement.OuterXml;
		}
		catch (Exception)
		{
		}
		return result;
	}

	internal void Restore(TreeView treeView)
	{
		this.RestoreNodes(treeView.Nodes, this.nodeStates);
	}

	internal void Capture(TreeView treeView)
	{
		this.CaptureNodes(treeView.Nodes, this.nodeStates);
	}

	private void WriteNodes(XmlDocument document, XmlNode parent, List<NodeState> states)
	{
		for (int i = 0; i < states.Count; i++)
		{
			NodeState nodeState = states[i];
			XmlElement xmlElement = document.CreateElement(nodeState.GetName());
			xmlElement.SetAttribute(_textAttr, nodeState.GetText());
			this.SetBoolAttribute(xmlElement, _expandedAttr, nodeState.IsExpanded());
			this.SetBoolAttribute(xmlElement, _selectedAttr, nodeState.IsSelected());
			parent.AppendChild(xmlElement);
			if (nodeState.GetChildren().Count > 0)
			{
				this.WriteNodes(document, xmlElement, nodeState.GetChildren());
			}
		}
	}

	private void ReadNodes(XmlNodeList nodes, List<NodeState> states)
	{
		for (int i = 0; i < nodes.Count; i++)
		{
			XmlElement xmlElement = (XmlElement)nodes[i];
			string name = xmlElement.Name;
			string attribute = xmlElement.GetAttribute(_textAttr);
			bool expanded = this.GetBoolAttribute(xmlElement, _expandedAttr);
			bool selected = this.GetBoolAttribute(xmlElement, _selectedAttr);
			NodeState nodeState = new NodeState();
			nodeState.SetName(name);
			nodeState.SetText(attribute);
			nodeState.SetExpanded(expanded);
			nodeState.SetSelected(selected);
			states.Add(nodeState);
			if (xmlElement.ChildNodes.Count > 0)
			{
				this.ReadNodes(xmlElement.ChildNodes, nodeState.GetChildren());
			}
		}
	}

	private bool GetBoolAttribute(XmlElement element, string attributeName)
	{
		// Only an exact lowercase "true" counts; a missing attribute reads as empty and gives
		// false.
		return element.GetAttribute(attributeName).Equals("true");
	}

	private void SetBoolAttribute(XmlElement element, string attributeName, bool value)
	{
		element.SetAttribute(attributeName, value ? "true" : "false");
	}

	/// <summary>
	/// Nodes without a matching state are left as they are, not collapsed. If several match as
	/// selected, the last one visited wins.
	/// </summary>
	private void RestoreNodes(TreeNodeCollection nodes, List<NodeState> states)
	{
		for (int i = 0; i < nodes.Count; i++)
		{
			TreeNode treeNode = nodes[i];
			NodeState nodeState = this.FindState(states, treeNode);
			if (nodeState != null)
			{
				if (nodeState.IsExpanded())
				{
					treeNode.Expand();
				}
				if (nodeState.IsSelected())
				{
					this.selectedNode = treeNode;
				}
				if (nodeState.GetChildren().Count > 0)
				{
					this.RestoreNodes(treeNode.Nodes, nodeState.GetChildren());
				}
			}
		}
	}

	/// <summary>
	/// Returns the first state matching both name and text, so sibling nodes with equal name and
	/// text all map to the same state.
	/// </summary>
	private NodeState FindState(List<NodeState> states, TreeNode node)
	{
		for (int i = 0; i < states.Count; i++)
		{
			NodeState nodeState = states[i];
			if (string.Equals(nodeState.GetName(), node.Name) && string.Equals(nodeState.GetText(), node.Text))
			{
				return nodeState;
			}
		}
		return null;
	}

	/// <summary>
	/// Appends to the existing list without clearing it. A selected but collapsed node is recorded
	/// without its children.
	/// </summary>
	private void CaptureNodes(TreeNodeCollection nodes, List<NodeState> states)
	{
		for (int i = 0; i < nodes.Count; i++)
		{
			TreeNode treeNode = nodes[i];
			bool isExpanded = treeNode.IsExpanded;
			bool isSelected = treeNode.IsSelected;
			if (isExpanded || isSelected)
			{
				NodeState nodeState = new NodeState();
				nodeState.SetName(treeNode.Name);
				nodeState.SetText(treeNode.Text);
				nodeState.SetExpanded(isExpanded);
				nodeState.SetSelected(isSelected);
				states.Add(nodeState);
				if (treeNode.Nodes.Count > 0 && isExpanded)
				{
					this.CaptureNodes(treeNode.Nodes, nodeState.GetChildren());
				}
			}
		}
	}
}

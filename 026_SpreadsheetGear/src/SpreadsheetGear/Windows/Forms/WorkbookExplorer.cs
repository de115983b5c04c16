// The WinForms WorkbookExplorer, written for this build over the public SpreadsheetGear API of 024
// (the library's own explorer, ExplorerBase and its panels, rests on the missing UI internals): a
// tree of the set's workbooks, their worksheets and defined names, to add, rename, hide and delete
// sheets and to add, change and delete names.
using System;
using System.Windows.Forms;

using RENNOTIA.Windows.Forms;
using SGP = SpreadsheetGear.Windows.Forms.Properties;

namespace SpreadsheetGear.Windows.Forms
{
	/// <summary>
	/// A window that shows and changes the sheets and names of a workbook set's workbooks.
	/// </summary>
	public class WorkbookExplorer : Form
	{
		/// <summary>
		/// Lays out the tree on the left and the item panel on the right, then sizes and places the
		/// window from saved settings. Reload runs before the saved tree state is applied, so that
		/// state has nodes to work on; a null result from FromXml leaves the default selection
		/// alone.
		/// </summary>
		public WorkbookExplorer(IWorkbookSet workbookSet)
		{
			_workbookSet = workbookSet;
			Text = "Workbook Explorer";
			// LabelEdit lets sheets and names be renamed in place; each finished edit goes through
			// Tree_AfterLabelEdit, not straight into the node.
			_tree = new TreeView { Dock = DockStyle.Fill, HideSelection = false, LabelEdit = true };
			_tree.AfterSelect += (s, e) => ShowItem();
			_tree.AfterLabelEdit += Tree_AfterLabelEdit;

			_nameLabel = new Label { Text = "Name:", AutoSize = true };
			_nameBox = new TextBox { Width = 200 };
			_refersToLabel = new Label { Text = "Refers to:", AutoSize = true };
			_refersToBox = new TextBox { Width = 200 };
			_visibleLabel = new Label { Text = "Visible:", AutoSize = true };
			_visibleBox = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Width = 200 };
			_visibleBox.Items.Add(new EnumDetail<SheetVisibility>("Visible", SheetVisibility.Visible));
			_visibleBox.Items.Add(new EnumDetail<SheetVisibility>("Hidden", SheetVisibility.Hidden));
			_visibleBox.Items.Add(new EnumDetail<SheetVisibility>("Very hidden", SheetVisibility.VeryHidden));
			_applyButton = new Button { Text = "Apply", AutoSize = true };
			// Every button goes through Run, so each change holds the set's lock, shows a refused
			// change as a message and rebuilds the tree afterwards.
			_applyButton.Click += (s, e) => Run(ApplyItem);
			_addSheetButton = new Button { Text = "Add Worksheet", AutoSize = true };
			_addSheetButton.Click += (s, e) => Run(AddWorksheet);
			_addNameButton = new Button { Text = "Add Name", AutoSize = true };
			_addNameButton.Click += (s, e) => Run(AddName);
			_deleteButton = new Button { Text = "Delete", AutoSize = true };
			_deleteButton.Click += (s, e) => Run(DeleteItem);
			var panel = new FlowLayoutPanel { Dock = DockStyle.Fill, FlowDirection = FlowDirection.TopDown, WrapContents = false, Padding = new Padding(8) };
			panel.Controls.AddRange(new Control[] { _nameLabel, _nameBox, _refersToLabel, _refersToBox, _visibleLabel, _visibleBox, _applyButton, _addSheetButton, _addNameButton, _deleteButton });

			_split = new SplitContainer { Dock = DockStyle.Fill };
			_split.Panel1.Controls.Add(_tree);
			_split.Panel2.Controls.Add(panel);
			Controls.Add(_split);

			var settings = SGP.Settings.Default;
			// Only the width is checked: a saved width of 0 or less gives the 520 by 400 default.
			Size = settings.WorkbookExplorerSize.Width > 0 ? settings.WorkbookExplorerSize : new System.Drawing.Size(520, 400);
			// A negative coordinate means no location was saved, so Windows places the window.
			if (settings.WorkbookExplorerLocation.X >= 0 && settings.WorkbookExplorerLocation.Y >= 0)
			{
				StartPosition = FormStartPosition.Manual;
				Location = settings.WorkbookExplorerLocation;
			}
			// A saved distance below 50, such as 0, becomes 50, so the tree pane stays visible.
			_split.SplitterDistance = Math.Max(settings.WorkbookExplorerSplitterDistance, 50);
			Reload();
			TreeViewState saved = TreeViewState.FromXml(settings.WorkbookExplorerTreeViewState);
			if (saved != null)
				Restore(saved);
		}

		#region Tree
		/// <summary>
		/// Fills the tree from the workbook set, keeping what was expanded and selected.
		/// </summary>
		internal void Reload()
		{
			// The state is captured before Clear so that expanded and selected nodes come back
			// after the rebuild.
			var state = new TreeViewState();
			state.Capture(_tree);
			_tree.BeginUpdate();
			_tree.Nodes.Clear();
			// The set is read only under its lock, which the finally block releases even when
			// reading throws.
			_workbookSet.GetLock();
			try
			{
				IWorkbooks workbooks = _workbookSet.Workbooks;
				for (int i = 0; i < workbooks.Count; i++)
				{
					IWorkbook workbook = workbooks[i];
					// Name holds the node's kind, which Nodes.Find below searches by; Tag holds
					// the API object that the panel reads and changes.
					TreeNode bookNode = NewNode("Workbook", workbook.Name, workbook);
					IWorksheets worksheets = workbook.Worksheets;
					for (int j = 0; j < worksheets.Count; j++)
						bookNode.Nodes.Add(NewNode("Worksheet", worksheets[j].Name, worksheets[j]));
					// The Names node carries the workbook's INames collection, so ShowItem can
					// treat it as the place to type a new name.
					TreeNode namesNode = NewNode("Names", "Names", workbook.Names);
					foreach (IName name in workbook.Names)
						namesNode.Nodes.Add(NewNode("Name", name.Name, name));
					bookNode.Nodes.Add(namesNode);
					_tree.Nodes.Add(bookNode);
				}
			}
			finally
			{
				_workbookSet.ReleaseLock();
			}
			_tree.EndUpdate();
			Restore(state);
			// What was just added is selected, so its fields can be filled in next.
			if (_pendingSelection != null)
			{
				// The match is by text across all workbooks, and the last match wins. Names are
				// searched after worksheets, so a name that reads the same as a sheet ends up
				// selected.
				foreach (TreeNode node in _tree.Nodes.Find("Worksheet", true))
					if (node.Text == _pendingSelection)
						_tree.SelectedNode = node;
				foreach (TreeNode node in _tree.Nodes.Find("Name", true))
					if (node.Text == _pendingSelection)
						_tree.SelectedNode = node;
				_pendingSelection = null;
			}
			// With nothing restored or pending, the first workbook is expanded and selected.
			if (_tree.SelectedNode == null && _tree.Nodes.Count > 0)
			{
				_tree.Nodes[0].Expand();
				_tree.SelectedNode = _tree.Nodes[0];
			}
			ShowItem();
		}

		/// <summary>
		/// Applies the captured state to the current nodes, then selects the node the state
		/// reports, if it reports one.
		/// </summary>
		private void Restore(TreeViewState state)
		{
			state.Restore(_tree);
			if (state.GetSelectedNode() != null)
				_tree.SelectedNode = state.GetSelectedNode();
		}

		private static TreeNode NewNode(string kind, string text, object item)
		{
			return new TreeNode(text) { Name = kind, Tag = item };
		}

		internal TreeView Tree => _tree;

		/// <summary>
		/// Null when no node is selected, which makes the panel show nothing and disables most
		/// buttons.
		/// </summary>
		private object SelectedItem => _tree.SelectedNode?.Tag;

		/// <summary>
		/// The workbook of the selected node, or of its nearest workbook parent.
		/// </summary>
		private IWorkbook SelectedWorkbook
		{
			get
			{
				TreeNode node = _tree.SelectedNode;
				// Climbs from a worksheet to its workbook, and from a name through the Names node
				// to its workbook.
				while (node != null && !(node.Tag is IWorkbook))
					node = node.Parent;
				return node?.Tag as IWorkbook;
			}
		}
		#endregion

		#region Item panel
		/// <summary>
		/// Shows the fields and buttons that fit the selected item.
		/// </summary>
		private void ShowItem()
		{
			object item = SelectedItem;
			_workbookSet.GetLock();
			try
			{
				// The Names node matches none of these types, so its name box starts empty, ready
				// for a new name.
				_nameBox.Text = item is IWorksheet sheet ? sheet.Name : item is IName name ? name.Name : item is IWorkbook book ? book.Name : "";
				_refersToBox.Text = (item as IName)?.RefersTo ?? "";
				// The combo is set only for worksheets; for other items it keeps its last choice
				// but is disabled below.
				if (item is IWorksheet worksheet)
					foreach (EnumDetail<SheetVisibility> detail in _visibleBox.Items)
						if (detail.Value == worksheet.Visible)
							_visibleBox.SelectedItem = detail;
			}
			finally
			{
				_workbookSet.ReleaseLock();
			}
			// The Names node enables typing a name and its reference for Add Name, but not Apply
			// or Delete; a workbook node enables only the two add buttons.
			bool isSheet = item is IWorksheet, isName = item is IName, isNames = item is INames;
			_nameBox.Enabled = _nameLabel.Enabled = isSheet || isName || isNames;
			_refersToBox.Enabled = _refersToLabel.Enabled = isName || isNames;
			_visibleBox.Enabled = _visibleLabel.Enabled = isSheet;
			_applyButton.Enabled = isSheet || isName;
			_addSheetButton.Enabled = SelectedWorkbook != null;
			_addNameButton.Enabled = SelectedWorkbook != null;
			_deleteButton.Enabled = isSheet || isName;
			if (isNames)
				_nameBox.Text = "";
		}

		/// <summary>
		/// Runs a change under the set's lock; what the workbook refuses is shown, not thrown.
		/// </summary>
		private void Run(Action change)
		{
			// Reload takes the lock itself, so it runs after the release. It also runs after a
			// refused change, because part of that change may already have been made.
			_workbookSet.GetLock();
			try
			{
				change();
			}
			catch (Exception ex) when (ex is ArgumentException || ex is InvalidOperationException || ex is NotSupportedException)
			{
				MessageBox.Show(this, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
			finally
			{
				_workbookSet.ReleaseLock();
			}
			Reload();
		}

		internal void ApplyItem()
		{
			switch (SelectedItem)
			{
				case IWorksheet worksheet:
					// The name is set only when it differs, so a visibility-only change does not
					// rename the sheet.
					if (worksheet.Name != _nameBox.Text)
						worksheet.Name = _nameBox.Text;
					if (_visibleBox.SelectedItem is EnumDetail<SheetVisibility> detail && detail.Value != worksheet.Visible)
						worksheet.Visible = detail.Value;
					_tree.SelectedNode.Text = worksheet.Name;
					break;
				case IName name:
					if (name.Name != _nameBox.Text)
						name.Name = _nameBox.Text;
					// RefersTo is written on every apply, even when it has not changed.
					name.RefersTo = _refersToBox.Text;
					_tree.SelectedNode.Text = name.Name;
					break;
			}
		}

		internal void AddWorksheet()
		{
			// SelectedWorkbook is not null here because the button is enabled only when it is;
			// Reload then selects the new sheet by the name it was given.
			IWorksheet worksheet = SelectedWorkbook.Worksheets.Add();
			_pendingSelection = worksheet.Name;
		}

		/// <summary>
		/// Adds the name typed in the panel, referring to what the panel says.
		/// </summary>
		internal void AddName()
		{
			// Thrown as an ArgumentException so that Run shows it as a warning, as it does with
			// the workbook's own refusals.
			if (_nameBox.Text.Length == 0 || _refersToBox.Text.Length == 0)
				throw new ArgumentException("Type the name and what it refers to first.");
			SelectedWorkbook.Names.Add(_nameBox.Text, _refersToBox.Text);
			_pendingSelection = _nameBox.Text;
		}

		/// <summary>
		/// Items other than sheets and names are left untouched; the button is disabled for them
		/// anyway.
		/// </summary>
		internal void DeleteItem()
		{
			switch (SelectedItem)
			{
				case IWorksheet worksheet:
					worksheet.Delete();
					break;
				case IName name:
					name.Delete();
					break;
			}
		}

		private void Tree_AfterLabelEdit(object sender, NodeLabelEditEventArgs e)
		{
			// A null label comes from an edit that changed nothing; workbook and Names nodes
			// cannot be renamed.
			if (e.Label == null || e.Label.Length == 0 || !(e.Node.Tag is IWorksheet || e.Node.Tag is IName))
			{
				e.CancelEdit = true;
				return;
			}
			_tree.SelectedNode = e.Node;
			_nameBox.Text = e.Label;
			// The node keeps its old text until the apply succeeds. BeginInvoke runs the apply
			// after this event returns, because Reload clears the tree, including the node being
			// edited.
			e.CancelEdit = true;
			BeginInvoke((Action)(() => Run(ApplyItem)));
		}
		#endregion

		/// <summary>
		/// The panel is shown again once the form loads, so the enabled states fit the selection
		/// made in the constructor.
		/// </summary>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			ShowItem();
		}

		protected override void OnFormClosed(FormClosedEventArgs e)
		{
			var settings = SGP.Settings.Default;
			// Bounds are saved only in the normal state, so a maximized or minimized size is not
			// kept.
			if (WindowState == FormWindowState.Normal)
			{
				settings.WorkbookExplorerLocation = Location;
				settings.WorkbookExplorerSize = Size;
			}
			settings.WorkbookExplorerSplitterDistance = _split.SplitterDistance;
			var state = new TreeViewState();
			state.Capture(_tree);
			// The expanded and selected nodes are kept as XML for the constructor to restore next
			// time.
			settings.WorkbookExplorerTreeViewState = state.ToXml();
			try
			{
				settings.Save();
			}
			catch (System.Configuration.ConfigurationException)
			{
				// Settings that cannot be written are not kept; the explorer still closes.
			}
			base.OnFormClosed(e);
		}

		private readonly IWorkbookSet _workbookSet;
		private readonly TreeView _tree;
		private readonly SplitContainer _split;
		private readonly Label _nameLabel, _refersToLabel, _visibleLabel;
		private readonly TextBox _nameBox, _refersToBox;
		private readonly ComboBox _visibleBox;
		private readonly Button _applyButton, _addSheetButton, _addNameButton, _deleteButton;
		/// <summary>
		/// Text of the sheet or name just added, set by AddWorksheet and AddName and then used and
		/// cleared by Reload.
		/// </summary>
		private string _pendingSelection;
	}
}

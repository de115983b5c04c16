/*
 * Implements a Windows Forms explorer window: a tree of ExplorerNode items beside MainPanel, which
 * shows the panel belonging to the selected node. Each selection change, whether from a click, the
 * keyboard or a pending activation, runs ShowSelectedPanel, which swaps a cached panel into
 * MainPanel and resets the status text. A pending ActivationInfo held in activateInfo describes a
 * target node, expansion, a label edit, a control to focus and a saved tree state.
 * ApplyActivateInfo consumes it once, on load, on activation, after batched updates or on a tree
 * state reload. Tree state, window size and the splitter distance (stored DPI-unscaled) go through
 * the Setting* properties. Derived forms supply the real controls by overriding MainPanel,
 * TreeView, SplitContainer and StatusLabel, which return null here.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using RENNOTIA;
using RENNOTIA.Windows.Forms;
using SpreadsheetGear.Commands;

namespace RENNOTIA.Windows.Forms
{
	[EditorBrowsable(EditorBrowsableState.Never)]
	public class ExplorerBase : Form, IExplorerNavigator, IExplorerWindow
	{
		#region private variables
		/// <summary>
		/// Set by the internal constructor. The parameterless constructor leaves it null, so
		/// UIManager, CommandManager, DialogManager and the EnterUI/LeaveUI pair need the setter
		/// first.
		/// </summary>
		private WorkbookUIManager uiManager;
		/// <summary>
		/// Supplies the panel for each node. Dispose releases it and sets it to null, and
		/// ShowSelectedPanel returns early once it is null.
		/// </summary>
		private PanelCache panelCache;
		/// <summary>
		/// Pending activation request. ApplyActivateInfo sets it back to null, so each request is
		/// applied at most once.
		/// </summary>
		private ActivationInfo activateInfo;
		/// <summary>
		/// Control name to focus inside the current panel. It is kept until FocusPendingControl
		/// runs, which may be on Shown after Load applied the activation without focusing.
		/// </summary>
		private string focusControlName;
		/// <summary>
		/// While true, ShowSelectedPanel and ApplyCurrentPanel do nothing, so a batch of tree
		/// changes does not switch panels repeatedly.
		/// </summary>
		private bool updating;
		/// <summary>
		/// Recorded by the SelectedNode setter. TreeViewBeforeLabelEdit compares it with the
		/// current selection, so the click that selects a node through TreeViewMouseDown does not
		/// also start renaming it.
		/// </summary>
		private ExplorerNode previousSelectedNode;
		private TreeViewState treeViewState;
		/// <summary>
		/// Set by RequestTreeViewStateReload and cleared by ReloadTreeViewState.
		/// </summary>
		private bool treeViewStateReloadPending;
		/// <summary>
		/// Cleared only while BeginLabelEdit runs, so a label edit started from code skips the
		/// previous-selection check.
		/// </summary>
		private bool checkLabelEditSelection = true;
		/// <summary>
		/// Node being dragged, set in TreeViewItemDrag and cleared on drop.
		/// </summary>
		private ExplorerNode dragNode;
		/// <summary>
		/// Node currently drawn with the drop highlight, so TreeViewDragOver can clear it when the
		/// pointer moves to another node.
		/// </summary>
		private ExplorerNode dropTargetNode;
		/// <summary>
		/// Cache passed by reference to DpiScaler.Create so the scaler can be reused.
		/// </summary>
		private DpiScaler dpiScaler;
		#endregion
		#region constructors, destructor and public utility functions
		[EditorBrowsable(EditorBrowsableState.Never)]
		public ExplorerBase()
		{
		}
		/// <summary>
		/// uiManager must be assigned before RegisterExplorer, because the DialogManager property
		/// reads it through UIManager.
		/// </summary>
		internal ExplorerBase(SpreadsheetGear.IWorkbookSet workbookSet)
		{
			this.checkLabelEditSelection = true;
			this.uiManager = WorkbookUIManager.FromWorkbookSet(workbookSet);
			DialogManager.RegisterExplorer((IExplorerWindow)this);
			this.panelCache = new PanelCache(this.uiManager);
		}
		/// <summary>
		/// Escape always closes the window. Delete is handled only while the tree has focus and the
		/// selected node actually deletes, so in all other cases the key reaches the base handling,
		/// for example in a panel text box.
		/// </summary>
		protected override bool ProcessDialogKey(Keys keyData)
		{
			bool handled = false;
			switch (keyData)
			{
				case Keys.Escape:
					Close();
					handled = true;
					break;
				case Keys.Delete:
					if (TreeView.Focused)
					{
						ExplorerNode selectedNode = SelectedNode;
						if (selectedNode != null)
						{
							EnterUI();
							try
							{
								// Short-circuit order: the confirmation prompt appears only for
								// nodes that allow deletion.
								if (selectedNode.CanDelete() && selectedNode.ConfirmDelete())
								{
									selectedNode.Delete();
									handled = true;
								}
							}
							finally
							{
								LeaveUI();
							}
						}
					}
					break;
			}
			return handled || base.ProcessDialogKey(keyData);
		}
		protected override void Dispose(bool disposing)
		{
			if (disposing && this.panelCache != null)
			{
				this.panelCache.ReleasePanels();
				this.panelCache = null;
			}
			base.Dispose(disposing);
		}
		/// <summary>
		/// Resolves the target to a node in one of three ways: an ExplorerNode is used directly, a
		/// string is matched against node Name, and any other non-null object is matched through
		/// each node's FindNode. A saved tree state is restored first. Unless KeepTreeViewSelection
		/// is set, the state's selected node replaces the target. Returns true only when there was
		/// a pending request.
		/// </summary>
		private bool ApplyActivateInfo(bool focusControl)
		{
			if (this.activateInfo != null)
			{
				ExplorerNode node = null;
				object obj = this.activateInfo.GetTarget();
				bool flag = this.activateInfo.GetExpand();
				bool flag2 = this.activateInfo.GetBeginEdit();
				string focusName = this.activateInfo.GetFocusControlName();
				object treeNode;
				if (obj is ExplorerNode)
				{
					node = (ExplorerNode)obj;
				}
				else
				{
					if (obj is string)
					{
						node = this.FindNodeByName(this.TreeView.Nodes, (string)obj);
					}
					else
					{
						if (obj != null)
						{
							node = this.FindNodeByObject(this.TreeView.Nodes, obj);
						}
					}
				}
				TreeViewState state = (TreeViewState)this.activateInfo.GetTreeViewState();
				if (state != null)
				{
					state.Restore(this.TreeView);
					if (!this.activateInfo.KeepTreeViewSelection())
					{
						treeNode = state.GetSelectedNode();
						if (treeNode != null)
						{
							node = (ExplorerNode)treeNode;
							// The restored state already carries the expansion of its selected
							// node, so the requested expand is skipped.
							flag = false;
						}
					}
				}
				if (node != null)
				{
					// A node can redirect selection to another node. In that case the redirect
					// node is selected, expanded and edited instead.
					ExplorerNode parent = node.GetRedirectNode();
					if (parent != null)
					{
						node = parent;
					}
					this.SelectedNode = node;
					if (flag)
					{
						node.Expand();
					}
					node.EnsureVisible();
					if (flag2)
					{
						this.BeginLabelEdit(node);
					}
				}
				// Stored even when focusControl is false, so that ExplorerShown can focus the
				// control later through FocusPendingControl.
				this.focusControlName = focusName;
				if (focusControl)
				{
					this.FocusPendingControl();
				}
				this.activateInfo = null;
				return true;
			}
			return false;
		}
		/// <summary>
		/// Searches the current panel recursively and focuses only when exactly one control has
		/// that name. The name is cleared either way, so a miss is not retried.
		/// </summary>
		private void FocusPendingControl()
		{
			if (this.focusControlName != null)
			{
				ExplorerPanel currentPanel = this.CurrentPanel;
				if (currentPanel != null)
				{
					System.Windows.Forms.Control[] array = currentPanel.Controls.Find(this.focusControlName, true);
					if (array != null && array.Length == 1)
					{
						array[0].Focus();
					}
				}
				this.focusControlName = null;
			}
		}
		/// <summary>
		/// Depth-first, pre-order search. Each node's own FindNode is tried before its children,
		/// and the first match wins.
		/// </summary>
		private ExplorerNode FindNodeByObject(TreeNodeCollection nodes, object target)
		{
			for (int i = 0; i < nodes.Count; i++)
			{
				ExplorerNode node = (ExplorerNode)nodes[i];
				ExplorerNode result = node.FindNode(target);
				if (result != null)
				{
					return result;
				}
				result = this.FindNodeByObject(node.Nodes, target);
				if (result != null)
				{
					return result;
				}
			}
			return null;
		}
		/// <summary>
		/// Same depth-first order as FindNodeByObject. string.Equals is an ordinal, case-sensitive
		/// comparison.
		/// </summary>
		private ExplorerNode FindNodeByName(TreeNodeCollection nodes, string name)
		{
			for (int i = 0; i < nodes.Count; i++)
			{
				ExplorerNode node = (ExplorerNode)nodes[i];
				if (string.Equals(node.Name, name))
				{
					return node;
				}
				node = this.FindNodeByName(node.Nodes, name);
				if (node != null)
				{
					return node;
				}
			}
			return null;
		}
		/// <summary>
		/// Drag events report screen coordinates, while mouse events report client coordinates of
		/// the tree. The flag selects the conversion.
		/// </summary>
		private ExplorerNode GetNodeAt(int x, int y, bool screenCoordinates)
		{
			if (screenCoordinates)
			{
				Point pt = this.TreeView.PointToClient(new Point(x, y));
				return (ExplorerNode)this.TreeView.GetNodeAt(pt);
			}
			return (ExplorerNode)this.TreeView.GetNodeAt(x, y);
		}
		/// <summary>
		/// Passing Color.Empty restores the tree's normal colors. A null node is ignored.
		/// </summary>
		private void SetDropHighlight(ExplorerNode node, bool clear)
		{
			if (node != null)
			{
				if (clear)
				{
					node.BackColor = Color.Empty;
					node.ForeColor = Color.Empty;
					return;
				}
				node.BackColor = SystemColors.Highlight;
				node.ForeColor = SystemColors.HighlightText;
			}
		}
		/// <summary>
		/// Runs a node-action job, and the job is initialized with the node's target object.
		/// </summary>
		internal void StartNodeJob(ExplorerNode node)
		{
			this.UIManager.ExecuteJob(UIJob.JobKind.NodeAction, new Action<UIJob>(delegate (UIJob job)
			{
				this.UIManager.InitializeJob(job, this, node.GetTargetObject());
			}));
		}
		/// <summary>
		/// Swaps the selected node's panel into MainPanel only when it differs from the current
		/// one. Layout is suspended during the swap, the panel is docked to fill, and AcceptButton
		/// is taken from the panel.
		/// </summary>
		private void ShowSelectedPanel()
		{
			if (this.updating || this.panelCache == null)
			{
				return;
			}
			this.EnterUI();
			try
			{
				WorkbookHandle workbook = ((IWorkbookUIManager)this.UIManager).GetActiveWorkbook();
				// HasChanges is read before the swap, so that a loss of the flag during the swap
				// can be detected below.
				bool flag = workbook != null && ((IChangeTracker)workbook).HasChanges();
				ExplorerNode selectedNode = this.SelectedNode;
				ExplorerPanel currentPanel = this.CurrentPanel;
				ExplorerPanel panel = selectedNode.GetPanel(this.panelCache);
				if (currentPanel != panel)
				{
					panel.SuspendLayout();
					this.MainPanel.SuspendLayout();
					this.MainPanel.Controls.Clear();
					if (panel.Dock != DockStyle.Fill)
					{
						panel.Dock = DockStyle.Fill;
					}
					this.MainPanel.Controls.Add(panel);
					this.AcceptButton = panel.GetAcceptButton();
					panel.ResumeLayout(false);
					this.MainPanel.ResumeLayout(false);
					this.MainPanel.PerformLayout();
				}
				// If loading the panel cleared the workbook's change flag, MarkChanged sets it
				// again. Showing a panel therefore never hides unsaved changes.
				if (flag && !((IChangeTracker)workbook).HasChanges())
				{
					((IChangeTracker)workbook).MarkChanged();
				}
				// Raises a status event with null text for the new panel. When OnStatusInfoChange
				// receives null text from the current panel, it uses the panel's default status
				// text.
				FormHelper.RaiseStatusInfo(this.UIManager, panel, new StatusInfoEventArgs(null, StatusInfoKind.Normal));
			}
			finally
			{
				this.LeaveUI();
			}
		}
		/// <summary>
		/// BeginUpdate and EndUpdate keep the tree from redrawing once for each affected node.
		/// </summary>
		internal void CollapseSelectedNode()
		{
			this.TreeView.BeginUpdate();
			this.SelectedNode.Collapse();
			this.TreeView.EndUpdate();
		}
		internal void ExpandSelectedNode()
		{
			this.TreeView.BeginUpdate();
			this.SelectedNode.ExpandAll();
			this.SelectedNode.EnsureVisible();
			this.TreeView.EndUpdate();
		}
		internal bool ExecuteCommand(Command command)
		{
			return this.CommandManager.Execute(command);
		}
		/// <summary>
		/// Pushes the current panel's values back into the selected node. This is skipped while
		/// updating and when either the node or the panel is missing.
		/// </summary>
		internal void ApplyCurrentPanel()
		{
			if (this.updating)
			{
				return;
			}
			ExplorerNode selectedNode = this.SelectedNode;
			ExplorerPanel currentPanel = this.CurrentPanel;
			if (selectedNode != null && currentPanel != null)
			{
				selectedNode.ApplyPanel(currentPanel);
			}
		}
		/// <summary>
		/// SetUpdating(false) does not call EndUpdate. A batch started with SetUpdating(true) is
		/// closed by EndUpdating, which makes the matching EndUpdate call.
		/// </summary>
		internal void SetUpdating(bool value)
		{
			this.updating = value;
			if (this.updating)
			{
				this.TreeView.BeginUpdate();
			}
		}
		/// <summary>
		/// Panel switches were suppressed during the batch. A pending activation selects its node,
		/// and that selection shows the panel. Without one, the selected panel is shown directly.
		/// </summary>
		internal void EndUpdating()
		{
			if (this.updating)
			{
				this.updating = false;
				this.TreeView.EndUpdate();
				if (!this.ApplyActivateInfo(true))
				{
					this.ShowSelectedPanel();
				}
			}
		}
		internal ActivationInfo ActivateInfo
		{
			get
			{
				return this.activateInfo;
			}
			set
			{
				this.activateInfo = value;
			}
		}
		/// <summary>
		/// Assumes the first child of MainPanel is an ExplorerPanel, which holds as long as only
		/// ShowSelectedPanel adds controls to it.
		/// </summary>
		internal ExplorerPanel CurrentPanel
		{
			get
			{
				System.Windows.Forms.Control.ControlCollection controls = this.MainPanel.Controls;
				if (controls.Count > 0)
				{
					return (ExplorerPanel)controls[0];
				}
				return null;
			}
		}
		internal ExplorerPanelType CurrentPanelType
		{
			get
			{
				ExplorerPanel currentPanel = this.CurrentPanel;
				if (currentPanel == null)
				{
					return ExplorerPanelType.None;
				}
				return currentPanel.GetPanelType();
			}
		}
		internal ExplorerNode SelectedNode
		{
			get
			{
				return (ExplorerNode)this.TreeView.SelectedNode;
			}
			set
			{
				// Records the old selection before changing it, for the label-edit check.
				this.previousSelectedNode = this.SelectedNode;
				this.TreeView.SelectedNode = value;
			}
		}
		internal object SelectedObject
		{
			get
			{
				ExplorerNode selectedNode = this.SelectedNode;
				if (selectedNode != null)
				{
					return selectedNode.GetTargetObject();
				}
				return null;
			}
		}
		internal bool HasNodes
		{
			get
			{
				return this.TreeView.Nodes.Count > 0;
			}
		}
		/// <summary>
		/// Derived forms override these four control accessors. InitializeEvents and the settings
		/// methods dereference them without null checks.
		/// </summary>
		internal virtual System.Windows.Forms.Panel MainPanel
		{
			get
			{
				return null;
			}
		}
		internal virtual System.Windows.Forms.SplitContainer SplitContainer
		{
			get
			{
				return null;
			}
		}
		internal virtual System.Windows.Forms.ToolStripStatusLabel StatusLabel
		{
			get
			{
				return null;
			}
		}
		internal virtual System.Windows.Forms.TreeView TreeView
		{
			get
			{
				return null;
			}
		}
		#endregion
		#region private event handling
		private void TreeViewAfterCollapse(object sender, TreeViewEventArgs e)
		{
			this.SaveTreeViewStateIfNeeded();
		}
		private void TreeViewAfterExpand(object sender, TreeViewEventArgs e)
		{
			this.SaveTreeViewStateIfNeeded();
		}
		/// <summary>
		/// Saves tree state before ShowSelectedPanel runs, so the saved state reflects the new
		/// selection.
		/// </summary>
		private void TreeViewAfterSelect(object sender, TreeViewEventArgs e)
		{
			this.SaveTreeViewStateIfNeeded();
			this.ShowSelectedPanel();
		}
		/// <summary>
		/// Any mouse button selects the node under the pointer, which lets a right click act on
		/// that node.
		/// </summary>
		private void TreeViewMouseDown(object sender, MouseEventArgs e)
		{
			this.EnterUI();
			try
			{
				ExplorerNode node = this.GetNodeAt(e.X, e.Y, false);
				if (node != null)
				{
					this.SelectedNode = node;
				}
			}
			finally
			{
				this.LeaveUI();
			}
		}
		private void TreeViewMouseUp(object sender, MouseEventArgs e)
		{
		}
		internal virtual void OnStateChange(StateChangeEventArgs e)
		{
		}
		/// <summary>
		/// Only status text from the current panel or one of its child controls is shown. Any other
		/// sender, or no text with no panel default, falls back to "Ready".
		/// </summary>
		internal virtual void OnStatusInfoChange(object sender, StatusInfoEventArgs e)
		{
			if (this.StatusLabel != null)
			{
				string text = null;
				ExplorerPanel currentPanel = this.CurrentPanel;
				if (currentPanel != null)
				{
					if (sender == currentPanel || (sender is System.Windows.Forms.Control && currentPanel.Contains(sender as System.Windows.Forms.Control)))
					{
						text = e.GetStatusText();
						if (text == null)
						{
							text = currentPanel.GetDefaultStatusText();
						}
					}
				}
				if (text == null)
				{
					text = "Ready";
				}
				this.StatusLabel.Text = text;
			}
		}
		internal void ActivateExplorer()
		{
			this.Activate();
			// Applies any pending activation and focuses its control, because the window is
			// already visible.
			this.ApplyActivateInfo(true);
		}
		/// <summary>
		/// The Setting* properties are no-ops here. Derived forms persist them.
		/// </summary>
		internal virtual Size SettingSize
		{
			get
			{
				return Size.Empty;
			}
			set
			{
			}
		}
		internal virtual int SettingSplitterDistance
		{
			get
			{
				return 0;
			}
			set
			{
			}
		}
		internal virtual string SettingTreeViewState
		{
			get
			{
				return null;
			}
			set
			{
			}
		}
		ActivationInfo IExplorerWindow.PendingActivation
		{
			get
			{
				return this.ActivateInfo;
			}
			set
			{
				this.ActivateInfo = value;
			}
		}
		string IExplorerWindow.SettingsName
		{
			get
			{
				// Uses the runtime type name, so each derived explorer keeps its own settings.
				return base.GetType().Name;
			}
		}
		/// <summary>
		/// Reports the saved size rather than the current one, and the default size, with scaling
		/// for DPI enabled.
		/// </summary>
		void IExplorerWindow.GetWindowPlacement(out int x, out int y, out int width, out int height, out int defaultWidth, out int defaultHeight, out bool scaleDPI)
		{
			Point location = this.Location;
			Size settingSize = this.SettingSize;
			Size settingDefaultSize = this.SettingDefaultSize;
			x = location.X;
			y = location.Y;
			width = settingSize.Width;
			height = settingSize.Height;
			defaultWidth = settingDefaultSize.Width;
			defaultHeight = settingDefaultSize.Height;
			scaleDPI = true;
		}
		/// <summary>
		/// If a saved tree state exists but no activation is pending, an empty activation is
		/// created only to carry that state. It is applied on Load.
		/// </summary>
		void IExplorerWindow.LoadSettings()
		{
			DpiScaler scaler = this.CreateDpiScaler();
			this.ApplySplitterDistance(scaler);
			this.treeViewState = TreeViewState.Parse(this.SettingTreeViewState);
			if (this.treeViewState != null && this.ActivateInfo == null)
			{
				this.ActivateInfo = ActivationInfo.Create((object)null, (string)null, false, false, false, false);
			}
			if (this.ActivateInfo != null)
			{
				this.ActivateInfo.SetTreeViewState(this.treeViewState);
			}
		}
		/// <summary>
		/// The setting is kept in unscaled units and scaled for the current DPI on load.
		/// StoreSplitterDistance reverses the conversion.
		/// </summary>
		private void ApplySplitterDistance(DpiScaler scaler)
		{
			this.SplitContainer.SplitterDistance = scaler.Scale(this.SettingSplitterDistance);
		}
		private void StoreSplitterDistance(DpiScaler scaler)
		{
			this.SettingSplitterDistance = scaler.Unscale(this.SplitContainer.SplitterDistance);
		}
		void IExplorerWindow.RestoreWindow()
		{
			if (base.WindowState == FormWindowState.Minimized)
			{
				base.WindowState = FormWindowState.Normal;
			}
			this.ActivateExplorer();
		}
		/// <summary>
		/// If no tree state was captured during the session, the current tree is captured now, so a
		/// state object exists to serialize.
		/// </summary>
		void IExplorerWindow.SaveSettings(int width, int height)
		{
			DpiScaler scaler = this.CreateDpiScaler();
			this.SettingSize = new Size(width, height);
			this.StoreSplitterDistance(scaler);
			if (this.treeViewState == null)
			{
				this.SaveTreeViewState();
			}
			this.SettingTreeViewState = this.treeViewState.Serialize();
		}
		void IExplorerWindow.ShowWindow(object owner)
		{
			FormHelper.ShowExplorer(this.UIManager, owner, this, this.ActivateInfo);
		}
		void IExplorerWindow.StatusInfoChanged(object sender, StatusInfoEventArgs e)
		{
			this.OnStatusInfoChange(sender, e);
		}
		void IExplorerWindow.StateChanged(UIJob uiJob, object sender, StateChangeEventArgs e)
		{
			this.OnStateChange(e);
		}
		int IExplorerNavigator.SelectedNodeChildCount
		{
			get
			{
				return this.SelectedNode.Nodes.Count;
			}
		}
		string IExplorerNavigator.SelectedNodeName
		{
			get
			{
				return this.SelectedNode.Name;
			}
		}
		string IExplorerNavigator.SelectedNodeText
		{
			get
			{
				return this.SelectedNode.Text;
			}
		}
		void IExplorerNavigator.VisitAllNodes(int sleepTime)
		{
			this.VisitNodes(this.TreeView.Nodes, sleepTime);
		}
		/// <summary>
		/// Depth-first walk that selects every node in turn, pumping messages so each panel switch
		/// is painted. It sets TreeView.SelectedNode directly, so previousSelectedNode is not
		/// updated.
		/// </summary>
		private void VisitNodes(TreeNodeCollection nodes, int sleepTime)
		{
			foreach (ExplorerNode node in nodes)
			{
				this.TreeView.SelectedNode = node;
				base.Refresh();
				Application.DoEvents();
				if (sleepTime > 0)
				{
					System.Threading.Thread.Sleep(sleepTime);
				}
				Application.DoEvents();
				this.VisitNodes(node.Nodes, sleepTime);
			}
		}
		#endregion
		#region internal properties
		internal WorkbookUIManager UIManager
		{
			get
			{
				return this.uiManager;
			}
			set
			{
				this.uiManager = value;
			}
		}
		internal SpreadsheetGear.Commands.CommandManager CommandManager
		{
			get
			{
				return this.UIManager.GetCommandManager();
			}
		}
		internal ExplorerDialogManager DialogManager
		{
			get
			{
				return this.UIManager.GetDialogManager();
			}
		}
		internal CommandValidator ActiveValidator
		{
			get
			{
				return this.CommandManager.ActiveValidator;
			}
		}
		internal SpreadsheetGear.IWorkbookSet WorkbookSet
		{
			get
			{
				return ((IWorkbookUIManager)this.UIManager).WorkbookSet;
			}
		}
		#endregion
		#region internal helper functions
		/// <summary>
		/// Each EnterUI call is paired with LeaveUI in a finally block throughout this class.
		/// </summary>
		internal void EnterUI()
		{
			((IWorkbookUIManager)this.UIManager).Enter();
		}
		internal void LeaveUI()
		{
			((IWorkbookUIManager)this.UIManager).Leave();
		}
		/// <summary>
		/// Saves only when the form has focus or the pending activation asks to keep the selection.
		/// Other changes made from code leave the saved state alone.
		/// </summary>
		private void SaveTreeViewStateIfNeeded()
		{
			if ((this.activateInfo != null && this.activateInfo.KeepTreeViewSelection()) || base.ContainsFocus)
			{
				this.SaveTreeViewState();
			}
		}
		internal virtual void AfterTreeViewStateSaved(TreeViewState treeViewState)
		{
		}
		/// <summary>
		/// Hook that lets derived forms adjust a state before it is reloaded. The base returns it
		/// unchanged.
		/// </summary>
		internal virtual TreeViewState BeforeLoadTreeViewState(TreeViewState treeViewState)
		{
			return treeViewState;
		}
		/// <summary>
		/// Does nothing unless a reload was requested. The state is applied only when no other
		/// activation is pending, and the request is cleared in both cases.
		/// </summary>
		internal void ReloadTreeViewState()
		{
			if (!this.treeViewStateReloadPending)
			{
				return;
			}
			if (this.ActivateInfo == null && this.treeViewState != null)
			{
				this.treeViewState = this.BeforeLoadTreeViewState(this.treeViewState);
				this.ActivateInfo = ActivationInfo.Create((object)null, (string)null, false, false, false, false);
				this.ActivateInfo.SetTreeViewState(this.treeViewState);
				this.ApplyActivateInfo(true);
			}
			this.treeViewStateReloadPending = false;
		}
		internal void RequestTreeViewStateReload()
		{
			this.treeViewStateReloadPending = true;
		}
		private void SaveTreeViewState()
		{
			this.treeViewState = new TreeViewState();
			this.treeViewState.Save(this.TreeView);
			this.AfterTreeViewStateSaved(this.treeViewState);
		}
		/// <summary>
		/// Derived forms call this after their controls exist. The label-edit and drag handlers are
		/// protected and are not wired here.
		/// </summary>
		internal virtual void InitializeEvents()
		{
			this.MainPanel.Paint += new PaintEventHandler(this.MainPanelPaint);
			this.TreeView.AfterCollapse += new TreeViewEventHandler(this.TreeViewAfterCollapse);
			this.TreeView.AfterExpand += new TreeViewEventHandler(this.TreeViewAfterExpand);
			this.TreeView.AfterSelect += new TreeViewEventHandler(this.TreeViewAfterSelect);
			this.TreeView.MouseDown += new MouseEventHandler(this.TreeViewMouseDown);
			this.TreeView.MouseUp += new MouseEventHandler(this.TreeViewMouseUp);
			base.FormClosing += new FormClosingEventHandler(this.ExplorerFormClosing);
			base.FormClosed += new FormClosedEventHandler(this.ExplorerFormClosed);
			base.Load += new EventHandler(this.ExplorerLoad);
			base.Shown += new EventHandler(this.ExplorerShown);
		}
		/// <summary>
		/// BeginEdit raises BeforeLabelEdit while the flag is false, so a node just selected from
		/// code can still be renamed.
		/// </summary>
		internal void BeginLabelEdit(ExplorerNode node)
		{
			this.checkLabelEditSelection = false;
			node.BeginEdit();
			this.checkLabelEditSelection = true;
		}
		/// <summary>
		/// The edit is cancelled in three cases: the selection just changed (unless started from
		/// code), the edited node is not the selected one, or the node refuses renaming.
		/// </summary>
		protected void TreeViewBeforeLabelEdit(object sender, NodeLabelEditEventArgs e)
		{
			this.EnterUI();
			try
			{
				bool flag = false;
				if (this.checkLabelEditSelection && this.previousSelectedNode != this.SelectedNode)
				{
					flag = true;
				}
				else
				{
					if (this.SelectedNode != e.Node)
					{
						flag = true;
					}
					else
					{
						if (!(e.Node as ExplorerNode).CanRename())
						{
							flag = true;
						}
					}
				}
				if (flag)
				{
					e.CancelEdit = true;
				}
			}
			finally
			{
				this.LeaveUI();
			}
		}
		protected void TreeViewAfterLabelEdit(object sender, NodeLabelEditEventArgs e)
		{
			this.EnterUI();
			try
			{
				if ((e.Node as ExplorerNode).Rename(e.Label))
				{
					FormHelper.RaiseStatusInfo(this.UIManager, this.CurrentPanel, new StatusInfoEventArgs(null, StatusInfoKind.Normal));
				}
				// The edit is always cancelled so the tree never applies the typed text itself.
				// The node's Rename decides the final label.
				e.CancelEdit = true;
			}
			finally
			{
				this.LeaveUI();
			}
		}
		protected void TreeViewItemDrag(object sender, ItemDragEventArgs e)
		{
			this.EnterUI();
			try
			{
				bool flag = e.Button == MouseButtons.Left;
				bool flag2 = e.Button == MouseButtons.Right;
				if (flag || flag2)
				{
					// A right-button drag, or a drag with Ctrl held, copies. A plain left-button
					// drag moves.
					DragDropEffects effect = (flag2 || (System.Windows.Forms.Control.ModifierKeys & Keys.Control) != Keys.None) ? DragDropEffects.Copy : DragDropEffects.Move;
					object obj = e.Item;
					this.dragNode = obj as ExplorerNode;
					// DoDragDrop blocks until the drop finishes or is cancelled.
					base.DoDragDrop(this.dragNode, effect);
				}
			}
			finally
			{
				this.LeaveUI();
			}
		}
		protected void TreeViewDragOver(object sender, DragEventArgs e)
		{
			this.EnterUI();
			try
			{
				// Starts as no drop. The effect is allowed only for a node dragged from this tree
				// onto a node that accepts it.
				e.Effect = DragDropEffects.None;
				if (this.dragNode != null && sender == this.TreeView)
				{
					ExplorerNode node = this.GetNodeAt(e.X, e.Y, true);
					if (this.dropTargetNode != node)
					{
						this.SetDropHighlight(this.dropTargetNode, true);
					}
					if (node != null && this.dragNode.CanDrag(e.AllowedEffect) && node.CanDrop(this.dragNode, e.AllowedEffect))
					{
						e.Effect = e.AllowedEffect;
						this.SetDropHighlight(node, false);
						this.dropTargetNode = node;
					}
				}
			}
			finally
			{
				this.LeaveUI();
			}
		}
		protected void TreeViewDragDrop(object sender, DragEventArgs e)
		{
			this.EnterUI();
			try
			{
				// Drop is applied to the node under the pointer, then the highlight and drag state
				// are cleared.
				ExplorerNode node = this.GetNodeAt(e.X, e.Y, true);
				node.Drop(this.dragNode, e.Effect);
				this.SetDropHighlight(node, true);
				this.dragNode = null;
				this.dropTargetNode = null;
			}
			finally
			{
				this.LeaveUI();
			}
		}
		private void ExplorerFormClosed(object sender, FormClosedEventArgs e)
		{
			FormHelper.HandleFormClosed(this.UIManager, sender, e);
			FormHelper.UnregisterForm(this);
		}
		private void ExplorerFormClosing(object sender, FormClosingEventArgs e)
		{
		}
		/// <summary>
		/// The activation is applied without focusing, because the form is not shown yet.
		/// ExplorerShown focuses the stored control afterwards.
		/// </summary>
		private void ExplorerLoad(object sender, EventArgs e)
		{
			FormHelper.HandleFormLoad(this.UIManager, sender, e);
			if (((IWorkbookUIManager)this.UIManager).IsEvaluation())
			{
				this.Text += " - Evaluation Version";
			}
			this.ApplyActivateInfo(false);
		}
		private void ExplorerShown(object sender, EventArgs e)
		{
			this.FocusPendingControl();
		}
		private void MainPanelPaint(object sender, PaintEventArgs e)
		{
			System.Windows.Forms.Panel panel = (System.Windows.Forms.Panel)sender;
			Rectangle rectangle = new Rectangle(0, 0, panel.Width, panel.Height);
			FormHelper.PaintBackground(e.Graphics, rectangle, false);
		}
		#endregion
		#region high dpi support
		/// <summary>
		/// Default window size, reported by GetWindowPlacement with DPI scaling requested.
		/// </summary>
		internal virtual Size SettingDefaultSize
		{
			get
			{
				return new Size(620, 412);
			}
		}
		protected virtual void InitializeHighDpi()
		{
			FormHelper.InitializeHighDpi(this);
		}
		internal DpiScaler CreateDpiScaler()
		{
			return DpiScaler.Create(this, ref this.dpiScaler);
		}
		/// <summary>
		/// The IExplorerWindow geometry and show/close members pass straight through to the Form.
		/// </summary>
		int IExplorerWindow.GetBottom()
		{
			return base.Bottom;
		}
		int IExplorerWindow.GetHeight()
		{
			return base.Height;
		}
		void IExplorerWindow.SetHeight(int value)
		{
			base.Height = value;
		}
		int IExplorerWindow.GetLeft()
		{
			return base.Left;
		}
		void IExplorerWindow.SetLeft(int value)
		{
			base.Left = value;
		}
		int IExplorerWindow.GetRight()
		{
			return base.Right;
		}
		int IExplorerWindow.GetTop()
		{
			return base.Top;
		}
		void IExplorerWindow.SetTop(int value)
		{
			base.Top = value;
		}
		int IExplorerWindow.GetWidth()
		{
			return base.Width;
		}
		void IExplorerWindow.SetWidth(int value)
		{
			base.Width = value;
		}
		void IExplorerWindow.CloseWindow()
		{
			base.Close();
		}
		void IExplorerWindow.ShowWindow()
		{
			base.Show();
		}
		#endregion
	}
}

using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using FenbeRo;
using Microsoft.VisualBasic;
using ModelMaker;
using ModelMaker.Platform.WPF;
using ModelMaker.ViewServiceProvider;
using UINext.ViewModels;

namespace UINext.Compatibility
{
	/// <summary>
	/// The controller between the model and its diagram and reports in the main window: adds
	/// items, groups, flags and report lines to the current project, keeps the selected item,
	/// merges and splits items, imports components, and asks the WPF window (through its view
	/// model) to show or edit an item. There is one for the main screen in use (Instance).
	/// </summary>
	public class ProjectReportHandler : ISchematicReportHandler
	{
		public static ProjectReportHandler Instance { get; private set; }

		private IMergeHelper _mergeHelper;
		private FactorFactory _factorFactory;
		private DiagramValidator _validator;
		private ImportedModuleList _importedModules;
		private bool _amyEnabled;
		private IEquationNode _selectedEquationNode;
		private SchematicMode _state = SchematicMode.KanBanMode;

		public ProjectReportHandler()
		{
			Instance = this;
		}

		public event MergeAlertEventHandler MergeAlert;
		public event SchematicSelectionChangedEventHandler SchematicSelectionChanged;
		public event UserAlertEventHandler UserAlert;

		/// <summary>Hands over what the handler works with; called once the main screen has its project.</summary>
		public void PostInitialize(ModelMaker.MainScreen mainScreen, IProject project, IMergeHelper mergeHelper, FactorFactory factorFactory,
			DiagramValidator validator, ImportedModuleList importedModules, bool amyEnabled)
		{
			MainScreen = mainScreen;
			_mergeHelper = mergeHelper;
			_factorFactory = factorFactory;
			_validator = validator;
			_importedModules = importedModules ?? new ImportedModuleList();
			SetProject(project, amyEnabled);
		}

		public ModelMaker.MainScreen MainScreen { get; private set; }

		public IProject Project { get; private set; }

		public IProjectService ProjectService =>
			ApplicationServiceProvider.Instance?.GetService<IProjectService>() ?? new ProjectService();

		public IMainWindowServiceProvider MainWindowServiceProvider =>
			ApplicationServiceProvider.Instance?.GetService<IModelMakerBridgeService>()?.MainWindowServiceProvider;

		public MainWindowViewModel GetMainWindowViewModel() => MainWindowServiceProvider?.DataContext as MainWindowViewModel;

		public UINext.ViewModels.ReportsControlViewModel GetReportsControlViewModel() => GetMainWindowViewModel()?.ReportsControlViewModel;

		public void SetProject(IProject project, bool amyEnabled)
		{
			Project = project;
			_amyEnabled = amyEnabled;
			_selectedEquationNode = null;
			CentredNode = null;
			var mainWindow = MainWindowServiceProvider;
			if (mainWindow != null && project != null) { showInMainWindow(mainWindow, project); }
		}

		/// <summary>
		/// The main window shows the project through its view model (the reports, board and problems
		/// list bind to it), made anew for each project with the AI flag the program was started with.
		/// Its own method: Mono cannot compile a body that makes the WPF window's view model.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private void showInMainWindow(IMainWindowServiceProvider mainWindow, IProject project)
		{
			(mainWindow.DataContext as MainWindowViewModel)?.Dispose();
			mainWindow.DataContext = new MainWindowViewModel(project, _amyEnabled, MainScreen);
		}

		#region Selection and state

		public IEquationNode CentredNode { get; set; }

		public IEquationNode NodeWhereEquationBeingEdited { get; private set; }

		/// <summary>The item last selected on the diagram (or the first selected item).</summary>
		public IEquationNode SelectedEquationNode =>
			_selectedEquationNode ?? Project?.Selection?.OfType<IEquationNode>().FirstOrDefault();

		public SchematicMode State => _state;

		public bool ShowLinks { get; set; }

		public void OnSelectedEquationNodeUpdated()
		{
			OnSelectedEquationNodeUpdated(SelectedEquationNode);
		}

		/// <summary>
		/// Makes the node the selected item (null keeps the current one) and tells the listeners.
		/// </summary>
		public void OnSelectedEquationNodeUpdated(IEquationNode firstToChange)
		{
			if (firstToChange != null) { _selectedEquationNode = firstToChange; }
			var selection = Project?.Selection?.ToList() ?? new List<INode>();
			SchematicSelectionChanged?.Invoke(SelectedEquationNode, CentredNode, selection, false);
		}

		/// <summary>Selects the node alone and shows it.</summary>
		public void ShowNode(INode node)
		{
			if (node == null) { return; }
			Project?.Selection?.DeselectAllItems(false);
			node.Selected = true;
			if (node is IEquationNode eqn) { OnSelectedEquationNodeUpdated(eqn); }
			BringIntoView(node, true);
		}

		public void ShowAllNodes()
		{
			if (Project == null) { return; }
			foreach (var node in Project.Nodes.ToList()) { node.Visible = true; }
			CentredNode = null;
			var vm = GetMainWindowViewModel();
			if (vm != null && vm.CurrentViewMode != ViewMode.Kanban) { vm.CurrentViewMode = ViewMode.Kanban; }
			_state = SchematicMode.KanBanMode;
		}

		public void SelectAllVisible()
		{
			if (Project == null) { return; }
			foreach (var node in Project.Nodes.Where(n => n.Visible).ToList()) { node.Selected = true; }
		}

		/// <summary>The top-level group of the selected item (skipping built-in ones when asked).</summary>
		public IGroupNode SelectedTLG(bool excludeBuiltIn)
		{
			var node = (INode)SelectedEquationNode ?? Project?.Selection?.FirstOrDefault();
			var top = node?.UltimateParentGroup;
			if (top == null || (excludeBuiltIn && top.IsBuiltIn)) { return null; }
			return top;
		}

		/// <summary>Follows the main window's view: focus on one item, or the whole diagram.</summary>
		public void RefreshFocusMode()
		{
			var vm = GetMainWindowViewModel();
			if (vm == null) { return; }
			_state = vm.CurrentViewMode == ViewMode.Focus || vm.CurrentViewMode == ViewMode.FocusUltimatePrecedents
				? SchematicMode.FocusOneItem : SchematicMode.KanBanMode;
		}

		public void BringIntoView(INode node, bool unfoldGroups)
		{
			if (node == null) { return; }
			if (unfoldGroups)
			{
				foreach (var group in node.GetAncestors().OfType<IGroupNode>()) { group.Folded = false; }
			}
			node.Visible = true;
			GetMainWindowViewModel()?.BringIntoViewOnKanBan(node, unfoldGroups);
		}

		#endregion

		#region Editing in place

		public void EnterInPlaceEdit(IEquationNode newNode)
		{
			if (newNode == null) { return; }
			ShowNode(newNode);
			GetMainWindowViewModel()?.BeginEditNodeNameCommand?.Execute(null);
		}

		public void EnterInPlaceEdit(IReportLine newNode)
		{
			if (newNode?.ParentReport == null) { return; }
			newNode.ParentReport.SelectReportNode(newNode, false);
			GetReportsControlViewModel()?.BeginEditReportLineNameCommand?.Execute(null);
		}

		public void EnterInPlaceEdit(IGroupNode newNode)
		{
			if (newNode == null) { return; }
			BringIntoView(newNode, true);
			newNode.EditingName = true;
		}

		/// <summary>Starts editing the name of the selected item.</summary>
		public void EditNameOfSelectedNode()
		{
			var node = SelectedEquationNode;
			if (node != null) { EnterInPlaceEdit(node); }
		}

		/// <summary>Starts editing the selected item's formula; false when nothing can be edited.</summary>
		public bool TryBeginEditEquation()
		{
			var node = SelectedEquationNode;
			if (node == null || !node.IsEditable) { return false; }
			NodeWhereEquationBeingEdited = node;
			node.IsBeingEdited = true;
			_state = _state == SchematicMode.FocusOneItem ? SchematicMode.EditEquationFocus : SchematicMode.EditEquationKanBan;
			return true;
		}

		public void EndEditEquation()
		{
			if (NodeWhereEquationBeingEdited != null) { NodeWhereEquationBeingEdited.IsBeingEdited = false; }
			NodeWhereEquationBeingEdited = null;
			_state = _state == SchematicMode.EditEquationFocus ? SchematicMode.FocusOneItem : SchematicMode.KanBanMode;
		}

		/// <summary>
		/// Enter while a formula is edited: the new formula goes to the item and editing ends.
		/// False when no formula was being edited.
		/// </summary>
		public bool EnterPressedHandled(string NewEquation)
		{
			var node = NodeWhereEquationBeingEdited;
			if (node == null) { return false; }
			node.EquationOBXInternal = NewEquation ?? "";
			DiagramValidator.EquationConsistentWithDiagram(node);
			EndEditEquation();
			OnSelectedEquationNodeUpdated(node);
			return true;
		}

		#endregion

		#region Adding to the diagram

		public IEquationNode AddVariable()
		{
			return AddVariable((INode)SelectedEquationNode ?? SelectedTLG(false));
		}

		/// <summary>A new item next to targetNode (or in it, for a group), selected.</summary>
		public IEquationNode AddVariable(INode targetNode)
		{
			var node = targetNode == null ? Project.AddNewVariable() : Project.AddNewVariable(targetNode);
			node.Visible = true;
			ShowNode(node);
			return node;
		}

		public IStockNode AddStock()
		{
			var target = (INode)SelectedEquationNode ?? SelectedTLG(false);
			var node = target == null ? Project.AddNewBalance() : Project.AddNewBalance(target);
			node.Visible = true;
			ShowNode(node);
			return node;
		}

		public IGroupNode AddGroup()
		{
			return AddGroup(null, -1);
		}

		public IGroupNode AddGroup(IGroupNode parentGroup)
		{
			return AddGroup(parentGroup, -1);
		}

		/// <summary>
		/// A new group: inside parentGroup at indexToAdd (last for -1), or a new sheet after the
		/// built-in ones when there is no parent.
		/// </summary>
		public IGroupNode AddGroup(IGroupNode parentGroup, int indexToAdd)
		{
			UndoManager.Instance.PushComposite("Add group");
			try
			{
				var group = Project.NodeFactory.GroupNode(Project);
				group.Name = Project.UnusedName(false, "New section");
				if (parentGroup != null)
				{
					if (indexToAdd < 0) { group.MoveToGroup(parentGroup); } else { group.MoveToGroup(parentGroup, indexToAdd); }
				}
				else if (!Project.TopLevelNodes.Contains(group))
				{
					Project.TopLevelNodes.Add(group);
				}
				BringIntoView(group, true);
				return group;
			}
			finally
			{
				UndoManager.Instance.PopComposite();
			}
		}

		/// <summary>Adds the flag, escalation or discount the description names; returns its group.</summary>
		public IGroupNode AddFlag(IFactorDescription flagToAdd)
		{
			if (flagToAdd == null) { throw new ArgumentNullException(nameof(flagToAdd)); }
			var factory = _factorFactory ?? new FactorFactory(ModelMakerOptions.LibraryLocation);
			switch (flagToAdd)
			{
				case IFlagDescription flag:
					return factory.LoadFlagOfType(flag, Project)?.Group;
				case IEscalationDescription escalation:
					return factory.LoadEscalationOfType(escalation, Project);
				case IDiscountDescription discount:
					return factory.LoadDiscountOfType(discount, Project);
				default:
					throw new ArgumentException("Unknown kind of factor: " + flagToAdd.GetType().Name, nameof(flagToAdd));
			}
		}

		/// <summary>Applies the named flag to the item (the selected one by default); null when there is no such flag.</summary>
		public bool? ApplyFlagSelectedNode(string nameOfFlagToAdd, IEquationNode selectedNode = null)
		{
			var node = selectedNode ?? SelectedEquationNode;
			var flag = Project?.FindEqnNodeByName(nameOfFlagToAdd, false);
			if (node == null || flag == null) { return null; }
			return node.ApplyFlag(flag);
		}

		/// <summary>Makes the item vary by the dimension.</summary>
		public void AddSubscript(MMDimension dimension, IEquationNode equationNode)
		{
			if (dimension == null || equationNode == null) { return; }
			var dims = equationNode.Dimensions == null ? new MMDimensions() : equationNode.Dimensions.Clone();
			if (!dims.Contains(dimension))
			{
				dims.Add(dimension);
				equationNode.Dimensions = dims;
			}
		}

		public void UpdateDimensionsAllVariables(MMDimension addedDim)
		{
			foreach (var node in Project.EquationNodes().Where(n => n.Dimensions != null && n.Dimensions.Any(d => d.Name == addedDim.Name)).ToList())
			{
				var dims = new MMDimensions();
				foreach (var d in node.Dimensions) { dims.Add(d.Name == addedDim.Name ? addedDim : d); }
				node.Dimensions = dims;
			}
		}

		public void UpdateUnitsOfSelected(IUnit newUnit)
		{
			UndoManager.Instance.PushComposite("Units of selection");
			try
			{
				foreach (var node in Project.Selection.OfType<IEquationNode>().ToList()) { node.Units = newUnit; }
			}
			finally
			{
				UndoManager.Instance.PopComposite();
			}
		}

		public void SetTimeAxisForSelectedGroup(IGroupNode pGroup, TimeAxis pAxis)
		{
			var group = pGroup ?? SelectedTLG(true);
			if (group != null) { group.TimeAxis = pAxis; }
		}

		/// <summary>The model's start date input, set to startDate.</summary>
		public IEquationNode GetStartDateVar(DateTime startDate)
		{
			var node = Project.FindStandardNode(StandardNameEnum.StartDate, true, true);
			if (node != null) { node.EquationOBXInternal = ((int)startDate.ToOADate()).ToString(); }
			return node;
		}

		#endregion

		#region Reports

		public IReportLine AddReportLine(bool addBalance, bool enterInPlaceEdit, IEquationNode schematicNode, IReport reportToAddTo)
		{
			return AddReportLine(addBalance, enterInPlaceEdit, schematicNode, reportToAddTo, false);
		}

		/// <summary>
		/// A line for schematicNode (a new item or balance when null) on the report, below the
		/// selected line (above it with aboveSelected), or last.
		/// </summary>
		public IReportLine AddReportLine(bool addBalance, bool enterInPlaceEdit, IEquationNode schematicNode, IReport reportToAddTo, bool aboveSelected)
		{
			if (reportToAddTo == null) { return null; }
			UndoManager.Instance.PushComposite("Add report line");
			try
			{
				var node = schematicNode ?? (addBalance ? Project.AddNewBalance() : Project.AddNewVariable());
				var line = Project.NodeFactory.ReportLine(node, reportToAddTo);
				var selected = reportToAddTo.SelectedReportNode();
				if (selected == null)
				{
					reportToAddTo.AddLine(line);
				}
				else
				{
					int index = reportToAddTo.ReportLines.IndexOf(selected) + (aboveSelected ? 0 : 1);
					reportToAddTo.AddLine(line, index);
				}
				if (enterInPlaceEdit) { EnterInPlaceEdit(line); }
				return line;
			}
			finally
			{
				UndoManager.Instance.PopComposite();
			}
		}

		/// <summary>A line named name: for the item of that name, or a new item called so.</summary>
		public IReportLine AddReportLine(string name, bool addBalance, bool enterInPlaceEdit, IReport reportToAddTo, bool aboveSelected)
		{
			var node = Project.FindEqnNodeByName(name, false);
			if (node == null)
			{
				node = addBalance ? Project.AddNewBalance() : Project.AddNewVariable();
				node.Name = name;
			}
			return AddReportLine(addBalance, enterInPlaceEdit, node, reportToAddTo, aboveSelected);
		}

		public IReportLine AddReportNodeButtonClicked(IReport report) => AddReportLine(false, true, null, report);

		public IReportLine AddReportStockButtonClicked(IReport report) => AddReportLine(true, true, null, report);

		public IReportLine AddReportNodeFromEquationNode(IReport report, IEquationNode equationNode) => AddReportLine(false, false, equationNode, report);

		public IReportLine AddReportHeaderButtonClicked(IReport report) => addHeader(report, Header.HeaderLevel);

		public IReportLine AddReportSubHeaderButtonClicked(IReport report) => addHeader(report, Header.SubHeaderLevel);

		private IReportLine addHeader(IReport report, int level)
		{
			if (report == null) { return null; }
			var selected = report.SelectedReportNode();
			int? position = selected == null ? (int?)null : report.ReportLines.IndexOf(selected) + 1;
			var header = Project.NodeFactory.ReportHeader(report, level, position);
			EnterInPlaceEdit(header);
			return header;
		}

		#endregion

		#region Merging, splitting and importing

		/// <summary>
		/// Merges the items into one (the one the MergeAlert listener picks, by default the first);
		/// each merge the helper refuses is reported.
		/// </summary>
		public void MergeNodes(List<IEquationNode> nodesToMerge)
		{
			if (nodesToMerge == null || nodesToMerge.Count < 2) { return; }
			IEquationNode target = nodesToMerge[0];
			MergeAlert?.Invoke(nodesToMerge, ref target);
			if (target == null) { return; }
			var helper = _mergeHelper ?? ModelMakerBridgeService.CreateMergeHelperStatic();
			UndoManager.Instance.PushComposite("Merge");
			try
			{
				foreach (var other in nodesToMerge.Where(n => !ReferenceEquals(n, target)).ToList())
				{
					string why = "";
					var merged = helper.DoMerge(other, target, ref why);
					if (merged == null)
					{
						alert("Could not merge " + other.Name + " into " + target.Name + ": " + why, MessageBoxIcon.Warning);
						continue;
					}
					target = merged;
				}
			}
			finally
			{
				UndoManager.Instance.PopComposite();
			}
			OnSelectedEquationNodeUpdated(target);
		}

		public IEquationNode SplitNodes()
		{
			return SplitNodes(SelectedEquationNode);
		}

		/// <summary>Splits the item into one item per dependent (NodeSplitter); returns the first new item.</summary>
		public IEquationNode SplitNodes(IEquationNode nodeToSplit)
		{
			if (nodeToSplit == null) { return null; }
			var result = new NodeSplitter(_validator ?? new DiagramValidator()).SplitNode(nodeToSplit);
			OnSelectedEquationNodeUpdated(result ?? nodeToSplit);
			return result;
		}

		/// <summary>Imports the component file of that name (in the component library); null when there is no such file.</summary>
		public IGroupNode DoImport(string Name)
		{
			var group = Project.NodeFactory.Importer().MergeDiagrams(Project, Name);
			if (group != null) { AddImportedModule(group); }
			return group;
		}

		/// <summary>
		/// Copies the component's items into the model, in a new section named after it, and
		/// notes it among the imported modules.
		/// </summary>
		public IGroupNode DoImport(IProject module, string moduleName)
		{
			if (module == null) { return null; }
			var importer = Project.NodeFactory.Importer();
			var group = importer.MergeDiagrams(Project, module, moduleName);
			if (group != null) { AddImportedModule(group); }
			return group;
		}

		public void AddImportedModule(IGroupNode importedMod)
		{
			if (importedMod == null) { return; }
			_importedModules[importedMod.Name] = importedMod;
		}

		#endregion

		private MsgBoxResult alert(string message, MessageBoxIcon icon)
		{
			if (UserAlert == null)
			{
				Messaging.ShowAlert(message);
				return MsgBoxResult.Ok;
			}
			UserAlert(message, icon, MessageBoxButtons.OK, out var choice);
			return choice;
		}
	}
}

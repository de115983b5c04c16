/*
 * Wraps one report line model for a WPF report view, exposing its name, selection, heading level
 * and formatting as bindable properties and turning user actions into commands. The constructor
 * hooks a weak property watcher to the model so that model changes re-raise the matching
 * view-model properties, then builds the commands and, for non-header lines, an auto-completion
 * view model. Renaming goes through Name or PreferredName, which may move the line onto another
 * equation node of the same parent when the new name matches one. Selection goes to the parent
 * report and then to the project report handler, and completion candidates live in a per-thread
 * static list refreshed when completion opens.
 */
using GalaSoft.MvvmLight; // Base class for data objects
using GalaSoft.MvvmLight.CommandWpf;
using ModelMaker;
using FenbeRo;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows; // Needed for UIElement
using System.Windows.Controls;
using System.Windows.Input; // Needed for ICOmmand
using UINext.Compatibility;
using UINext.Helpers;
using UINext.Properties;
using UINext.ViewModels.AutoCompletion;
using UINext.Views;

namespace UINext.ViewModels
{
	public class ReportLineViewModel : ViewModelBase, AutoCompletion.IAutoCompletionViewModelProvider, IDisposable
	{
		public const double BaseLeftMargin = 5.0;
		public const int FontSizeReportLine = 12;
		public const int FontSizeReportSubHeader = 14;
		public const int FontSizeReportHeader = 18;

		#region PRIVATE INSTANCE VARIABLES
		/// <summary>
		/// True only while the PreferredName setter runs; ChangeName returns without acting while
		/// it is set, so a name change arriving during that update is ignored.
		/// </summary>
		private bool _ignoreOnTextChangedRequestToChangeName_HACK = false;
		private bool editingName;
		/// <summary>
		/// One list per thread, shared by every instance on it; AutoCompletion_PropertyChanged
		/// clears and refills this same list instance, so anything holding a reference to it sees
		/// the new names.
		/// </summary>
		[ThreadStatic] public static List<string> SharedAutoCompletionItems;
		#endregion

		#region PUBLIC COMMANDS
		public RelayCommand BeginEditNameCommand { get; set; }
		public RelayCommand EndEditNameCommand { get; set; }
		public RelayCommand SelectCommand { get; set; }
		public RelayCommand MultiSelectCommand { get; set; }
		public RelayCommand<string> ChangeNameCommand { get; set; }
		public RelayCommand<IReportLine> DeleteCommand { get; set; }
		public RelayCommand<IReportLine> MergeCommand { get; set; }
		public RelayCommand<IReportLine> MakeSumOfAboveCommand { get; set; }
		public RelayCommand<IReportLine> NegateCommand { get; set; }
		public RelayCommand ChangePreferredNameCommand { get; set; }
		public RelayCommand ChangeUnitCommand { get; set; }
		public ICommand ChangeToReportLineCommand { get; set; }
		public ICommand ChangeToReportHeaderCommand { get; set; }
		public ICommand ChangeToReportSubHeaderCommand { get; set; }
		#endregion

		/// <summary>
		/// Used only to tell a ReportViewModel parent to re-raise ShowTooltip after a selection.
		/// </summary>
		private GalaSoft.MvvmLight.ViewModelBase _parent;

		/// <summary>
		/// Local actions are RelayCommands bound to private methods here; the three Change-To
		/// commands are fetched from the bridge service by name with no arguments, so their
		/// behaviour sits behind that service.
		/// </summary>
		private void InitializeCommands()
		{
			var bridge = ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>();
			BeginEditNameCommand = new RelayCommand(BeginEditName);
			EndEditNameCommand = new RelayCommand(EndEditName);
			SelectCommand = new RelayCommand(Select);
			MultiSelectCommand = new RelayCommand(MultiSelect);
			ChangeNameCommand = new RelayCommand<string>(ChangeName);
            DeleteCommand = new RelayCommand<FenbeRo.IReportLine>(Delete);
			MergeCommand = new RelayCommand<FenbeRo.IReportLine>(Merge);
			MakeSumOfAboveCommand = new RelayCommand<FenbeRo.IReportLine>(MakeSumOfAbove);
			NegateCommand = new RelayCommand<FenbeRo.IReportLine>(Negate);
			ChangePreferredNameCommand = new RelayCommand(ChangePreferredName);
			ChangeUnitCommand = new RelayCommand(ChangeUnit);
			ChangeToReportLineCommand = bridge.CreateCommand("ChangeToReportLineCommand", null);
			ChangeToReportHeaderCommand = bridge.CreateCommand("ChangeToReportHeaderCommand", null);
			ChangeToReportSubHeaderCommand = bridge.CreateCommand("ChangeToReportSubHeaderCommand", null);
		}

        #region CONSTRUCTOR
        /// <summary>
        /// The watcher is registered first and the Force calls come last, so the HeadingLevel and
        /// Selected handlers run against a fully built instance; header models get no
        /// AutoCompletion, which stays null for them.
        /// </summary>
        public ReportLineViewModel(FenbeRo.IReportLine model, GalaSoft.MvvmLight.ViewModelBase parentVM, MainWindowViewModel mainVM)
		{
			Model = model;
			_parent = parentVM;
			PropertyWatcher = new WeakPropertyWatcher<IReportLine>(model)
				.RegisterHandler(_ => _.Selected, _ => RaisePropertyChanged(nameof(Selected)))
				.RegisterHandler(_ => _.Name, _ =>
									{
										// A rename can alter the displayed preferred and
										// un-negated names too, so all three are raised.
										RaisePropertyChanged(nameof(PreferredName));
										RaisePropertyChanged(nameof(Name));
										RaisePropertyChanged(nameof(UnNegatedName));
									})
				.RegisterHandler(_=>_.PreferredName, _ => {
					RaisePropertyChanged(nameof(PreferredName));
					RaisePropertyChanged(nameof(UnNegatedPreferredName));
				})
				.RegisterHandler(_ => _.HeadingLevel, _ => OnTotalIndexLevelChanged())
				.RegisterHandler(_=>_.ReportFormatName, _=> {
					RaisePropertyChanged(nameof(Background));
					RaisePropertyChanged(nameof(ToolTip));
					RaisePropertyChanged(nameof(SubTotalNotSumOfAbove));
				})
				.RegisterHandler(_ => _.ReportFormatColor, _ => RaisePropertyChanged(nameof(Background)))
				.RegisterHandler(_ => _.ToolTip, _ => RaisePropertyChanged(nameof(ToolTip)))
				.RegisterHandler(_=>_.SubTotalNotSumOfAbove, _ => RaisePropertyChanged(nameof(IsTotalOrSubTotal)))
				.RegisterHandler(_ => _.IsSumOfAbove, _ =>  {
					RaisePropertyChanged(nameof(IsTotalOrSubTotal));
					RaisePropertyChanged(nameof(FontWeight));
				});
			InitializeCommands();

			_mainVM = new WeakReference<MainWindowViewModel>(mainVM);

			if(!(model is IReportHeader))
			{
				AutoCompletion = new AutoCompletionViewModel(model);
				AutoCompletion.PropertyChanged += AutoCompletion_PropertyChanged;
			}
			
			// Level 0 is skipped, so only indented lines get the heading-level handler run at
			// construction.
			if(Model.HeadingLevel != 0)
				PropertyWatcher.Force(_=>_.HeadingLevel);
			PropertyWatcher.Force(_ => _.Selected);
		}
		#endregion
		#region PRIVATE METHODS

		/// <summary>
		/// Skips an unchanged name so the Name setter, and any repointing it does, only runs on a
		/// real change.
		/// </summary>
		private void ChangeName(string name)
		{
			if(_ignoreOnTextChangedRequestToChangeName_HACK)
				return;
			if(Name != name)
			{
				Name = name;
			}
		}

        private void Select()
        {
            privSelect(false);
        }

        /// <summary>
        /// Selects the line in its parent report, then stops early for headers (revealing all nodes
        /// only when hide-on-click is on), for lines with no calc node, and for sum-of-above lines.
        /// Clicking a line whose node is already selected while hide-on-click is on shows all nodes
        /// instead. Otherwise the node is marked selected, the diagram refreshes only when the main
        /// view's selection index is 1, and listeners are notified.
        /// </summary>
        private void privSelect(bool allowMultiSelect)
        {
            if (Model.ParentReport == null)
            {
                Telemetry.SubmitIssue("Couldn't find the parent report for " + Model.Name);
                return;
            }
            Model.ParentReport.SelectReportNode(Model, allowMultiSelect);

            if (Model is IReportHeader)
            {
                if (ModelMakerOptions.HideOnReportClick)
                    ProjectReportHandler.Instance.ShowAllNodes();
                return;
            }

            if (Model.AssociatedSchematicNode == null)
            {
                Telemetry.SubmitIssue("Couldn't find the calc node for " + Model.Name);
                return;
            }

            if (Model.IsSumOfAbove) return;

            if (Model.AssociatedNodeSelected && ModelMakerOptions.HideOnReportClick)
            {
                ProjectReportHandler.Instance.ShowAllNodes();
                return;
            }

            Model.AssociatedNodeSelected = true;

            // If we are on the sbow diagram tab...
            if (ProjectReportHandler.Instance.GetMainWindowViewModel().MainViewSelectionIndex == 1)
            {
                ProjectReportHandler.Instance.GetMainWindowViewModel().DiagramViewModel?.Refresh();
            }
            ProjectReportHandler.Instance.OnSelectedEquationNodeUpdated();
			// Only a ReportViewModel parent is told; other parent types get no tooltip refresh.
			if(_parent is ReportViewModel parent)
				parent.RaisePropertyChanged(nameof(ReportViewModel.ShowTooltip));
		}

		private void MultiSelect()
		{
			privSelect(true);
		}

		private void BeginEditName()
		{
			EditingName = true;
		}

		private void EndEditName()
		{
			EditingName = false;
		}

		/// <summary>
		/// Does nothing while the name is being edited or the line is in edit mode. The undo
		/// composite is popped in finally even if deletion throws, so the deletion and node
		/// unlinking undo as one step.
		/// </summary>
		private void Delete(IReportLine line)
		{
			if(editingName || IsInEditMode)
				return;
			UndoManager.Instance.PushComposite("Delete Report line "+line.PreferredName);
			try
			{
				if(line.AssociatedSchematicNode == null)
				{
					line.Delete();
					return;
				}
				// The node is read before line.Delete() so it is still at hand for unlinking
				// afterwards.
				var node = line.AssociatedSchematicNode;

				line.Delete();

				// Unreference the line from the node; the node itself is kept
				if(node.ReportLines.Contains(line))
					node.ReportLines.Remove(line);
			}
			finally
			{
				UndoManager.Instance.PopComposite();
			}
		}

		/// <summary>
		/// Sends a one-element list holding this line's node to the bridge's merge command, which
		/// is built with the weak main view-model reference as its argument; a line without a node
		/// does nothing.
		/// </summary>
		private void Merge(IReportLine line)
		{
			var command = ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>().CreateCommand("MergeNodesCommand", new object[] { _mainVM });
			var nodes = new List<IEquationNode>();
			var node0 = Model.AssociatedSchematicNode;
			if(node0 == null)
				return;
			nodes.Add(node0);
			command.Execute(nodes);
		}

		private void MakeSumOfAbove(IReportLine line)
		{
			ProjectReportHandler.Instance.MainScreen.ReportSumOfAbove(line);
		}

		/// <summary>
		/// Toggles the report sign flag on the line; a line that is not negatable gets a message
		/// box and stays unchanged.
		/// </summary>
		private void Negate(IReportLine line)
		{
			if(line.IsNegatable)
				line.SwitchSignForReport = !line.SwitchSignForReport;
			else
				System.Windows.MessageBox.Show("You can't negate that line.");
		}

		/// <summary>
		/// Prefills the dropdown with the node's current unit text, or an empty string when it has
		/// no units, and opens it modally over the node's view model found in the kanban cache.
		/// </summary>
		private void ChangeUnit() {
			string current = "";
			if (Model.AssociatedSchematicNode.Units != null) {
				current = Model.AssociatedSchematicNode.Units.ExternalRepresentation;
			}
			UnitsDropdownVM vm = new UnitsDropdownVM(
				(EquationNodeViewModel)ProjectReportHandler.Instance.GetMainWindowViewModel().CachedKanBanViewModel.TryFindViewModel(Model.AssociatedSchematicNode), current);
			vm.Refresh();
			System.Windows.Window w = new Views.UnitsDropDown() { DataContext = vm };
			w.ShowDialog();
		}

		/// <summary>
		/// Lines without a node skip the notification.
		/// </summary>
		internal void NotifyAddedOrRemovedFromReport()
		{
			Model.AssociatedSchematicNode?.OnAddedOrRemovedFromReport();
		}
        #endregion
        #region PUBLIC PROPERTIES
        public IReportLine Model { get; private set; }

		/// <summary>
		/// The value is taken from a background string in the model. If the background string is blank, the brush is transparent
		/// </summary>
		public System.Windows.Media.SolidColorBrush Background
		{
			get
			{
				// ColorConverter accepts named or hex forms such as "Red" or "#FF0000"; a fresh
				// brush is built on every read.
				if(!string.IsNullOrWhiteSpace(Model.ReportFormatColor))
				{
					return new System.Windows.Media.SolidColorBrush((System.Windows.Media.Color)System.Windows.Media.ColorConverter.ConvertFromString(Model.ReportFormatColor));
				}
				return new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Transparent);
			}
		}

        public System.Windows.FontWeight FontWeight
        {
            get
            {
                // Sum-of-above lines and headers are bold; everything else is normal weight.
                if (Model.IsSumOfAbove)
                {
                    return FontWeights.Bold;
                }
                if (Model is IReportHeader)
                {
                	return FontWeights.Bold;
                }
                return FontWeights.Normal;
            }
        }

        public int TextFontSize
        {
            get
            {
                // Example: a header whose IsReportSubHeader is true gives 14, any other header 18,
                // a non-header 12.
                IReportHeader aHeader = Model as IReportHeader;
                if (aHeader == null)
                {
                    return FontSizeReportLine;
                }
                else
                {
                    if (aHeader.IsReportSubHeader)
                    {
                        return FontSizeReportSubHeader;
                    }
                    else
                    {
                        return FontSizeReportHeader;
                    }
                }
            }
        }

		public string Capitalisation
		{
			get
			{
				return "Normal";
			}
		}

		private void updateHeaderFormatting()
		{
			RaisePropertyChanged(nameof(TextFontSize));
			RaisePropertyChanged(nameof(Capitalisation));
			RaisePropertyChanged(nameof(FontWeight));
		}

		WeakPropertyWatcher<IReportLine> PropertyWatcher { get; set; }

		public bool HACK_IsNewLine { get; set; }

		public string Name
		{
			get
			{
				return Model.Name;
			}
			// An empty or null value is never written: the setter only raises a Name change, so
			// bindings re-read the model's unchanged name. A non-empty name first tries to repoint
			// the line to an existing node of that name; the model is renamed only when that
			// fails.
			set
			{
				if(string.IsNullOrEmpty(value))
				{
					var oldValue = Model.Name;
					this.RaisePropertyChanged(nameof(Name), "", oldValue);
				}
				else if(!repointToNewNode(Model, value))
				{
					Model.Name = value;
				}
			}
		}

		public string UnNegatedName => Model.UnNegatedName;

		public string PreferredName
		{
			get
			{
				return Model.PreferredName;
			}
			// Repoints only when the un-negated preferred name still equals the un-negated name.
			// Example: name and preferred name both "Revenue", new value "Cost" moves the line to
			// node "Cost" if one exists, then sets the preferred name to "Cost".
			set
			{
				_ignoreOnTextChangedRequestToChangeName_HACK = true;
				if(Model.UnNegatedPreferredName == Model.UnNegatedName)
					repointToNewNode(Model, value);
				Model.PreferredName = value;
				_ignoreOnTextChangedRequestToChangeName_HACK = false;
			}
		}

		public string UnNegatedPreferredName => Model.UnNegatedPreferredName;

		/// <summary>
		/// Strips one enclosing pair of parentheses after trimming: " (Cost) " gives "Cost", "(
		/// Cost )" gives " Cost ", while " Cost " comes back untouched, spaces included.
		/// </summary>
		static string unnegateName(string name)
		{
			string newName = name.Trim();
			if(newName.StartsWith("(") && newName.EndsWith(")"))
			{
				return newName.Substring(1, newName.Length - 2);
			}
			return name;
		}

		/// <summary>
		/// Returns false, changing nothing, when the line has no node, the node has no parent, or
		/// the parent has no node with the un-negated name. Otherwise it unlinks the line from its
		/// old node, removes that old node from the parent if it is a placeholder with no
		/// dependents and no remaining report lines, and links the line to the found node without
		/// adding it twice.
		/// </summary>
		bool repointToNewNode(IReportLine model, string value)
		{
			if(Model.AssociatedSchematicNode == null)
				return false;
			var parent = Model.AssociatedSchematicNode.Parent;
			if(parent is null)
				return false;
			// Negation in name messes up repointing 
			value = unnegateName(value);
			// Check if name is known
			var node = parent.FindEqnNodeByName(value, false);
			if(node is null)
				return false;
			// Remove Report Line from old node
			var oldNode = Model.AssociatedSchematicNode;
			if(oldNode != null)
				if(oldNode.ReportLines.Contains(Model))
					oldNode.ReportLines.Remove(Model);

            if (oldNode.IsPlaceholder && !oldNode.HasDependents && !oldNode.ReportLines.Any())
                parent.RemoveNode(oldNode, true);

            // Assign report line to new node
            Model.AssociatedSchematicNode = node;
			if(!node.ReportLines.Contains(model))
				node.ReportLines.Add(Model);
			return true;
		}

		public bool EditingName
		{
			get
			{
				return editingName;
			}
			// Set raises EditingName only on a real change, but the end-of-edit call and the
			// kanban edit-mode mirror run on every assignment.
			set
			{
				Set(() => EditingName, ref editingName, value);
				if(!value)
				{
					repointAssociatedSchematicNodeIfNecessary();
				}
				KanBanViewModel.Instance.NameOrEquationEditMode = value;
			}
		}

		void repointAssociatedSchematicNodeIfNecessary()
		{
		}

		public int TotalIndentLevel
		{
			get
			{
				return Model.HeadingLevel;
			}
			// Writes through to the model's HeadingLevel, whose watcher handler then raises the
			// margin change.
			set
			{
				Model.HeadingLevel = value;
			}
		}

		public bool IsInEditMode { get; set; }

		WeakReference<MainWindowViewModel> _mainVM;

		public bool IsTotalOrSubTotal => Model.IsSumOfAbove || Model.SubTotalNotSumOfAbove;
		/// <summary>
		/// Three forms, each starting with the name and a blank line: sum-of-above lines add the
		/// formula text, formatted lines add the model tooltip plus "Formatted as" and the format
		/// name, and the rest add just the model tooltip.
		/// </summary>
		public string ToolTip
		{
			get
			{
				if(Model.IsSumOfAbove)
					return Name+ "\n\n" + sumOfAboveToolTip();
				if(!string.IsNullOrEmpty(Model.ReportFormatName))
					return Name + "\n\n" + Model.ToolTip + "\r\nFormatted as " + Model.ReportFormatName;
				return Name + "\n\n" + Model.ToolTip;
			}
		}

		public bool SubTotalNotSumOfAbove => Model.SubTotalNotSumOfAbove;

		public bool Selected
		{
			get
			{
				return Model.Selected;
			}
			set
			{
				Model.Selected = value;
			}
		}

		/// <summary>
		/// The same thickness for every line, whatever its heading level.
		/// </summary>
		readonly Thickness margin = new Thickness(4, 4, 4, 1);

		public Thickness Margin => margin;
		#endregion
		#region VIEW MODELS PACKAGES
		public AutoCompletion.AutoCompletionViewModel AutoCompletion {get; private set;}
		#endregion
		#region STANDARD OVERRIDES
		/// <summary>
		/// Seeds the list with a single placeholder entry, so completion has something to show
		/// before real names are loaded.
		/// </summary>
		static ReportLineViewModel()
		{
			SharedAutoCompletionItems = new List<string>();
			if(SharedAutoCompletionItems.Count == 0)
				SharedAutoCompletionItems.Add("No completion items.");
		}

		/// <summary>
		/// Empty for lines that are not sums of above; appends the standard description's full name
		/// when the model has one.
		/// </summary>
		string sumOfAboveToolTip()
		{
			if(!Model.IsSumOfAbove)
				return "";
			var result = Model.SumOfAboveFormulaFriendly;
			if(Model.HasStandardDescription)
				result += "\r\nMeaning: "+Model.StandardDescription.FullName;
			return result;
		}

		/// <summary>
		/// Acts only when completion is switched on, replacing the shared list's contents with the
		/// equation node names of the report's parent.
		/// </summary>
		private void AutoCompletion_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			if(e.PropertyName == nameof(AutoCompletionViewModel.ShowCompletionItems))
			{
				if(((AutoCompletionViewModel)sender).ShowCompletionItems==true)
				{
					var completionItems = Model.ParentReport.Parent.GetEquationNodeNames;
					SharedAutoCompletionItems.Clear();
					SharedAutoCompletionItems.AddRange(completionItems);
				}
			}
		}

        /// <summary>
        /// Raised by the HeadingLevel watcher handler.
        /// </summary>
        private void OnTotalIndexLevelChanged()
		{
			RaisePropertyChanged("TotalIndexLevel");
			RaisePropertyChanged(nameof(Margin));
		}

		internal void RefreshToolTip()
		{
			RaisePropertyChanged(nameof(ToolTip));
		}

		public override string ToString()
		{
			return "ReportLineViewModel \""+PreferredName+"\"";
		}

		/// <summary>
		/// The window uses this view model as its DataContext, so it works on this line's
		/// properties directly.
		/// </summary>
		private void ChangePreferredName() {
			System.Windows.Window w = new ChangePreferredNameWindow() { DataContext = this };
			w.ShowDialog();
		}

        /// <summary>
        /// Only the auto-completion view model is disposed; it is null for headers, hence the null
        /// check.
        /// </summary>
        public void Dispose()
		{
			AutoCompletion?.Dispose();
		}
        #endregion
    }
}

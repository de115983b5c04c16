/*
 * Wraps one report model for the UI. It mirrors the report's lines as line view models and exposes
 * its title, time step and period-end basis. It also provides commands to duplicate or delete the
 * report and to move lines or the selection. Line moves and drag-and-drop drops each change
 * Model.ReportLines inside a single undo composite. The ViewModelCollection built in the
 * constructor keeps ReportLines in step with that list. Line view models that are added or removed
 * are notified, and the parent project is marked dirty. The main window view model is held weakly
 * and is used only to build line view models.
 */
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.CommandWpf;
using GongSolutions.Wpf.DragDrop;
using FenbeRo;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Controls;
using UINext.Collections;
using UINext.Helpers;
using UINext.Compatibility;

namespace UINext.ViewModels
{
    public class ReportViewModel : ViewModelBase, IViewModelFinder, IDropTarget, IDisposable
    {
		/// <summary>
		/// Used to duplicate and remove this report page and to turn dropped equation nodes into
		/// report lines.
		/// </summary>
		internal IMainScreenProxy MainScreenProxy;

		#region fields

		private bool _showTooltip = false;
		private bool _isSelected = false;
		/// <summary>
		/// Static, so all report view models share it; while set, askToChangeAllReports returns at
		/// once and does not prompt.
		/// </summary>
		static volatile bool updatingReportTimeBase = false;
		#endregion
		/// <summary>
		/// Held weakly so this view model does not keep the main window view model alive;
		/// createViewModelFunc gives null once it has been collected.
		/// </summary>
		WeakReference<MainWindowViewModel> _mainVM;

		public RelayCommand DuplicateReportCommand { get; set; }

		public RelayCommand DeleteReportCommand { get; set; }

		public RelayCommand AddNewReportItemCommand { get; set; }

		public RelayCommand AddNewReportBalanceCommand { get; set; }

		public RelayCommand AddNewReportHeaderCommand { get; set; }

		public RelayCommand AddNewReportSubHeaderCommand { get; set; }

		public RelayCommand<int> MoveLineCommand { get; set; }

		public RelayCommand<int> MoveSelectionCommand { get; set; }

		protected void InitializeCommands()
		{
			DuplicateReportCommand = new RelayCommand(DuplicateReport);
			DeleteReportCommand = new RelayCommand(DeleteReport);
			MoveLineCommand = new RelayCommand<int>(MoveLine);
			MoveSelectionCommand = new RelayCommand<int>(MoveSelection);
		}

		private void DuplicateReport()
		{
			// Yes keeps the formulas and No duplicates without them; Cancel, or any other result
			// such as closing the box, returns without duplicating.
			MessageBoxResult dialogResult = MessageBox.Show("Do you want to duplicate the formulas for each report line?", "Duplicate report", MessageBoxButton.YesNoCancel);

			bool keepFormulas;
			switch (dialogResult)
			{
				case MessageBoxResult.Cancel:
					return;
				case MessageBoxResult.Yes:
					keepFormulas = true;
					break;
				case MessageBoxResult.No:
					keepFormulas = false;
					break;
				default:
					return;
            }

			MainScreenProxy.DuplicateReportPage(Model, keepFormulas);
		}

		private void DeleteReport()
		{
			MainScreenProxy.RemoveReportPage(Model, true);
		}

		/// <summary>
		/// Moves the selected line, or the first line if nothing was selected, to the next visible
		/// position. Example: with A, B (hidden), C and A selected, direction 1 skips B and gives
		/// index 2. A is then removed, and AddOrInsert gets index 2 on the two-item list B, C.
		/// </summary>
		private void MoveLine(int direction)
		{
			IList<IReportLine> reportLines = Model.ReportLines;
			IReportLine reportLine = TryGetSelectedReportLine(Model);
			if (reportLine == null) return;

			int index = GetReportLineIndex(reportLine);
			int nextIndex = GetNextVisibleLineIndex(reportLine, direction);
			if (nextIndex != -1)
			{
				// The removal and the re-insert are grouped in one composite, so undo handles them
				// as one step.
				ModelMaker.UndoManager.Instance.PushComposite("MoveReportLine");
				reportLines.RemoveAt(index);
				reportLines.AddOrInsert(nextIndex, reportLine);
				ModelMaker.UndoManager.Instance.PopComposite(false);
            }
		}

		/// <summary>
		/// Moves the selection, not the line: the current line is deselected and the next visible
		/// line is selected through the model. At either end of the list nothing changes.
		/// </summary>
		private void MoveSelection(int direction)
		{
			IList<IReportLine> reportLines = Model.ReportLines;
			IReportLine reportLine = TryGetSelectedReportLine(Model);
			if (reportLine == null) return;

			int index = GetReportLineIndex(reportLine);
			int nextIndex = GetNextVisibleLineIndex(reportLine, direction);
			if (nextIndex != -1)
			{
				reportLine.Selected = false;
				IReportLine nextReportLine = reportLines[nextIndex];
				Model.SelectReportNode(nextReportLine);
			}
		}

		private int GetNextVisibleLineIndex(IReportLine reportLine, int direction)
		{
			IList<IReportLine> reportLines = reportLine.ParentReport.ReportLines;
			int index = GetReportLineIndex(reportLine);

			// Clamps direction to -1, 0 or 1, so a value of 5 steps like 1 and -3 like -1.
			direction = Math.Min(1, direction);
			direction = Math.Max(-1, direction);

			// Steps over hidden lines and returns -1 as soon as the walk passes the first or last
			// line.
			do
			{
				index += direction;

				// get out on bounds
				if (index < 0 || index >= reportLines.Count)
					return -1;

			} while (!reportLines[index].Visible);

			return index;
		}

		/// <summary>
		/// When nothing is selected, the first line is selected in the model and returned; null
		/// comes back only when the report has no lines.
		/// </summary>
		private IReportLine TryGetSelectedReportLine(IReport model)
        {
			IList<IReportLine> reportLines = model.ReportLines;
			IReportLine reportLine = model.SelectedReportNode();
			if (reportLine == null && reportLines.Count > 0) // There is no selection, select the first
			{
				reportLine = reportLines[0];
				model.SelectReportNode(reportLine);
			}
			return reportLine;
		}

		private int GetReportLineIndex(IReportLine reportLine)
        {
			// Gives -1 when the line has no parent report.
			return reportLine.ParentReport?.ReportLines.IndexOf(reportLine) ?? -1;
        }

		public IReport Model { get; set; }

		/// <summary>
		/// The choices come from one list shared by all report view models; the constructor fills
		/// SelectedTimeBasePairs with instances taken from that same list.
		/// </summary>
		public ObservableCollection<TimeStepPeriodEndBasisPairViewModel> TimeBasePairs { get => TimeStepPeriodEndBasisPairViewModel.SharedTimeStepPeriodEndBasisPairs; }

		public ObservableCollection<TimeStepPeriodEndBasisPairViewModel> SelectedTimeBasePairs { get; private set; }


        public string Title
        {
            get { return Model.Title; }
            set { 
                // Raises Title only on a real change; changes made to the model elsewhere arrive
                // through the property watcher set up in the constructor.
                if(Model.Title != value)
                {
                    Model.Title = value;
                    RaisePropertyChanged("Title");
                }
            }
        }

		public Visibility TimeVisibility
		{
			get
			{
				// Dashboards hide the time controls.
				if(Model is IDashboard)
				{
					return Visibility.Collapsed;
				}
				return Visibility.Visible;
			}
		}

		#region private voids
		/// <summary>
		/// Does not prompt when the model suppresses the message, while another prompt or update is
		/// running, or while the report is initialising. Yes copies this report's time step and
		/// period-end basis to all the project's other reports.
		/// </summary>
		void askToChangeAllReports()
		{
			if (Model.SuppressChangeAllMessage)
				return;

			if (updatingReportTimeBase)
				return; // Don't allow asking twice, concurrently

			if (Model.Initialising)
				return; // Don't allow asking on initialise, since TimeBasePairs are not created for collection report dates

			// The old flag value is restored after the box closes, so any call made while the box
			// is open or other reports are updated returns without a second prompt.
			bool oldValue = updatingReportTimeBase;
			updatingReportTimeBase = true;
			if (MessageBox.Show("Do you want to change all reports to be on the same time basis?", "Calmeto", MessageBoxButton.YesNo) == MessageBoxResult.Yes)
			{
				changeAllReports();
			}
			updatingReportTimeBase = oldValue;
		}

		/// <summary>
		/// Assigns only values that differ, so reports already on this basis are not written to.
		/// </summary>
		void changeAllReports()
		{
			// Change all the reports on the same time basis
			foreach (IReport report in Model.Parent.Reports)
			{
				if (report != Model)
				{
					if (report.TimeStep != TimeStep)
						report.TimeStep = TimeStep;

					if (report.YearEndBasis != YearEndBasis)
						report.YearEndBasis = YearEndBasis;
				}
			}
		}
		#endregion

		public bool IsSelected
        {
            get { return _isSelected; }
            set
            {
                if (_isSelected != value)
                {
                    _isSelected = value;
                    RaisePropertyChanged("IsSelected");
                }
            }
        }

        /// <summary>
        /// TimeStep and YearEndBasis write straight to the model and raise no change notification
        /// from this view model.
        /// </summary>
        public timeStep TimeStep
        {
            get { return Model.TimeStep; }
            set
            {
                if(Model.TimeStep != value)
                {
                    Model.TimeStep = value;
                }
            }
        }

        public PeriodEndBasis YearEndBasis
        {
            get { return Model.YearEndBasis; }
            set
            {
                if(Model.YearEndBasis != value)
                {
                    Model.YearEndBasis = value;
                }
            }
        }

        public bool ShowTooltip
        {
            get
            {
                // Show only if the setting allows it, and at least one ReportLine is selected
                return Model.ReportLines.Any(a => a.Selected) && FenbeRo.ModelMakerOptions.HideOnReportClick;
            }
        }

        /// <summary>
        /// Mirrors Model.ReportLines, creating items with createViewModelFunc and mapping them back
        /// with getModelFromViewModelFunc.
        /// </summary>
        public ViewModelCollection<ReportLineViewModel, FenbeRo.IReportLine> ReportLines { get; private set; } 
       
        public RelayCommand ClickCommand { get; private set; }
        public string ReportBackground
        {
            get
            {
                if (Model is IDashboard)
                {
                    return "White";
                }
                else
                {
                    return "Transparent";
                }
            }
        }

        public string ReportTabBackground
        {
            get
            {
                return ReportBackground;
            }
        }

        public string ReportTabTooltip
        {
            get
            {
                if (Model is IDashboard)
                    return "This is a dashboard";
                else
                    return "Standard report";
            }
        }

        public bool HasDefaultTitle { get { return Model.HasDefaultName; } set { Model.HasDefaultName = value; } }
  
        public ReportViewModel(FenbeRo.IReport model, IMainScreenProxy mainScreenProxy, MainWindowViewModel mainVM)
        {
			// The model's ReportLines must be an ObservableCollection, because it is cast to one
			// to build the view model collection.
			if (mainVM == null) throw new ArgumentNullException(nameof(mainVM));

			Model = model ?? throw new ArgumentNullException(nameof(model));
            MainScreenProxy = mainScreenProxy ?? throw new ArgumentNullException(nameof(mainScreenProxy));
            _mainVM = new WeakReference<MainWindowViewModel>(mainVM);

            SelectedTimeBasePairs = new ObservableCollection<TimeStepPeriodEndBasisPairViewModel>();
            foreach (var pair in model.TimeStepYearEndBasisPairs)
            {
                // Each pair the model holds is mapped through IndexOf to the matching shared
                // instance, so the selection uses the same objects that TimeBasePairs lists.
                SelectedTimeBasePairs.Add(TimeBasePairs[TimeStepPeriodEndBasisPairViewModel.IndexOf(TimeBasePairs, pair)]);
            }

			ReportLines = new ViewModelCollection<ReportLineViewModel, FenbeRo.IReportLine>((ObservableCollection<FenbeRo.IReportLine>)model.ReportLines, createViewModelFunc, getModelFromViewModelFunc);
			ReportLines.CollectionChanged += ReportLines_CollectionChanged;

			ClickCommand = new RelayCommand(DeselectAllOnMouseClick);


			// Watches the model's Title, so a change made elsewhere is raised here as the Title
			// property.
			PropertyWatcher = new WeakPropertyWatcher<IReport>(model)
				.RegisterHandler(_ => _.Title, m => { RaisePropertyChanged(nameof(Title)); });


			InitializeCommands();
		}

        ~ReportViewModel()
        {
            // Unhooks the collection handler when the object is finalised.
            if (ReportLines != null) ReportLines.CollectionChanged -= ReportLines_CollectionChanged;
        }

        private void ReportLines_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // Add and Remove notify each affected line view model. Any change, including moves and
            // resets, marks the parent project dirty when it has one.
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    foreach (var newItem in e.NewItems)
                    {
                        ((ReportLineViewModel)newItem).NotifyAddedOrRemovedFromReport();
                    }
                    break;
                case NotifyCollectionChangedAction.Remove:
                    foreach (var oldItem in e.OldItems)
                    {
                        ((ReportLineViewModel)oldItem).NotifyAddedOrRemovedFromReport();
                    }
                    break;
            }

            if(Model.Parent != null)
                Model.Parent.Dirty = true;
        }
        
        /// <summary>
        /// Deselects every line, shows all nodes again when HideOnReportClick is on, and raises
        /// ShowTooltip, which is then false because no line is selected.
        /// </summary>
        private void DeselectAllOnMouseClick()
        {
            if (Model.ReportLines == null)
                return;
            foreach (var reportLine in Model.ReportLines)
            {
                if (reportLine.Selected)
                    reportLine.Selected = false;
            }
            if(FenbeRo.ModelMakerOptions.HideOnReportClick)
            {
                ProjectReportHandler.Instance.ShowAllNodes();
            }
            RaisePropertyChanged(nameof(ShowTooltip));
        }

		/// <summary>
		/// Kept in a field so the watcher made in the constructor stays referenced for as long as
		/// this view model lives.
		/// </summary>
		private WeakPropertyWatcher<IReport> PropertyWatcher;

        private ReportLineViewModel createViewModelFunc(FenbeRo.IReportLine model)
        {
			MainWindowViewModel vm;
			// Returns null, so no line view model is built, once the main view model has been
			// collected.
			if (!_mainVM.TryGetTarget(out vm)) return null;

			return new ReportLineViewModel(model, this, vm);
        }

        private FenbeRo.IReportLine getModelFromViewModelFunc(ReportLineViewModel viewModel)
        {
            return viewModel.Model;
        }


        //-----------------
        // Drag and Drop
		//-----------------

		void IDropTarget.DragEnter(IDropInfo dropInfo)
		{
		}

		void IDropTarget.DragLeave(IDropInfo dropInfo)
		{
		}

		/// <summary>
		/// Accepts the drag only if every dragged item is a line view model or an equation node
		/// view model; one item of any other kind refuses the whole drag.
		/// </summary>
		void IDropTarget.DragOver(IDropInfo dropInfo) // Called before you drop in something
		{
			foreach(var item in dropInfo.GetDataList())
			{
				var reportLineViewModel = item as ReportLineViewModel;
				var equationNodeViewModel = item as EquationNodeViewModel;
				if (reportLineViewModel == null && equationNodeViewModel == null)
				{
					dropInfo.Effects = DragDropEffects.None;
					return;
				}
			}

			dropInfo.DropTargetAdorner = DropTargetAdorners.Insert;
			dropInfo.Effects = DragDropEffects.Copy;
		}

		void IDropTarget.Drop(IDropInfo dropInfo) // Called after you drop something
		{
			// A single line view model is moved within this report; an equation node or a list of
			// items is turned into new lines.
			if (dropInfo.Data is ReportLineViewModel)
			{
				OnDrop_ReportLineSource(dropInfo);
				return;
			}
			if (dropInfo.Data is EquationNodeViewModel || dropInfo.Data is IList<object>)
			{
				OnDrop_EquationNodeSource(dropInfo);
			}
		}

        private void OnDrop_ReportLineSource(IDropInfo dropInfo)
        {
			var droppedReportLineVM = dropInfo.Data as ReportLineViewModel;
			int dropIndex = dropInfo.InsertIndex;
			var reportLines = Model.ReportLines;

			// The remove and the insert form one undo composite named DragReportLine.
			ModelMaker.UndoManager.Instance.PushComposite("DragReportLine");
			// After the removal, the insert index is reduced when the line came from above the
			// drop point; an index past the count appends instead.
			int oldIndex = reportLines.IndexOf(droppedReportLineVM.Model);
			reportLines.Remove(droppedReportLineVM.Model);
			// Example: moving the line at index 1 to insert index 4 removes it and inserts it at
			// 3. A line from another report has oldIndex -1 and keeps the drop index.
			if (oldIndex >= 0 && oldIndex < dropIndex) dropIndex--;
			if (dropIndex > reportLines.Count)
			{
				reportLines.Add(droppedReportLineVM.Model);
			}
			else
			{
				reportLines.Insert(dropIndex, droppedReportLineVM.Model);
			}
			ModelMaker.UndoManager.Instance.PopComposite(false);
		}

		/// <summary>
		/// Creates a line for each dragged node through the proxy and inserts the lines in drag
		/// order from the drop index; two nodes dropped at 2 land at 2 and 3, all in one undo
		/// composite.
		/// </summary>
		private void OnDrop_EquationNodeSource(IDropInfo dropInfo)
		{
			var dataList = dropInfo.GetDataList();
			int dropIndex = dropInfo.InsertIndex;
			var reportLines = Model.ReportLines;

			ModelMaker.UndoManager.Instance.PushComposite("DragEquationToReports");
			foreach (EquationNodeViewModel node in dataList)
			{
				var reportLine = MainScreenProxy.ReportAddItemFromEquationNode(Model, node?.Model);
				if (dropIndex > reportLines.Count)
				{
					reportLines.Add(reportLine);
				}
				else
				{
					reportLines.Insert(dropIndex, reportLine);
				}
				dropIndex++;
			}
			ModelMaker.UndoManager.Instance.PopComposite(false);
		}

		/// <summary>
		/// Finds the line view model that wraps the given report line; any other model, or a line
		/// not in this report, gives null.
		/// </summary>
		public ViewModelBase TryFindViewModel(object model)
		{
			if (model is IReportLine line)
			{
				return ReportLines.Where(rl => rl.Model == line).FirstOrDefault();
			}
			return null;
		}

		#region IDisposable Support
		/// <summary>
		/// Disposes and clears the line collection and empties the selected pairs; the shared
		/// TimeBasePairs list is left as it is.
		/// </summary>
		public void Dispose()
		{
			ReportLines?.Dispose();
			ReportLines?.Clear();
			SelectedTimeBasePairs?.Clear();
		}
		#endregion
	}
}

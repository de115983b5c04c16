/*
 * Backs a reports panel: it wraps the project's report list in a ViewModelCollection of
 * ReportViewModel, tracks the selected report by index, and exposes commands that add, duplicate,
 * merge, remove and reorder reports and edit lines of the selected report. Most structural edits
 * are delegated to MainScreenProxy or made on the model list, and the view-model list is built
 * over that same model list. One index, SelectedReportIndex, is read against both Model.Reports
 * (SelectedReport) and Reports (SelectedReportViewModel), so the two lists are expected to share
 * order. Report-creating commands wrap their steps in an UndoManager composite, pushing before and
 * popping after.
 */
using ExternalLinks;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.CommandWpf;
using ModelMaker;
using FenbeRo;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;
using UINext.Collections;
using UINext.Compatibility;

namespace UINext.ViewModels {
    public class ReportsControlViewModel : ObservableObject, IViewModelFinder {
        /// <summary>
        /// True when at least one report view model exists; Reports_CollectionChanged raises its
        /// change notification so bindings re-read it.
        /// </summary>
        public bool ShowReportsMoveMenu {
            get {
                return Reports != null && Reports.Any();
            }
        }
        public RelayCommand AddNewReportCommand { get; set; }
        public RelayCommand AddDuplicateReportCommand { get; set; }
        public RelayCommand<IReport> MergeReportIntoReportCommand { get; set; }
        public RelayCommand AddDashboardCommand { get; set; }
        public RelayCommand AddNewReportItemCommand { get; set; }
        public RelayCommand AddNewReportBalanceCommand { get; set; }
        public RelayCommand AddNewReportHeaderCommand { get; set; }
        public RelayCommand AddNewReportSubHeaderCommand { get; set; }
        public RelayCommand IndentCommand { get; set; }
        public RelayCommand UnindentCommand { get; set; }
        public RelayCommand SumOfAboveCommand { get; set; }
        public RelayCommand NegateCommand { get; set; }
        public RelayCommand UnnegateCommand { get; set; }
        public RelayCommand DeleteReportItemCommand { get; set; }
        public RelayCommand<bool> RemoveReportCommand { get; set; }
        public RelayCommand BeginEditReportLineNameCommand { get; set; }
        public RelayCommand<ReportMovement> MoveReportCommand { get; set; }
        public RelayCommand<Tuple<int, int>> ChangeItemsOrderCommand { get; set; }
        /// <summary>
        /// Called by the constructor before Reports is created, so the four add-line commands
        /// already hold instances when createViewModelFunc copies them into each ReportViewModel.
        /// </summary>
        private void InitializeCommands() {
            AddNewReportCommand = new RelayCommand(AddNewReport);
            AddDuplicateReportCommand = new RelayCommand(AddDuplicateReport);
            MergeReportIntoReportCommand = new RelayCommand<IReport>(MergeReportIntoReport);
            AddDashboardCommand = new RelayCommand(AddDashboard);
            AddNewReportItemCommand = new RelayCommand(AddNewReportItem);
            AddNewReportBalanceCommand = new RelayCommand(AddNewReportBalance);
            AddNewReportHeaderCommand = new RelayCommand(AddNewReportHeader);
            AddNewReportSubHeaderCommand = new RelayCommand(AddNewReportSubHeader);
            SumOfAboveCommand = new RelayCommand(SumOfAbove);
            NegateCommand = new RelayCommand(Negate);
            UnnegateCommand = new RelayCommand(Unnegate);
            DeleteReportItemCommand = new RelayCommand(DeleteReportItem);
            RemoveReportCommand = new RelayCommand<bool>(RemoveReport);
            BeginEditReportLineNameCommand = new RelayCommand(BeginEditReportLineName);
            // Only MoveReportCommand has a CanExecute predicate; the other handlers do their own
            // guarding and return early.
            MoveReportCommand = new RelayCommand<ReportMovement>(MoveReport, ReportsExist);
            ChangeItemsOrderCommand = new RelayCommand<Tuple<int, int>>(ChangeItemsOrder);
        }
        /// <summary>
        /// Both indices are clamped into 0..Count-1 before use; with 3 reports, (5, -2) becomes (2,
        /// 0), so the last report is removed and reinserted at the front. The insert index applies
        /// to the list after removal.
        /// </summary>
        private void ChangeItemsOrder(Tuple<int, int> obj) {
            int oldIndex = checkWithinRange(obj.Item1, 0, Reports.Count - 1);
            int newIndex = checkWithinRange(obj.Item2, 0, Reports.Count - 1);
            var item = Reports[oldIndex];
            Reports.Remove(item);
            Reports.Insert(newIndex, item);
            item.IsSelected = true;
        }
        /// <summary>
        /// Clamps val to the range, testing min first; for example 7 in 0..4 gives 4 and -3 gives
        /// 0.
        /// </summary>
        private static int checkWithinRange(int val, int min, int max) {
            if (val < min)
                return min;
            if (val > max)
                return max;
            return val;
        }
        /// <summary>
        /// Shows a modal message box with a fixed caption; activeReport uses it to explain why a
        /// command did nothing.
        /// </summary>
        private static void UserMessage(string msg) {
            MessageBox.Show(msg, "Calmeto");
        }
        /// <summary>
        /// Deletes the selected line of the selected report; any exception is submitted to
        /// Exceptionless and swallowed, so the command does not throw into the UI.
        /// </summary>
        private void DeleteReportItem() {
            if (!activeReport())
                return;
            try {
                IReportLine reportNode = SelectedReportViewModel?.Model.SelectedReportNode();
                if (reportNode == null)
                    return;
                // Read before Delete so the schematic node's back-reference can still be removed
                // after the line is gone.
                var associatedEquationNode = reportNode.AssociatedSchematicNode;
                reportNode.Delete(false);
                if (associatedEquationNode != null && associatedEquationNode.ReportLines.Contains(reportNode))
                    associatedEquationNode.ReportLines.Remove(reportNode);
            }
            catch (Exception ex) {
                Exceptionless.ExceptionlessClient.Default.SubmitException(ex);
            }
        }
        /// <summary>
        /// Guard for line commands; unlike ReportIsActive it shows a message box when nothing is
        /// selected, so it only suits explicit user actions.
        /// </summary>
        private bool activeReport() {
            if (SelectedReportViewModel == null) {
                UserMessage("There is no report selected.");
                return false;
            }
            return true;
        }
        /// <summary>
        /// Same test as activeReport, with no message, for bindings.
        /// </summary>
        public bool ReportIsActive {
            get {
                return SelectedReportViewModel != null;
            }
        }
        /// <summary>
        /// The move argument is ignored; this only checks that there is something to move.
        /// </summary>
        public bool ReportsExist(ReportMovement move) {
            return Reports != null && Reports.Any();
        }
        /// <summary>
        /// Expects the selected report's view model to already hold a view model for reportLine;
        /// First throws if none matches. Callers reach this only after activeReport has confirmed a
        /// selection. The return value is not used by any caller.
        /// </summary>
        private ReportLineViewModel HACK_TryInitBringIntoView(IReportLine reportLine) {
            ReportLineViewModel newValue = SelectedReportViewModel.ReportLines.Where(l => l.Model == reportLine).First();
            newValue.HACK_IsNewLine = true;
            return newValue;
        }
        /// <summary>
        /// Adding to Model.Reports fires Model_CollectionChanged, which selects the last index;
        /// SwitchToReport then selects the new report by lookup. Both steps sit in one composite,
        /// so they undo together.
        /// </summary>
        private void AddNewReport() {
            UndoManager.Instance.PushComposite("AddNewReport");
            IReport newReport = Model.NodeFactory.Report(Model);
            Model.Reports.Add(newReport);
            SwitchToReport(newReport);
            UndoManager.Instance.PopComposite(false);
        }
        /// <summary>
        /// The composite is pushed even when no report is selected; Cancel or closing the box
        /// matches no case, so nothing is duplicated and an empty composite is popped.
        /// </summary>
        private void AddDuplicateReport() {
            UndoManager.Instance.PushComposite("AddDuplicateReport");
            IReport reportToDuplicate = SelectedReportViewModel?.Model;
            if (reportToDuplicate != null) {
                switch (MessageBox.Show("Do you want to duplicate the formulas for each report line?", "Duplicate report", MessageBoxButton.YesNoCancel)) {
                    case MessageBoxResult.Yes:
                        var newReport = MainScreenProxy.DuplicateReportPage(reportToDuplicate, duplicateFormula: true);
                        SwitchToReport(newReport);
                        break;
                    case MessageBoxResult.No:
                        newReport = MainScreenProxy.DuplicateReportPage(reportToDuplicate, duplicateFormula: false);
                        SwitchToReport(newReport);
                        break;
                }
            }
            UndoManager.Instance.PopComposite(false);
        }
        /// <summary>
        /// The same line objects from the selected report are added to destinationReport, then the
        /// selected report is removed without asking for confirmation and the destination is
        /// selected, all in one undo composite.
        /// </summary>
        private void MergeReportIntoReport(IReport destinationReport) {
            UndoManager.Instance.PushComposite("MergeReportIntoReport");
            IReport reportToMerge = SelectedReportViewModel?.Model;
            if (reportToMerge != null) {
                foreach (var reportLine in reportToMerge.ReportLines) {
                    destinationReport.ReportLines.Add(reportLine);
                }
                RemoveReport(false);
                SwitchToReport(destinationReport);
            }
            UndoManager.Instance.PopComposite(false);
        }
        /// <summary>
        /// Creates a dashboard only when none exists; otherwise it just switches to the first one
        /// found, and only the creation path is recorded for undo.
        /// </summary>
        private void AddDashboard() {
            var dashboards = Model.Reports.OfType<IDashboard>();
            if (dashboards.Any()) {
                SwitchToReport(dashboards.First());
            }
            else {
                UndoManager.Instance.PushComposite("AddDashboard");
                var newReport = Model.NodeFactory.Dashboard(Model);
                Model.Reports.Add(newReport);
                SwitchToReport(newReport);
                UndoManager.Instance.PopComposite(false);
            }
        }
        /// <summary>
        /// The four add-line commands share this shape: they need a proxy and a selected report,
        /// the proxy creates the line, and a null result means nothing was added, so no view model
        /// is flagged.
        /// </summary>
        private void AddNewReportItem() {
            if (MainScreenProxy == null || !activeReport())
                return;
            IReportLine newReportLine = MainScreenProxy.ReportAddItem(SelectedReportViewModel?.Model);
            if (newReportLine != null)
                HACK_TryInitBringIntoView(newReportLine);
        }
        private void AddNewReportBalance() {
            if (MainScreenProxy == null || !activeReport())
                return;
            IReportLine newReportLine = MainScreenProxy.ReportAddBalance(SelectedReportViewModel?.Model);
            if (newReportLine != null)
                HACK_TryInitBringIntoView(newReportLine);
        }
        private void AddNewReportHeader() {
            if (MainScreenProxy == null || !activeReport())
                return;
            IReportLine newReportLine = MainScreenProxy.ReportAddHeader(SelectedReportViewModel?.Model);
            if (newReportLine != null)
                HACK_TryInitBringIntoView(newReportLine);
        }
        private void AddNewReportSubHeader() {
            if (MainScreenProxy == null || !activeReport())
                return;
            IReportLine newReportLine = MainScreenProxy.ReportAddSubHeader(SelectedReportViewModel?.Model);
            if (newReportLine != null)
                HACK_TryInitBringIntoView(newReportLine);
        }
        /// <summary>
        /// The selected node, possibly null, goes straight to the proxy; exceptions are reported to
        /// Exceptionless and swallowed.
        /// </summary>
        private void SumOfAbove() {
            if (MainScreenProxy == null || !activeReport())
                return;
            try {
                MainScreenProxy.ReportSumOfAbove(SelectedReportViewModel?.Model.SelectedReportNode());
            }
            catch (Exception ex) {
                Exceptionless.ExceptionlessClient.Default.SubmitException(ex);
            }
        }
        /// <summary>
        /// Does nothing without a selection; the confirmation flag goes to the proxy unchanged, and
        /// MergeReportIntoReport passes false.
        /// </summary>
        private void RemoveReport(bool askUserForConfirmation) {
            IReport currentReport = SelectedReportViewModel?.Model;
            if (currentReport != null)
                MainScreenProxy.RemoveReportPage(currentReport, askUserForConfirmation);
        }
        /// <summary>
        /// Only the first selected line view model enters name editing, even if several are
        /// selected.
        /// </summary>
        private void BeginEditReportLineName() {
            var reportVM = SelectedReportViewModel;
            if (reportVM != null) {
                var selectedItem = reportVM.ReportLines.Where(l => l.Selected).FirstOrDefault();
                if (selectedItem != null) {
                    selectedItem.BeginEditNameCommand.Execute(null);
                }
            }
        }
        /// <summary>
        /// Lazily evaluated; the filter runs when NegateCore enumerates it.
        /// </summary>
        private IEnumerable<IReportLine> GetSelectedReportLines(IReport report) {
            return report.ReportLines.Where(l => l.Selected);
        }
        /// <summary>
        /// Reads SelectedReport from the model list while activeReport checks the view-model list;
        /// both use SelectedReportIndex.
        /// </summary>
        private void Negate() {
            if (!activeReport())
                return;
            var selectedReportLines = GetSelectedReportLines(SelectedReport);
            NegateCore(selectedReportLines, true);
        }
        private void Unnegate() {
            if (!activeReport())
                return;
            var selectedReportLines = GetSelectedReportLines(SelectedReport);
            NegateCore(selectedReportLines, false);
        }
        /// <summary>
        /// Assigns the flag rather than toggling it, so running Negate twice leaves
        /// SwitchSignForReport true.
        /// </summary>
        private void NegateCore(IEnumerable<IReportLine> reportLines, bool negation) {
            foreach (var reportLine in reportLines) {
                reportLine.SwitchSignForReport = negation;
            }
        }
        /// <summary>
        /// A null Reports collection is logged through Telemetry and the move is skipped.
        /// </summary>
        private void MoveReport(ReportMovement reportMovement) {
            if (Reports == null) {
                Telemetry.SubmitIssue("Reports collection is null", null);
                return;
            }
            Reports?.Move(reportMovement.CurrentIndex, reportMovement.DestinationIndex);
        }
        internal IMainScreenProxy MainScreenProxy { get; set; }
        internal IProject Model { get; set; }
        /// <summary>
        /// Shortcut used by SelectedReport so its bounds and lookup read the model list.
        /// </summary>
        private ObservableCollection<IReport> ModelCollection { get { return Model.Reports; } }
        public ViewModelCollection<ReportViewModel, IReport> Reports { get; private set; }
        /// <summary>
        /// Always returns null.
        /// </summary>
        public bool? UseOldToolbars {
            get {
                return null;
            }
        }
        /// <summary>
        /// Finds the report and sets SelectedReportIndex accordingly
        /// </summary>
        public bool SwitchToReport(IReport repToSwitchTo) {
            int selIndx;
            try {
                selIndx = Model.Reports.IndexOf(repToSwitchTo);
            } catch (Exception) {
                selIndx = -1;
            }

            // Only a found report changes the selection; -1 from IndexOf or from a caught
            // exception leaves SelectedReportIndex unchanged and returns false.
            if (selIndx >= 0) {
                SelectedReportIndex = selIndx;
                return true;
            }
            return false;
        }
        /// <summary>
        /// Set raises SelectedReportIndex only when the value changes, while UnselectedReports is
        /// re-raised on every assignment.
        /// </summary>
        public int SelectedReportIndex {
            get { return selectedReportIndex; }
            set {
                Set("SelectedReportIndex", ref selectedReportIndex, value);
                RaisePropertyChanged(nameof(UnselectedReports));
            }
        }
        private int selectedReportIndex;
        /// <summary>
        /// Returns null for an empty list or an index outside it; with 3 reports and index 3 the
        /// result is null.
        /// </summary>
        public IReport SelectedReport {
            get {
                if (ModelCollection.Count < 1) return null;
                if (SelectedReportIndex < 0 || SelectedReportIndex >= ModelCollection.Count) return null;
                return ModelCollection[SelectedReportIndex];
            }
        }
        /// <summary>
        /// Bounds are checked against the view-model list, not Model.Reports.
        /// </summary>
        private ReportViewModel SelectedReportViewModel {
            get {
                if (SelectedReportIndex > -1 && SelectedReportIndex < Reports.Count)
                    return Reports[SelectedReportIndex];
                return null;
            }
        }
        /// <summary>
        /// Compared by reference against SelectedReport and re-evaluated on each enumeration.
        /// </summary>
        public IEnumerable<IReport> UnselectedReports { get { return Model.Reports.Where(r => r != SelectedReport); } }
        /// <summary>
        /// A weak reference does not keep the main window view model alive; ParentVM returns null
        /// once it has been collected.
        /// </summary>
        private WeakReference<MainWindowViewModel> _parentVM;
        private MainWindowViewModel ParentVM {
            get {
                MainWindowViewModel target;
                if (_parentVM.TryGetTarget(out target)) {
                    return target;
                }
                return null;
            }
        }
        /// <summary>
        /// Order matters: commands exist before Reports is built, and the model-list subscription
        /// is made before the view-model collection. The last step replaces whatever
        /// TimeSettingsUpdatedAction the proxy held.
        /// </summary>
        public ReportsControlViewModel(IProject model, IMainScreenProxy mainScreenProxy, MainWindowViewModel mainVM) {
            _parentVM = new WeakReference<MainWindowViewModel>(mainVM);
            InitializeCommands();
            Model = model;
            Model.Reports.CollectionChanged += Model_CollectionChanged;
            MainScreenProxy = mainScreenProxy;
            Reports = new ViewModelCollection<ReportViewModel, IReport>(Model.Reports, createViewModelFunc, getModelFromViewModelFunc);
            Reports.CollectionChanged += Reports_CollectionChanged;
            MainScreenProxy.TimeSettingsUpdatedAction = MainScreenProxy_TimeSettingsUpdatedImpl;
        }
        /// <summary>
        /// The finalizer detaches the handler from Reports if it was created.
        /// </summary>
        ~ReportsControlViewModel() {
            if (Reports != null)
                Reports.CollectionChanged -= Reports_CollectionChanged;
        }
        private void Reports_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e) {
            RaisePropertyChanged("ShowReportsMoveMenu");
        }
        /// <summary>
        /// Returns null when the parent view model has been collected. The add-line commands are
        /// shared, so buttons on a report view run this class's handlers against the selected
        /// report.
        /// </summary>
        ReportViewModel createViewModelFunc(IReport report) {
            if (!_parentVM.TryGetTarget(out MainWindowViewModel parent))
                return null;
            var newReportVM = new ReportViewModel(report, MainScreenProxy, parent) {
                AddNewReportItemCommand = this.AddNewReportItemCommand,
                AddNewReportBalanceCommand = this.AddNewReportBalanceCommand,
                AddNewReportHeaderCommand = this.AddNewReportHeaderCommand,
                AddNewReportSubHeaderCommand = this.AddNewReportSubHeaderCommand
            };
            return newReportVM;
        }
        IReport getModelFromViewModelFunc(ReportViewModel reportViewModel) {
            return reportViewModel.Model;
        }
        /// <summary>
        /// Forwards the proxy's time-settings notification to the static UpdateTime.
        /// </summary>
        private void MainScreenProxy_TimeSettingsUpdatedImpl(ITimeNode timeNode) {
            TimeStepPeriodEndBasisPairViewModel.UpdateTime(timeNode);
        }
        /// <summary>
        /// On any Add it selects Reports.Count - 1, the last view-model index, whatever position
        /// the item was inserted at; with no view models the selection is left unchanged.
        /// </summary>
        private void Model_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e) {
            if (e.Action == NotifyCollectionChangedAction.Add) {
                int indx = Reports.Count - 1;
                if (indx > -1)
                    SelectedReportIndex = indx;
            }

        }
        /// <summary>
        /// Matches by reference; returns null for non-report input or when no view model wraps the
        /// report.
        /// </summary>
        public ViewModelBase TryFindViewModel(object model) {
            if (model is IReport report) {
                return Reports.Where(r => r.Model == report).FirstOrDefault();
            }
            return null;
        }
    }
    /// <summary>
    /// Immutable pair of indices passed as the MoveReportCommand argument.
    /// </summary>
    public class ReportMovement {
        public ReportMovement(int currentIndex, int destinationIndex) {
            CurrentIndex = currentIndex;
            DestinationIndex = destinationIndex;
        }

        public int CurrentIndex { get; }
        public int DestinationIndex { get; }
    }
}

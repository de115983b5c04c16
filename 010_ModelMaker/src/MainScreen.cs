/*
 * Hosts the model editor's main screen. It owns the current project, the undo manager, the Excel
 * builder, the schematic/report handler and the calculation block handler, and passes user
 * commands to them. Reset builds a fresh project and rewires these pieces, and the new-model paths
 * run through it. Loading swaps the project in place instead. The calculation handler is stored on
 * the project's ResultHandler, so it has to be recreated whenever the project is replaced. Time
 * settings flow from the time nodes into the standard equation nodes (start date, months per
 * period, period start and end) and then into each report's time step.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Windows.Threading;
using DataImportExport;
using Ingestor;
using LambdaProcessor;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using ModelMaker.Commands;
using ModelMaker.ErrorsEtc;
using ModelMaker.Models;
using ModelMaker.Undo;
using ModelMaker.Utilities;
using ModelMaker.ViewServiceProvider;
using FenbeRo;
using NetOffice.ExcelApi;
using UINext;
using UINext.Compatibility;
using UINext.Views;
using UINext.Views.Windows;
using Application = NetOffice.ExcelApi.Application;
using Component = UINext.ViewModels.Component;
using Window = System.Windows.Window;
using MsgBoxResult = Microsoft.VisualBasic.MsgBoxResult;
using MsgBoxStyle = Microsoft.VisualBasic.MsgBoxStyle;

namespace ModelMaker
{
    [DesignerGenerated]
    public partial class MainScreen : Form, IWindow, IView, IMainScreenProxy
    {
        /// <summary>
        /// Problems found by the latest diagram validation; validateBeforeSend and
        /// doDiagramValidationRoutine replace the list each time they run.
        /// </summary>
        private IList<IProblem> _mostRecentValidation;
        /// <summary>
        /// Builds or modifies the Excel workbook. Each Reset replaces it, and
        /// createModelAfterValidation creates one if it is missing at build time.
        /// </summary>
        private ExcelMaker _xlMaker;
        /// <summary>
        /// Copy of the dimensions of the last selected input node, refilled by UpdateMenus whenever
        /// an input is selected.
        /// </summary>
        private MMDimensions mostRecentDims;
        /// <summary>
        /// Equation node that holds the model start date as a whole-day serial number.
        /// createModelAfterValidation rewrites its formula from the primary time node before every
        /// build, so the workbook starts where the time settings say.
        /// </summary>
        private IEquationNode _startDateVar;
        /// <summary>
        /// Excel instance used for building, importing, named-range jumps and LAMBDA insertion.
        /// Reset sets it and the Closed handler clears it.
        /// </summary>
        public Application _excelApp;
        /// <summary>
        /// Result of the last CopySelection. PasteSelection pastes it when the clipboard holds no
        /// Excel data.
        /// </summary>
        internal SelectionCopy _lastCopy;
        private WindowStatusBarState _windowState;
        private IProject _projectWithEvents;
        /// <summary>
        /// Guards CloseCore against being entered again while it queues a window close.
        /// </summary>
        private bool _skipCloseCore;
        private ISchematicReportHandler _schematicReportHandlerWithEvents;
        private string _title;
        private IWindow _findWindow;
        /// <summary>
        /// Passed to Project.Reset inside Reset. The new-model and open paths set it to true, and
        /// loadModel sets it to false after its own Reset, so later resets run in that mode until
        /// it is set again.
        /// </summary>
        private bool _createMode = true;
        /// <summary>
        /// Cleared at the start of Reset and set at its end; the constructor polls it while waiting
        /// for the reset to finish.
        /// </summary>
        private bool HACK_resetFinished = true;

        #region Construction
        /// <summary>
        /// With reset true, builds a fresh project on the given Excel instance, or on the
        /// container's instance when none is given. It then pumps Windows messages every 100 ms
        /// until Reset reports that it has finished, or until ten seconds of wall-clock time pass.
        /// Reset returns without setting the flag when ModelMakerOptions.Instance is null, and in
        /// that case the wait runs to its limit.
        /// </summary>
        public MainScreen(Application excelApp = null, bool reset = true)
        {
            InitializeComponent();
            // The most recently constructed screen becomes the static Instance, replacing any
            // earlier one.
            Instance = this;
            if (reset)
            {
                if (excelApp == null)
                {
                    excelApp = AppContainer.ExcelApplication;
                }
                HACK_resetFinished = false;
                Reset(excelApp);
                var waitStart = DateTime.Now;
                while (!HACK_resetFinished && (DateTime.Now - waitStart).TotalSeconds < 10)
                {
                    System.Windows.Forms.Application.DoEvents();
                    Thread.Sleep(100);
                }
            }
            // Subscribed after any reset, so hiding the form during construction does not drop the
            // project that was just built.
            VisibleChanged += MainScreen_VisibleChanged;
        }

        /// <summary>
        /// Opens an existing model. The chained constructor skips Reset because loadModel resets
        /// itself before it reads the project, from a file path or from JSON text as
        /// treatAsFileName selects.
        /// </summary>
        public MainScreen(Application excelApp, string projectDescription, bool treatAsFileName, bool viewerMode) : this(excelApp, false)
        {
            // Set before loading, so the mode is already in place while the project is installed.
            ViewerMode = viewerMode;
            loadModel(excelApp, projectDescription, treatAsFileName);
        }

        /// <summary>
        /// Creates a basic model. The chained constructor has already run Reset, and
        /// startNewBasicModel resets again before building, so the model ends up on the second
        /// fresh project.
        /// </summary>
        internal MainScreen(Application excelApp, bool addTimeNode, string defaultUnits, DateTime startDate,
                            timeStep modelPeriodicity, int modelDuration, int financialYearEndMonth, string templateName,
                            ObservableCollection<Component> extraComponents, bool autoPreviewIfRequired) : this(excelApp, true)
        {
            startNewBasicModel(excelApp, addTimeNode, defaultUnits, startDate, modelPeriodicity, modelDuration,
                               financialYearEndMonth, templateName, extraComponents, autoPreviewIfRequired);
        }

        /// <summary>
        /// Creates a project-finance model. startNewPFModel also resets before building, so the
        /// reset done by the chained constructor is replaced.
        /// </summary>
        internal MainScreen(Application excelApp, DateTime startDate, DateTime finCloseDate, float constructionMonths,
                            float operationalYears, int financialYearEndMonth, string defaultUnit, string templateFileName,
                            ObservableCollection<Component> extraComponents, ITimeNode primaryTimeNode,
                            ITimeNode secondaryTimeNode, bool autoPreviewIfRequired) : this(excelApp, true)
        {
            startNewPFModel(excelApp, startDate, finCloseDate, constructionMonths, operationalYears, financialYearEndMonth,
                            defaultUnit, templateFileName, extraComponents, primaryTimeNode, secondaryTimeNode, autoPreviewIfRequired);
        }

        /// <summary>
        /// Hiding the form drops the project. Through the _project setter this detaches its
        /// ModuleLoaded handler and turns off its recovery backup.
        /// </summary>
        private void MainScreen_VisibleChanged(object sender, EventArgs e)
        {
            if (!Visible)
            {
                Project = null;
            }
        }

        /// <summary>
        /// Static handle to the last screen constructed; each constructor overwrites it.
        /// </summary>
        public static MainScreen Instance { get; set; }

        /// <summary>
        /// Moves the ModuleLoaded subscription from the old project to the new one so a replaced
        /// project no longer triggers imports here; the replaced project's recovery backup is
        /// turned off.
        /// </summary>
        private IProject _project
        {
            get { return _projectWithEvents; }
            set
            {
                if (_projectWithEvents != null)
                {
                    _projectWithEvents.ModuleLoaded -= _project_ModuleLoaded;
                    (_projectWithEvents as ModelMaker.Models.Project)?.TurnOffRecoveryBackup();
                }
                _projectWithEvents = value;
                // The dimensionless unit words follow the active project; with no project, null is
                // passed.
                NeutralUnitWords.SetProjectWords(_projectWithEvents?.DimensionlessUnitWords);
                if (_projectWithEvents != null)
                {
                    _projectWithEvents.ModuleLoaded += _project_ModuleLoaded;
                }
            }
        }

        /// <summary>
        /// Reading this with no project installs a new empty Project through the _project setter
        /// and returns it.
        /// </summary>
        public IProject Project
        {
            get
            {
                if (_project == null)
                {
                    _project = new ModelMaker.Models.Project();
                }
                return _project;
            }
            set { _project = value; }
        }

        public string StatusMessage { get; set; }

        private MainScreenCalcBlockHandler CalcBlockHandler
        {
            // The handler lives on the project's ResultHandler rather than on this form, so
            // replacing the project also replaces the handler. Reset and LoadFile create a new one
            // after installing their project.
            get { return _project.ResultHandler as MainScreenCalcBlockHandler; }
            set { _project.ResultHandler = value; }
        }

        /// <summary>
        /// Returns null when there is no calculation handler or no primary time node. Otherwise
        /// asks the handler for the named function's values, sized to the primary axis period count
        /// and read on the requested axis.
        /// </summary>
        public IModelResultsOneVariable ValuesOfFunction(string name, TimeAxis axis)
        {
            if (CalcBlockHandler == null || Project == null || Project.TimeNode(TimeAxis.Primary) == null)
            {
                return null;
            }
            return CalcBlockHandler.ValuesOfFunction(name, Project.NumberOfPeriods(TimeAxis.Primary), axis);
        }

        public void CloseExcel()
        {
            // Only files a telemetry issue; Excel itself is not touched.
            Telemetry.SubmitIssue("Closing Excel manually should only happen during testing", null);
        }

        public void Close(bool saveChanges)
        {
            // Closes with saving, closing of the main window and the user's option to cancel all
            // enabled.
            CloseCore(saveChanges, true, true);
        }

        /// <summary>
        /// Returns false when a close is already being queued, or when the user cancels the save
        /// prompt; otherwise returns true. With saveChanges, a dirty project triggers ConfirmClose,
        /// a clean one has its recovery backup file deleted, and the project is then dropped. With
        /// closeMainWindow false, only the find window is hidden. Otherwise the WPF window is
        /// closed, or the bridge's main window when there is none. Both close actions are queued on
        /// the current dispatcher, so they run after this method has returned.
        /// </summary>
        public bool CloseCore(bool saveChanges, bool closeMainWindow, bool allowCancel)
        {
            // The flag is true only while the close below is being queued; the finally block
            // clears it before the queued action runs.
            if (_skipCloseCore)
            {
                return false;
            }

            if (saveChanges)
            {
                if (Project != null && Project.Dirty)
                {
                    if (!ConfirmClose(allowCancel))
                    {
                        return false;
                    }
                }
                else if (Project != null)
                {
                    // A clean project needs no save, so its recovery backup is removed at once.
                    DeleteRecoveryBackupFile(Project.FilePathForRecoveryBackup);
                }
                Project = null;
            }

            if (!closeMainWindow)
            {
                // Queued at Normal priority, so the find window is hidden once the current
                // dispatcher work has finished.
                Dispatcher.CurrentDispatcher.BeginInvoke(new System.Action(() =>
                {
                    ((Window)FindNextCommand.FindWindow)?.Hide();
                    FindNextCommand.FindWindow = null;
                }), DispatcherPriority.Normal);
                return true;
            }

            try
            {
                _skipCloseCore = true;
                Dispatcher.CurrentDispatcher.BeginInvoke(new System.Action(() =>
                {
                    // A window created through IWindow.Show takes priority; only without one is
                    // the bridge service's main window closed.
                    if (WpfWindow != null)
                    {
                        WpfWindow.Close();
                        return;
                    }
                    ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>().MainWindowServiceProvider.Close();
                }), DispatcherPriority.Normal);
                return true;
            }
            finally
            {
                _skipCloseCore = false;
            }
        }

        /// <summary>
        /// Asks to save unless alerts are suppressed, and a cancelled prompt sets e.Cancel. The
        /// handler also closes any preview window the bridge service reports and drops the project.
        /// </summary>
        private void MainForm_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (Project != null && !UIGlobals.SuppressAlerts && !ConfirmClose(true))
            {
                e.Cancel = true;
            }

            if (_findWindow != null)
            {
                _findWindow = null;
            }

            var mainWindowService = ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>().MainWindowServiceProvider;
            var previewWindow = (Window)mainWindowService?.MainWindowControlServiceProvider?.GetPreviewWindow();
            previewWindow?.Close();

            Project = null;
        }

        /// <summary>
        /// Rebuilds everything on the Excel instance already in use.
        /// </summary>
        public void Reset()
        {
            Reset(_excelApp);
        }

        /// <summary>
        /// The order matters. The undo manager and Excel builder are replaced first. A new project
        /// is then installed with its predefined nodes and reset in the current create mode. The
        /// suggestion index is wired when a library location is set, a new report handler is
        /// attached, report pages are initialised and the project is marked clean. The preview
        /// manager and calculation handler are rebuilt, and HACK_resetFinished is set, only when
        /// ModelMakerOptions.Instance exists.
        /// </summary>
        private void Reset(Application excelApp)
        {
            HACK_resetFinished = false;
            // A new undo manager discards all history from the previous project.
            UndoManager.Instance = new UndoManager(50);
            _excelApp = excelApp;
            _xlMaker = new ExcelMaker(excelApp);
            // Goes through the _project setter, so the old project's ModuleLoaded handler is
            // detached and its recovery backup is turned off before the new project replaces it.
            _project = new ModelMaker.Models.Project(NodeFactory.Instance);
            _project.EnsurePredefinedNodes();
            Project.Reset(_createMode);
            if (!string.IsNullOrEmpty(ModelMakerOptions.LibraryLocation))
            {
                addFileStructure();
            }

            var reportHandler = new ProjectReportHandler();
            // Assigning through _schematicReportHandler moves the UserAlert, MergeAlert and
            // selection-changed subscriptions onto the new handler.
            _schematicReportHandler = reportHandler;
            reportHandler.PostInitialize(this, Project, new MergeHelper(), new FactorFactory(ModelMakerOptions.LibraryLocation),
                                         new DiagramValidator(), new ImportedModuleList(), AppContainerManager.AIReviewEnabled);
            initialiseReportPages();
            // initialiseReportPages marks the project dirty when the reports control exists, so
            // the clean state is set after it.
            Project.Dirty = false;

            var options = ModelMakerOptions.Instance;
            if (options == null)
            {
                return;
            }

            var hostKind = GetSpreadsheetHostKind();
            this.SpreadsheetPreviewManager = new SpreadsheetPreviewManager(this, hostKind);
            // Must follow both the preview manager, whose spreadsheet it is built on, and the new
            // project, whose ResultHandler stores it.
            CalcBlockHandler = new MainScreenCalcBlockHandler(this.SpreadsheetPreviewManager.Spreadsheet, _excelApp, options);
            HACK_resetFinished = true;
        }

        /// <summary>
        /// A separate preview window when the UsePreviewWindow option is on; otherwise the preview
        /// is embedded.
        /// </summary>
        private SpreadsheetHostKind GetSpreadsheetHostKind()
        {
            if (ModelMakerOptions.UsePreviewWindow)
            {
                return SpreadsheetHostKind.Window;
            }
            return SpreadsheetHostKind.Embedded;
        }

        /// <summary>
        /// Unsubscribes the three events from the old handler before subscribing them on the new
        /// one, so a replaced handler no longer raises alerts or selection changes here.
        /// </summary>
        private ISchematicReportHandler _schematicReportHandler
        {
            get { return _schematicReportHandlerWithEvents; }
            set
            {
                if (_schematicReportHandlerWithEvents != null)
                {
                    _schematicReportHandlerWithEvents.UserAlert -= _schematicHandler_UserAlert;
                    _schematicReportHandlerWithEvents.MergeAlert -= _schematicHandler_MergeAlert;
                    _schematicReportHandlerWithEvents.SchematicSelectionChanged -= _schematicHandler_SchematicSelectionChanged;
                }
                _schematicReportHandlerWithEvents = value;
                if (_schematicReportHandlerWithEvents != null)
                {
                    _schematicReportHandlerWithEvents.UserAlert += _schematicHandler_UserAlert;
                    _schematicReportHandlerWithEvents.MergeAlert += _schematicHandler_MergeAlert;
                    _schematicReportHandlerWithEvents.SchematicSelectionChanged += _schematicHandler_SchematicSelectionChanged;
                }
            }
        }

        public ISchematicReportHandler SchematicReportHandler => _schematicReportHandler;

        /// <summary>
        /// Setting it refreshes the form caption, which gets " (unsaved)" appended while the
        /// project is dirty.
        /// </summary>
        public string Title
        {
            get { return _title; }
            set
            {
                _title = value;
                updateTitle();
            }
        }

        /// <summary>
        /// Name of the workbook last built or modified. When not in create mode, cmdSendToExcel
        /// requires it to be open, and SelectExcelNamedRange looks names up in it.
        /// </summary>
        public string SourceWorkbook { get; set; }

        /// <summary>
        /// Each state sets a status text and the cursor: Ready shows the default cursor and every
        /// busy state shows the wait cursor. An unknown value throws before the state is stored.
        /// </summary>
        public WindowStatusBarState WindowStatusBar
        {
            get { return _windowState; }
            set
            {
                switch (value)
                {
                    case WindowStatusBarState.Ready:
                        StatusMessage = "Ready";
                        System.Windows.Forms.Cursor.Current = Cursors.Default;
                        break;
                    case WindowStatusBarState.Exporting:
                        StatusMessage = "Sending to Excel...";
                        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor;
                        break;
                    case WindowStatusBarState.Processing:
                        StatusMessage = "Processing...";
                        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor;
                        break;
                    case WindowStatusBarState.Validating:
                        StatusMessage = "Validating...";
                        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor;
                        break;
                    default:
                        throw new ArgumentOutOfRangeException();
                }
                _windowState = value;
            }
        }

        public void cmdDoImport(string fileToImport)
        {
            // Imports a component file through the command; _project_ModuleLoaded and
            // AddExtraComponents come through here too.
            new ImportComponentCommand().Execute(fileToImport);
        }
        #endregion

        /// <summary>
        /// Set by IWindow.Show. While it is set, CloseCore closes it instead of the bridge window.
        /// </summary>
        public IWindow WpfWindow { get; set; }

        /// <summary>
        /// Reads and writes the WPF window's data context, so IWindow.Show must have run first.
        /// </summary>
        public object DataContext { get => ((IView)WpfWindow).DataContext; set => ((IView)WpfWindow).DataContext = value; }
        #region
        /// <summary>
        /// Asks the window service for a new main-view window on every call and shows that window;
        /// base.Show is not called, so this form itself is not shown.
        /// </summary>
        void UINext.IWindow.Show()
        {
            WpfWindow = ApplicationServiceProvider.Instance.GetService<IWindowService>().CreateWindow(WindowKinds.MainView, AppContainerManager.AIReviewEnabled);
            WpfWindow.Show();
        }

        void UINext.IWindow.Close()
        {
            ((Window)WpfWindow).Close();
        }

        /// <summary>
        /// Does nothing before the WPF window exists. Otherwise it sets the main view selection
        /// index to 1, synchronously on the window's own dispatcher, and only when the data context
        /// is a MainWindowViewModel.
        /// </summary>
        public void ShowFocusTree()
        {
            if (WpfWindow == null)
            {
                return;
            }

            var win = (Window)WpfWindow;
            win.Dispatcher.Invoke(() =>
            {
                if (win.DataContext is UINext.ViewModels.MainWindowViewModel mainWindowViewModel)
                {
                    mainWindowViewModel.MainViewSelectionIndex = 1;
                }
            });
        }
        #endregion

        #region Implementation of IMainScreenProxy
        public SpreadsheetPreviewManager SpreadsheetPreviewManager { get; set; }

        /// <summary>
        /// The active workbook of the preview spreadsheet; it needs the preview manager that Reset
        /// and LoadFile create.
        /// </summary>
        public SpreadsheetGear.IWorkbook PreviewWorkbook => SpreadsheetPreviewManager.Spreadsheet.ActiveWorkbook;

        #region Implementation of IMainScreenAdapter
        public List<IProblem> CreatePreviewModel()
        {
            // Previews with the selected-only flag off and a fresh contents page handler.
            return CreatePreviewModel(false, new ContentsPageHandler());
        }
        #endregion Implementation of IMainScreenAdapter
        #endregion Implementation of IMainScreenProxy

        public List<IProblem> CreatePreviewModel(ContentsPageHandler contentsPageHandler)
        {
            return CreatePreviewModel(false, contentsPageHandler);
        }

        /// <summary>
        /// When the options have no template book, returns a single critical problem without
        /// calculating anything; otherwise previews against that template. The status bar goes back
        /// to Ready on both paths.
        /// </summary>
        public List<IProblem> CreatePreviewModel(bool showSelected, ContentsPageHandler contentsPageHandler)
        {
            WindowStatusBar = WindowStatusBarState.Processing;
            var opsToUse = ModelMakerOptions.Instance;
            if (opsToUse.TemplateBook == null)
            {
                var problem = new Problem(Severity.CriticalError, "General", "Model template is not valid so cannot create a preview", null);
                var problems = new List<IProblem> { problem };
                WindowStatusBar = WindowStatusBarState.Ready;
                return problems;
            }

            var result = CreatePreviewModel(opsToUse, opsToUse.TemplateBook, contentsPageHandler, showSelected);
            WindowStatusBar = WindowStatusBarState.Ready;

            return result;
        }

        /// <summary>
        /// Calculates the model into the preview spreadsheet and stores the problems on the
        /// project. On an exception, it offers to run validation and stores that result if the user
        /// agrees, and the preview is not shown. Otherwise the preview is shown only when no stored
        /// problem is critical. Returns the project's problem list as last stored.
        /// </summary>
        public List<IProblem> CreatePreviewModel(ModelMakerOptions opsToUse, SpreadsheetGear.IWorkbook templateBook,
            ContentsPageHandler contentsPageHandler, bool showSelected)
        {
            if (opsToUse == null) throw new ArgumentNullException(nameof(opsToUse));

            var aborting = false;
            WindowStatusBar = WindowStatusBarState.Processing;
            try
            {
                // The ignore list goes through a local because a property cannot be passed by ref;
                // the list the handler hands back is written to the property.
                var vars = varsWithConstantsToIgnore;
                var parts = CalcBlockHandler.CalculateModel(Project, _schematicReportHandler, contentsPageHandler, opsToUse, ref vars, false);
                varsWithConstantsToIgnore = vars;

                Telemetry.SubmitLog("Preview creation complete");
                // A null result is stored as an empty list, so the critical-error check below
                // always has something to enumerate.
                Project.ProblemsFound = parts == null ? new List<IProblem>() : parts;
                CalcBlockHandler.ProtectPreview(opsToUse.TemplateBook.OriginalSheets, CalcBlockHandler.LatestReportSheets);
            }
            catch (Exception)
            {
                aborting = true;
                if (Messaging.ShowAlert("There was a problem previewing the model. Try running validation (Shift+F9) first. Do you want to do that now?",
                                        MsgBoxStyle.YesNo | MsgBoxStyle.Exclamation) == MsgBoxResult.Yes)
                {
                    Project.ProblemsFound = cmdDiagramValidation(new ContentsPageHandler());
                }
            }

            if (!aborting)
            {
                // Only critical problems keep the preview hidden; warnings and lesser problems do
                // not.
                if (!Project.ProblemsFound.Any(p => p.Severity == Severity.CriticalError))
                {
                    Telemetry.SubmitLog("Trying to display a node");
                    Telemetry.SubmitLog("Just about to show the spreadsheet preview manager");
                    this.SpreadsheetPreviewManager.SpreadsheetPreviewViewModel.NeedsRefresh = false;
                    this.SpreadsheetPreviewManager.Show();
                    Telemetry.SubmitLog("Displayed the spreadsheet preview manager");
                }
            }

            // Ready is set on every path, including after an exception.
            WindowStatusBar = WindowStatusBarState.Ready;
            Telemetry.SubmitLog("Preview calculated and displayed");

            return Project.ProblemsFound;
        }

        #region Templates
        /// <summary>
        /// Builds the primary axis from the new-model dialog; the period count is truncated to an
        /// int.
        /// </summary>
        private static ITimeNode getPrimaryTimeNode(TimeLineForNewModelForm pForm)
        {
            return new TimeNode
                   {
                       TimeStep = pForm.DurationChosen,
                       NumberOfPeriods = (int)pForm.NumberOfPeriods,
                       StartDate = pForm.StartMonth,
                       Axis = TimeAxis.Primary
                   };
        }

        /// <summary>
        /// Builds a monthly secondary axis covering the construction months rounded down to whole
        /// years, plus one more year. 18 months gives 12 * (1 + 1) = 24 periods, 24 months gives 12
        /// * (2 + 1) = 36, and 11 months gives 12.
        /// </summary>
        private static ITimeNode getSecondaryTimeNode(TimeLineForNewModelForm pForm)
        {
            return new TimeNode() { NumberOfPeriods = (int)(12 * (Conversion.Int(Conversion.Int(pForm.ConstructionMonths) / 12) + 1)),
                                    StartDate = pForm.StartMonth, Axis = TimeAxis.Secondary, TimeStep = timeStep.Month };
        }

        #endregion

        #region NewModel/Load/Save
        /// <summary>
        /// A dirty model must be saved or discarded first, and Cancel stops here; a clean model
        /// just has its recovery backup deleted. When the dialog is accepted, builds the chosen
        /// kind of model and adds actuals if a date was given. It then clears the file path, the
        /// title and the undo history, so the new model starts unsaved with nothing to undo.
        /// </summary>
        public void newPressed()
        {
            if (Project?.Dirty == true)
            {
                if (!ConfirmClose(true))
                {
                    // need to 'abort'
                    return;
                }
            }
            else
            {
                if (Project != null)
                {
                    DeleteRecoveryBackupFile(Project.FilePathForRecoveryBackup);
                }
            }

            var tform = new TimeLineForNewModelForm(ModelMakerOptions.LibraryLocation);
            if (tform.ShowDialog() == true)
            {
                var templateSelected = tform.SelectedTemplate;

                switch (templateSelected)
                {
                    case TemplateSelected.ProjectFinance:
                    {
                        var primaryTimeNode = getPrimaryTimeNode(tform);
                        // A monthly primary axis gets no secondary construction axis; any other
                        // step gets a monthly one sized from the construction months.
                        var secondaryTimeNode = primaryTimeNode.TimeStep == timeStep.Month
                                                                ? null
                                                                : getSecondaryTimeNode(tform);

                        startNewPFModel(_excelApp, tform.StartMonth, tform.FinancialCloseDate, tform.ConstructionMonths,
                                        tform.OperationalYears, tform.FinancialYearEndMonth, tform.DefaultUnits,
                                        tform.TemplateModel, tform.ExtraComponents, primaryTimeNode, secondaryTimeNode, true);
                        break;
                    }
                    case TemplateSelected.Other:
                    {
                        var timeNode = getPrimaryTimeNode(tform);
                        // Other loads the template the dialog names, while noTemplate passes an
                        // empty name below so that a blank model is built.
                        startNewBasicModel(_excelApp, true, tform.DefaultUnits, tform.StartMonth, timeNode.TimeStep,
                                           timeNode.NumberOfPeriods, tform.FinancialYearEndMonth, tform.TemplateModel,
                                           tform.ExtraComponents, true);
                        break;
                    }
                    case TemplateSelected.noTemplate:
                    {
                        var timeNode = getPrimaryTimeNode(tform);
                        startNewBasicModel(_excelApp, true, tform.DefaultUnits, tform.StartMonth, timeNode.TimeStep,
                                           timeNode.NumberOfPeriods, tform.FinancialYearEndMonth, "", tform.ExtraComponents, true);
                        break;
                    }
                    default:
                        throw new InvalidOperationException("An unknown template was selected");
                }

                // Actuals are added only when the dialog supplies a last actuals date; true also
                // adds them to existing items.
                if (tform.LastActualsDate != null)
                {
                    AddActuals(tform.LastActualsDate.GetValueOrDefault(), true);
                }

                Project.FilePath = "";
                Title = "";
                UndoManager.Instance.Clear();
            }
        }

        /// <summary>
        /// Runs AddActualsCommand for the given last actuals date; autoAddForExisting sets the
        /// command's AutoAddActuals.
        /// </summary>
        public static void AddActuals(DateTime lastActualsDate, bool autoAddForExisting)
        {
            var cmd = new AddActualsCommand
                      {
                          AutoAddActuals = autoAddForExisting
                      };

            cmd.Execute(lastActualsDate);
        }

        /// <summary>
        /// An empty template name builds a blank model, and any other name loads that template from
        /// the library. autoCreatePreviewIfRequired runs here whatever autoPreviewIfNeeded says,
        /// because it checks only the option. Clearing the file path afterwards keeps the model
        /// unsaved.
        /// </summary>
        private void startNewBasicModel(Application excelApp, bool addTimeNode, string defaultUnits,
                                        DateTime startDate, timeStep modelPeriodicity, int modelDuration,
                                        int financialYearEndMonth, string templateName, ObservableCollection<Component> extraComponents,
                                        bool autoPreviewIfNeeded)
        {
            if (string.IsNullOrEmpty(templateName))
            {
                startNewBlankModel(excelApp, addTimeNode, defaultUnits, startDate, modelPeriodicity,
                                   modelDuration, financialYearEndMonth, extraComponents, autoPreviewIfNeeded);
            }
            else
            {
                startNewModel(excelApp, addTimeNode, defaultUnits, startDate, modelPeriodicity, modelDuration,
                              financialYearEndMonth, templateName, extraComponents, autoPreviewIfNeeded);
            }

            autoCreatePreviewIfRequired();

            Project.FilePath = "";
        }

        /// <summary>
        /// Resets, loads the template from the library folder and stops if loading fails. It then
        /// overwrites the template's primary time settings with the chosen start, step, period
        /// count and financial-year-end basis. The start date and financial year standard nodes get
        /// the new values and the period start and end formulas are regenerated. Extra components
        /// are imported with alerts muted, nested foldable groups are folded, report time bases are
        /// checked and default units applied, and the model is left marked clean.
        /// </summary>
        private void startNewModel(Application excelApp, bool addTimeNode, string defaultUnits, DateTime startDate,
                                   timeStep modelPeriodicity, int modelDuration, int financialYearEndMonth,
                                   string templateName, ObservableCollection<Component> extraComponents, bool autoPreviewIfNeeded)
        {
            Reset(excelApp);
            _createMode = true;
            // When templateName is rooted, Path.Combine returns it unchanged; otherwise it is
            // taken relative to the library location.
            var templateLocation = Path.Combine(ModelMakerOptions.LibraryLocation, templateName);
            if (!LoadFile(templateLocation))
            {
                return;
            }

            Project.FilePath = "";
            // Empty unit text gives a default Unit rather than a named one.
            Project.DefaultUnit = string.IsNullOrEmpty(defaultUnits) ? (IUnit)new Unit() : new Unit(defaultUnits);
            var timeNode = Project.TimeNode(TimeAxis.Primary);
            timeNode.StartDate = startDate;
            timeNode.TimeStep = modelPeriodicity;
            timeNode.NumberOfPeriods = modelDuration;
            timeNode.YearEndBasis = PeriodEndBasis.FinancialYearEnd;
            timeNode.YearEndMonth = financialYearEndMonth;
            // True is passed as the previous granularity, so a fresh model never raises the "more
            // granular than monthly" alert.
            updateMonthsPerPeriod(Project, true);
            updateGroupTimeBasis(Project);

            var modelStartDate = Project.FindStandardNode(StandardNameEnum.StartDate, true, true);
            // Dates are stored as whole-day serial numbers: the time of day is dropped by the int
            // cast, and invariant culture keeps the digits free of locale formatting.
            modelStartDate.EquationOBXInternal =
                ((int)startDate.ToOADate()).ToString(CultureInfo.InvariantCulture);
            var financialYearEndNode = Project.FindStandardNode(StandardNameEnum.FinancialYearFunction, true, true);
            financialYearEndNode.EquationOBXInternal = financialYearEndMonth.ToString(CultureInfo.InvariantCulture);

            updateModelPeriodEnd(Project, timeNode);
            updateModelPeriodStart(Project, timeNode);

            var oldSuppressAlerts = UIGlobals.SuppressAlerts;
            // Alerts are muted while components import, and the previous setting is put back
            // afterwards.
            UIGlobals.SuppressAlerts = true;
            AddExtraComponents(extraComponents);
            UIGlobals.SuppressAlerts = oldSuppressAlerts;

            // Snapshotted with ToList before folding; only foldable groups below top level are
            // folded.
            foreach (var fold in Project.Nodes.OfType<IGroupNode>().ToList())
            {
                if (fold.Foldable && !fold.IsTopLevelNode)
                {
                    fold.Folded = true;
                }
            }
            checkReportTimeBaseOK();
            // Default units run after the components are imported, so the imported nodes get them
            // too.
            applyDefaultUnits(Project.EquationNodes());
            Project.Dirty = false;
        }

        /// <summary>
        /// Creates the standard time nodes only when addTimeNode is true; without them the model
        /// has just its default unit and extra components. The undo history is cleared at the end,
        /// so none of the construction can be undone.
        /// </summary>
        private void startNewBlankModel(Application excelApp, bool addTimeNode, string defaultUnits,
                                        DateTime startDate, timeStep modelPeriodicity, int modelDuration,
                                        int financialYearEndMonth, ObservableCollection<Component> extraComponents, bool autoPreviewIfNeeded)
        {
            Reset(excelApp);
            _createMode = true;

            Project.DefaultUnit = string.IsNullOrEmpty(defaultUnits) ? (IUnit)new Unit() : new Unit(defaultUnits);

            if (addTimeNode)
            {
                // Starts the months-per-period node at "1"; updateMonthsPerPeriod below rewrites
                // it from the chosen step. The start date node is cached for later builds.
                _startDateVar = addStartDateAndTimeNodes(Project, startDate, "1", SchematicReportHandler, financialYearEndMonth);

                var timeNode = Project.TimeNode(TimeAxis.Primary);
                timeNode.StartDate = startDate;
                timeNode.TimeStep = modelPeriodicity;
                timeNode.NumberOfPeriods = modelDuration;
                timeNode.YearEndBasis = PeriodEndBasis.FinancialYearEnd;
                timeNode.YearEndMonth = financialYearEndMonth;
                updateMonthsPerPeriod(Project, true);
                updateModelPeriodStart(Project, timeNode);
                updateModelPeriodEnd(Project, timeNode);
                updateGroupTimeBasis(Project);
                checkReportTimeBaseOK();

                if (autoPreviewIfNeeded)
                {
                    autoCreatePreviewIfRequired();
                }
            }

            var oldSuppressAlerts = UIGlobals.SuppressAlerts;
            UIGlobals.SuppressAlerts = true;
            AddExtraComponents(extraComponents);
            UIGlobals.SuppressAlerts = oldSuppressAlerts;

            UndoManager.Instance.Clear();
        }

        /// <summary>
        /// Checks the column count first. If the required periods exceed the Excel column limit
        /// constant, the user is told and the model stays as Reset left it. Otherwise it loads the
        /// template and installs the primary and optional secondary time nodes without a hybrid
        /// timeline. It then overrides the primary's start, period count and year end, writes the
        /// flag inputs, imports components, folds nested groups, applies default units and
        /// optionally previews. The model is left clean.
        /// </summary>
        private void startNewPFModel(Application excelApp, DateTime startDate, DateTime finCloseDate,
                                     float constructionMonths, float operationalYears, int financialYearEndMonth, string defaultUnit,
                                     string templateFileName, ObservableCollection<Component> extraComponents, ITimeNode primaryTimeNode,
                                     ITimeNode secondaryTimeNode, bool autoPreviewIfNeeded)
        {
            Reset(excelApp);

            var numberOfPeriods = calculateRequiredPeriods(operationalYears, constructionMonths, startDate, finCloseDate, primaryTimeNode);
            if (numberOfPeriods > GlobalConstants.GMaxColumnsExcel2007)
            {
                Messaging.ShowAlert("This model will need " + numberOfPeriods + " columns, which is more than are available in Excel. Please check the inputs and try again.");
                return;
            }

            _createMode = true;

            var templateLocation = Path.Combine(ModelMakerOptions.LibraryLocation, templateFileName);
            if (!LoadFile(templateLocation))
            {
                return;
            }

            Project.FilePath = "";

            Project.DefaultUnit = string.IsNullOrEmpty(defaultUnit) ? (IUnit)new Unit() : new Unit(defaultUnit);

            var oldSuppressAlerts = UIGlobals.SuppressAlerts;
            UIGlobals.SuppressAlerts = true;

            UpdateTime(Project, primaryTimeNode, secondaryTimeNode, false); //auto-created, so don't offer hybrid axis

            var timeNode = Project.TimeNode(TimeAxis.Primary);
            UIGlobals.SuppressAlerts = oldSuppressAlerts;
            timeNode.StartDate = startDate;
            // The long count fits an int here, because it has already passed the column limit
            // check.
            timeNode.NumberOfPeriods = (int)numberOfPeriods;
            timeNode.YearEndBasis = PeriodEndBasis.FinancialYearEnd;
            timeNode.YearEndMonth = financialYearEndMonth;
            timeNode.ForceUpdate++;
            if (Project.TimeNode(TimeAxis.Secondary) != null)
            {
                Project.TimeNode(TimeAxis.Secondary).ForceUpdate++;
            }

            var modelStartDate = Project.FindStandardNode(StandardNameEnum.StartDate, true, true);
            modelStartDate.EquationOBXInternal = ((int)startDate.ToOADate()).ToString(CultureInfo.InvariantCulture);

            updateMonthsPerPeriod(Project, true);
            updateGroupTimeBasis(Project);
            checkReportTimeBaseOK();
            // Durations are written as invariant-culture text, so 1.5 operational years becomes
            // "1.5" in any locale.
            trySetFlagDates(finCloseDate, constructionMonths.ToString(CultureInfo.InvariantCulture), operationalYears.ToString(CultureInfo.InvariantCulture), financialYearEndMonth);
            oldSuppressAlerts = UIGlobals.SuppressAlerts;
            UIGlobals.SuppressAlerts = true;
            AddExtraComponents(extraComponents);
            UIGlobals.SuppressAlerts = oldSuppressAlerts;
            foreach (var fold in Project.Nodes.OfType<IGroupNode>().ToList())
            {
                if (fold.Foldable && !fold.IsTopLevelNode)
                {
                    fold.Folded = true;
                }
            }

            applyDefaultUnits(Project.EquationNodes());
            if (autoPreviewIfNeeded)
            {
                autoCreatePreviewIfRequired();
            }
            Project.Dirty = false;
        }

        /// <summary>
        /// Does nothing unless the AutoCreatePreviewForNewModel option is set. Any exception from
        /// the preview is swallowed, and SuppressAlerts goes back to its earlier value in every
        /// case.
        /// </summary>
        private void autoCreatePreviewIfRequired()
        {
            // If this isn't here, then preview doesn't get generated even when the
            // option is true.
            if (ModelMakerOptions.AutoCreatePreviewForNewModel)
            {
                var oldSuppressAlerts = UIGlobals.SuppressAlerts;
                try
                {
                    UIGlobals.SuppressAlerts = true;
                    CreatePreviewModel(new ContentsPageHandler());
                }
                catch (Exception)
                {
                    // we just want to suppress errors generated here
                }
                finally
                {
                    UIGlobals.SuppressAlerts = oldSuppressAlerts;
                }
            }
        }

        /// <summary>
        /// Counts the primary-axis columns a project-finance model needs, always with 12 spare
        /// periods. Sub-monthly axes count their own unit between the start date and the end of the
        /// month span; coarser axes divide the months by the months per period and truncate.
        /// </summary>
        private long calculateRequiredPeriods(float operationalYears,
                                              float constructionMonths,
                                              DateTime startDate,
                                              DateTime finCloseDate,
                                              ITimeNode primaryTimeNode)
        {
            // Total months from the start: 25 operational years, 18 construction months and 6
            // months from start to financial close give 300 + 18 + 6 = 324.
            var OPERATIONAL_PERIODS = (int)(operationalYears * 12 + constructionMonths + DateAndTime.DateDiff(DateInterval.Month, startDate, finCloseDate));

            if (primaryTimeNode.IsMoreGranularThanMonthly)
            {
                // The month total becomes an end date, so sub-monthly counts follow real calendar
                // lengths: a Day axis counts the actual days between start and end, then adds 12.
                var FINISH_DATE = DateAndTime.DateAdd(DateInterval.Month, OPERATIONAL_PERIODS, startDate);

                switch (primaryTimeNode.TimeStep)
                {
                    case timeStep.Minute:  return DateAndTime.DateDiff(DateInterval.Minute, startDate, FINISH_DATE) + 12;
                    case timeStep.Hour:    return DateAndTime.DateDiff(DateInterval.Hour, startDate, FINISH_DATE) + 12;
                    case timeStep.Day:  return DateAndTime.DateDiff(DateInterval.Day, startDate, FINISH_DATE) + 12;
                    case timeStep.Week:    return DateAndTime.DateDiff(DateInterval.WeekOfYear, startDate, FINISH_DATE) + 12;
                    // Only Minute, Hour, Day and Week are handled on the sub-monthly branch; any
                    // other step throws.
                    default: throw new NotImplementedException(primaryTimeNode.TimeStep.ToString());
                }
            }
            else
            {
                // Months per period for the step: Year 12, SemiAnnual 6, Quarter 3, any other step
                // 1. With 324 months, a Quarter step gives 324 / 3 = 108, plus 12 = 120; 325
                // months also gives 120, since the division is truncated.
                int NumberOfPeriods;
                switch (primaryTimeNode.TimeStep)
                {
                    case timeStep.Year: NumberOfPeriods = 12; break;
                    case timeStep.SemiAnnual: NumberOfPeriods = 6; break;
                    case timeStep.Quarter: NumberOfPeriods = 3; break;
                    default: NumberOfPeriods = 1; break;
                }
                return (int)((double)OPERATIONAL_PERIODS / NumberOfPeriods) + 12;
            }
        }

        /// <summary>
        /// Imports the selected component files in order. A missing file throws
        /// FileNotFoundException, and the components before it stay imported.
        /// </summary>
        private void AddExtraComponents(ObservableCollection<Component> extraComponents)
        {
            foreach (var component in extraComponents.Where(c => c.IsSelected))
            {
                var path = component.ComponentFilePath;
                if (File.Exists(path))
                {
                    cmdDoImport(path);
                }
                else
                {
                    throw new FileNotFoundException(path);
                }
            }
        }

        /// <summary>
        /// PauseUpdates is on while units are applied and validated, and the finally block turns it
        /// off on every exit, including the early return for an empty list.
        /// </summary>
        private static void applyDefaultUnits(IEnumerable<IEquationNode> equationNodes)
        {
            try
            {
                UIGlobals.PauseUpdates = true;
                if (!equationNodes.Any())
                {
                    return;
                }

                new DefaultUnitsCommand().Execute(equationNodes);
                // Units are checked against the time units of the primary axis of the first node's
                // project.
                DiagramValidator.CheckUnitsValid(equationNodes, Unit.TimeUnits(equationNodes.First().Parent.TimeNode(TimeAxis.Primary)));
            }
            finally
            {
                UIGlobals.PauseUpdates = false;
            }
        }

        /// <summary>
        /// Each input is found by a case-insensitive name match and skipped when absent, so
        /// templates without these inputs are left unchanged. The financial close date is written
        /// as a whole-day serial; the durations and the year-end month are written as text.
        /// </summary>
        private void trySetFlagDates(DateTime finCloseDate, string constructionMonths, string operationalYears, int financialYearEndMonth)
        {
            var node = nodeCalled("Financial close date");
            if (node != null)
            {
                node.EquationOBXInternal = ((int)finCloseDate.ToOADate()).ToString(CultureInfo.InvariantCulture);
            }

            node = nodeCalled("Construction duration");
            if (node != null)
            {
                node.EquationOBXInternal = constructionMonths;
            }

            node = nodeCalled("Operational period duration");
            if (node != null)
            {
                node.EquationOBXInternal = operationalYears;
            }

            node = _project.FindStandardNode(StandardNameEnum.FinancialYearFunction, true, true);
            if (node != null)
            {
                node.EquationOBXInternal = financialYearEndMonth.ToString(CultureInfo.InvariantCulture);
            }
        }
        #endregion

        #region Array/dimension stuff
        /// <summary>
        /// Only input and placeholder nodes from the selection go to the dialog. A null selection,
        /// or one without such nodes, passes null instead.
        /// </summary>
        public void ArraysManage(IEnumerable<INode> selection)
        {
            IEnumerable<IEquationNode> nodesToManage;
            if (selection == null)
            {
                nodesToManage = null;
            }
            else
            {
                // Lazy, so the filter runs both here in Any and again wherever the dialog
                // enumerates it.
                nodesToManage = selection.OfType<IEquationNode>().Where(x => x.IsInput || x.IsPlaceholder);
                if (!nodesToManage.Any())
                {
                    nodesToManage = null;
                }
            }

            using (var frm = new ManageDimensionsForSelection(Project.Dimensions, nodesToManage, this))
            {
                frm.ShowDialog();
            }
        }

        /// <summary>
        /// Works on the given node, or on the handler's selected equation node, and returns null
        /// when there is neither. A name matching an existing dimension opens that dimension for
        /// editing. Otherwise a new dimension is created and attached to the node inside one undo
        /// group, which is closed even if the dialog throws. Returns whatever dimension the dialog
        /// reports, which may be null.
        /// </summary>
        public MMDimension AddOrEditSubscript(string subscriptName = null, IEquationNode equationNode = null)
        {
            var targetNode = equationNode ?? SchematicReportHandler.SelectedEquationNode;
            if (targetNode == null)
            {
                return null;
            }

            var existingDimension = TryFindSubscript(subscriptName);
            MMDimension result;
            if (existingDimension != null)
            {
                using (var frm = new newSubscript(existingDimension, Project))
                {
                    frm.ShowDialog();
                    result = frm.AddedOrModifiedDimension;
                }
            }
            else
            {
                UndoManager.Instance.PushComposite("AddNewSubscript");
                try
                {
                    var newDimension = addNewSubscript(Project);
                    if (newDimension != null)
                    {
                        SchematicReportHandler.AddSubscript(newDimension, targetNode);
                    }
                    result = newDimension;
                }
                finally
                {
                    UndoManager.Instance.PopComposite(false);
                }
            }
            return result;
        }

        /// <summary>
        /// Shows the new-subscript dialog and returns the dimension it reports; null if none was
        /// made.
        /// </summary>
        private static MMDimension addNewSubscript(IProject project)
        {
            using (var frm = new newSubscript(project))
            {
                // The caller's undo group stays open until the new array is on its item.
                frm.ShowDialog();
                return frm.AddedOrModifiedDimension;
            }
        }

        /// <summary>
        /// Null or empty names find nothing. Otherwise returns the first dimension whose name
        /// matches exactly and case-sensitively, with a null dimension name treated as empty.
        /// </summary>
        private MMDimension TryFindSubscript(string subscriptName)
        {
            if (string.IsNullOrEmpty(subscriptName))
            {
                return null;
            }
            return Project.Dimensions.Where(d => (d.Name ?? "") == (subscriptName ?? "")).FirstOrDefault();
        }
        #endregion

        #region Import and send to Excel
        /// <summary>
        /// Restores links and resets the project with an empty title before the form is shown.
        /// </summary>
        public void ShowForImport()
        {
            RestoreLinksFlagsTimeEtc("");
            base.Show();
        }

        /// <summary>
        /// Points the static project suggestion index at the component menu's index; Reset calls it
        /// only when a library location is set.
        /// </summary>
        private static void addFileStructure()
        {
            ModelMaker.Models.Project.SuggestionIndexFile = ComponentMenuHandler.ComponentIndex;
        }

        /// <summary>
        /// Stops with an alert and returns null when the template book is missing; otherwise builds
        /// with the first sheet activated.
        /// </summary>
        public Workbook cmdSendToExcel(bool createMode, bool tryFixRefErrors, bool autoBreakCircularity)
        {
            WindowStatusBar = WindowStatusBarState.Processing;
            var opsToUse = ModelMakerOptions.Instance;
            if (opsToUse.TemplateBook == null)
            {
                Messaging.ShowAlert("There was a problem accessing the Excel template for all OpenBox models. Please check your installation", MsgBoxStyle.Critical);
                return null;
            }

            var createdBook = cmdSendToExcel(createMode, opsToUse, true, tryFixRefErrors, autoBreakCircularity);
            WindowStatusBar = WindowStatusBarState.Ready;
            return createdBook;
        }

        /// <summary>
        /// In create mode the model needs a file path, so an unsaved model is saved first, and the
        /// send stops if it still has no path (for example when Save As was cancelled). In modify
        /// mode the source workbook must already be open in Excel. Ready is restored in finally on
        /// every path.
        /// </summary>
        internal Workbook cmdSendToExcel(bool createMode, ModelMakerOptions opsToUse, bool activateFirstSheet, bool tryFixRefErrors, bool autoBreakCircularity)
        {
            WindowStatusBar = WindowStatusBarState.Exporting;
            try
            {
                if (createMode)
                {
                    saveBeforeSend();
                    if (string.IsNullOrEmpty(Project.FilePath))
                    {
                        WindowStatusBar = WindowStatusBarState.Ready;
                        return null;
                    }
                }
                else if (!ExcelEditor.IsWorkbookOpen(_excelApp, SourceWorkbook))
                {
                    WindowStatusBar = WindowStatusBarState.Ready;
                    Messaging.ShowAlert(string.Format("The source workbook ({0}) must be opened!", SourceWorkbook));
                    return null;
                }

                return validateBeforeSend(createMode, opsToUse, activateFirstSheet, tryFixRefErrors, autoBreakCircularity);
            }
            finally
            {
                WindowStatusBar = WindowStatusBarState.Ready;
            }
        }

        /// <summary>
        /// Validates against the options. Any critical problem stops the build and logs the message
        /// of the list's first problem, which need not be the critical one. Remaining warnings ask
        /// the user whether to continue. The build then runs with the validator's worked-out
        /// constancy applied through FormulaConstancy.Use, which lasts only for the using block.
        /// </summary>
        private Workbook validateBeforeSend(bool createMode, ModelMakerOptions opsToUse, bool activateFirstSheet, bool tryFixRefErrors, bool autoBreakCircularity)
        {
            var validator = new DiagramValidator();
            _mostRecentValidation = new List<IProblem>();
            var newValidation = validator.ValidateDiagram(Project, SchematicReportHandler, opsToUse, opsToUse.CalcSheetLayout == LayoutOption.OneSheet, true, false, autoBreakCircularity);
            _mostRecentValidation = newValidation;
            Project.ProblemsFound = newValidation;
            if (newValidation != null && newValidation.Any(p => p.Severity == Severity.CriticalError))
            {
                Telemetry.SubmitLog(newValidation[0].Message + " @ " + newValidation[0].FriendlyWhere);
                return null;
            }

            // Critical problems returned above, so only warnings reach this prompt.
            if (Project.ProblemsFound.Any(p => p.Severity == Severity.CriticalError || p.Severity == Severity.Warning) &&
                !userHappyToContinueWithErrors())
            {
                return null;
            }

            using (FormulaConstancy.Use(validator.WorkedOutConstancy))
            {
                return createModelAfterValidation(createMode, opsToUse, activateFirstSheet, tryFixRefErrors);
            }
        }

        private bool userHappyToContinueWithErrors()
        {
            // Only an Ok answer lets the build go on.
            return Messaging.ShowAlertAllowHideAlways(UserMessageType.ErrorsBuildingModel, Project) == MsgBoxResult.Ok;
        }

        /// <summary>
        /// Requires a project, a calculation handler and a primary time node, and throws otherwise.
        /// Before building, the start date node gets the primary axis start as a whole-day serial.
        /// The ignore list round-trips through a local for the ref call. A null workbook is
        /// reported as not built (create mode) or not modified; a real one becomes the new
        /// SourceWorkbook by name.
        /// </summary>
        private Workbook createModelAfterValidation(bool createMode, ModelMakerOptions opsToUse, bool activateFirstSheet, bool tryFixRefErrors)
        {
            Workbook createdBook = null;
            if (Project == null)
            {
                throw new InvalidOperationException("Cannot find the project");
            }

            if (CalcBlockHandler == null)
            {
                Telemetry.SubmitIssue("Could not find the calc block handler", null);
                throw new InvalidOperationException("Could not find the calculation block handler");
            }

            // Looked up only when nothing is cached yet; the cached node from a new model or an
            // earlier load is reused.
            if (_startDateVar == null)
            {
                _startDateVar = getStartDateVar(Project, _schematicReportHandler);
            }

            if (_startDateVar == null)
            {
                Telemetry.SubmitIssue("Cannot find the start date variable", Project);
            }

            var primaryTimeNode = Project.TimeNode(TimeAxis.Primary);
            if (primaryTimeNode == null)
            {
                Telemetry.SubmitIssue("Can't find primary time node", Project);
                throw new InvalidOperationException("Cannot find the primary time node for the model");
            }

            _startDateVar.EquationOBXInternal = ((int)primaryTimeNode.StartDate.ToOADate()).ToString();
            var ignoreList = varsWithConstantsToIgnore;
            if (_xlMaker == null)
            {
                Telemetry.SubmitIssue("Could not find the XLMaker. Creating a new one", null);
                _xlMaker = new ExcelMaker(_excelApp);
            }

            // The preview's changed input cells are handed over as ChangedInputRows; the as-cast
            // gives null for any other type.
            createdBook = _xlMaker.MakeOrModifyExcel(Project, createMode, opsToUse, CalcBlockHandler.ChangedInputCells as ChangedInputRows,
                                                     ref ignoreList, SourceWorkbook, activateFirstSheet, tryFixRefErrors);
            varsWithConstantsToIgnore = ignoreList;

            if (createdBook == null)
            {
                if (createMode)
                {
                    Messaging.ShowAlert("The model was not built.");
                }
                else
                {
                    Messaging.ShowAlert("The model was not modified.", MsgBoxStyle.Information);
                }
            }
            else
            {
                SourceWorkbook = ExcelManager.ExcelTrier.tryExcelFunction(() => createdBook.Name, true, false);
            }

            return createdBook;
        }

        /// <summary>
        /// Acts only when the model has no file path. With alerts suppressed no dialog may appear,
        /// so it saves to a new temporary file. Otherwise Save As is offered, and the caller then
        /// checks whether a path resulted.
        /// </summary>
        private void saveBeforeSend()
        {
            if (string.IsNullOrEmpty(Project.FilePath))
            {
                if (UIGlobals.SuppressAlerts)
                {
                    Project.FilePath = Path.GetTempFileName();
                    doSave();
                    return;
                }
                saveAsPressed();
            }
        }

        private IEquationNode nodeCalled(string pName)
        {
            return nodeOfName(Project, pName);
        }

        /// <summary>
        /// Matches names case-insensitively by upper-casing both sides, and returns the first match
        /// or null.
        /// </summary>
        private static IEquationNode nodeOfName(IProject pDiag, string pName)
        {
            var pNameUpper = pName.ToUpper();
            var matches = pDiag.EquationNodes().Where(x => (x.Name.ToUpper() ?? "") == (pNameUpper ?? ""));
            if (matches.Any())
            {
                return matches.First();
            }
            return null;
        }
        #endregion

        #region Folding
        /// <summary>
        /// With no sheet selected, every top-level group folds. With a selected sheet that has
        /// children, the sheet is made unfoldable and open while each direct subgroup is made
        /// foldable and folded, so only its sections collapse. A selected sheet without children is
        /// left unchanged. All of it forms one undo group.
        /// </summary>
        public void collapseAll()
        {
            UndoManager.Instance.PushComposite("CollapseAll");
            var selectedSheet = SchematicReportHandler.SelectedTLG(false);
            if (selectedSheet == null)
            {
                foreach (var sheet in Project.TopLevelGroups)
                {
                    sheet.Folded = true;
                }
            }
            else if (selectedSheet.HasChildren)
            {
                selectedSheet.Foldable = false;
                selectedSheet.Folded = false;
                foreach (var section in selectedSheet.Children.OfType<IGroupNode>())
                {
                    section.Foldable = true;
                    section.Folded = true;
                }
            }
            UndoManager.Instance.PopComposite(false);
        }

        /// <summary>
        /// With no sheet selected, every group in the project unfolds (not only top-level ones),
        /// along with its foldable direct subgroups. With a sheet selected, only that sheet's
        /// foldable sections open, and the sheet's own fold state is left as it is.
        /// </summary>
        public void expandAll()
        {
            UndoManager.Instance.PushComposite("ExpandAll");
            var selectedSheet = SchematicReportHandler.SelectedTLG(false);
            if (selectedSheet == null)
            {
                foreach (var sheet in Project.Nodes.OfType<IGroupNode>())
                {
                    expandSectionsSingleSheet(sheet);
                    sheet.Folded = false;
                }
            }
            else
            {
                expandSectionsSingleSheet(selectedSheet);
            }
            UndoManager.Instance.PopComposite(false);
        }

        /// <summary>
        /// Opens only direct subgroups marked foldable; non-foldable sections and deeper levels are
        /// left alone.
        /// </summary>
        private static void expandSectionsSingleSheet(IGroupNode selectedSheet)
        {
            if (selectedSheet.HasChildren)
            {
                foreach (var section in selectedSheet.Children.OfType<IGroupNode>())
                {
                    if (section.Foldable)
                    {
                        section.Folded = false;
                    }
                }
            }
        }
        #endregion

        #region Time
        /// <summary>
        /// The secondary axis joins the map only when it is given.
        /// </summary>
        public void UpdateTime(IProject project, ITimeNode primaryTimeNode, ITimeNode secondaryTimeNode, bool useHybridTimeline)
        {
            var timeNodes = new Dictionary<TimeAxis, ITimeNode> { { TimeAxis.Primary, primaryTimeNode } };
            if (secondaryTimeNode != null)
            {
                timeNodes.Add(TimeAxis.Secondary, secondaryTimeNode);
            }
            UpdateTime(project, timeNodes, useHybridTimeline);
        }

        /// <summary>
        /// Replaces every time node in the project with the supplied ones and then regenerates what
        /// depends on time, in order: start date and months per period, period start and end
        /// formulas, report time steps, the report time-settings callback, group axes, and finally
        /// the project's time-updated notification. All of it forms one undo group and marks the
        /// project dirty.
        /// </summary>
        public void UpdateTime(IProject project, Dictionary<TimeAxis, ITimeNode> timeNodes, bool useHybridTimeline)
        {
            UndoManager.Instance.PushComposite("UpdateTime");
            var primaryTimeNode = timeNodes[TimeAxis.Primary];
            // Read before the swap, so the "more granular than monthly" alert appears only when
            // the axis moves into sub-monthly steps.
            var wasMoreGranularThanMonthly = project.TimeNode(TimeAxis.Primary).IsMoreGranularThanMonthly;

            // Snapshotted with ToList because the loop removes from the collection it would
            // otherwise be enumerating.
            foreach (var oldTimeNode in project.Nodes.OfType<ITimeNode>().ToList())
            {
                project.Nodes.Remove(oldTimeNode);
            }

            foreach (var timeNode in timeNodes.Values)
            {
                project.Nodes.Add(timeNode);
            }

            project.UseHybridTimeline = useHybridTimeline;
            updateStartNode(primaryTimeNode.StartDate.Date, primaryTimeNode.TimeStep, primaryTimeNode.IsMoreGranularThanMonthly);
            updateMonthsPerPeriod(project, wasMoreGranularThanMonthly);
            updateModelPeriodStart(project, timeNodes[TimeAxis.Primary]);
            updateModelPeriodEnd(project, timeNodes[TimeAxis.Primary]);
            checkReportTimeBasis(timeNodes[TimeAxis.Primary]);
            // Uses the TimeNode-typed primary just added, so the callback sees the new settings.
            UpdateReportTimeSettings(getPrimaryTimeNode(project));
            updateGroupTimeBasis(project);
            project.NotifyTimeUpdated();
            project.Dirty = true;
            UndoManager.Instance.PopComposite(false);
        }

        /// <summary>
        /// Does nothing if the end node or the start node is missing. Sub-monthly axes get a
        /// fixed-length end formula. Other axes get EDATE(start, months) - 1, the day before the
        /// next period starts: a quarterly period starting on the first of a month ends on the last
        /// day of its third month. The node is revalidated after its formula changes.
        /// </summary>
        private void updateModelPeriodEnd(IProject project, ITimeNode primaryTimeNode)
        {
            var modelPeriodEnd = project.FindStandardNode(StandardNameEnum.ModelPeriodEnd, false, false);
            if (modelPeriodEnd == null)
            {
                return;
            }

            var modelPeriodStart = project.FindStandardNode(StandardNameEnum.ModelPeriodStart, true, false);
            if (modelPeriodStart == null)
            {
                return;
            }

            if (primaryTimeNode.IsMoreGranularThanMonthly)
            {
                modelPeriodEnd.EquationOBXInternal = getModelEndFormula(modelPeriodStart.VarNameInEquationFormat, primaryTimeNode.TimeStep);
            }
            else
            {
                var monthsInPeriod = project.FindStandardNode(StandardNameEnum.MonthsPerPeriod, true, false);
                if (monthsInPeriod == null)
                {
                    return;
                }
                modelPeriodEnd.EquationOBXInternal = "EDATE(" + modelPeriodStart.VarNameInEquationFormat + ", " + monthsInPeriod.VarNameInEquationFormat + ") - 1";
            }

            DiagramValidator.ValidateNode(modelPeriodEnd);
        }

        /// <summary>
        /// Each end is one second before the next start: Minute adds 59 seconds, Hour 0:59:59, Day
        /// 23:59:59, Week seven days less one second. Steps of a month or longer are not handled
        /// here and throw.
        /// </summary>
        private string getModelEndFormula(string ModelPeriodStartVariableName, timeStep timeStep)
        {
            switch (timeStep)
            {
                case timeStep.Minute:
                    return ModelPeriodStartVariableName + " + TIME(0,1,-1)";
                case timeStep.Hour:
                    return ModelPeriodStartVariableName + " + TIME(1,0,-1)";
                case timeStep.Day:
                    return ModelPeriodStartVariableName + " + TIME(23,59,59)";
                case timeStep.Week:
                    return ModelPeriodStartVariableName + " + 7 - TIME(0,0,1)";
                default:
                    throw new InvalidOperationException(timeStep.ToString());
            }
        }

        /// <summary>
        /// Sub-monthly axes use a running formula. Other axes use TimePeriod's formula built from
        /// the period number, start date and months-per-period names, and the node is left
        /// unchanged when any of those names is missing.
        /// </summary>
        private void updateModelPeriodStart(IProject project, ITimeNode primaryTimeNode)
        {
            var modelPeriodStart = project.FindStandardNode(StandardNameEnum.ModelPeriodStart, false, false);
            if (modelPeriodStart == null)
            {
                return;
            }

            if (primaryTimeNode.IsMoreGranularThanMonthly)
            {
                modelPeriodStart.EquationOBXInternal = getModelStartFormula(
                    project.FindStandardNode(StandardNameEnum.PeriodNumber, true, false).VarNameInEquationFormat,
                    project.FindStandardNode(StandardNameEnum.StartDate, true, false).VarNameInEquationFormat,
                    primaryTimeNode.TimeStep);
                return;
            }

            var periodCounter = project.FindStandardNode(StandardNameEnum.PeriodNumber, true, false)?.VarNameInEquationFormat;
            var monthsInPeriod = project.FindStandardNode(StandardNameEnum.MonthsPerPeriod, true, false)?.VarNameInEquationFormat;
            var startDate = project.FindStandardNode(StandardNameEnum.StartDate, true, false)?.VarNameInEquationFormat;
            if (string.IsNullOrEmpty(periodCounter) || string.IsNullOrEmpty(monthsInPeriod) || string.IsNullOrEmpty(startDate))
            {
                return;
            }

            modelPeriodStart.EquationOBXInternal = TimePeriod.ModelPeriodStartFormula(project.UseHybridTimeline, periodCounter, startDate, monthsInPeriod);
        }

        /// <summary>
        /// Period 1 takes the start date, and every later period adds one step to the previous
        /// period's value. With an Hour step, period number P and start date S, the result is IF(P
        /// =1, S, PREVIOUSVALUE() + TIME(1,0,0) ).
        /// </summary>
        private string getModelStartFormula(string periodNumber, string startDate, timeStep timeStep)
        {
            var formulaStart = "IF(" + periodNumber + " =1, " + startDate + ", PREVIOUSVALUE() +";
            switch (timeStep)
            {
                case timeStep.Minute:
                    return formulaStart + " TIME(0,1,0) )";
                case timeStep.Hour:
                    return formulaStart + " TIME(1,0,0) )";
                case timeStep.Day:
                    return formulaStart + " 1)";
                case timeStep.Week:
                    return formulaStart + " 7)";
                default:
                    throw new InvalidOperationException(timeStep.ToString());
            }
        }

        /// <summary>
        /// Top-level groups on an axis that no longer has a time node move to TimeAxis.None. Every
        /// top-level group, input and placeholder is then told that time changed.
        /// </summary>
        private static void updateGroupTimeBasis(IProject project)
        {
            var axesInModel = new List<TimeAxis>();
            foreach (var timeNode in project.Nodes.OfType<ITimeNode>())
            {
                if (!axesInModel.Contains(timeNode.Axis))
                {
                    axesInModel.Add(timeNode.Axis);
                }
            }

            foreach (var group in project.TopLevelGroups)
            {
                if (!axesInModel.Contains(group.TimeAxis))
                {
                    group.TimeAxis = TimeAxis.None;
                }
                group.OnTimeUpdated();
            }

            foreach (var node in project.EquationNodes().Where(x => x.IsInput || x.IsPlaceholder))
            {
                node.OnTimeUpdated();
            }
        }

        /// <summary>
        /// The group that should hold months per period: the time-and-flags group on a hybrid
        /// timeline, otherwise the inputs group; null when neither exists.
        /// </summary>
        private static IGroupNode destinationGroup(IProject project)
        {
            if (project.UseHybridTimeline)
            {
                return project.TopLevelGroups.Where(x => x.IsTimeAndFlagsGroup).FirstOrDefault();
            }
            return project.TopLevelGroups.Where(x => x.IsInputsGroup).FirstOrDefault();
        }

        /// <summary>
        /// Writes the months-per-period formula for the primary step and moves that node into its
        /// destination group. A project without the node is left alone.
        /// </summary>
        private static void updateMonthsPerPeriod(IProject project, bool wasPreviouslyMoreGranularThanMonthly)
        {
            var timeNodes = project.TimeNodes;
            var monthsPerPeriodNode = project.FindStandardNode(StandardNameEnum.MonthsPerPeriod, false, false);
            if (monthsPerPeriodNode == null)
            {
                return;
            }

            var primaryTimeStep = timeNodes[TimeAxis.Primary].TimeStep;
            // Sub-monthly steps have no months-per-period value, so NA() is written. The alert
            // appears only when the axis was monthly or coarser before the change.
            if (primaryTimeStep == timeStep.Minute || primaryTimeStep == timeStep.Hour || primaryTimeStep == timeStep.Day ||
                primaryTimeStep == timeStep.Week)
            {
                monthsPerPeriodNode.EquationOBXInternal = "NA()";
                if (!wasPreviouslyMoreGranularThanMonthly)
                {
                    Messaging.ShowAlertAllowHideAlways(UserMessageType.ModelMoreGranularThanMonthly, primaryTimeStep.ToString(), project);
                }
                return;
            }

            if (project.UseHybridTimeline)
            {
                // The hybrid formula reads the two axis flags, so they are created first if
                // missing.
                addPrimaryAndSecondaryAxisFlagsIfNotThere(project);
                monthsPerPeriodNode.EquationOBXInternal = updateMonthsPerPeriodHybrid(timeNodes);
            }
            else
            {
                // Without a hybrid timeline the node is a plain constant, for example "3" on a
                // quarterly axis.
                monthsPerPeriodNode.EquationOBXInternal = timeNodes[TimeAxis.Primary].MonthsPerPeriod.ToString();
            }

            var targetGroup = destinationGroup(project);
            if (targetGroup != null)
            {
                monthsPerPeriodNode.MoveToGroup(targetGroup);
            }
        }

        /// <summary>
        /// Creates the flag marking the last secondary-axis period, and keeps its date input equal
        /// to the secondary end date. It then adds a primary-axis flag that switches on the day
        /// after that end, with its beginning date tied by formula to the secondary end date input
        /// plus one day. Nothing is created when there is no secondary axis.
        /// </summary>
        private static void addPrimaryAndSecondaryAxisFlagsIfNotThere(IProject project)
        {
            var lastSecondaryFlag = project.FindEqnNodeByName("Last secondary axis period flag", false);
            var secondaryEndDate = project.TimeNode(TimeAxis.Secondary)?.EndDate;
            if (lastSecondaryFlag == null && secondaryEndDate.HasValue)
            {
                addRequiredTimeFlag(project, "Last secondary axis period flag", FlagType.OnDate, secondaryEndDate.GetValueOrDefault());
            }

            if (secondaryEndDate.HasValue)
            {
                var secondaryDateInput = project.FindEqnNodeByName("Last secondary axis period flag date", false);
                if (secondaryDateInput == null)
                {
                    Telemetry.SubmitIssue("Can't find the secondary date input", null);
                }
                else
                {
                    secondaryDateInput.EquationOBXInternal = secondaryEndDate.GetValueOrDefault().ToOADate().ToString();
                    // Tagging the input with a standard name lets it be found by that name later
                    // rather than only by its text.
                    secondaryDateInput.StandardName = StandardNameEnum.LastSecondaryAxisDate;
                }
            }

            if (project.FindEqnNodeByName("Primary axis period flag", false) == null && secondaryEndDate.HasValue)
            {
                addRequiredTimeFlag(project, "Primary axis period flag", FlagType.AfterDate, secondaryEndDate.GetValueOrDefault().AddDays(1));
                project.FindEqnNodeByName("Primary axis period flag beginning date", false).EquationOBXInternal = "[Last secondary axis period flag date] + 1";
            }
        }

        private static IGroupNode addRequiredTimeFlag(IProject project, string flagName, FlagType flagType, DateTime date)
        {
            var flagDescription = new FlagDescription(flagName, flagType, date, "", project);
            // Goes through the static ProjectReportHandler instance rather than this screen's
            // handler field.
            return ProjectReportHandler.Instance.AddFlag(flagDescription);
        }

        /// <summary>
        /// With a quarterly primary (3 months) and a monthly secondary (1 month), this gives
        /// IF(OR(PREVIOUSVALUE([Last secondary axis period flag])=1, PREVIOUSVALUE([Primary axis
        /// period flag])=1), 3, 1). Periods count 1 month until the period after the last secondary
        /// one, and 3 months from then on. Both axes must be in the map.
        /// </summary>
        private static string updateMonthsPerPeriodHybrid(Dictionary<TimeAxis, ITimeNode> timeNodes)
        {
            var primaryMonths = timeNodes[TimeAxis.Primary].MonthsPerPeriod.ToString();
            var secondaryMonths = timeNodes[TimeAxis.Secondary].MonthsPerPeriod.ToString();
            return "IF(OR(PREVIOUSVALUE([Last secondary axis period flag])=1, PREVIOUSVALUE([Primary axis period flag])=1), " + primaryMonths + ", " + secondaryMonths + ")";
        }

        /// <summary>
        /// Applies a primary time node to the start date node, report time steps and the report
        /// time-settings callback, without touching period formulas.
        /// </summary>
        private void timeSettingsCore(TimeNode primaryTimeNode)
        {
            if (primaryTimeNode == null)
            {
                throw new ArgumentNullException(nameof(primaryTimeNode));
            }

            updateStartNode(primaryTimeNode.StartDate.Date, primaryTimeNode.TimeStep, primaryTimeNode.IsMoreGranularThanMonthly);
            checkReportTimeBasis(primaryTimeNode);
            UpdateReportTimeSettings(primaryTimeNode);
        }

        private void UpdateReportTimeSettings(ITimeNode timeNode)
        {
            // Lets the UI layer react to the new time settings; a null callback is skipped.
            TimeSettingsUpdatedAction?.Invoke(timeNode);
        }

        /// <summary>
        /// Writes the start date as a whole-day serial into the first StartDate node. For monthly
        /// or coarser steps outside a hybrid timeline, it also writes the months per period as
        /// text: Year 12, SemiAnnual 6, Quarter 3, Month 1. A missing node ends the method early,
        /// and any other coarse step throws.
        /// </summary>
        private void updateStartNode(DateTime pStartDate, timeStep periodLength, bool moreGranularThanMonthly)
        {
            var startNode = Project.EquationNodes().Where(x => x.StandardName == StandardNameEnum.StartDate).FirstOrDefault();
            if (startNode == null)
            {
                return;
            }

            startNode.EquationOBXInternal = ((int)pStartDate.ToOADate()).ToString();

            if (!moreGranularThanMonthly)
            {
                var monthsNodes = Project.EquationNodes().Where(x => x.StandardName == StandardNameEnum.MonthsPerPeriod);
                if (!monthsNodes.Any())
                {
                    return;
                }

                var monthsNode = monthsNodes.FirstOrDefault();
                string monthsPerPeriod;
                switch (periodLength)
                {
                    case timeStep.Year:
                        monthsPerPeriod = "12";
                        break;
                    case timeStep.Quarter:
                        monthsPerPeriod = "3";
                        break;
                    case timeStep.SemiAnnual:
                        monthsPerPeriod = "6";
                        break;
                    case timeStep.Month:
                        monthsPerPeriod = "1";
                        break;
                    default:
                        throw new NotImplementedException("updateStartNode: Invalid periodLength '" + periodLength.ToString() + "'.");
                }

                // On a hybrid timeline the months node holds the IF formula from
                // updateMonthsPerPeriod, so it is left untouched.
                if (!Project.UseHybridTimeline)
                {
                    monthsNode.EquationOBXInternal = monthsPerPeriod;
                }
            }
        }

        /// <summary>
        /// Brings every report's time step into line with the base axis; a null base is only
        /// reported.
        /// </summary>
        private void checkReportTimeBasis(ITimeNode pBaseTime)
        {
            if (pBaseTime == null)
            {
                Telemetry.SubmitIssue("Could not find the base time period", null);
                return;
            }

            var baseTimeStep = pBaseTime.TimeStep;
            // Every report is forced onto the sub-monthly step with its change-all message muted,
            // and each report's own mute setting is restored afterwards.
            if (pBaseTime.IsMoreGranularThanMonthly)
            {
                var oldSuppressSettings = new Dictionary<IReport, bool>();
                foreach (var report in Project.Reports)
                {
                    oldSuppressSettings.Add(report, report.SuppressChangeAllMessage);
                    report.SuppressChangeAllMessage = true;
                }

                foreach (var report in Project.Reports)
                {
                    report.TimeStep = baseTimeStep;
                }

                foreach (var report in Project.Reports)
                {
                    report.SuppressChangeAllMessage = oldSuppressSettings[report];
                }
            }
            else
            {
                foreach (var report in Project.Reports)
                {
                    // Initialising is on only while this report's settings change.
                    report.Initialising = true;
                    if (baseTimeStep == timeStep.Year)
                    {
                        // A yearly base forces yearly reports, and an unknown year-end basis falls
                        // back to the financial year end.
                        if (pBaseTime.YearEndBasis == PeriodEndBasis.Unknown)
                        {
                            report.YearEndBasis = PeriodEndBasis.FinancialYearEnd;
                        }
                        else
                        {
                            report.YearEndBasis = pBaseTime.YearEndBasis;
                        }
                        report.YearEndMonth = pBaseTime.YearEndMonth;
                        report.TimeStep = timeStep.Year;
                    }
                    else if (report.TimeStep < baseTimeStep)
                    {
                        report.TimeStep = baseTimeStep;
                    }
                    report.Initialising = false;
                }
            }
        }

        /// <summary>
        /// With no TimeNode at all, adds a default one to the current project and returns it.
        /// Otherwise returns the first primary-axis TimeNode of Project, and First throws if none
        /// of them is primary.
        /// </summary>
        private TimeNode getPrimaryTimeNode(IProject diag)
        {
            var timeNodes = diag.Nodes.OfType<TimeNode>().ToList();
            if (timeNodes == null || timeNodes.Count == 0)
            {
                var newTimeNode = new TimeNode();
                _project.Nodes.Add(newTimeNode);
                return newTimeNode;
            }
            return Project.Nodes.OfType<TimeNode>().Where(x => x.Axis == TimeAxis.Primary).First();
        }

        /// <summary>
        /// Resets the project in non-create mode and refreshes the selection-dependent views. It
        /// then sets the title to the file name, reinitialises the report pages, and looks up the
        /// start date node when none is cached.
        /// </summary>
        public void RestoreLinksFlagsTimeEtc(string fileName)
        {
            new Importer();
            Project.Reset(false);
            UpdateMenus(SchematicReportHandler.SelectedEquationNode, SchematicReportHandler.CentredNode);
            Title = fileName;
            initialiseReportPages();
            if (_startDateVar == null)
            {
                _startDateVar = getStartDateVar(Project, _schematicReportHandler);
            }
        }

        /// <summary>
        /// Returns one time node per axis, and later duplicates for an axis already seen are
        /// removed from the project. With no time nodes at all, a default node is added to the
        /// current project and returned as the primary.
        /// </summary>
        private Dictionary<TimeAxis, ITimeNode> getTimeNodes(IProject diag)
        {
            var timeNodes = diag.Nodes.OfType<ITimeNode>().ToList();
            if (timeNodes == null || timeNodes.Count == 0)
            {
                ITimeNode newTimeNode = new TimeNode();
                _project.Nodes.Add(newTimeNode);
                return new Dictionary<TimeAxis, ITimeNode> { { TimeAxis.Primary, newTimeNode } };
            }

            var result = new Dictionary<TimeAxis, ITimeNode>();
            foreach (var timeNode in timeNodes)
            {
                if (result.ContainsKey(timeNode.Axis))
                {
                    diag.Nodes.Remove(timeNode);
                }
                else
                {
                    result.Add(timeNode.Axis, timeNode);
                }
            }
            return result;
        }

        private static VariableNode getStartDateVar(IProject proj, ISchematicReportHandler handler)
        {
            // Asks the handler for the start date node matching the primary axis start; the cast
            // throws if the node is not a VariableNode.
            return (VariableNode)handler.GetStartDateVar(proj.TimeNode(TimeAxis.Primary).StartDate);
        }
        #endregion

        /// <summary>
        /// Changes the model only when the user presses OK. The default unit and the dimensionless
        /// words are applied first, then each renamed unit replaces every node unit whose external
        /// text matches the old unit's. The undo group closes early when nothing changed, and the
        /// form is disposed on both paths.
        /// </summary>
        internal void showUnitManager()
        {
            var frm = new UnitManager(_project.UnitsInModel, _project);
            var userOK = frm.ShowDialog() == DialogResult.OK;
            if (userOK)
            {
                UndoManager.Instance.PushComposite("ManageUnits");
                checkIfDefaultUnitUpdated(_project, frm.DefaultUnitText);

                var updatedDimless = applyDimensionlessUnitWords(frm.DimensionlessUnitWords);

                var updatedUnits = frm.UpdatedNames ?? new Dictionary<IUnit, IUnit>();
                if (updatedUnits.Count == 0 && !updatedDimless)
                {
                    UndoManager.Instance.PopComposite(false);
                    return;
                }
                else
                {
                    foreach (var pair in updatedUnits)
                    {
                        var replaceUnit = pair.Key;
                        var replaceWith = pair.Value;
                        var erRep = replaceUnit.ExternalRepresentation;
                        foreach (var node in Project.EquationNodes().Where(x => x.HasUnits && x.Units.ExternalRepresentation == erRep).ToList()) // ToList since node would be removed inside in replaceWith() future case
                        {
                            node.Units = replaceWith;
                        }
                    }
                }

                UndoManager.Instance.PopComposite(false);
            }

            frm.Dispose();
        }

        /// <summary>
        /// Compares the word sets ignoring case, order and repeats, so {"None", "n/a"} against
        /// {"N/A", "none"} counts as unchanged and returns false. Only a real change stores the new
        /// list, reapplies it and returns true.
        /// </summary>
        private bool applyDimensionlessUnitWords(List<string> words)
        {
            var oldWords = _project.DimensionlessUnitWords ?? new List<string>();
            var newWords = words ?? new List<string>();

            var equal = new HashSet<string>(oldWords, StringComparer.OrdinalIgnoreCase).SetEquals(newWords);
            if (equal)
            {
                return false;
            }

            _project.DimensionlessUnitWords = newWords;
            _project.ApplyDimensionlessUnitWords(true);
            return true;
        }

        /// <summary>
        /// A null default unit stays null when the text is empty. Otherwise a new unit is made only
        /// when the text differs from the current unit's external text, with null compared as
        /// empty.
        /// </summary>
        private static void checkIfDefaultUnitUpdated(IProject project, string defaultUnitText)
        {
            if (project.DefaultUnit == null)
            {
                if (!string.IsNullOrEmpty(defaultUnitText))
                {
                    project.DefaultUnit = new Unit(defaultUnitText);
                }
            }
            else
            {
                if ((project.DefaultUnit.ExternalRepresentation ?? "") != (defaultUnitText ?? ""))
                {
                    project.DefaultUnit = new Unit(defaultUnitText);
                }
            }
        }

        #region Nodes/graph
        /// <summary>
        /// Builds the standard time scaffold of a blank model: a constant start date, a Headers
        /// group, a period counter, a constant months-per-period input, and period start and end
        /// dates, plus optional label headers the template expects. Returns the start date node for
        /// the caller to cache.
        /// </summary>
        private static IEquationNode addStartDateAndTimeNodes(IProject pDiag, DateTime startDate,
                                                              string monthCountPerPeriod, ISchematicReportHandler handler, int financialYearEndMonth)
        {
            var startDateEqNode = getStartDateVar(pDiag, handler);

            startDateEqNode.EquationOBXInternal = ((int)startDate.ToOADate()).ToString();
            startDateEqNode.Units = new Unit("DATE");
            startDateEqNode.StandardName = StandardNameEnum.StartDate;
            startDateEqNode.IsConstant = true;

            // Headers go under the factors group, or under the unallocated group when the project
            // has none.
            var grp = pDiag.FactorsGroup ?? pDiag.UnallocatedGroup;
            var headerGrp = handler.AddGroup(grp);
            headerGrp.Name = "Headers";
            var periodCounter = handler.AddVariable();
            periodCounter.Name = FenbeRo.StandardNodeNames.StandardNameForNode(StandardNameEnum.PeriodNumber);
            // Each period adds one to the previous period's value.
            periodCounter.EquationOBXInternal = "PREVIOUSVALUE()+1";
            periodCounter.Units = new Unit("Counter");
            periodCounter.StandardName = StandardNameEnum.PeriodNumber;
            pDiag.Selection.DeselectAllItems();

            var monthCount = handler.AddVariable();
            monthCount.Name = FenbeRo.StandardNodeNames.StandardNameForNode(StandardNameEnum.MonthsPerPeriod);
            monthCount.EquationOBXInternal = monthCountPerPeriod;
            monthCount.StandardName = StandardNameEnum.MonthsPerPeriod;
            monthCount.Units = new Unit("Months");
            // A constant in the inputs group, so the user sets the months per period in one place.
            monthCount.IsConstant = true;
            // Excel number format sections: positives as plain integers, negatives in brackets,
            // text as typed.
            monthCount.NumberFormatOverride = "0;(0);@";
            pDiag.InputsGroup.Children.Add(monthCount);
            pDiag.Selection.DeselectAllItems();

            var periodStart = handler.AddVariable();
            periodStart.Name = FenbeRo.StandardNodeNames.StandardNameForNode(StandardNameEnum.ModelPeriodStart);
            var modelPeriodEnd = handler.AddVariable();
            modelPeriodEnd.Name = FenbeRo.StandardNodeNames.StandardNameForNode(StandardNameEnum.ModelPeriodEnd);
            modelPeriodEnd.StandardName = StandardNameEnum.ModelPeriodEnd;
            // Built only after the counter, start date and months nodes exist, since the formula
            // refers to them by name.
            periodStart.EquationOBXInternal = TimePeriod.ModelPeriodStartFormula(pDiag.UseHybridTimeline, periodCounter.VarNameInEquationFormat,
                                                                                 startDateEqNode.VarNameInEquationFormat, monthCount.VarNameInEquationFormat);
            periodStart.StandardName = StandardNameEnum.ModelPeriodStart;
            periodStart.Units = new Unit("DATE");

            var tlg = pDiag.FactorsGroup ?? pDiag.UnallocatedGroup;
            tlg.Children.Add(periodStart);
            //Immediately check that we can read the formula for this node, 
            //if not abort creation of the model since something important has broken. 
            if (!DiagramValidator.EquationConsistentWithDiagram(periodStart))
            {
                throw new InvalidOperationException("Could not create the new blank model");
            }
            pDiag.Selection.DeselectAllItems();

            // The day before the next period starts: EDATE moves the period start on by the months
            // count.
            modelPeriodEnd.EquationOBXInternal = "EDATE(" + periodStart.VarNameInEquationFormat + "," + monthCount.VarNameInEquationFormat + ")-1";
            modelPeriodEnd.Units = new Unit("DATE");

            headerGrp.Children.Add(modelPeriodEnd);
            var neccessaryNames = ModelMakerOptions.Instance.ExpectedHeaderNames;
            //add timelabel and contract year to required flags if templates expect headers called 'Time period label'   and Contract year
            if (neccessaryNames != null)
            {
                // Only headers whose exact names appear in the template's expected list are added,
                // as empty variable nodes.
                if (neccessaryNames.Contains("Timeline label"))
                {
                    var timeLabel = NodeFactory.Instance.VariableNode(pDiag);
                    timeLabel.Name = "Timeline label";
                    headerGrp.Children.Add(timeLabel);
                }
                if (neccessaryNames.Contains("Contract year"))
                {
                    var timeLabel = NodeFactory.Instance.VariableNode(pDiag);
                    timeLabel.Name = "Contract year";
                    headerGrp.Children.Add(timeLabel);
                }
            }           
            // The period counter goes into the header group last, after any optional headers.
            headerGrp.Children.Add(periodCounter);
            handler.OnSelectedEquationNodeUpdated(null);

            return startDateEqNode;
        }

        /// <summary>
        /// Nothing is added when the dialog leaves FlagToCreate null. A clash with an existing flag
        /// name is shown to the user instead of being thrown.
        /// </summary>
        public void addFlag()
        {
            var addFlag = new AddNewFlag(Project, true, new FactorFactory(ModelMakerOptions.LibraryLocation), new FlagDescription("dummy", Project), "");
            addFlag.ShowDialog();
            if (addFlag.FlagToCreate != null)
            {
                try
                {
                    SchematicReportHandler.AddFlag(addFlag.FlagToCreate);
                }
                catch (NameExistsException)
                {
                    Messaging.ShowAlert("A flag of that name already exists in the model");
                }
            }
        }

        /// <summary>The ribbon's new index: the escalation the dialog describes is added; nothing on Cancel.</summary>
        public void addIndex()
        {
            using (var frm = new NewEscalation(Project))
            {
                frm.ShowDialog();
                addFactor(frm.EscalationDesired, "An index");
            }
        }

        /// <summary>The ribbon's new discount factor, as addIndex.</summary>
        public void addDiscount()
        {
            using (var frm = new NewDiscount(Project))
            {
                frm.ShowDialog();
                addFactor(frm.DiscountDesired, "A discount factor");
            }
        }

        /// <summary>
        /// A null description adds nothing. The kind text starts the duplicate-name alert, giving
        /// for example "An index of that name already exists in the model".
        /// </summary>
        private void addFactor(IFactorDescription factor, string kind)
        {
            if (factor == null)
            {
                return;
            }
            try
            {
                SchematicReportHandler.AddFlag(factor);
            }
            catch (NameExistsException)
            {
                Messaging.ShowAlert(kind + " of that name already exists in the model");
            }
        }

        /// <summary>
        /// Every selected group and equation node gets the same comment text, and other selected
        /// items are ignored. Nothing is written unless the dialog returns true.
        /// </summary>
        public void AddComment()
        {
            var selection = new List<INode>();

            selection.AddRange(Project.Selection.OfType<IGroupNode>());
            selection.AddRange(Project.Selection.OfType<IEquationNode>());

            if (!selection.Any())
            {
                Messaging.ShowAlert("You need to select the node you want to add a comment to", MsgBoxStyle.Exclamation);
                return;
            }

            var dlg = new CommentForm(selection);

            if (dlg.ShowDialog() == true)
            {
                foreach (var node in selection)
                {
                    if (node is IGroupNode group)
                    {
                        group.Comment = dlg.CommentText;
                    }
                    else if (node is IEquationNode equationNode)
                    {
                        equationNode.Comment = dlg.CommentText;
                    }
                }
            }
        }

        /// <summary>
        /// Moves the selected top-level group onto the axis, and refuses when the model has no time
        /// node for that axis.
        /// </summary>
        public void setAxis(TimeAxis pAxis)
        {
            var tlg = SchematicReportHandler.SelectedTLG(true);
            if (tlg != null)
            {
                if (Project.TimeNode(pAxis) == null)
                {
                    Messaging.ShowAlert("The model does not have that axis in it. Please check your time settings");
                    return;
                }
                tlg.TimeAxis = pAxis;
            }
        }

        /// <summary>
        /// The same rule for a given group; a null group does nothing.
        /// </summary>
        public void setAxis(IGroupNode groupNode, TimeAxis pAxis)
        {
            if (groupNode != null)
            {
                if (Project.TimeNode(pAxis) == null)
                {
                    Messaging.ShowAlert("The model does not have that axis in it. Please check your time settings");
                    return;
                }
                groupNode.TimeAxis = pAxis;
            }
        }

        #endregion

        private ReportLine SafeGetReportLine(object sender)
        {
            // Gives null for any sender that is not a ReportLine.
            return (sender as ReportLine);
        }

        /// <summary>
        /// Toggles "sum of above" on a report line. Switching it on needs confirmation of any move
        /// from another report and of the formula removal, and then a choice about including the
        /// previous total; cancelling any of these leaves the line unchanged. A balance is
        /// converted to a flow first. Only one line per node keeps the flag, because all lines of
        /// the node are cleared before this one is set.
        /// </summary>
        private void btnSumOfAbove_Click(object sender, EventArgs e)
        {
            FeatureAndEventReporter.FeatureUsed("Set item to sum of above");
            IReportLine rep;
            if (sender is null)
            {
                // With no sender, the selected line of the active report page is used; with no
                // active page nothing happens.
                if (ActiveReportPage is null)
                {
                    // no active sheet = no selection
                    return;
                }
                rep = (ReportLine)ActiveReportPage.SelectedReportNode();
            }
            else
            {
                rep = SafeGetReportLine(sender);
            }
            if (rep is not null)
            {
                if (rep is IReportHeader)
                {
                    Messaging.ShowAlert(rep.Name + " is a header, not a calculation. It cannot be set as 'sum of above'.", Microsoft.VisualBasic.MsgBoxStyle.Exclamation);
                    return;
                }
                else if (rep.SwitchSignForReport)
                {
                    Messaging.ShowAlert("You cannot apply the 'sum of above' button to an item that has its sign switched", Microsoft.VisualBasic.MsgBoxStyle.Exclamation);
                    return;
                }

                // The button toggles, so a line already set to sum of above is switched off.
                var settingToSumOfAbove = !rep.IsSumOfAbove;
                var switchedReport = false;

                if (settingToSumOfAbove)
                {
                    if (userHappyToChangeToSumOfAboveHere(rep))
                    {
                        switchedReport = true;
                    }
                    else
                    {
                        // user is unhappy to apply sum of above
                        return;
                    }

                    if (!userHappyToRemoveEquationWhenSwitchingToSumOfAbove(rep))
                    {
                        return;
                    }
                    var choice = Messaging.ShowAlert("Do you want to include the previous total/ sub-total in the sum of above?\n\nIf you say yes, Openbox will include it even if there is a header or sub-header between this item and the previous total/ sub-total.\n\nIf you say no, Openbox will only include items above until the first header or sub-header it finds.", Microsoft.VisualBasic.MsgBoxStyle.YesNoCancel);
                    switch (choice)
                    {
                        case Microsoft.VisualBasic.MsgBoxResult.Ok:
                        case Microsoft.VisualBasic.MsgBoxResult.Yes:
                            {
                                rep.SumOfAboveIncludesPreviousTotal = true;
                                break;
                            }

                        case Microsoft.VisualBasic.MsgBoxResult.No:
                            {
                                rep.SumOfAboveIncludesPreviousTotal = false;
                                break;
                            }

                        case Microsoft.VisualBasic.MsgBoxResult.Cancel:
                            {
                                return;
                            }

                        default:
                            {
                                throw new System.InvalidOperationException(choice.ToString() + " is not a valid choice");
                            }
                    }
                }
                else
                {
                    // Switching off puts the include-previous-total setting back to true.
                    rep.SumOfAboveIncludesPreviousTotal = true;
                }

                if (settingToSumOfAbove && rep.IsBalance)
                {
                    // A balance line is converted to a flow node, and the line is pointed at the
                    // new node.
                    var changedToFlow = changeToFlows(rep.AssociatedSchematicNode);
                    rep.AssociatedSchematicNode = changedToFlow;
                }

                if (switchedReport)
                {
                    // Snapshotted with ToList; every line of the node loses the flag, so after the
                    // assignment below only this line carries it.
                    foreach (var otherRep in rep.AssociatedSchematicNode.ReportLines.ToList())
                    {
                        otherRep.IsSumOfAbove = false;
                    }
                }

                rep.IsSumOfAbove = settingToSumOfAbove;
            }
        }

        /// <summary>
        /// Returns true without asking when the line has no node, when no other line of the node is
        /// already sum of above, or when either report title is missing. Otherwise the user must
        /// agree to move the sum from the first such report to this one.
        /// </summary>
        private bool userHappyToChangeToSumOfAboveHere(IReportLine chosenReportLine)
        {
            var eqnNode = chosenReportLine.AssociatedSchematicNode;
            if (eqnNode is null)
            {
                return true;
            }

            var rptLnsUsingTheEquationNode = eqnNode.ReportLines.Where(x => x.IsSumOfAbove && !ReferenceEquals(x, chosenReportLine));

            if (rptLnsUsingTheEquationNode.Any())
            {
                var firstReport = rptLnsUsingTheEquationNode.First().ParentReport;
                if (firstReport is null)
                {
                    return true;
                }
                var oldReportTitle = firstReport.Title;
                var newReportTitle = chosenReportLine.ParentReport?.Title;
                if (string.IsNullOrEmpty(newReportTitle))
                {
                    return true;
                }

                return Messaging.ShowAlert(chosenReportLine.Name + " is already calculated as the sum of the items above it on another report: " + oldReportTitle + ".\n\nDo you want to switch it to being calculated as the sum of items on " + newReportTitle + "?", Microsoft.VisualBasic.MsgBoxStyle.YesNo) == MsgBoxResult.Yes;
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Splits each selected equation node by a dimension inside one undo group. An
        /// ArgumentException stops the remaining nodes and is reported; the group closes either
        /// way.
        /// </summary>
        internal void BreakByArray(IEnumerable<INode> selection)
        {
            if (selection is null || !selection.Any())
            {
                return;
            }
            var validNodes = selection.OfType<IEquationNode>();

            if (!validNodes.Any())
            {
                return;
            }

            NodeSplitter splitter;
            try
            {
                UndoManager.Instance.PushComposite("BreakByArray");
                splitter = new NodeSplitter(new DiagramValidator());

                // ToList forces the lazy Select, so every node is processed here and not later.
                _ = validNodes.Select(x => breakOneNodeByArray(x, splitter)).ToList();
            }
            catch (ArgumentException exc)
            {
                Telemetry.ReportException(exc, false, true);
                Telemetry.SubmitIssue("Problem splitting by dimension");
            }
            finally
            {
                UndoManager.Instance.PopComposite(false);
            }
        }

        /// <summary>
        /// Asks for a dimension and a consolidation function, and stops on either cancel. The
        /// splitter returns an output node. The original keeps its formula but is renamed "name by
        /// dimension", and the output takes the old name and a formula of the function text plus
        /// OVER over the renamed node and the dimension name. For node Cost and dimension Region,
        /// the detail node becomes "Cost by Region". Inputs may then be given the dimension, and a
        /// preview is offered.
        /// </summary>
        private bool breakOneNodeByArray(IEquationNode tNode, NodeSplitter splitter)
        {
            var dim = chooseDimension(tNode);
            if (dim is null)
            {
                return false;
            }
            var consolidation = chooseConsolidationFunction(tNode);
            if (string.IsNullOrEmpty(consolidation))
            {
                return false;
            }

            // The original's formula and name are saved before the split, and the formula is
            // written back afterwards.
            var oldEquation = tNode.EquationOBXInternal;
            var oldName = tNode.Name;
            var outputVar = splitter.SplitNode(tNode);

            tNode.Name = tNode.Parent.UnusedName(true, oldName + " by " + dim.Name);
            outputVar.EquationOBXInternal = consolidation + "OVER(" + tNode.VarNameInEquationFormat + ",\"" + dim.Name + "\")";

            outputVar.Name = oldName;
            tNode.EquationOBXInternal = oldEquation;
            AskToVaryByDim(outputVar, dim);

            var res = Messaging.ShowAlertAllowAlwaysNever(UserMessageType.ArrayChanged, oldName, tNode.Parent);
            if (res == Microsoft.VisualBasic.MsgBoxResult.Yes)
            {
                new PreviewCommand().Execute(null);
            }

            return true;
        }

        /// <summary>
        /// Returns the dialog's chosen function; the caller treats null or empty as a cancel.
        /// </summary>
        private string chooseConsolidationFunction(IEquationNode detailNode)
        {
            using ConsolidationFunction frm = new ConsolidationFunction();
            frm.ShowDialog();
            return frm.ChosenFunction;
        }

        /// <summary>
        /// Inputs and placeholders get the dimension directly, with no duplicate added and an empty
        /// dimension list created if needed. Calculated nodes instead ask the user which of their
        /// ultimate input precedents should vary by it.
        /// </summary>
        public void AskToVaryByDim(IEquationNode detailNode, MMDimension dim)
        {
            if (detailNode is null)
            {
                throw new ArgumentNullException(nameof(detailNode));
            }
            if (dim is null)
            {
                throw new ArgumentNullException(nameof(dim));
            }

            if (detailNode.IsInput || detailNode.IsPlaceholder)
            {
                if (!detailNode.HasDimensions)
                {
                    detailNode.Dimensions = new MMDimensions();
                }
                if (!detailNode.Dimensions.Contains(dim))
                {
                    detailNode.Dimensions.Add(dim);
                }
            }
            else
            {
                var ultimatePrecs = detailNode.UltimatePrecedents(true);
                if (ultimatePrecs is null)
                {
                    Telemetry.SubmitIssue(detailNode.Name + " has no ultimate input precedents");
                    return;
                }
                else
                {
                    askUserAboutAddingDimensionsToUltimateInputs(detailNode, dim, ultimatePrecs);
                }
            }
        }

        /// <summary>
        /// Skipped for sum-of-above nodes unless the option allows them dimensions. Only precedents
        /// not already varying by the dimension are offered, and each ticked one gets it added.
        /// When every precedent already varies by it, only a telemetry issue is filed.
        /// </summary>
        private static void askUserAboutAddingDimensionsToUltimateInputs(IEquationNode detailNode, MMDimension dim, IEnumerable<IEquationNode> ultimatePrecs)
        {
            if (detailNode.IsSumOfAbove && !ModelMakerOptions.SumOfAboveCanHaveDimensions)
            {
                return;
            }
            var nonDimUltimatePrecs = ultimatePrecs.Where(x => !x.HasDimensions || !x.Dimensions.Contains(dim));
            if (nonDimUltimatePrecs.Any())
            {
                var msg = "Since " + detailNode.Name + " varies by " + dim.Name + ", some of its ultimate inputs must as well. Please choose which ones.";
                var frm = new AskToVaryInputsByDim(msg, nonDimUltimatePrecs);

                var userOK = frm.ShowDialog() == true;
                if (userOK)
                {
                    foreach (var inputTicked in frm.Results.Where(x => x.IsChecked))
                    {
                        var baseNode = inputTicked.BaseNode;
                        if (!baseNode.HasDimensions)
                        {
                            baseNode.Dimensions = new MMDimensions();
                        }

                        baseNode.Dimensions.Add(dim);
                    }
                }
            }
            else
            {
                Telemetry.SubmitIssue("Could not find a precedent that did not already vary by the desired dimension for " + detailNode.Name, dim);
            }
        }

        /// <summary>
        /// Returns null when the dialog is cancelled. Accepting with no dimension chosen opens the
        /// new-subscript dialog and returns whatever that creates.
        /// </summary>
        private static MMDimension chooseDimension(IEquationNode nodeToChooseFor)
        {
            var diag = nodeToChooseFor.Parent;
            var dims = diag.Dimensions.DefaultIfEmpty();

            if (!dims.Any())
            {
                return null;
            }

            var frm = new DimensionChooser(dims, nodeToChooseFor.Name);

            if (frm.ShowDialog() == true)
            {
                if (frm.DimensionChosen == null)
                {
                    return addNewSubscript(diag);
                }
                return frm.DimensionChosen;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Builds LAMBDAs from the project's nodes into the active Excel workbook, optionally with
        /// LETs made from precedents, and reports success or failure to the user.
        /// </summary>
        internal void MakeLambdas(bool makeLetsFromPrecedents)
        {
            var success = Project.MakeLambdasFromNodes(_excelApp, makeLetsFromPrecedents);
            if (success)
            {
                Messaging.ShowAlert("LAMBDAs made and inserted into the active Excel workbook", MsgBoxStyle.Information);
                return;
            }
            Messaging.ShowAlert("There was a problem inserting LAMBDAs. It may be that your version of Excel does not yet have them. Please check and try again.");
        }

        /// <summary>
        /// Returns false without asking when the line has no node, which blocks sum of above for
        /// such lines. Placeholders and inputs with no formula agree at once. Otherwise the user is
        /// warned that the formula goes, with each precedent that has a single dependent listed as
        /// becoming unused.
        /// </summary>
        private static bool userHappyToRemoveEquationWhenSwitchingToSumOfAbove(IReportLine chosenReportLine)
        {
            var eqnNode = chosenReportLine.AssociatedSchematicNode;
            if (eqnNode is null)
            {
                return false;
            }
            if (eqnNode.IsPlaceholder)
            {
                return true;
            }
            if (eqnNode.IsInput && string.IsNullOrEmpty(eqnNode.EquationOBXInternal))
            {
                return true;
            }

            var predsOnlyUsedForThis = new List<IEquationNode>();

            foreach (var pred in chosenReportLine.AssociatedSchematicNode.Precedents)
            {
                // A precedent with exactly one dependent is listed as no longer used once this
                // formula is removed.
                if (pred.Dependents.Count == 1)
                {
                    predsOnlyUsedForThis.Add(pred);
                }
            }

            var testMsg = chosenReportLine.PreferredName + " has a formula. This will be removed if you set it to be calculated as the sum of the items above. ";
            if (predsOnlyUsedForThis.Any())
            {
                foreach (var pred in predsOnlyUsedForThis)
                {
                    testMsg += "\r\n\r\n" + pred.Name + " will no longer be used in the model.";
                }
            }

            testMsg += "\r\n\r\nAre you sure you want to do this?";
            switch (Messaging.ShowAlert(testMsg, Microsoft.VisualBasic.MsgBoxStyle.YesNo))
            {
                case Microsoft.VisualBasic.MsgBoxResult.Ok:
                case Microsoft.VisualBasic.MsgBoxResult.Yes:
                    return true;

                case Microsoft.VisualBasic.MsgBoxResult.Cancel:
                case Microsoft.VisualBasic.MsgBoxResult.No:
                    return false;

                default:
                    throw new InvalidOperationException("Invalid user choice");
            }
        }

        public void initialiseReportPages()
        {
            // Delegates to InitialiseNewReportsView, which can mark the project dirty.
            InitialiseNewReportsView();
        }

        /// <summary>
        /// Adds an empty report to the project as one undoable step and returns it.
        /// </summary>
        public IReport AddNewReportPage()
        {
            UndoManager.Instance.PushComposite("AddNewReport");
            var res = NodeFactory.Instance.Report(_project);
            Project.Reports.Add(res);
            UndoManager.Instance.PopComposite(false);
            return res;
        }

        /// <summary>
        /// Null when the reports tab's data context is not a ReportsControlViewModel.
        /// </summary>
        private UINext.ViewModels.ReportsControlViewModel GetReportsControlViewModel()
        {
            var ser = ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>().MainWindowServiceProvider;
            var ctrl = ser.MainReportsTabControl;

            return ctrl.DataContext as UINext.ViewModels.ReportsControlViewModel;
        }

        /// <summary>
        /// Auto units need the primary axis's time units; when the command refuses them, the user
        /// is told and nothing changes.
        /// </summary>
        public void cmdAutoUnits()
        {
            var time = _project.TimeNode(TimeAxis.Primary);
            var timeUnits = GetTimeUnits(time);

            var cmd = new AutoUnitsCommand();
            if (!cmd.CanExecute(timeUnits))
            {
                Messaging.ShowAlert("Can't do auto units.");
                return;
            }

            cmd.Execute(timeUnits);
        }

        #region IMainScreenAdapter Methods

        public System.Collections.Generic.ICollection<IReport> Reports => _project.Reports;

        /// <summary>
        /// The report selected in the reports tab, or null when there is no reports view model.
        /// </summary>
        public IReport ActiveReportPage
        {
            get
            {
                var reportsControlViewModel = GetReportsControlViewModel();
                return reportsControlViewModel == null ? null : reportsControlViewModel.SelectedReport;
            }
        }

        #endregion Implementation of IMainScreenAdapter

        #region handler stuff
        /// <summary>
        /// The WinForms icon and button values have the same numbers as MsgBoxStyle's, so their sum
        /// is a valid style: Exclamation (48) plus YesNo (4) gives 52, an exclamation box with Yes
        /// and No.
        /// </summary>
        private void _schematicHandler_UserAlert(string Message, MessageBoxIcon Severity, MessageBoxButtons buttons,
                                                 out MsgBoxResult userChoice)
        {
            userChoice = Messaging.ShowAlert(Message, (MsgBoxStyle)((int)Severity + (int)buttons));
        }

        /// <summary>
        /// The user's choice goes back through the ref parameter exactly as the form leaves it.
        /// </summary>
        private void _schematicHandler_MergeAlert(IEnumerable<IEquationNode> mergeTargets,
                                                  ref IEquationNode nodeToMerge)
        {
            var frm = new MergeFormChoice();
            frm.MergeTargets = mergeTargets;
            frm.ShowDialog();
            nodeToMerge = frm.ChosenVar;
        }

        /// <summary>
        /// Forwards a selection made in a report to the schematic handler.
        /// </summary>
        public void OnReportSelectionUpdated(IEquationNode selectedNode)
        {
            _schematicReportHandler.OnSelectedEquationNodeUpdated(selectedNode);
        }

        /// <summary>
        /// Refreshes the preview highlight for the new selection, and clears report selections when
        /// the handler asks for it.
        /// </summary>
        private void _schematicHandler_SchematicSelectionChanged(IEquationNode SelectedNode, IEquationNode CentredNode,
                                                                 IList<INode> selection, bool clearReport)
        {
            UpdateMenus(SelectedNode, CentredNode);
            if (clearReport)
            {
                clearAllReportSelections();
            }
        }

        private void clearAllReportSelections()
        {
            foreach (var rep in _project.Reports)
            {
                rep.ClearSelection();
            }
        }

        #endregion

        #region Selection and Excel names
        /// <summary>
        /// A null result means nothing was applied. A successful apply while in single-item focus
        /// mode refreshes that view so the change shows.
        /// </summary>
        public void SetFlagIndexDiscount(string flagName, IEquationNode node = null)
        {
            var applied = SchematicReportHandler.ApplyFlagSelectedNode(flagName, node);
            if (!applied.HasValue)
            {
                return;
            }

            if (applied.GetValueOrDefault() && _schematicReportHandler.State == SchematicMode.FocusOneItem)
            {
                _schematicReportHandler.RefreshFocusMode();
            }
        }

        /// <summary>
        /// A null selection does nothing. For an input, its dimensions are copied first. In focus
        /// mode the centred node is highlighted against the selection; otherwise the selection is
        /// highlighted on its own. The node is then displayed, and Excel jumps to its named range:
        /// a single name directly, or the first of several names on a background task.
        /// </summary>
        public void UpdateMenus(IEquationNode selectedNode, IEquationNode centredNode)
        {
            if (selectedNode == null)
            {
                return;
            }

            if (selectedNode.IsInput)
            {
                mostRecentDims = new MMDimensions();
                if (selectedNode.Dimensions != null)
                {
                    for (var i = 0; i < selectedNode.Dimensions.Count; i++)
                    {
                        mostRecentDims.Add(selectedNode.Dimensions[i]);
                    }
                }
            }

            if (SchematicReportHandler == null)
            {
                Telemetry.SubmitIssue("No report handler when updating menus", null);
                return;
            }

            if (CalcBlockHandler == null)
            {
                Telemetry.SubmitIssue("No calc block handler when updating menus", null);
                return;
            }

            if (SchematicReportHandler.State == SchematicMode.FocusOneItem)
            {
                CalcBlockHandler.HighlightVariable(centredNode, selectedNode);
            }
            else
            {
                CalcBlockHandler.HighlightVariable(selectedNode, selectedNode);
            }

            CalcBlockHandler.DisplayVariable(selectedNode);

            if (!string.IsNullOrEmpty(selectedNode.ExcelNameName))
            {
                SelectExcelNamedRange(selectedNode.ExcelNameName);
                return;
            }

            if (selectedNode.ExcelNameNames != null && selectedNode.ExcelNameNames.Any())
            {
                // The jump for multi-name nodes runs on a thread-pool task, so selection is not
                // held up by the Excel call.
                var selectTask = new Task(() => SelectExcelNamedRange(selectedNode.ExcelNameNames.First().Value));
                selectTask.Start();
            }
        }

        /// <summary>
        /// Jumps Excel to the whole row of a named range in the source workbook. The RefersTo text
        /// is split at "!" after dropping the leading "=" and all double quotes, so "='Sheet
        /// 1'!$A$5" gives sheet Sheet 1 and range $A$5 once the apostrophes are removed. Any
        /// failure is swallowed.
        /// </summary>
        private void SelectExcelNamedRange(string namedRangeName)
        {
            if (string.IsNullOrEmpty(namedRangeName))
            {
                return;
            }

            try
            {
                if (ExcelEditor.IsWorkbookOpen(_excelApp, SourceWorkbook))
                {
                    var workbook = _excelApp.Workbooks[SourceWorkbook];
                    if (!NamedRangeExists(namedRangeName, workbook))
                    {
                        return;
                    }

                    var refersToParts = workbook.Names[namedRangeName, null, null].RefersTo.ToString().Substring(1).Replace("\"", "").Split('!');
                    if (refersToParts.Length > 1)
                    {
                        var sheetName = refersToParts[0].Replace("'", "");
                        if (ExcelEditor.SheetExistsAndIsWorksheetOrChart(sheetName, workbook))
                        {
                            var sheet = (Worksheet)workbook.Worksheets[sheetName];
                            _excelApp.Goto(sheet.get_Range(refersToParts[1]).EntireRow, true);
                        }
                    }
                }
            }
            catch (Exception)
            {
                // selecting the range is only a convenience
            }
        }

        /// <summary>
        /// A linear scan of the workbook's names for an exact, case-sensitive match; false when the
        /// collection is missing.
        /// </summary>
        private static bool NamedRangeExists(string namedRangeName, Workbook wb)
        {
            if (Information.IsNothing(wb.Names))
            {
                return false;
            }

            foreach (Name name in wb.Names)
            {
                if ((name.Name ?? "") == (namedRangeName ?? ""))
                {
                    return true;
                }
            }
            return false;
        }
        #endregion

        #region Time

        public bool ViewerMode { get; set; }

        #endregion

        public Action<ITimeNode> TimeSettingsUpdatedAction { get; set; }

        #region Interface Implementations

        /// <summary>
        /// The flag Reset passes to Project.Reset; loadModel clears it and the new-model and open
        /// paths set it.
        /// </summary>
        public bool CreateMode
        {
            get { return _createMode; }
            set { _createMode = value; }
        }

        public IUnit GetTimeUnits(ITimeNode timeNode)
        {
            return Unit.TimeUnits(timeNode);
        }

        /// <summary>
        /// Same result as GetTimeUnits; both return Unit.TimeUnits for the node.
        /// </summary>
        public IUnit GetTimeUnit(ITimeNode timeNode)
        {
            return GetTimeUnits(timeNode);
        }

        #endregion

        /// <summary>
        /// Runs only when the reports tab exists. It sets the parent of every non-null line in
        /// every non-null report, applies the primary time settings to the reports, and marks the
        /// project dirty.
        /// </summary>
        private void InitialiseNewReportsView()
        {
            var ser = ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>().MainWindowServiceProvider;
            var ctrl = ser.MainReportsTabControl;
            if (ctrl != null && Project != null)
            {
                foreach (var report in Project.Reports.Where(x => x != null))
                {
                    foreach (var line in report.ReportLines)
                    {
                        if (line != null)
                        {
                            line.ParentReport = report;
                        }
                    }
                }

                var primaryTimeNode = getPrimaryTimeNode(Project);
                timeSettingsCore(primaryTimeNode);

                Project.Dirty = true;
            }
        }

        /// <summary>
        /// Returns null for a report not in the project. Headers are copied by name and level. A
        /// line on a stock or variable node gets a clone of that node under an unused name, with
        /// report lines cleared and the formula blanked unless duplicateFormulas is set. The new
        /// report keeps the original's time step, year-end basis and month, and the whole copy is
        /// one undo step.
        /// </summary>
        public IReport DuplicateReportPage(IReport report, bool duplicateFormulas)
        {
            if (!Project.Reports.Contains(report))
            {
                return null;
            }

            UndoManager.Instance.PushComposite("DuplicateReport");
            var newReport = Project.NodeFactory.Report(Project);
            newReport.TimeStep = report.TimeStep;
            newReport.YearEndBasis = report.YearEndBasis;
            newReport.YearEndMonth = report.YearEndMonth;
            foreach (var rLine in report.ReportLines)
            {
                if (rLine is Header)
                {
                    newReport.ReportLines.Add(new Header()
                    {
                        Name = rLine.Name,
                        HeadingLevel = (rLine as Header).HeadingLevel
                    });
                }
                else if (rLine is ReportLine)
                {
                    var newEqNode = rLine.AssociatedSchematicNode;
                    if (rLine.AssociatedSchematicNode is StockNode)
                    {
                        newEqNode = new StockNode(rLine.AssociatedSchematicNode as StockNode);
                        newEqNode.Name = Project.UnusedName(true, rLine.AssociatedSchematicNode.Name);
                        newEqNode.ReportLines.Clear();
                        Project.Nodes.Add(newEqNode);
                        if (!duplicateFormulas)
                        {
                            newEqNode.EquationOBXInternal = "";
                        }
                    }
                    else if (rLine.AssociatedSchematicNode is VariableNode)
                    {
                        newEqNode = new VariableNode(rLine.AssociatedSchematicNode as VariableNode);
                        newEqNode.Name = Project.UnusedName(true, rLine.AssociatedSchematicNode.Name);
                        newEqNode.ReportLines.Clear();
                        Project.Nodes.Add(newEqNode);
                        if (!duplicateFormulas)
                        {
                            newEqNode.EquationOBXInternal = "";
                        }
                    }

                    // Nodes of other kinds are shared with the original line rather than copied.
                    var reportLine = new ReportLine(newEqNode, newReport) { IsSumOfAbove = rLine.IsSumOfAbove, SwitchSignForReport = rLine.SwitchSignForReport };
                    newReport.ReportLines.Add(reportLine);
                }
            }

            Project.Reports.Add(newReport);
            UndoManager.Instance.PopComposite(false);

            return newReport;
        }

        /// <summary>
        /// Does nothing for a report not in the project, or when the user answers No. Otherwise the
        /// report is removed inside one undo group, and the user may also remove placeholders used
        /// only on it. Its lines are then deleted.
        /// </summary>
        public void RemoveReportPage(IReport report, bool askUserForConfirmation = true)
        {
            if (!Project.Reports.Contains(report))
            {
                return;
            }

            var rep = (Report)report;

            if (askUserForConfirmation)
            {
                if (Messaging.ShowAlert("Are you sure you want to delete the report '" + report.Title + "'?", MsgBoxStyle.YesNo | MsgBoxStyle.Exclamation) == MsgBoxResult.No)
                {
                    return;
                }
            }

            // Computed before the report leaves the project, while its lines still show which
            // placeholders only it uses.
            var placeholdersToDelete = rep.PlaceholdersOnlyUsedOnMe();
            UndoManager.Instance.PushComposite("RemoveReport");

            Project.Reports.Remove(rep);

            // now ask the user about the best way to delete unnecessary placeholders...
            if (placeholdersToDelete.Any())
            {
                var res = Messaging.ShowAlertAllowAlwaysNever(UserMessageType.UnusedPlaceholders, placeholdersToDelete.Select(x => x.Name).ToArray(), Project);
                if (res == MsgBoxResult.Yes)
                {
                    foreach (var ple in placeholdersToDelete)
                    {
                        Project.RemoveNode(ple, true, false);
                    }
                }
            }

            // Walks from the last index down, so if Delete removes a line from this list, lines
            // not yet visited keep their indexes.
            for (var i = rep.ReportLines.Count - 1; i >= 0; i += -1)
            {
                rep.ReportLines[i].Delete(false);
            }

            UndoManager.Instance.PopComposite(false);
        }

        /// <summary>
        /// The IMainScreenAdapter_ methods below forward to the plain ones, with confirmation on
        /// for removal.
        /// </summary>
        public void IMainScreenAdapter_RemoveReportPage(IReport report)
        {
            this.RemoveReportPage(report, true);
        }

        public IReportLine ReportAddItem(IReport report)
        {
            return SchematicReportHandler.AddReportNodeButtonClicked(report);
        }

        public IReportLine ReportAddItemFromEquationNode(IReport report, IEquationNode equationNode)
        {
            return SchematicReportHandler.AddReportNodeFromEquationNode(report, equationNode);
        }

        public IReportLine IMainScreenAdapter_ReportAddItem(IReport report)
        {
            return ReportAddItem(report);
        }

        public IReportLine ReportAddBalance(IReport report)
        {
            return SchematicReportHandler.AddReportStockButtonClicked(report);
        }

        public IReportLine IMainScreenAdapter_ReportAddBalance(IReport report)
        {
            return ReportAddBalance(report);
        }

        public void ReportSumOfAbove(IReportLine reportLine)
        {
            // A non-null sender makes btnSumOfAbove_Click act on this line rather than on the
            // active page's selection.
            this.btnSumOfAbove_Click(reportLine, null);
        }

        public void IMainScreenAdapter_ReportSumOfAbove(IReportLine reportLine)
        {
            ReportSumOfAbove(reportLine);
        }

        public IReportLine ReportAddHeader(IReport report)
        {
            return SchematicReportHandler.AddReportHeaderButtonClicked(report);
        }

        public IReportLine IMainScreenAdapter_ReportAddHeader(IReport report)
        {
            return ReportAddHeader(report);
        }

        public IReportLine ReportAddSubHeader(IReport report)
        {
            return SchematicReportHandler.AddReportSubHeaderButtonClicked(report);
        }

        public IReportLine IMainScreenAdapter_ReportAddSubHeader(IReport report)
        {
            return ReportAddSubHeader(report);
        }

        public void ReportRemoveItem(IReportLine reportLine)
        {
            reportLine.Delete(false);
        }

        public void EnableFilterButton()
        {
            //No need to explicitly enable filter button anymore, report control view model will automatically detect and enable.
        }

        public MsgBoxResult ShowAlert(string message)
        {
            return Messaging.ShowAlert(message);
        }

        public MsgBoxResult ShowAlert(string message, MsgBoxStyle buttons)
        {
            return Messaging.ShowAlert(message, buttons);
        }

        #region Misc
        /// <summary>
        /// Runs when the project reports a loaded module, importing it as a component.
        /// </summary>
        private void _project_ModuleLoaded(string moduleFullName)
        {
            new ImportComponentCommand().Execute(moduleFullName);
        }

        internal void ShowOptionsDialog()
        {
            using (var frm = new Options(_project))
            {
                frm.ShowDialog();
            }
        }

        private void MainScreen_Closed(object sender, EventArgs e)
        {
            // Drops the Excel reference once the form has closed.
            _excelApp = null;
        }

        public void ProtectBook(bool protect)
        {
            _project.ProtectBook = protect;
        }

        public void ProtectBook()
        {
            // Flips the workbook protection flag stored on the project.
            _project.ProtectBook = !_project.ProtectBook;
        }

        internal void PasswordToolStripMenuItem_Click(object sender, EventArgs e)
        {
            // The prompt starts with the current password; whatever comes back replaces it.
            _project.Password = Messaging.ShowInput("Please enter the workbook password", _project.Password, null, null, "");
        }

        /// <summary>
        /// Appends " (unsaved)" to the caption while the project is dirty.
        /// </summary>
        private void updateTitle()
        {
            if (_project.Dirty)
            {
                this.Text = Title + " (unsaved)";
                return;
            }
            this.Text = Title;
        }

        public void OpenAboutDialog()
        {
            var aboutBox = new AboutBox(ModelMakerOptions.OpenBoxVersion, null);
            aboutBox.ShowDialog();
        }

        private void MainScreen_Disposed(object sender, EventArgs e)
        {
        }
        #endregion
    }
}

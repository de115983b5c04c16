/*
 * Builds and drives a spreadsheet preview of a project model inside a SpreadsheetGear
 * WorkbookView. CalculateModel parses the project, collects problems, converts the model into a
 * workbook, reopens that workbook in a fresh workbook set and hands it to the view. The results
 * are kept in _latestResults and _functionTree; ValuesOfFunction, HighlightVariable,
 * DisplayVariable, GetAddressOfVariableMainBlock and CalculateScenarios read them and return null,
 * false or nothing until a calculation has filled them. Weakly subscribed view events block edits
 * to header rows, record edited input cells in _changedCells, refresh charts after recalculation
 * and turn view-model scale changes into zoom. Sheet protection, side copies of the results book
 * and disposal of the view and the Excel application are handled here too.
 */
namespace ModelMaker
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.IO;
    using System.Linq;
    using System.Runtime.CompilerServices;
    using System.Security.Cryptography;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using System.Windows.Interop;
    using DocumenterOB;
    using ExcelLinkerOB;
    using ExcelMakerOb;
    using global::Functions;
    using ImportExport;
    using MBox;
    using ModelMaker.BrateLix.Core.CoreLogic;
    using ModelMaker.Scenarios;
    using FenbeRo;
    using NetOffice.ExcelApi;
    using SpreadsheetGear;
    using SpreadsheetGear.Windows.Controls;
    using UINext.Compatibility;
    using UINext.ViewModels;
    using UINext.Views;
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using Application = NetOffice.ExcelApi.Application;
    using IWorkbook = SpreadsheetGear.IWorkbook;
    using Range = SpreadsheetGear.IRange;
    using ReferenceStyle = SpreadsheetGear.ReferenceStyle;
    /// <summary>
    /// The constructor needs a view, an Excel application and options. Dispose disposes both the
    /// view and the Excel application, so the handler owns them once it is constructed.
    /// </summary>
    internal class MainScreenCalcBlockHandler : IMainScreenCalcBlockHandler, IDisposable
    {
        private Dictionary<TimeAxis, TimePeriod> _myTimeLines;
        /// <summary>
        /// Null until a calculation reaches the spreadsheet-creation step; most query members test
        /// it first and give up when it is null.
        /// </summary>
        private SourceModelVariables _latestResults;
        /// <summary>
        /// Backing field; assign through _workbookView so the four view event handlers move with
        /// it. Only the dispose path uses the field directly.
        /// </summary>
        private WorkbookView __workbookView;
        /// <summary>
        /// Zero-based column derived from the one-based-looking InputNameColumn option; an option
        /// value of 3 gives 2.
        /// </summary>
        private int _labelColumn;
        /// <summary>
        /// Rows up to and including this index count as header rows for edit blocking. With
        /// FirstInputFunctionRow 5 the value is 4, so edits whose top row is 0 through 4 are
        /// checked by _rangeChangingEvent.
        /// </summary>
        private int _lastHeaderRow;
        /// <summary>
        /// Set at the start of calculateModel; alerts, scenario re-reading and
        /// BalanceSheetImbalanceRange depend on it being non-null.
        /// </summary>
        private IProject _project;
        /// <summary>
        /// While true, DisplayVariable returns false at once.
        /// </summary>
        private bool _inShowLoop;
        private SpreadsheetPreviewViewModel __spreadsheetPreviewViewModel;
        /// <summary>
        /// NetOffice Excel application passed to the model converter; disposed when this handler is
        /// disposed.
        /// </summary>
        private Application _xlApp;
        /// <summary>
        /// Builds a new list on each call from _latestResults, keeping only variables that are not
        /// report lines and have no time axis. _latestResults must already be filled, since the
        /// loop enumerates it directly.
        /// </summary>
        public ICollection<ISourceModelVariable> SourceVariables
        {
            get
            {
                var returnVars = new List<ISourceModelVariable>();
                foreach (var entry in _latestResults)
                {
                    if (!entry.Key.IsReportLine)
                    {
                        if (entry.Key.Axis == FenbeRo.TimeAxis.None)
                        {
                            returnVars.Add(entry.Value);
                        }
                    }
                }
                return returnVars;
            }
        }
        /// <summary>
        /// Report sheets produced by the converter during the last successful spreadsheet creation;
        /// callers pass them to ProtectPreview.
        /// </summary>
        internal ReportSheets LatestReportSheets { get; private set; }

        /// <summary>
        /// Synchronized so a swap of the view cannot interleave with a read. The setter detaches
        /// all four handlers from the old view before attaching them to the new one, so a replaced
        /// view no longer drives this handler and a view is never subscribed twice.
        /// </summary>
        private WorkbookView _workbookView
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                return __workbookView;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                if (__workbookView is not null)
                {
                    WeakEventManager<WorkbookView, RangeChangedEventArgs>.RemoveHandler(__workbookView, "RangeChanged", _baseView_RangeChanged);
                    WeakEventManager<WorkbookView, CalculateEventArgs>.RemoveHandler(__workbookView, "Calculate", __workbookView_Calculate);
                    WeakEventManager<WorkbookView, ShowErrorEventArgs>.RemoveHandler(__workbookView, "ShowError", _showError);
                    WeakEventManager<WorkbookView, CellBeginEditEventArgs>.RemoveHandler(__workbookView, "CellBeginEdit", _rangeChangingEvent);
                }

                __workbookView = value;
                if (__workbookView is not null)
                {
                    WeakEventManager<WorkbookView, RangeChangedEventArgs>.AddHandler(__workbookView, "RangeChanged", _baseView_RangeChanged);
                    WeakEventManager<WorkbookView, CalculateEventArgs>.AddHandler(__workbookView, "Calculate", __workbookView_Calculate);
                    WeakEventManager<WorkbookView, ShowErrorEventArgs>.AddHandler(__workbookView, "ShowError", _showError);
                    WeakEventManager<WorkbookView, CellBeginEditEventArgs>.AddHandler(__workbookView, "CellBeginEdit", _rangeChangingEvent);
                }
            }
        }

        /// <summary>
        /// Cancels the start of an edit when the view's active cell lies in the header rows, unless
        /// it is on the scenario-name row or inside a named case cell; the user is told why.
        /// </summary>
        private void _rangeChangingEvent(object sender, CellBeginEditEventArgs e)
        {
            if (sender is WorkbookView view)
            {
                // The check uses the view's ActiveCell, not a range from the event arguments.
                if (inHeaderRows(view.ActiveCell, _lastHeaderRow))
                {
                    if (!inScenarioNames(view.ActiveCell))
                    {
                        if (!inCaseNumbers(view.ActiveCell))
                        {
                            e.Cancel = true;
                            Messaging.ShowAlertAllowHideAlways(UserMessageType.CannotEditThatPartOfPreview, _project);
                            return;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// True when the cell overlaps the CASE_ACTIVE named range or, when it exists,
        /// CASE_COMPARISON. If CASE_ACTIVE is not defined the answer is false even when
        /// CASE_COMPARISON would match.
        /// </summary>
        private bool inCaseNumbers(Range activeCell)
        {
            IWorkbook workbook = __workbookView?.ActiveWorkbook;
            if (workbook is null)
            {
                return false;
            }
            Range activeCaseCell = workbook.Names["CASE_ACTIVE"]?.RefersToRange;
            if (activeCaseCell is null)
            {
                return false;
            }
            Range comparisonCaseCell = workbook.Names["CASE_COMPARISON"]?.RefersToRange;
            return (activeCaseCell.Intersect(activeCell) is not null) || (comparisonCaseCell is not null && comparisonCaseCell.Intersect(activeCell) is not null);
        }

        /// <summary>
        /// True for cells on the row directly below the ScenarioPointer named cell, at or to the
        /// right of its column. With the pointer at row 3, column 2, a cell at row 4, column 5
        /// matches and one at row 4, column 1 does not. Only the top-left row and column of the
        /// range are compared.
        /// </summary>
        private bool inScenarioNames(Range activeCell)
        {
            IWorkbook workbook = __workbookView?.ActiveWorkbook;
            if (workbook is null)
            {
                return false;
            }
            Range scenarioPointer = workbook.Names["ScenarioPointer"]?.RefersToRange;
            if (scenarioPointer is null)
            {
                return false;
            }
            return activeCell.Column >= scenarioPointer.Column && activeCell.Row == scenarioPointer.Row + 1;
        }

        /// <summary>
        /// A single-area range counts when its top row is at or above lastHeaderRow; with
        /// lastHeaderRow 4 a block spanning rows 3 to 9 counts. Multi-area ranges are checked area
        /// by area recursively and count if any area does. A null range never counts.
        /// </summary>
        private static bool inHeaderRows(Range range, int lastHeaderRow)
        {
            if (range is null)
            {
                return false;
            }
            if (range.AreaCount == 1)
            {
                return range.Row <= lastHeaderRow;
            }

            foreach (Range area in range.Areas)
            {
                if (inHeaderRows(area, lastHeaderRow))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Matches the view's error text against three substrings. The checks are independent, so
        /// one message can trigger more than one reaction; messages matching none stay unhandled
        /// and the view deals with them itself.
        /// </summary>
        private void _showError(object sender, ShowErrorEventArgs e)
        {
            if (e.Message.Contains("locked cells"))
            {
                Messaging.ShowAlertAllowHideAlways(UserMessageType.CannotEditThatPartOfPreview, _project);
                e.Handled = true;
            }

            if (e.Message.Contains("Corrupt Workbook Stream"))
            {
                Messaging.ShowAlert("There was a problem reading the data that you are copying or pasting, or reading in from Excel. It seems to be in an invalid format, or may be corrupted. Please try copying it again.");
                e.Handled = true;
            }

            if (e.Message.Contains("Invalid range reference"))
            {
                CellHistory.GoBack();
                e.Handled = true;
            }
        }

        /// <summary>
        /// Does nothing without an active workbook. Viewer mode locks every sheet; otherwise the
        /// template-derived sheets are always locked and the report sheets only when the
        /// ProtectReports option is on.
        /// </summary>
        internal void ProtectPreview(List<string> originalSheets, ReportSheets reportSheets)
        {
            IWorkbook activeBook = __workbookView?.ActiveWorkbook;
            if (activeBook is null)
            {
                return;
            }

            if (AppContainer.ViewerMode)
            {
                protectAllSheets(activeBook);
            }
            else if (ModelMakerOptions.ProtectReports)
            {
                protectNonOpenboxSheets(originalSheets, reportSheets, activeBook);
            }
            else
            {
                protectNonOpenboxSheets(originalSheets, null, activeBook);
            }
        }

        /// <summary>
        /// Holds the workbook set lock for the whole loop and releases it in finally even if
        /// protecting a sheet throws. Each sheet gets its own random six-character password, which
        /// this class does not keep.
        /// </summary>
        private static void protectAllSheets(IWorkbook activeBook)
        {
            activeBook.WorkbookSet.GetLock();
            try
            {
                foreach (IWorksheet sheet in activeBook.Worksheets)
                {
                    sheet.ProtectContents = true;
                    sheet.Protect(RandomString(6), true, true, true, false, false, false, false, false, false, false, false, false, false, false, false);
                }
            }
            finally
            {
                activeBook.WorkbookSet.ReleaseLock();
            }
        }

        /// <summary>
        /// Shared cryptographic generator used only by RandomString.
        /// </summary>
        private static readonly RandomNumberGenerator random = RandomNumberGenerator.Create();

        /// <summary>
        /// Maps each random byte onto the 36 allowed characters by remainder. A byte of 40 gives
        /// index 4, the letter E; a byte of 200 gives index 20, the letter U.
        /// </summary>
        private static string RandomString(int length)
        {
            const string chars = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789";
            var bytes = new byte[length];
            random.GetBytes(bytes);
            return new string(bytes.Select(b => chars[b % chars.Length]).ToArray());
        }

        /// <summary>
        /// Sheets are looked up by name in the active book. Each lookup and protect has its own
        /// try, so a missing or failing sheet does not stop the rest; the set lock is released in
        /// finally.
        /// </summary>
        private static void protectNonOpenboxSheets(List<string> originalSheets, ReportSheets reportSheets, IWorkbook activeBook)
        {
            try
            {
                activeBook.WorkbookSet.GetLock();
                // protect the sheets that are derived from the templates.
                foreach (string sheetName in originalSheets)
                {
                    try
                    {
                        IWorksheet sheet = activeBook.Worksheets[sheetName];
                        if (sheet is not null)
                        {
                            sheet.ProtectContents = true;
                            sheet.Protect("", true, true, true, false, false, false, false, false, false, false, false, false, false, false, false);
                        }
                    }
                    catch (Exception ex)
                    {
                    }
                }

                // protect all the new report sheets.
                if (reportSheets is not null)
                {
                    // Each report maps element combinations to sheets; every sheet of every report
                    // is protected. Passing null reportSheets skips this part.
                    foreach (Dictionary<MMElements, WorksheetExtended> report in reportSheets.Values)
                    {
                        foreach (WorksheetExtended sheet in report.Values)
                        {
                            try
                            {
                                IWorksheet excelSheet = activeBook.Worksheets[sheet.Name];
                                if (excelSheet is not null)
                                {
                                    excelSheet.ProtectContents = true;
                                    excelSheet.Protect("", true, true, true, false, false, false, false, false, false, false, false, false, false, false, false);
                                }
                            }
                            catch (Exception ex)
                            {
                            }
                        }
                    }
                }
            }
            finally
            {
                activeBook.WorkbookSet.ReleaseLock();
            }
        }

        /// <summary>
        /// Runs after each view recalculation and, while ChartAutoRefresh is on, tells the main
        /// window to refresh; the null-conditional calls make a missing view model or window a
        /// no-op.
        /// </summary>
        private void __workbookView_Calculate(object sender, CalculateEventArgs e)
        {
            if (ChartAutoRefresh)
            {
                _spreadsheetPreviewViewModel?.MainWindow?.OnPreviewRecalc();
            }
        }

        /// <summary>
        /// Same rewiring pattern as _workbookView, for PropertyChanged, so Scale changes on the
        /// current view model reach ZoomPercent and a replaced view model stops doing so.
        /// </summary>
        private SpreadsheetPreviewViewModel _spreadsheetPreviewViewModel
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                return __spreadsheetPreviewViewModel;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                if (__spreadsheetPreviewViewModel is not null)
                {
                    WeakEventManager<SpreadsheetPreviewViewModel, PropertyChangedEventArgs>.RemoveHandler(__spreadsheetPreviewViewModel, "PropertyChanged", SpreadsheetPreviewViewModel_PropertyChanged);
                }

                __spreadsheetPreviewViewModel = value;
                if (__spreadsheetPreviewViewModel is not null)
                {
                    WeakEventManager<SpreadsheetPreviewViewModel, PropertyChangedEventArgs>.AddHandler(__spreadsheetPreviewViewModel, "PropertyChanged", SpreadsheetPreviewViewModel_PropertyChanged);
                }
            }
        }

        /// <summary>
        /// Created in the constructor from the view's workbook; edited input cells accumulate here
        /// and are written back to the project at the first step of calculateModel.
        /// </summary>
        private ChangedInputRows _changedCells;
        public IChangedInputRows ChangedInputCells
        {
            get
            {
                return _changedCells;
            }
        }

        public Boolean HasChanges
        {
            get
            {
                // False both before the collection exists and when it is empty.
                return _changedCells != null && _changedCells.Any();
            }
        }

        /// <summary>
        /// Guards HighlightColor, whose getter throws InvalidOperationException until a colour has
        /// been set; read HighlightColorSet first.
        /// </summary>
        private Boolean _highlightColorSet = false;
        private SpreadsheetGear.Color _highlightColor;
        public SpreadsheetGear.Color HighlightColor
        {
            get
            {
                if (_highlightColorSet)
                {
                    return _highlightColor;
                }
                else
                {
                    throw new InvalidOperationException();
                }
            }
            set
            {
                _highlightColor = value;
                _highlightColorSet = true;
            }
        }

        public Boolean HighlightColorSet
        {
            get
            {
                return _highlightColorSet;
            }
        }

        /// <summary>
        /// After a reset, applyHighlight selects rows instead of filling them with colour.
        /// </summary>
        public void ResetHighlightColor()
        {
            _highlightColorSet = false;
        }

        /// <summary>
        /// Reads the zoom of the active worksheet window. The setter is private and is reached only
        /// through the view model's Scale change; it holds the workbook set lock while writing.
        /// </summary>
        public int ZoomPercent
        {
            get
            {
                return _workbookView.ActiveWorksheetWindowInfo.Zoom;
            }

            private set
            {
                _workbookView.ActiveWorkbookSet.GetLock();
                try
                {
                    _workbookView.ActiveWorksheetWindowInfo.Zoom = value;
                }
                finally
                {
                    _workbookView.ActiveWorkbookSet.ReleaseLock();
                }
            }
        }

        /// <summary>
        /// On by default, so every recalculation of the preview refreshes charts until a caller
        /// turns it off.
        /// </summary>
        public Boolean ChartAutoRefresh { get; set; } = true;

        /// <summary>
        /// _xlApp is stored before the argument checks. Order after validation: wire the view, make
        /// sure it has a view model, scale that model to 0.8, build the change tracker, then turn
        /// TrackChanges on so edits made before this point are not recorded.
        /// </summary>
        public MainScreenCalcBlockHandler(WorkbookView workbookView, Application ExcelApp, ModelMakerOptions options)
        {
            _xlApp = ExcelApp;
            if (workbookView is null)
            {
                throw new ArgumentNullException(nameof(workbookView));
            }
            if (ExcelApp is null)
            {
                throw new ArgumentNullException(nameof(ExcelApp));
            }
            if (options is null)
            {
                throw new ArgumentNullException(nameof(options));
            }
            try
            {
                _labelColumn = options.InputNameColumn - 1;
                _lastHeaderRow = options.FirstInputFunctionRow - 1;
            }
            catch (NullReferenceException ex)
            {
            }

            _workbookView = workbookView;
            UpdateSpreadsheetPreviewViewModel();
            if (_spreadsheetPreviewViewModel is not null)
            {
                // avoid obscuring some of the Openbox graphics on smaller screens
                _spreadsheetPreviewViewModel.Scale = 0.8d;
            }

            // The last argument is true only when inputs are laid out as one sheet per element key
            // dimension.
            _changedCells = new ChangedInputRows(_workbookView.ActiveWorkbook, options, options.InputSheetLayout == LayoutOption.OneSheetPerElementKeyDimension);
            TrackChanges = true;
        }

        public Application ExcelApplication
        {
            get
            {
                return _xlApp;
            }
        }

        /// <summary>
        /// If the view has no DataContext, a new preview view model is created around the main
        /// window view model taken from the service provider; the cast throws if that context is of
        /// another type. The final as-cast leaves the property null, and its handler detached, when
        /// the DataContext is not a SpreadsheetPreviewViewModel.
        /// </summary>
        internal void UpdateSpreadsheetPreviewViewModel()
        {
            if (_workbookView.DataContext is null)
            {
                var mainWindowViewModel = (MainWindowViewModel)(ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>().MainWindowServiceProvider.DataContext);
                _workbookView.DataContext = new SpreadsheetPreviewViewModel(mainWindowViewModel);
            }

            _spreadsheetPreviewViewModel = _workbookView.DataContext as SpreadsheetPreviewViewModel;
        }

        /// <summary>
        /// Both null checks are evaluated because of the non-short-circuit operator; either null
        /// throws ArgumentNullException without a parameter name. The FormulaConstancy scope lasts
        /// for the whole calculation and is disposed even when it throws.
        /// </summary>
        public List<IProblem> CalculateModel(IProject diag, ISchematicReportHandler handler,
                                             ContentsPageHandler contentsPageHandler, ModelMakerOptions pOptions,
                                             ref List<string> varsWithConstantsToIgnore, Boolean warnAboutEmbeddedConstants)
        {
            if (diag is null | pOptions is null)
            {
                throw new ArgumentNullException();
            }

            using (FormulaConstancy.Use(FormulaConstancy.InUseOrWorkOut(diag)))
            {
                return calculateModel(diag, handler, contentsPageHandler, pOptions, ref varsWithConstantsToIgnore, warnAboutEmbeddedConstants);
            }
        }

        /// <summary>
        /// Runs the full build as seven progress steps and returns the problems found; an empty
        /// list means the preview was rebuilt. Inside the try, the finally block removes the
        /// duplicate report nodes and closes the wait form on every exit, including each early
        /// return and each handled exception.
        /// </summary>
        private List<IProblem> calculateModel(IProject diag, ISchematicReportHandler handler,
                                             ContentsPageHandler contentsPageHandler, ModelMakerOptions pOptions,
                                             ref List<string> varsWithConstantsToIgnore, Boolean warnAboutEmbeddedConstants)
        
        {
            // The project needs its formula inserter before the parser is created and run.
            diag.SingleFormulaInserter = new SingleFASTFormulaInserter();

            IModelParser parser;

            // Captured before the view's workbook is replaced, so displaySelectedOrTopLeftCells
            // can reselect this cell on the sheet of the same name in the new book.
            IRange activeCell = _workbookView?.ActiveCell;

            _project = diag;
            var myConverter = new NativeModelConverter(_xlApp);
            var returnProblems = new List<IProblem>();

            // Show the wait form with the number of steps
            WaitForm.ShowWaitForm("Starting model creation...", 0, 7, showCancel: false);
            // tasks::
            // 1: Checking for changes in the preview.
            // 2: Checking for problems in Openbox model.
            // 3: checking for embedded constants.
            // 4: Checking for problems with arrays
            // 5: Reading the results from the analyser
            // 6: Creating the spreadsheet
            // 7: Tidying up.

            pOptions.SourceModelFormat = SourceModelFormat.ModelMaker;
            // The output file name is derived from the project's file path and the chosen save
            // format.
            pOptions.OutputFileName = FileNames.GetValidFileName(diag.FilePath, pOptions.SaveFormat);

            parser = new NativeParser(diag);

            if (!parser.IsSourceFileValid)
            {
                // didn't even start parser
                var problem = new Problem(Severity.RegularError, "General", "Does not appear to be a valid OpenBox file");
                returnProblems.Add(problem);
                return returnProblems;
            }

            diag.Parser = parser;

            if (WaitForm.CancellationRequested) { WaitForm.CloseWaitForm(); returnProblems.Add(new Problem(Severity.RegularError, "General", "You pressed cancel")); return returnProblems; }

            // Read in the preview changes array, but don't update the Openbox model
            WaitForm.SetProgressValueAndMessage(1, "Checking for changes to inputs in preview...");
            // Preview edits are pushed into the project first so the parse below sees them.
            _changedCells.UpdateOpenBoxFromPreview(diag, handler);

            // need to remove them before parsing in case new problems to fix.
            ExcelMaker.RemoveDuplicateReportNodes(diag);
            // Duplicate report nodes are added for all report timelines only for the duration of
            // the build; the finally block removes them again.
            ExcelMaker.AddDuplicateReportNodes(diag, ModelMakerOptions.Instance.AllReportTimelines);

            try
            {
                if (WaitForm.CancellationRequested) { returnProblems.Add(new Problem(Severity.RegularError, "General", "You pressed cancel")); return returnProblems; }
                WaitForm.SetProgressValueAndMessage(2, "Analysing the Openbox formulas...");

                if (parser.ParseFile(false))
                {
                    // needs revalidation
                    returnProblems.Add(new Problem(Severity.RegularError, "General", "You need to re-validate the model."));
                    return returnProblems;
                }

                // Dimensions found by the parser are copied onto the project's equation nodes
                // before the source model check.
                setDimensionsInProject(diag, parser);
                if (parser.SourceModel is null)
                {
                    // failed in analyser before really even started
                    ExcelMaker.RemoveDuplicateReportNodes(diag);
                    var problem = new Problem(Severity.RegularError, "General", "Does not appear to be a valid OpenBox file");
                    return new List<IProblem> { problem };
                }

                // Parse errors are added before the error check so the caller receives them when
                // the build stops here.
                returnProblems.AddRange(parser.ParseErrors);
                if (parser.HadErrorsDuringParsing)
                {
                    ExcelMaker.RemoveDuplicateReportNodes(diag);
                    return returnProblems;
                }

                // The embedded-constant check runs only when the caller asks for it and alerts are
                // not suppressed; varsWithConstantsToIgnore is passed through by reference.
                if (warnAboutEmbeddedConstants)
                {
                    if (UIGlobals.SuppressAlerts == false)
                    {
                        // check for embedded constants
                        if (WaitForm.CancellationRequested) { WaitForm.CloseWaitForm(); returnProblems.Add(new Problem(Severity.RegularError, "General", "You pressed cancel")); return returnProblems; }
                        WaitForm.SetProgressValueAndMessage(3, "Checking for embedded constants...");

                        var embeddedConstantProblems = DiagramValidator.embeddedConstantProblems(parser.FormulasWithConstants, varsWithConstantsToIgnore, diag);
                        if (embeddedConstantProblems is not null && embeddedConstantProblems.Any())
                        {
                            returnProblems.AddRange(embeddedConstantProblems);
                        }
                    }
                }

                if (WaitForm.CancellationRequested) { WaitForm.CloseWaitForm(); returnProblems.Add(new Problem(Severity.RegularError, "General", "You pressed cancel")); return returnProblems; }
                WaitForm.SetProgressValueAndMessage(4, "Checking for problems with arrays...");

                SourceModelVariables invalidSubscriptVariables = parser.InvalidSubscriptFormulas;
                if (invalidSubscriptVariables is not null && invalidSubscriptVariables.Any())
                {
                    foreach (ISourceModelVariable var in invalidSubscriptVariables.Values)
                    {
                        returnProblems.Add(new Problem(Severity.RegularError, var.Name, "Array formula is not valid"));
                    }
                }

                // Stops when any collected problem has a Severity value lower than Warning;
                // problems at Warning or above let the build continue and are returned with the
                // result.
                if (returnProblems.Any(p => p.Severity < Severity.Warning))
                {
                    return returnProblems;
                }

                if (WaitForm.CancellationRequested) { WaitForm.CloseWaitForm(); returnProblems.Add(new Problem(Severity.RegularError, "General", "You pressed cancel")); return returnProblems; }
                WaitForm.SetProgressValueAndMessage(5, "Reading the results from the analyser...");

                // Dimensions must read correctly before TimePeriods and FunctionTree are taken
                // from the converter.
                var dimensionsOk = myConverter.ReadFunctionsDimensionsOK(parser);
                if (!dimensionsOk)
                {
                    WaitForm.CloseWaitForm();
                    returnProblems.Add(new Problem(Severity.RegularError, "General", "Could not read functions dimensions for model"));
                    return returnProblems;
                }

                _myTimeLines = myConverter.TimePeriods;
                // Kept for CalculateScenarios, which needs the full function tree rather than the
                // displayed results.
                _functionTree = myConverter.FunctionTree;

                if (!UIGlobals.SuppressAlerts)
                {
                    // check for constants on reports
                    if (WaitForm.CancellationRequested) { WaitForm.CloseWaitForm(); returnProblems.Add(new Problem(Severity.RegularError, "General", "You pressed cancel")); return returnProblems; }
                    WaitForm.SetProgressValueAndMessage(4, "Checking for constants on reports...");
                    // Only the first constant report line is named in the alert, however many are
                    // found.
                    var constantReportLines = getConstantReportLines(myConverter.FunctionTree);
                    if (constantReportLines.Any())
                    {
                        WaitForm.SetWaitFormVisible(false);
                        Messaging.ShowAlertAllowHideAlways(UserMessageType.ConstantsOnReport, constantReportLines.First().Name, diag);
                        WaitForm.SetWaitFormVisible(true);
                    }
                }

                // now copy the contents to our file
                if (WaitForm.CancellationRequested) { WaitForm.CloseWaitForm(); returnProblems.Add(new Problem(Severity.RegularError, "General", "You pressed cancel")); return returnProblems; }
                WaitForm.SetProgressValueAndMessage(6, "Creating the spreadsheet...");

                // Builds the spreadsheet and returns the displayed variables; header names come
                // from the template book and the time compression variables from the parser.
                _latestResults = myConverter.GetResultsOnly(pOptions, diag, contentsPageHandler, ExcelMaker.GetHeaderNames(pOptions.TemplateBook, diag), parser.TimeCompressionFactorVariables);
                LatestReportSheets = myConverter.LatestReportSheets;
                IWorkbook activeWorkbook = _workbookView.ActiveWorkbook;

                WaitForm.SetProgressValueAndMessage(7, "Tidying up...");
                // The circular check runs on the workbook the view held before the culture
                // conversion below replaces it.
                if (parser.ModelAppearsToBeCircular)
                {
                    warnUserIfSpreadsheetSeemsToBeCircular(activeWorkbook, _latestResults);
                }

                // Replaces the view's workbook with a culture-converted copy and repoints the
                // location names and variables at it; the results above still refer to the old
                // book until this runs.
                changeToCorrectCulture(_workbookView, myConverter);

                Telemetry.SubmitLog("Latest results shown");
                // Restores the selection captured at the start, or moves each unprotected sheet to
                // its first usable cell.
                displaySelectedOrTopLeftCells(activeCell, _workbookView);
                Telemetry.SubmitLog("Displayed top left cells");
                return returnProblems;
            }
            catch (CalmetoSheetTooBigException ex)
            {
                Messaging.ShowAlert(ex.Message, MsgBoxStyle.Critical);
                returnProblems.Add(new Problem(Severity.RegularError, "General", ex.Message));
                return returnProblems;
            }
            catch (CalmetoReportException ex)
            {
                // Report exceptions are not shown to the user; the problem is located by the
                // exception's location name and the exception is logged.
                returnProblems.Add(new Problem(Severity.RegularError, ex.LocationName, ex.Message));
                Telemetry.ReportException(ex);
                return returnProblems;
            }
            catch (CalmetoFormulaException ex)
            {
                // Without a problem variable only the message is available, so the problem
                // location is "unknown".
                if (ex.ProblemVar is null)
                {
                    Messaging.ShowAlert(ex.Message);
                    returnProblems.Add(new Problem(Severity.RegularError, "unknown", ex.Message));
                    Telemetry.ReportException(ex);
                }
                else
                {
                    Messaging.ShowAlert("There was a problem with '" + ex.ProblemVar.Name + "'. Its formula could not be processed." + "\r\n\r\n" + "The formula is '" + ex.ProblemVar.SourceFormula + "'");
                    returnProblems.Add(new Problem(Severity.RegularError, ex.ProblemVar.Name, "Its formula " + ex.ProblemVar.SourceFormula + " could not be processed."));
                    Telemetry.ReportException(ex);
                }

                return returnProblems;
            }
            catch (CalmetoTableException ex)
            {
                // The problem is located at the table named by the exception's Where.
                Messaging.ShowAlert(ex.Message);
                returnProblems.Add(new Problem(Severity.RegularError, ex.Where.Name, ex.Message));
                return returnProblems;
            }

            finally
            {
                Telemetry.SubmitLog("Removing duplicate nodes");
                ExcelMaker.RemoveDuplicateReportNodes(diag);
                Telemetry.SubmitLog("Closing form");
                WaitForm.CloseWaitForm();
                Telemetry.SubmitLog("Closed form");
            }
        }

        /// <summary>
        /// Shows an alert with the text returned by CircularInSpreadsheet; an empty or null text
        /// means nothing was found and nothing is shown.
        /// </summary>
        private static void warnUserIfSpreadsheetSeemsToBeCircular(IWorkbook activeWorkbook, SourceModelVariables latestResults)
        {
            var checker = new CircularInSpreadsheet(activeWorkbook, latestResults);
            var result = checker.WhereCircularInSpreadsheet();
            if (!string.IsNullOrEmpty(result))
            {
                Messaging.ShowAlertWithButton(result, MsgBoxStyle.Exclamation);
            }
        }

        /// <summary>
        /// Order matters: the hidden location names' addresses are captured from the converter's
        /// book before conversion, then rewritten in the converted book with the new book name,
        /// then the variables' locations are pointed at the new book. Example: "[Book1]Sheet1!$B$4"
        /// becomes "[Book2]Sheet1!$B$4".
        /// </summary>
        private static void changeToCorrectCulture(WorkbookView workbookView, NativeModelConverter myConverter)
        {
            SourceModelVariables varValues = myConverter.FunctionTree;
            Dictionary<string, string> oldAddresses = getRefersToRangeAddresses(myConverter.Spreadsheet);
            workbookView.ActiveWorkbook = ConvertToRightCulture(myConverter.Spreadsheet);
            updateAllNamesToPointToNewBook(workbookView.ActiveWorkbook, "[" + myConverter.Spreadsheet.Name + "]", oldAddresses);
            varValues.UpdateLocations(workbookView.ActiveWorkbook);
            Telemetry.SubmitLog("Converted to right culture");
        }

        /// <summary>
        /// Keys are name texts, values are absolute A1 addresses that include the workbook name;
        /// only names passing isOBXSpreadsheetLocationName are collected.
        /// </summary>
        private static Dictionary<string, string> getRefersToRangeAddresses(IWorkbook workbook)
        {
            var names = new Dictionary<string, string>();
            foreach (IName item in workbook.Names)
            {
                if (isOBXSpreadsheetLocationName(item))
                {
                    names.Add(item.Name, item.RefersToRange.GetAddress(true, true, ReferenceStyle.A1, true));
                }
            }

            return names;
        }

        private static bool isOBXSpreadsheetLocationName(IName item)
        {
            // A location name is hidden, refers to a range and starts with nameStart; the prefix
            // test is case-sensitive.
            return !item.Visible && item.RefersToRange is not null && item.Name.StartsWith(nameStart);
        }

        /// <summary>
        /// Every matching name in the new book must have been captured from the old book, otherwise
        /// the dictionary lookup throws KeyNotFoundException. The stored address is turned back
        /// into a formula by prefixing "= ".
        /// </summary>
        private static void updateAllNamesToPointToNewBook(IWorkbook newBook, string oldBookName, Dictionary<string, string> oldRefersTo)
        {
            string newBookName = "[" + newBook.Name + "]";
            foreach (IName item in newBook.Names)
            {
                if (isOBXSpreadsheetLocationName(item))
                {
                    item.RefersTo = "= " + updateNameToPointToNewWorkbook(oldRefersTo[item.Name], oldBookName, newBookName);
                }
            }
        }

        private static string updateNameToPointToNewWorkbook(string oldRefersTo, string oldBookName, string newBookName)
        {
            // Plain text replacement of every occurrence of the bracketed old book name.
            return oldRefersTo.Replace(oldBookName, newBookName);
        }

        /// <summary>
        /// Collects report-line variables whose values are constant; an empty result means no alert
        /// is shown.
        /// </summary>
        private static List<ISourceModelVariable> getConstantReportLines(SourceModelVariables functionTree)
        {
            var returnList = new List<ISourceModelVariable>();
            foreach (var entry in functionTree)
            {
                if (entry.Key.IsReportLine)
                {
                    if (entry.Value.IsConstant)
                    {
                        returnList.Add(entry.Value);
                    }
                }
            }

            return returnList;
        }

        /// <summary>
        /// Round-trips the book through an Open XML stream into a new workbook set from the
        /// custom-function factory, so the returned book lives in a different set from its source.
        /// The new set is locked while opening and released in finally.
        /// </summary>
        private static IWorkbook ConvertToRightCulture(IWorkbook bookInvariantCulture)
        {
            IWorkbookSet workbookSet = WorkbookSetWithCustomFunctions.WorkBookSetFactory();
            workbookSet.GetLock();
            try
            {
                Stream theStream = bookInvariantCulture.SaveToStream(FileFormat.OpenXMLWorkbook);
                return workbookSet.Workbooks.OpenFromStream(theStream);
            }
            finally
            {
                workbookSet?.ReleaseLock();
            }
        }

        /// <summary>
        /// Only functions that are neither inputs nor placeholders and have an equation node of the
        /// same name get their Dimensions copied; others are left unchanged.
        /// </summary>
        private static void setDimensionsInProject(IProject diag, IModelParser myparser)
        {
            foreach (var entry in myparser.Functions)
            {
                if (!entry.Value.IsInput && !entry.Value.IsPlaceholder)
                {
                    IEquationNode parser = diag.FindEqnNodeByName(entry.Key.VariableName);
                    if (parser is not null)
                    {
                        var t = entry.Value;
                        parser.Dimensions = t.Dimensions;
                    }
                }
            }
        }

        /// <summary>
        /// Protected sheets are skipped. On the sheet whose name matches the remembered cell, that
        /// cell is reselected, the sheet activated and the last pane scrolled to it. Other sheets
        /// with four frozen panes select the first unfrozen cell: with SplitRows 3 and SplitColumns
        /// 2 that is C4. Remaining sheets select A1. Panes are scrolled only when no cell was
        /// remembered.
        /// </summary>
        private void displaySelectedOrTopLeftCells(Range activeCell, WorkbookView view)
        {
            // go through sheets under view.workbook
            // if there are frozen panes, set the first unfrozen cell to active
            // else, move active cell to the A1 of the currently active sheet.

            foreach (IWorksheet sheet in view.ActiveWorkbook.Worksheets)
            {
                if (sheet.ProtectContents == false)
                {
                    IWorksheetWindowInfo window = sheet.WindowInfo;
                    if (activeCell is not null && sheet.Name == activeCell.Worksheet.Name)
                    {
                        activeCell.Select();
                        _workbookView.ActiveSheet = sheet;
                        window.Panes[window.Panes.Count - 1].ScrollColumn = activeCell.Column;
                        window.Panes[window.Panes.Count - 1].ScrollRow = activeCell.Row;
                    }
                    else
                    {
                        if (window.FreezePanes && window.Panes.Count == 4)
                        {
                            if (activeCell is null || sheet.Name != activeCell.Worksheet.Name)
                            {
                                sheet.Cells[window.SplitRows, window.SplitColumns].Select();
                                if (activeCell is null)
                                {
                                    window.Panes[3].ScrollColumn = window.SplitColumns;
                                    window.Panes[3].ScrollRow = window.SplitRows;
                                }
                            }
                        }
                        else
                        {
                            sheet.Range["A1"].Select();
                            if (activeCell is null)
                            {
                                sheet.WindowInfo.Panes[0].ScrollColumn = 0;
                                sheet.WindowInfo.Panes[0].ScrollRow = 0;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Must be set before the scenario overload of ValuesOfFunction is called, which indexes it
        /// directly.
        /// </summary>
        internal ResultsOfModels SavedResults { get; set; }

        /// <summary>
        /// Returns null when there are no results, the name is unknown or the variable has no
        /// spreadsheet location. TimeAxis.Main is replaced by the variable's own main axis before
        /// the values are read.
        /// </summary>
        public IModelResultsOneVariable ValuesOfFunction(string funcName, int noOfPeriods, TimeAxis axis)
        {
            if (_latestResults is null)
            {
                return null;
            }

            if (!_latestResults.ContainsVariableOfName(funcName))
            {
                return null;
            }
            ISourceModelVariable fnOfInterest = _latestResults.KeyAndVarByNameAndElements(funcName, null).Value;
            if (fnOfInterest.GetWhereInExcel(null) is null)
            {
                return null; // some variables in tables aren't shown in the spreadsheet, so we don't want those
            }

            if (axis == TimeAxis.Main)
            {
                axis = fnOfInterest.MainAxis;
            }
            return resultForOneVar(fnOfInterest, noOfPeriods, axis);
        }

        /// <summary>
        /// Looks the variable up in the saved results of one scenario; an unknown scenario or
        /// variable gives null.
        /// </summary>
        public IModelResultsOneVariable ValuesOfFunction(string scenarioName, string funcName)
        {
            if (SavedResults.ContainsKey(scenarioName))
            {
                IResultsOfOneModel results = SavedResults[scenarioName];
                if (results.ContainsKey(funcName))
                {
                    return results[funcName];
                }
                else
                {
                    return null;
                }
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Constants give one value per element combination; other variables give noOfPeriods
        /// values read rightwards from their first cell. Balances read from their closing location.
        /// Any non-numeric cell becomes 0, and a variable without dimensions is stored under an
        /// empty MMElements key.
        /// </summary>
        private IModelResultsOneVariable resultForOneVar(ISourceModelVariable fnOfInterest, int noOfPeriods, TimeAxis axis)
        {
            var returnResults = new ModelResultsOneVariable(fnOfInterest.IsConstant);

            IModelResultOneElementCombination results;
            object resultString;
            if (fnOfInterest.IsConstant)
            {
                if (fnOfInterest.HasDimensions)
                {
                    foreach (MMElements elems in fnOfInterest.ElementCombinations())
                    {
                        if (fnOfInterest.IsBalance)
                        {
                            resultString = fnOfInterest.GetWhereClosingInExcel(elems, true, axis).Value;
                        }
                        else
                        {
                            resultString = fnOfInterest.GetWhereInExcel(elems, true, axis).Value;
                        }

                        if (Information.IsNumeric(resultString))
                        {
                            results = new ModelResultOneElementCombination(Conversions.ToDouble(resultString));
                        }
                        else
                        {
                            results = new ModelResultOneElementCombination(0d);
                        }
                        returnResults.Add(elems, results);
                    }
                }
                else
                {
                    resultString = fnOfInterest.GetWhereInExcel(null, true, axis).Value;
                    if (Information.IsNumeric(resultString))
                    {
                        results = new ModelResultOneElementCombination(Conversions.ToDouble(resultString));
                    }
                    else
                    {
                        results = new ModelResultOneElementCombination(0d);
                    }
                    returnResults.Add(new MMElements(), results);
                }
            }
            else if (fnOfInterest.HasDimensions)
            {
                foreach (MMElements elems in fnOfInterest.ElementCombinations())
                {
                    if (fnOfInterest.IsBalance)
                    {
                        results = new ModelResultOneElementCombination(getArrayOfValues(fnOfInterest.GetWhereClosingInExcel(elems, true, axis), noOfPeriods));
                    }
                    else
                    {
                        results = new ModelResultOneElementCombination(getArrayOfValues(fnOfInterest.GetWhereInExcel(elems, true, axis), noOfPeriods));
                    }
                    returnResults.Add(elems, results);
                }
            }
            else
            {
                results = new ModelResultOneElementCombination(getArrayOfValues(fnOfInterest.GetWhereInExcel(null, true, axis), noOfPeriods));
                returnResults.Add(new MMElements(), results);
            }

            return returnResults;
        }

        /// <summary>
        /// Counts from firstCell to the end of its filled run to the right; first cell in column 3
        /// and EndRight in column 14 gives 12 values.
        /// </summary>
        private double[] getArrayOfValues(Range firstCell)
        {
            Range lastCell = firstCell.EndRight;
            return getArrayOfValues(firstCell, lastCell.Column - firstCell.Column + 1);
        }

        /// <summary>
        /// Zero values means read the whole filled run via the overload above; a negative count
        /// reads nothing and returns an empty array.
        /// </summary>
        private double[] getArrayOfValues(Range firstCell, int noOfVals)
        {
            var returnValues = new List<double>();
            if (noOfVals == 0)
            {
                return getArrayOfValues(firstCell);
            }
            object val;
            for (int i = 0, loopTo = noOfVals - 1; i <= loopTo; i++)
            {
                val = firstCell.Offset(0, i).Value;
                if (Information.IsNumeric(val))
                {
                    returnValues.Add(Conversions.ToDouble(val));
                }
                else
                {
                    returnValues.Add(0d);
                }
            }

            return returnValues.ToArray();
        }

        /// <summary>
        /// Close with CloseSideCopy afterwards - this is a book that is a copy of the in-memory page, so any changes will not be reflected into the openbox model at all
        /// </summary>
        public IWorkbook SideCopyOfResultsBook()
        {
            // Returns null before any calculation. The current book is written to memory in the
            // Excel8 format and reopened in a newly created workbook set, which CloseSideCopy
            // disposes.
            if (_latestResults is null)
            {
                return null;
            }
            IWorkbook currentBook = _workbookView.ActiveWorkbook;

            using (MemoryStream ms = new MemoryStream())
            {
                currentBook.SaveToStream(ms, FileFormat.Excel8);
                ms.Position = 0;
                return SpreadsheetGear.Factory.GetWorkbookSet().Workbooks.OpenFromStream(ms);
            }
        }

        /// <summary>
        /// Clears IsModified so closing does not save, then disposes the whole workbook set; pass
        /// only books returned by SideCopyOfResultsBook, never the view's own book.
        /// </summary>
        public void CloseSideCopy(IWorkbook sideCopy)
        {
            // close without saving
            if (sideCopy is not null)
            {
                var theBookSet = sideCopy.WorkbookSet;
                sideCopy.IsModified = false;
                sideCopy.Close();
                theBookSet.Dispose();
            }
        }

        /// <summary>
        /// Returns without action when there are no results, either node is null or lacks a group
        /// or ultimate parent group, or either node has no result.
        /// </summary>
        public void HighlightVariable(IEquationNode nodeInCentre, IEquationNode varToHighlight)
        {
            if (_latestResults is null)
            {
                return;
            }

            if (nodeInCentre is null | varToHighlight is null)
            {
                return;
            }

            if (nodeInCentre.Group is null | nodeInCentre.UltimateParentGroup is null)
            {
                return;
            }

            if (varToHighlight.Group is null | varToHighlight.UltimateParentGroup is null)
            {
                return;
            }

            // Both lookup keys below use varToHighlight's time axis; the centre node's axis is
            // read only so a failing read also ends the method.
            TimeAxis checkTime;
            try
            {
                checkTime = varToHighlight.TimeAxis;
                TimeAxis nodeTime = nodeInCentre.TimeAxis;
            }
            catch (NullReferenceException ex)
            {
                return;
            }
            catch (Exception ex)
            {
                Telemetry.ReportException(ex);
                return;
            }

            var keyVarToHighlight = new VariableNameAndType(varToHighlight.Name, false, checkTime);
            var keyNodeInCentre = new VariableNameAndType(nodeInCentre.Name, false, checkTime);
            if (!_latestResults.ContainsKey(keyVarToHighlight) || !_latestResults.ContainsKey(keyNodeInCentre))
            {
                return;
            }
            // get key for varname & axis of varToHiglight
            // the range to highlight is one of:
            // 1) varToHighlight's block on the sheet if this is the varToHighlight
            // 2) varToHighlight's value in nodeInCentre's block if it's a precedent
            ISourceModelVariable checkVar = _latestResults.Item(keyVarToHighlight);
            ISourceModelVariable nodeInCentreResults = _latestResults.Item(keyNodeInCentre);

            // When both nodes are the same, the centre node's own block is highlighted; when
            // varToHighlight is a precedent, its local copy inside the centre node's used
            // functions is used; otherwise its own result stays in place.
            if ((varToHighlight.Name??"") == (nodeInCentreResults.Name??""))
            {
                checkVar = nodeInCentreResults;
            }
            else if (nodeInCentreResults.HasPrecedentsOtherThanTime && nodeInCentreResults.UsedFunctionsLocal.ContainsKey(new VariableNameAndType(varToHighlight.Name, false, TimeAxis.None)))
            {
                checkVar = nodeInCentreResults.UsedFunctionsLocal.Item(new VariableNameAndType(varToHighlight.Name, false, TimeAxis.None));
            }
            // The highlight is applied only if the centre node's block could be shown, which also
            // moves the view to it.
            if (DisplayVariable(nodeInCentre))
            {
                applyHighlight(checkVar.GetWhereInExcel(null, false, checkVar.MainAxis));
            }
        }

        /// <summary>
        /// With a colour set the range is filled; otherwise the entire rows of the range are
        /// selected with the range itself as the active part.
        /// </summary>
        private void applyHighlight(Range rngToHighlight)
        {
            if (_highlightColorSet)
            {
                rngToHighlight.Interior.Color = HighlightColor;
            }
            else
            {
                _workbookView.ActiveWorkbook.ActiveWorksheet.WindowInfo.SetSelection(rngToHighlight.EntireRow, rngToHighlight);
            }
        }

        public Boolean HasResults
        {
            get
            {
                return _latestResults is not null;
            }
        }

        /// <summary>
        /// If True, any edits get flagged as changes to inputs. Typically False while SpreadsheetPreview is initialized
        /// </summary>
        public Boolean TrackChanges { get; set; }
        public IResultsOfModels ScenariosWithResults { get; set; }

        /// <summary>
        /// Function tree from the last calculation, read only by CalculateScenarios.
        /// </summary>
        private SourceModelVariables _functionTree;

        /// <summary>
        /// Calculates the named scenarios of the model on a copy of the preview workbook (null
        /// before a preview is built).
        /// </summary>
        internal IResultsOfModels CalculateScenarios(List<string> scenarioNames)
        {
            IWorkbook book = _workbookView?.ActiveWorkbook;
            if (book == null || _functionTree == null || _project == null) { return null; }
            var run = new RunSpreadsheetInBackGround(book, _functionTree.Values);
            var task = run.CalculateResults(new List<int>(), scenarioNames.Select(n => _project.ScenariosInModel.IndexOf(n)).Where(i => i >= 0).ToList(),
                _project.CasesInModel, _project.ScenariosInModel, _project.NumberOfPeriods(TimeAxis.Primary));
            task.Start();
            return task.Result;
        }

        /// <summary>displays varToDisplay on the block highlight</summary>
        internal Boolean DisplayVariable(IEquationNode varToDisplay)
        {
            if (_inShowLoop)
                return false;

            if (_latestResults is null)
                return false;

            ISourceModelVariable fnOfInterest = null;
            try
            {
                fnOfInterest = _latestResults.Item(new VariableNameAndType(varToDisplay.Name, false, varToDisplay.TimeAxis));
            }
            catch (KeyNotFoundException ex)
            {
                try
                {
                    fnOfInterest = _latestResults.Item(new VariableNameAndType(varToDisplay.Name, false, TimeAxis.Secondary));
                }
                catch (Exception ex1)
                {
                }
            }

            if (fnOfInterest is null) // shouldn't happen!
            {
                return false;
            }

            // A null block address fails inside the next try and also gives false.
            Range firstCell = GetAddressOfVariableMainBlock(varToDisplay);
            try
            {
                _workbookView.ActiveWorkbook.Worksheets[firstCell.Worksheet.Name].Select();
            }
            catch (Exception ex)
            {
                return false;
            }

            var windowInfo = _workbookView.ActiveWorkbook.ActiveWorksheet.WindowInfo;
            windowInfo.ScrollColumn = 0;

            // A block starting on row 10 scrolls to row 9; a block on row 0 stays at row 0.
            int currRow = firstCell.Row;
            if (currRow == 0)
            {
                windowInfo.ScrollRow = 0;
            }
            else
            {
                windowInfo.ScrollRow = currRow - 1;
            }

            Range actionRng = fnOfInterest.GetWhereInExcel(null, true, fnOfInterest.MainAxis);
            if (actionRng is null)
            {
                return false;
            }
            windowInfo.SetSelection(actionRng.EntireRow, actionRng.Cells[0,0]);
            return true;
        }

        /// <summary>
        /// Shorthand for the whole block, using the closing location for balances and no element
        /// combination.
        /// </summary>
        public Range GetAddressOfVariableMainBlock(IEquationNode pVartoDisplay)
            => GetAddressOfVariableMainBlock(pVartoDisplay, entireBlock: true, openingForBalance: false, elems: null);

        /// <summary>
        /// The variable is looked up under its top group's time axis, then Secondary, then None;
        /// none found gives null. Balances use the opening or closing location as asked. With
        /// entireBlock false only the variable's range is returned; otherwise the block grows
        /// upward to the earliest first row of any precedent, so a variable on row 20 with
        /// precedents on rows 12 and 16 gives entire rows 12 to 20.
        /// </summary>
        public Range GetAddressOfVariableMainBlock(IEquationNode pVarToDisplay, Boolean entireBlock, Boolean openingForBalance, MMElements elems)
        {
            ISourceModelVariable fnOfInterest;
            IGroupNode tpGroup = pVarToDisplay.UltimateParentGroup;

            if (tpGroup is null)
            {
                return null;
            }
            var keyToUse = new VariableNameAndType(pVarToDisplay.Name, false, tpGroup.TimeAxis);
            Int32 firstRow, currRow = 0, lastRow;

            if (_latestResults is null)
            {
                return null;
            }

            IWorksheet whichSheet;
            TimeAxis findPrecedentsAxis;

            if (_latestResults.ContainsKey(keyToUse))
            {
                fnOfInterest = _latestResults.Item(keyToUse);
                findPrecedentsAxis = fnOfInterest.MainAxis;
            }
            else
            {
                keyToUse = new VariableNameAndType(pVarToDisplay.Name, false, TimeAxis.Secondary);
                if (_latestResults.ContainsKey(keyToUse))
                {
                    fnOfInterest = _latestResults.Item(keyToUse);
                    findPrecedentsAxis = TimeAxis.Secondary;
                }
                else // otherwise a TimeNA variable, or a redundant variable in the Openbox model that doesn't appear to have a block on the spreadsheet preview sheet
                {
                    keyToUse = new VariableNameAndType(pVarToDisplay.Name, false, TimeAxis.None);
                    if (_latestResults.ContainsKey(keyToUse))
                    {
                        fnOfInterest = _latestResults.Item(keyToUse);
                        findPrecedentsAxis = TimeAxis.None;
                    }
                    else
                    {
                        return null;
                    }
                }
            }

            Range rngOfBlockHighlight;
            if (fnOfInterest.IsBalance)
            {
                if (openingForBalance)
                {
                    rngOfBlockHighlight = fnOfInterest.GetWhereInExcel(elems);
                }
                else
                {
                    rngOfBlockHighlight = fnOfInterest.GetWhereClosingInExcel(elems, true);
                }
            }
            else
            {
                rngOfBlockHighlight = fnOfInterest.GetWhereInExcel(elems);
            }

            if (rngOfBlockHighlight is null)
            {
                return null;
            }
            else if (!entireBlock)
            {
                return rngOfBlockHighlight;
            }

            firstRow = rngOfBlockHighlight.Row;
            whichSheet = rngOfBlockHighlight.Worksheet;
            lastRow = firstRow;

            // Precedent rows below the variable do not extend the block, since lastRow stays at
            // the variable's row.
            if (fnOfInterest.HasPrecedentsOtherThanTime)
            {
                foreach (ISourceModelVariable precedentFn in fnOfInterest.UsedFunctions.Values)
                {
                    try
                    {
                        currRow = precedentFn.FirstRowInExcel(findPrecedentsAxis);
                    }
                    catch (Exception ex)
                    {
                    }

                    if (currRow < firstRow)
                    {
                        firstRow = currRow;
                    }
                }
            }

            return whichSheet.Cells[firstRow, 0, lastRow, 0].EntireRow; // the whole row gets highlighted
        }

        /// <summary>
        /// Throws InvalidOperationException when the workbook has no visible sheet.
        /// </summary>
        internal void InitialiseDisplay()
        {
            IWorksheet firstShow = firstVisibleSheet(_workbookView.ActiveWorkbook);
            firstShow.Select();
            IRange firstCell = firstShow.Cells[0, 0];
            firstShow.WindowInfo.SetSelection(firstCell, firstCell);
            firstShow.WindowInfo.ScrollColumn = 0;
            firstShow.WindowInfo.ScrollRow = 0;
            firstShow.WindowInfo.GridlineColor = Colors.LightGray;
        }

        /// <summary>
        /// Only sheets marked fully Visible qualify; hidden and very hidden sheets are skipped, in
        /// sheet order.
        /// </summary>
        private IWorksheet firstVisibleSheet(IWorkbook book)
        {
            for (int i = 0, loopTo = book.Worksheets.Count - 1; i <= loopTo; i++)
            {
                if (book.Worksheets[i].Visible == SheetVisibility.Visible)
                {
                    return book.Worksheets[i];
                }
            }

            throw new InvalidOperationException("Preview has no visible sheet");
        }

        private void SpreadsheetPreviewViewModel_PropertyChanged(object sender, PropertyChangedEventArgs args)
        {
            // A Scale of 0.8 becomes a zoom of 80; the conversion rounds to the nearest integer.
            if ((args.PropertyName??"") == (nameof(SpreadsheetPreviewViewModel.Scale)??""))
            {
                ZoomPercent = System.Convert.ToInt32(_spreadsheetPreviewViewModel.Scale * 100d);
            }
        }

        /// <summary>
        /// Ignored while TrackChanges is off and for changes covering whole rows or columns. A
        /// changed cell on the scenario-name row makes the project re-read its case and scenario
        /// names from the workbook; any other cell is recorded as a changed input row unless
        /// already present.
        /// </summary>
        private void _baseView_RangeChanged(object sender, RangeChangedEventArgs e)
        {
            if (!TrackChanges)
            {
                return;
            }

            if (e.Range.IsEntireColumns || e.Range.IsEntireRows)
            {
                return;
            }

            try
            {
                foreach (Range cell in e.Range)
                {
                    if (inScenarioNames(cell))
                    {
                        if (_project is not null)
                        {
                            _project.CasesInModel = _project.ReadCaseNamesFromModel(_workbookView.ActiveWorkbook);
                            _project.ScenariosInModel = _project.ReadScenarioNamesFromModel(_workbookView.ActiveWorkbook);
                        }
                    }
                    else
                    {
                        _changedCells.AddChangedRowIfNotThere(new global::RangeEither(cell));
                    }
                }
            }
            catch (Exception ex)
            {
                Debugger.Break();
            }
        }

        /// <summary>
        /// Detaches the RangeChanged, Calculate and PropertyChanged handlers from the current view
        /// and view model.
        /// </summary>
        private void ReleaseUnmanagedResources()
        {
            WeakEventManager<WorkbookView, RangeChangedEventArgs>.RemoveHandler(__workbookView, "RangeChanged", _baseView_RangeChanged);
            WeakEventManager<WorkbookView, CalculateEventArgs>.RemoveHandler(__workbookView, "Calculate", __workbookView_Calculate);
            WeakEventManager<SpreadsheetPreviewViewModel, PropertyChangedEventArgs>.RemoveHandler(__spreadsheetPreviewViewModel, "PropertyChanged", SpreadsheetPreviewViewModel_PropertyChanged);
        }

        /// <summary>
        /// Handlers are released on both paths; the view and the Excel application are disposed
        /// only when called from Dispose, not from the finalizer.
        /// </summary>
        private void Dispose(bool disposing)
        {
            ReleaseUnmanagedResources();
            if (disposing)
            {
                __workbookView?.Dispose();
                _xlApp?.Dispose();
            }
        }

        public void Dispose()
        {
            // SuppressFinalize stops the finalizer running Dispose(false) again after a full
            // dispose.
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Needs _project, so it works only after a calculation. The variable's own range (closing
        /// location for a balance) is widened rightwards to the end of its filled run, so a start
        /// at C10 with EndRight at N10 gives C10:N10; a missing node or location gives null.
        /// </summary>
        public Range BalanceSheetImbalanceRange()
        {
            IEquationNode pt = _project.FindEqnNodeByName("Balance sheet imbalance", false);
            if (pt is null)
            {
                return null;
            }
            Range rngAll = GetAddressOfVariableMainBlock(pt, false, false, null);
            if (rngAll is null)
            {
                return null;
            }

            Range rngLast = rngAll.EndRight;
            Range returnRange = rngAll.Worksheet.Cells[rngAll.Row, rngAll.Column, rngLast.Row, rngLast.Column];
            return returnRange;
        }
        /// <summary>
        /// Runs only when Dispose was not called, and then only releases the event handlers.
        /// </summary>
        ~MainScreenCalcBlockHandler()
        {
            // Simply call Dispose(False).
            Dispose(false);
        }

        /// <summary>
        /// Prefix identifying the hidden workbook names that hold variable locations, which
        /// changeToCorrectCulture carries over to the converted book.
        /// </summary>
        private static string nameStart = "_obx";
    }
}

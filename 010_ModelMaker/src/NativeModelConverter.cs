/*
 * Turns a parsed model (function tree, time periods, groups and dimensions) into a SpreadsheetGear
 * workbook, and can then open the saved file in Excel through NetOffice to finish it.
 * ReadFunctionsDimensionsOK must run first, because every build reads the FunctionTree,
 * TimePeriods and groups it stores. After that there are three paths. GetResultsOnly builds in
 * memory only. ConvertSourceModelToExcel runs buildWorkbookPhase1 and then formats the file in
 * Excel. BuildWorkbookHeadless is followed by WriteXmlSourceHeadless. Each build replaces the
 * shared _ssBook and _myOptions and refills the header-variable lists through setHeaderVars.
 * writeXMLSource can close _ssBook and set it to null, after which WorkbookIsOpen is false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using SpreadsheetGear;
using NetOffice.ExcelApi;
using ExcelManager;
using Dashboards;
using FenbeRo;
using ModelMaker.Models;

namespace ModelMaker
{
    /// <summary>
    /// Converts the native <see cref="SourceModelVariables"/> tree into a
    /// SpreadsheetGear workbook and, where requested, finishes it in Excel.
    /// </summary>

    internal sealed class NativeModelConverter
    {
        /// <summary>
        /// Threshold compared with formulasInModel in buildWorkbookPhase1. A count of 5,000,001 or
        /// more makes the build ask for confirmation, while exactly 5,000,000 passes silently
        /// because the test is strictly greater.
        /// </summary>
        private const long maxSensibleFormulas = 5000000;
        /// <summary>
        /// Absolute address handed to AddScenarioInputSheets in applyInitialFormatting, and only
        /// when the MultipleInputSheets option is set.
        /// </summary>
        private const string scenarioSelectorCellAddress = "$A$1";

        /// <summary>Sheets emptied during formatting; deleted/hidden at the end.</summary>
        private List<string> _sheetNamesToHideOrDeleteAtEnd;

        /// <summary>Name of the sheets to hide/delete at the end of the build.</summary>
        internal List<string> SheetNamesToDeleteAtEnd => _sheetNamesToHideOrDeleteAtEnd;

        /// <summary>
        /// Set only by ReadFunctionsDimensionsOK. Every build, the formula count and the header
        /// lookups enumerate it, so a build before that call dereferences null.
        /// </summary>
        internal SourceModelVariables FunctionTree { get; private set; }
        /// <summary>
        /// Keyed by time axis. formulasInModel indexes it with each non-constant variable's
        /// MainAxis, so every such axis must have an entry or the lookup throws.
        /// </summary>
        public Dictionary<TimeAxis, TimePeriod> TimePeriods { get; private set; }
        /// <summary>
        /// Taken from the native project's Dimensions when the parser is read.
        /// </summary>
        MMDimensions _myDimensions;
        /// <summary>
        /// Created afresh by each build and shared by almost every helper below. It is set to null
        /// again when writeXMLSource closes the book.
        /// </summary>
        SpreadsheetStructureAdder _ssBook;
        /// <summary>
        /// Excel instance supplied to the constructor. doFinalRecalcAndSave reopens the saved file
        /// in it, and the finalizer clears it.
        /// </summary>
        NetOffice.ExcelApi.Application _xlApp;
        MMGroups _myGroups;
        /// <summary>
        /// Overwritten at the start of GetResultsOnly and of buildWorkbookPhase1. Helpers such as
        /// autoFitColumns and writeXMLSource read whichever options the last build stored.
        /// </summary>
        ModelMakerOptions _myOptions;
        /// <summary>
        /// Primary-axis header variables, matched by name in setHeaderVars and later passed to
        /// AddPointersInHeader.
        /// </summary>
        List<ISourceModelVariable> _primaryHeaderVars;
        /// <summary>
        /// Secondary-axis header variables. They are refilled only when TimePeriods has more than
        /// one axis, otherwise the previous value (initially null) is kept.
        /// </summary>
        List<ISourceModelVariable> _secondaryHeaderVars;
        /// <summary>
        /// Header variable sets per time compression, built by getAllReportHeaders. The
        /// uncompressed primary set is always the first entry.
        /// </summary>
        Dictionary<TimeCompressionFactorPair, IEnumerable<ISourceModelVariable>> _reportHeaderVars;

        /// <summary>
        /// Total number of formulas the model will have on convert.
        /// Unforecasted variables have one value per element combination;
        /// forecasted (non-constant) variables have one per element
        /// combination, per period of that variable's own main axis.
        /// </summary>
        private long formulasInModel
        {
            get
            {
                // Running total as a long, so large element-by-period products for many variables
                // can be summed beyond the int range.
                long count = 0L;
                long entriesForOne = 0L;
                foreach (ISourceModelVariable v in FunctionTree.Values)
                {
                    // Reset for each variable. For example, a non-constant variable with
                    // dimensions of 3 and 4 elements on an axis of 10 periods contributes 3 × 4 ×
                    // 10 = 120. The same variable marked constant contributes 12, and an
                    // undimensioned constant contributes 1.
                    entriesForOne = 1;
                    if (v.HasDimensions)
                    {
                        for (int d = 0, loopTo = v.Dimensions.Count - 1; d <= loopTo; d++)
                        {
                            MMDimension dim = v.Dimensions[d];
                            // A dimension with zero elements makes the product 0, so that variable
                            // adds nothing to the total.
                            entriesForOne *= dim.Elements.Count;
                        }
                    }
                    if (!v.IsConstant)
                        // forecasted: one cross-product set per period of this variable's axis
                        entriesForOne *= TimePeriods[v.MainAxis].NumberOfPeriods;
                    count += entriesForOne;
                }
                return count;
            }
        }

        /// <summary>Reads the function tree, time periods, groups and dimensions
        /// from the parser.</summary>
        public bool ReadFunctionsDimensionsOK(IModelParser pParser)
        {
            // Checked before any field is touched, so a null parser leaves the previous state
            // intact.
            if (pParser == null)
                throw new ArgumentNullException("pParser");
            FunctionTree = pParser.Functions;
            TimePeriods = pParser.TimePeriods();
            _myGroups = pParser.Groups;
            // Direct cast, so a SourceModel that is not a Project throws InvalidCastException
            // after FunctionTree, TimePeriods and groups have already been replaced.
            Project nativeProject = (Project)pParser.SourceModel;
            _myDimensions = nativeProject.Dimensions;
            // Returns only true. Any failure above surfaces as an exception rather than a false
            // result.
            return true;
        }

        /// <summary>
        /// Dereferences _ssBook, so it throws NullReferenceException before a build has run or
        /// after writeXMLSource has released the book.
        /// </summary>
        public IWorkbook Spreadsheet => _ssBook.Workbook.UnderlyingBook;

        /// <summary>Report sheets created during the last conversion; null before any build.</summary>
        internal ReportSheets LatestReportSheets { get; private set; }

        /// <summary>
        /// Builds the workbook in memory, without Excel, and returns the
        /// function tree.
        /// </summary>
        public SourceModelVariables GetResultsOnly(ModelMakerOptions options, IProject project, ContentsPageHandler contentsPageHandler, List<string> headerNames, Dictionary<TimeCompressionFactorPair, ISourceModelVariable> timeCompressionVars)
        {
            _myOptions = options;
            var myReports = project.Reports;
            // The result decides whether the time sheets are hidden near the end and is passed on
            // to InsertFormulas.
            bool hasTimeline = SourceVariablesHelper.ReviewModelForTimeline(FunctionTree);

            // Number of periods for each axis. When AllAxesHaveSameNumber is set we unify: the
            // period count of each axis is set to that of the longest.
            var noOfPeriods = new Dictionary<TimeAxis, int>();
            if (_myOptions.AllAxesHaveSameNumberOfPeriods)
            {
                // Starting at int.MinValue means the first axis always replaces it. When
                // TimePeriods is empty, the second loop adds nothing and noOfPeriods stays empty.
                // With axes of 10 and 4 periods both get 10 here, while the else branch keeps 10
                // and 4.
                int maxNumOfPeriods = int.MinValue;
                foreach (var tp in TimePeriods)
                    if (tp.Value.NumberOfPeriods > maxNumOfPeriods)
                        maxNumOfPeriods = tp.Value.NumberOfPeriods;
                foreach (var tp in TimePeriods)
                    noOfPeriods.Add(tp.Key, maxNumOfPeriods);
            }
            else
            {
                foreach (var tp in TimePeriods)
                    noOfPeriods.Add(tp.Key, tp.Value.NumberOfPeriods);
            }

            // Maps standard time roles to variable names. The PeriodNumber entry is used below to
            // name the dummy copy-paste variables and new constant inputs.
            var timeVarNames = FunctionTree.StandardTimeVariableNames();
            // The Time1 axis's period-number variable goes to the structure adder; without one the build stops here.
            if (!FunctionTree.StandardTimeVariables(TimeAxis.Primary).TryGetValue(StandardNameEnum.PeriodNumber, out var periodNumberVar))
            {
                Messaging.ShowAlert("The model does not have a period number variable. Please add one and try again.");
                Telemetry.SubmitIssue("Could not find the period number", null);
                return null;
            }
            // The boolean argument is false on this in-memory path, whereas buildWorkbookPhase1
            // passes true.
            _ssBook = new SpreadsheetStructureAdder(FunctionTree, _myOptions, noOfPeriods,
                                                            timeVarNames, TimePeriods,
                                                            periodNumberVar, false, project.CasesInModel.Count, project.ScenariosInModel.Count);
            var mySheetCreator = new SheetCreator(_ssBook, _myOptions, _myGroups, myReports, TimePeriods);
            // Gives the project an inserter bound to this new workbook and tree, so it must follow
            // the creation of _ssBook.
            project.SingleFormulaInserter = _ssBook.SingleFormulaInserter(FunctionTree, project.Parser);
            // A null handler means doDashboards has already shown a damaged-installation alert, so
            // the build stops before any sheet is created.
            Dashboards.DashboardHandler DBHandler = doDashboards(project);
            if (DBHandler is null)
                return null;
            // Static override, set before any sheet is created so that every style applied
            // afterwards sees it.
            StyleApplier.FASTFormatOverride = ModelMakerOptions.ApplyFASTNumberFormatsAndColours;
            // Input and calc sheets come before the report sheets, and both must exist before
            // populateScenarioNames and setHeaderVars read the workbook's names and worksheets.
            mySheetCreator.CreateInputAndCalcSheets(noOfPeriods, project.CasesInModel.Count, project.ScenariosInModel.Count);
            LatestReportSheets = mySheetCreator.CreateReportSheets(FunctionTree, ModelMakerOptions.ReportsAtStart);
            populateScenarioNames(_ssBook, _myOptions, project);
            var checkCell = _myOptions.TemplateBook?.MasterCheckCell;
            var alertCell = _myOptions.TemplateBook?.MasterAlertCell;
            // Checked only here, after the sheets exist, so a null list throws after the workbook
            // has been partly built.
            if (headerNames == null)
                throw new ArgumentNullException("headerNames");
            // setHeaderVars walks _ssBook's worksheets to find compressed report sheets, which is
            // why it runs after CreateReportSheets.
            if (!setHeaderVars(headerNames, timeCompressionVars))
            {
                Messaging.ShowAlert("Could not set the headers. Please check the items in the Headers section and try again", MsgBoxStyle.Exclamation);
                return null;
            }
            var formulaInserter = new FormulaInserter(_myGroups, _myOptions, TimePeriods);
            // Dummy check variables are created only when the optimisation block has historic or
            // non-historic parts. dummyCopyPasteVar still returns null if the groups have no
            // optimisation group.
            ISourceModelVariable dummyHistoric = _ssBook.OptimisationBlockHandler(_myGroups).HasHistorics
                ? (ISourceModelVariable)dummyCopyPasteVar(timeVarNames[StandardNameEnum.PeriodNumber], "Historic") : null;
            ISourceModelVariable dummyMain = _ssBook.OptimisationBlockHandler(_myGroups).HasNonHistorics
                ? (ISourceModelVariable)dummyCopyPasteVar(timeVarNames[StandardNameEnum.PeriodNumber], "Main") : null;
            // The lambda lets the inserter create a constant input on demand for each scenario
            // selector name, using the tree's period-number variable name.
            formulaInserter.InsertFormulas(FunctionTree, _ssBook, LatestReportSheets, contentsPageHandler, TimePeriods[TimeAxis.Primary], dummyMain, dummyHistoric, (scenarioSelectorName) => AddNewConstantInput(timeVarNames[StandardNameEnum.PeriodNumber], scenarioSelectorName), _myOptions, timeCompressionVars, _myGroups, noOfPeriods, new TitleAdder(ModelMakerOptions.Instance), hasTimeline);
            // Header pointers need the formulas already in place. allInputsConstant is true when
            // no inputs or placeholders exist at all, because All over an empty sequence is true.
            _ssBook.AddPointersInHeader(_primaryHeaderVars, _secondaryHeaderVars, _reportHeaderVars, allInputsConstant(project));
            if (options.HideGridlines)
                _ssBook.HideGridlines();
            _ssBook.FreezeFrames();
            // Full recalculation and placeholder conversion run before the copy-paste iteration,
            // so the iteration starts from calculated values.
            managePlaceholders();
            doSolvingIterationsIfNeeded(project);
            // The returned names become SheetNamesToDeleteAtEnd, which callers read after the
            // build.
            _sheetNamesToHideOrDeleteAtEnd = _ssBook.Workbook.HideBlankSheets(_ssBook.OptimisationMacroNeeded);
            if (!hasTimeline)
                _ssBook.HideTimeSheets();
            formatChecksAndAlerts(_ssBook, FunctionTree, _myOptions.TemplateBook);
            _ssBook.InsertMasterChecksInHeader(FunctionTree.ItemByName("Checks breached any period"));
            _ssBook.InsertMasterAlertsInHeader(FunctionTree.ItemByName("Alerts breached any period"));
            // Runs last, after every formula and header is in place.
            DBHandler.ProcessDBCells(FunctionTree);
            return FunctionTree;
        }

        /// <summary>
        /// True if every input and placeholder in the project is a constant
        /// (so cell formatting can adapt).
        /// </summary>
        private bool allInputsConstant(IProject project) => project.Nodes.OfType<IEquationNode>()
            .Where(x => x.IsInput || x.IsPlaceholder).All(y => y.IsConstant);

        private void doSolvingIterationsIfNeeded(IProject project)
        {
            // Limit shown to the user in the prompt and passed to the iteration, so both use the
            // same number.
            int maxIterations = ModelMakerOptions.MaxCopyPasteIterations;
            // Iteration happens only when the workbook needs the optimisation macro and the user
            // answers Yes. An "always" or "never" choice may be remembered per project by
            // ShowAlertAllowAlwaysNever.
            if (_ssBook.OptimisationMacroNeeded && Messaging.ShowAlertAllowAlwaysNever(UserMessageType.IterationNeededForPreview, maxIterations.ToString(), project) == MsgBoxResult.Yes)
            {
                // NaN is read as an error value in the copy-paste cells and 0 as convergence. Any
                // other value is the remaining gap, shown to four decimals, so 0.00034 appears as
                // "0.0003".
                double fail_by = _ssBook.IterateCopyPasteIfNeeded(maxIterations, ModelMakerOptions.AllowedTolerance);
                if (double.IsNaN(fail_by))
                    Messaging.ShowAlert("An error value (e.g. #VALUE! or #DIV/0!) appeared during the copy/ paste.");
                else if (fail_by != 0d)
                    Messaging.ShowAlert(UserMessageType.ModelDidNotConverge, maxIterations.ToString(), fail_by.ToString("0.0000"));
            }
        }

        private void managePlaceholders()
        {
            // The workbook-set lock is held across the full rebuild and placeholder conversion and
            // released in finally, so an exception cannot leave it taken.
            var workbookSet = _ssBook.Workbook.WorkbookSet;
            workbookSet.GetLock();
            try
            {
                workbookSet.CalculateFullRebuild();
                if (ModelMakerOptions.ShowPlaceholdersInPlace)
                    _ssBook.Workbook.ConvertToLocalPlaceholders(FunctionTree);
            }
            finally
            {
                workbookSet.ReleaseLock();
            }
            // Placeholder rows on input sheets are cleared only after the lock is released, and
            // only when placeholders are shown in place.
            if (ModelMakerOptions.ShowPlaceholdersInPlace)
                foreach (WorksheetExtended sheet in _ssBook.Worksheets())
                    if (sheet.Type == MMSheetType.InputSheet)
                        sheet.ClearPlaceholderRows();
        }

        /// <summary>
        /// Returns null only when the handler cannot be bound at run time (missing method or
        /// member). Any other exception propagates to the caller.
        /// </summary>
        private Dashboards.DashboardHandler doDashboards(IProject project)
        {
            try
            {
                // The callback shows a hideable alert naming the argument that could not be
                // resolved.
                var myDB = new Dashboards.DashboardHandler((z) => Messaging.ShowAlertAllowHideAlways(UserMessageType.CantFindOBXValuesArgument, z, project));
                myDB.FindCellsWithOBXValues(project, _ssBook.Workbook as IWorkbook);
                return myDB;
            }
            catch (MissingMethodException)
            {
                Messaging.ShowAlert("Your Calmeto installation appears to be damaged. We recommend uninstalling and reinstalling from www.product-site.example/download-page/", MsgBoxStyle.Critical);
                return null;
            }
            catch (MissingMemberException)
            {
                // Same message as the previous catch, because both exceptions come from failing to
                // bind a dashboard member.
                Messaging.ShowAlert("Your Calmeto installation appears to be damaged. We recommend uninstalling and reinstalling from www.product-site.example/download-page/", MsgBoxStyle.Critical);
                return null;
            }
        }

        /// <summary>
        /// Acts only for the OneSheetForConstantsOneForSeries layout. With no cases or scenarios in
        /// the model, it reads both lists back from the workbook instead of writing names.
        /// </summary>
        private static void populateScenarioNames(SpreadsheetStructureAdder ssBook, ModelMakerOptions myOptions, IProject model)
        {
            var myCases = model.CasesInModel;
            var myScenarios = model.ScenariosInModel;
            if (myOptions.InputSheetLayout != LayoutOption.OneSheetForConstantsOneForSeries)
                return;
            if (!model.CasesAndScenariosInModel.Any())
            {
                model.CasesInModel = model.ReadCaseNamesFromModel(ssBook.Workbook.UnderlyingBook);
                model.ScenariosInModel = model.ReadScenarioNamesFromModel(ssBook.Workbook.UnderlyingBook);
                return;
            }
            int scenVar = 0;
            // Starts one row below the cell named "ScenarioPointer" and moves right one column per
            // pass.
            var scenLink = ssBook.Workbook.UnderlyingBook.Names["ScenarioPointer"].RefersToRange.Offset(1, 0);
            do
            {
                // A cell is filled only when the cell below it has text, and each filled cell
                // takes the next case name. With cases [A, B] and text below columns 1 and 3, A
                // goes to column 1, column 2 is skipped and B goes to column 3.
                if (!string.IsNullOrEmpty(scenLink.Offset(1, 0).Text))
                {
                    scenLink.Value = myCases[scenVar];
                    scenVar += 1;
                }
                scenLink = scenLink.Offset(0, 1);
            }
            while (scenLink.Interior.Color != Colors.Transparent && scenVar < myCases.Count);
        }

        private ISourceModelVariable dummyCopyPasteVar(string periodNumberName, string suffix)
        {
            // Without an optimisation group there is nowhere to put the check, so null is returned
            // and InsertFormulas receives null for that dummy.
            MMGroup optimisationGroup = _myGroups.OptimisationGroup;
            if (optimisationGroup is null)
                return null;
            // Named "Copy paste check_Historic" or "Copy paste check_Main" with value 0.0, in the
            // optimisation group and tied to the period-number variable name.
            return new NativeVariable($"Copy paste check_{suffix}", 0.0, false, false, null, null, StandardNameEnum.None, periodNumberName, "", optimisationGroup, null);
        }

        private Dashboard AddDashboard(ICollection<IReport> myReports)
        {
            // Only the first Dashboard among the reports is used. When there is none, null is
            // returned and nothing is changed.
            var myDashboard = myReports.OfType<Dashboard>().FirstOrDefault();
            if (myDashboard is object)
            {
                // Clears tilesRead and attaches the current tree, then asks the primary
                // period-number variable for its location on the primary axis.
                myDashboard.tilesRead = false;
                myDashboard.functionTree = FunctionTree;
                FunctionTree.StandardTimeVariables(TimeAxis.Primary)[StandardNameEnum.PeriodNumber].GetWhereInExcel(null, false, TimeAxis.Primary);
            }
            return myDashboard;
        }

        /// <summary>Creates a new constant input variable ("new var", value
        /// 0.001) in the inputs group of the native model.</summary>
        private NativeVariable AddNewConstantInput(string periodNumberName, string scenarioSelectorName)
        {
            // The 0.001 value and the name "new var" are fixed, and the scenario selector name is
            // passed through. Translate runs before the variable is handed back to InsertFormulas.
            var x = new NativeVariable("new var", 0.001, false, false, null, scenarioSelectorName, default(StandardNameEnum), periodNumberName, "", _myGroups.InputsGroup, null);
            x.Translate();
            return x;
        }

        /// <summary>
        /// Builds the table of all compressions of the first-axis (primary)
        /// headers needed by the report sheets, keyed by compression pair.
        /// </summary>
        private Dictionary<TimeCompressionFactorPair, IEnumerable<ISourceModelVariable>> getAllReportHeaders(IEnumerable<ISourceModelVariable> primaryHeaderVars, WorksheetsExtended worksheets, Dictionary<TimeCompressionFactorPair, ISourceModelVariable> timeCompressionVars)
        {
            // Keyed by compression pair, so the report headers for each distinct compression are
            // generated once and shared.
            var allHeaderSets = new Dictionary<TimeCompressionFactorPair, IEnumerable<ISourceModelVariable>>();
            var headerVar1List = primaryHeaderVars.ToList();
            var timeVarNames = FunctionTree.StandardTimeVariableNames();
            // Start with unmodified (no compression) header
            allHeaderSets.Add(new TimeCompressionFactorPair(TimePeriods[TimeAxis.Primary], TimePeriods[TimeAxis.Primary], true, timeVarNames), headerVar1List);
            // Every compression is measured from the primary axis's own time period.
            var fromPeriod = TimePeriods[TimeAxis.Primary];
            // Go through all reports and compile a dictionary of the headers we need to sum across metrics if there is time compression
            foreach (WorksheetExtended tSheet in worksheets)
            {
                // Only results sheets whose report compression is coarser than the primary period
                // get an extra header set. Other sheets use the uncompressed entry.
                if (tSheet.Type == MMSheetType.ResultsSheet && tSheet.TimeCompressionForReports(fromPeriod).IsMoreCompressedThan(fromPeriod))
                {
                    var myCompression = new TimeCompressionFactorPair(TimePeriods[TimeAxis.Primary], tSheet.TimeCompressionForReports(fromPeriod), true, timeVarNames);
                    // Skips a compression already present, as judged by the pair's equality, so
                    // two results sheets with the same compression do not generate headers twice.
                    if (!allHeaderSets.ContainsKey(myCompression))
                    {
                        var myHeaderVars = CompressedVariableHandler.GenerateCompressedVarsForReports(timeCompressionVars, FunctionTree, myCompression, headerVar1List, true);
                        allHeaderSets.Add(myCompression, myHeaderVars);
                    }
                }
            }
            return allHeaderSets;
        }

        internal NetOffice.ExcelApi.Workbook ConvertSourceModelToExcel(ModelMakerOptions options, IProject diag, List<string> headerNames, string password, bool setPassword, List<ISourceModelVariable> primaryInputEquivs, MMDimensions allDimensions, Dictionary<TimeCompressionFactorPair, ISourceModelVariable> timeCompressionVars, NetOffice.ExcelApi.Application hostExcelApp)
        {
            // Declared outside the try so the finally block can turn auto-save back on for
            // whatever formatter was created.
            IExcelFormatter xlFormatter = null;

            // Excel changes are not marked automatically during the build; the
            // original setting is restored at the end.
            bool markExcelChangesAutomaticallyOriginal = ModelMakerOptions.MarkExcelChangesAutomatically;
            ModelMakerOptions.MarkExcelChangesAutomatically = false;
            try
            {
                // Phase 1 (workbook construction) is shared with the headless path.
                Phase1BuildResult phase1 = buildWorkbookPhase1(options, diag, headerNames, primaryInputEquivs, allDimensions, timeCompressionVars, localDateFormat(hostExcelApp), true);
                // Any early stop in phase 1 has already shown its own message, so the result is
                // only null here.
                if (phase1.FailureReason != null)
                    return null;
                // Saves and closes the SpreadsheetGear book for the InsightMaker format; other formats
                // leave it open, so it is saved here, as the headless build saves it.
                writeXMLSource(_ssBook, diag, FunctionTree);
                if (_ssBook is object)
                    _ssBook.Save();
                try
                {
                    // Creating the formatter is where the COM link to Excel is made. Each failure
                    // type maps to its own message and ends the conversion with null.
                    xlFormatter = new ExcelManager.ExcelFormatter(hostExcelApp);
                }
                catch (COMException ex)
                {
                    // isCatastrophicFailure separates one specific COM failure, which gets the
                    // longer repair advice, from general access problems.
                    if (isCatastrophicFailure(ex))
                        Messaging.ShowAlert("Calmeto was unable to link to Excel. This can be caused by your security settings, by a damaged Excel installation, or by having too many copies of Excel open. We recommend you reboot your PC and try again. If this does not work, we recommend that you try repairing your Excel installation by following the instructions at: https://support.microsoft.com/en-us/office/repair-an-office-application-7821d4b6-7c1d-4205-aa0e-a6b40c5bb88b.  If this fails, please contact us: support@product-site.example");
                    else
                        Messaging.ShowAlert("There was a problem accessing Excel. This can be caused by having too many Excel windows open or limited resources. Please try closing all Excel windows and trying again.");
                    Telemetry.ReportException(ex, false);
                    return null;
                }
                catch (InvalidCastException ex)
                {
                    Telemetry.ReportException(ex, false);
                    Messaging.ShowAlert("There is a problem with your Office installation. We recommend that you try repairing it by following the instructions at: https://support.microsoft.com/en-us/office/repair-an-office-application-7821d4b6-7c1d-4205-aa0e-a6b40c5bb88b. It may also be because you have multiple versions of Office installed.", MsgBoxStyle.Critical);
                    return null;
                }
                catch (CalmetoReportException)
                {
                    Messaging.ShowAlert("There was a problem accessing Excel - it is not responding. We suggest you save your Calmeto model, then close Calmeto and try again.");
                    return null;
                }
                catch (Exception ex)
                {
                    Telemetry.ReportException(ex, true);
                    return null;
                }
                // When Excel does not respond, the wait form is closed and the formatter saves and
                // quits before null is returned.
                if (!xlFormatter.ExcelResponding)
                {
                    WaitForm.CloseWaitForm();
                    Messaging.ShowAlert("Excel is not responding. Please check that it is not doing some other operation");
                    xlFormatter.GetPathSaveAndQuit();
                    xlFormatter = null;
                    return null;
                }
                // Uses the file name captured in phase 1, because _ssBook may already be closed
                // and its name cleared.
                if (!xlFormatter.OpenedBookInExcel(phase1.ExcelFileName, _myOptions.SaveAsXLSB))
                {
                    WaitForm.CloseWaitForm();
                    Messaging.ShowAlert("Can't open the Excel file", MsgBoxStyle.Critical);
                    xlFormatter.GetPathSaveAndQuit();
                    xlFormatter = null;
                    return null;
                }
                // Screen updating is switched off for the formatting steps. If that fails, the
                // conversion stops without quitting Excel.
                if (!xlFormatter.TrySetUpdatingOn(false, true))
                {
                    Messaging.ShowAlert("Excel is not responding. It may be busy or may have a dialog box open. We recommend you switch to Excel to check.");
                    return null;
                }
                if (_myOptions.GroupCalcResultBlocks)
                    xlFormatter.GroupingButtonsAtTop();
                xlFormatter.TryTurnOffAutoSave();
                // Applied to the Excel copy of the workbook, using the dashboard cells found
                // during phase 1.
                phase1.Dashboards.RemoveAtFromFormulas(xlFormatter.Workbook);
                // tag sheets with their group / report names
                SetSheetTypesAndNamesProperties(phase1.GroupSheetNames, phase1.ReportSheetNamesTable, phase1.SheetTypeList, xlFormatter);
                markPBISheetAsExcelTable(xlFormatter, phase1.PBISheet);
                // An empty name means phase 1 added no named-range table sheet.
                if (!string.IsNullOrEmpty(phase1.NamedRangeTableSheetName))
                {
                    var rangeCapturedFromSheet = (NetOffice.ExcelApi.Worksheet)xlFormatter.Workbook.Worksheets[phase1.NamedRangeTableSheetName];
                    xlFormatter.MarkSheetAsNamedRangeTable(rangeCapturedFromSheet);
                }
                // 14 is the minimum column width passed to the formatter.
                autoFitColumns(xlFormatter, 14d);
                xlFormatter.ScrubNFunctionsFromInputs();
                if (_myOptions.HideGridlines)
                    xlFormatter.HideGridlines();
                // Cancellation is checked between the Excel stages, and each check returns null.
                // The finally block still restores settings and closes the wait form.
                if (WaitForm.CancellationRequested)
                    return null;
                WaitForm.SetProgressValueAndMessage(11, "Adding VBA code if necessary...");
                if (_myOptions.AddVBA)
                {
                    if (phase1.NeedsOptimisationMacros)
                    {
                        // Yes adds only the configured VBA file, No adds it plus the optimisation
                        // macro, and Cancel abandons the conversion. Any other answer throws,
                        // which the outer catch reports before returning null.
                        switch (Messaging.ShowAlertAllowAlwaysNever(UserMessageType.SpecifiedVBAOrOptMacro, _myOptions.VBAMacroFile, null))
                        {
                            case MsgBoxResult.Yes:
                                {
                                    xlFormatter.AddVBACode(_myOptions.VBAMacroFile);
                                    break;
                                }

                            case MsgBoxResult.No:
                                {
                                    xlFormatter.AddVBACode(_myOptions.VBAMacroFile);
                                    addOptimisationMacro(xlFormatter);
                                    break;
                                }

                            case MsgBoxResult.Cancel:
                                {
                                    return null;
                                }

                            default:
                                {
                                    throw new InvalidOperationException();
                                }
                        }
                    }
                    else
                    {
                        xlFormatter.AddVBACode(_myOptions.VBAMacroFile);
                    }
                }
                else if (phase1.NeedsOptimisationMacros)
                {
                    addOptimisationMacro(xlFormatter);
                }
                // A failure here only warns. The build carries on without the user-defined
                // functions.
                if (!xlFormatter.AddUDFs(diag))
                {
                    Messaging.ShowAlert("This model contains user-defined functions in VBA, but Calmeto could not add them to the Excel file. Most likely, your Excel security settings are preventing this.");
                }
                if (WaitForm.CancellationRequested)
                    return null;
                WaitForm.SetProgressValueAndMessage(12, "Adding comments...");
                // The comment table may be null if phase 1 could not collect comments.
                xlFormatter.AddCellComments(phase1.CommentTable, false);
                xlFormatter.ColourSecondaryAxisSheetsDarkGrey(phase1.SheetsToColourDarkGrey);
                // add documentation
                xlFormatter.AddInfo(_myOptions.TemplateBook, diag.FilePath, ModelMakerOptions.OpenBoxVersion);
                if (WaitForm.CancellationRequested)
                    return null;
                WaitForm.SetProgressValueAndMessage(13, "Almost there, recalculating and applying password if needed...");
                // Saves, quits and reopens the file. The workbook returned here, or null from any
                // path above, is the method's result.
                var returnWorkbook = doFinalRecalcAndSave(xlFormatter, phase1.ExcelFileName, setPassword, password);
                return returnWorkbook;
            }
            catch (Exception ex)
            {
                Telemetry.ReportException(ex);
                return null;
            }
            finally
            {
                // Auto-save is restored only if a formatter was created. The marking option and
                // wait form are restored on every exit path.
                if (xlFormatter is object)
                    xlFormatter.TryTurnOnAutoSave();
                ModelMakerOptions.MarkExcelChangesAutomatically = markExcelChangesAutomaticallyOriginal;
                WaitForm.CloseWaitForm();
            }
        }

        /// <summary>Result of a phase-1 build that stopped early.</summary>
        private static Phase1BuildResult failPhase1(string why) => new Phase1BuildResult { FailureReason = why };

        /// <summary>Everything the callers of the phase-1 build need to finish
        /// the workbook.</summary>
        internal sealed class Phase1BuildResult
        {
            /// <summary>
            /// Sheet-to-group table returned by CreateInputAndCalcSheets. ConvertSourceModelToExcel
            /// uses it to tag Excel sheets.
            /// </summary>
            public Dictionary<SheetNameAxisElements, MMGroup> GroupSheetNames;
            public Dictionary<string, MMSheetType> SheetTypeList;
            public Dictionary<string, List<IReport>> ReportSheetNamesTable;
            /// <summary>
            /// Keyed by sheet name and cell address rather than live ranges, so it stays usable
            /// after the SpreadsheetGear book is closed.
            /// </summary>
            public Dictionary<ISourceRange, string> CommentTable;
            /// <summary>
            /// Empty when no named-range table sheet was added.
            /// </summary>
            public string NamedRangeTableSheetName;
            /// <summary>
            /// Null when the PBI option is off or the sheet was too big to create.
            /// </summary>
            public WorksheetExtended PBISheet;
            public bool NeedsOptimisationMacros;
            /// <summary>
            /// Captured before the SpreadsheetGear book can be closed, since closing it clears its
            /// FileName.
            /// </summary>
            public string ExcelFileName;
            public List<string> SheetsToColourDarkGrey;
            public Dashboards.DashboardHandler Dashboards;

            /// <summary>Non-null iff the build was declined/failed early
            /// (cancelled, too many formulas, invalid template file,
            /// duplicate report...).</summary>
            public string FailureReason;
        }

        /// <summary>
        /// Phase 1 of the conversion: builds and saves the SpreadsheetGear
        /// workbook. Shared by <c>ConvertSourceModelToExcel()</c> and
        /// <see cref="BuildWorkbookHeadless"/>.
        /// </summary>
        private Phase1BuildResult buildWorkbookPhase1(ModelMakerOptions options, IProject diag, List<string> headerNames, List<ISourceModelVariable> primaryInputEquivs, MMDimensions allDimensions, Dictionary<TimeCompressionFactorPair, ISourceModelVariable> timeCompressionVars, string powerBiDateFormat, bool scrubHiddenNames)
        {
            // Collects navigation entries during formula insertion, so the contents page added
            // near the end can list them.
            var contentsPageHandler = new ContentsPageHandler();
            var rep = diag.Reports;
            // The property is summed over the whole tree. The local copy is used for the messages.
            long formulasInModel = this.formulasInModel;
            if (this.formulasInModel > maxSensibleFormulas)
            {
                // Anything other than Yes, including No and Cancel, declines the build. For
                // example, 6000000 formulas appears as "6,000,000" in both the prompt and the
                // failure reason.
                if (Messaging.ShowAlert("This model will have " + Strings.Format(formulasInModel, "#,###") + " formulas or inputs. It may take a long time to create or even crash Excel. Are you sure you want to continue?", MsgBoxStyle.YesNoCancel) != MsgBoxResult.Yes)
                    return failPhase1("build declined: the model has " + Strings.Format(formulasInModel, "#,###") + " formulas");
            }
            // Checked before the wait form is shown, so an invalid template stops the build
            // without a progress dialog.
            if (options.TemplateBook is null || !options.TemplateBook.IsOK)
            {
                Messaging.ShowAlert("The Excel template file seems to be invalid. Please go to the Options dialog box and try selecting another one.");
                return failPhase1("the Excel template file is invalid or unavailable");
            }
            // Progress runs over 15 steps, 0 to 14. Each stage below reports its own step number.
            WaitForm.ShowWaitForm("Please wait...", 0, 14);
            _myOptions = options;

            // Determine the number of periods for each axis.
            var noOfPeriods = new Dictionary<TimeAxis, int>();
            // Same axis unification as GetResultsOnly: with the option, every axis gets the
            // largest period count.
            if (options.AllAxesHaveSameNumberOfPeriods)
            {
                // If all axes should have the same number of periods, we check which axis has the most periods.
                int maxNumOfPeriods = int.MinValue;
                foreach (var tp in TimePeriods)
                    if (tp.Value.NumberOfPeriods > maxNumOfPeriods)
                        maxNumOfPeriods = tp.Value.NumberOfPeriods;

                // Then we set the number of periods for each axis to that number.
                foreach (var tp in TimePeriods)
                    noOfPeriods.Add(tp.Key, maxNumOfPeriods);
            }
            else
            {
                // Otherwise, we just set the number of periods for each axis to its own number of periods.
                foreach (var tp in TimePeriods)
                    noOfPeriods.Add(tp.Key, tp.Value.NumberOfPeriods);
            }

            if (WaitForm.CancellationRequested)
                return failPhase1("cancelled");
            WaitForm.SetProgressValueAndMessage(1, "Creating the workbook...");
            // The wait form is closed before the alert so the message is not hidden behind it.
            if (!FunctionTree.StandardTimeVariables(TimeAxis.Primary).TryGetValue(StandardNameEnum.PeriodNumber, out var periodNumberVar))
            {
                WaitForm.CloseWaitForm();
                Messaging.ShowAlert("Could not find the period number in the model. It may have been removed accidentally.");
                return failPhase1("the model has no period number");
            }
            // The boolean is true on this path, whereas GetResultsOnly passes false.
            _ssBook = new SpreadsheetStructureAdder(FunctionTree, _myOptions, noOfPeriods,
                                                            FunctionTree.StandardTimeVariableNames(), TimePeriods,
                                                            periodNumberVar, true, diag.CasesInModel.Count, diag.ScenariosInModel.Count);
            var sheetAdder = new SheetCreator(_ssBook, _myOptions, _myGroups, rep, TimePeriods);

            // Its return value is not used here. insertFormulasOK calls it again and passes that
            // result to InsertFormulas.
            SourceVariablesHelper.ReviewModelForTimeline(FunctionTree);

            // Create input and calc sheets (inform calc sheet adder of the group blocks and the sheet each group is on)
            var groupSheetNames = sheetAdder.CreateInputAndCalcSheets(noOfPeriods, diag.CasesInModel.Count, diag.ScenariosInModel.Count);
            // A duplicate report name comes up as CalmetoReportException carrying the report name
            // as its message.
            try
            {
                // Add output report and dashboard sheets
                LatestReportSheets = createReportSheets(sheetAdder);
            }
            catch (CalmetoReportException ex)
            {
                Messaging.ShowAlert("The report '" + ex.Message + "' appears more than once in the model, so its worksheet could not be created. Please remove the duplicate and try again.");
                return failPhase1("report '" + ex.Message + "' appears more than once");
            }
            // Null means header matching or the project's period-number lookup failed, and that
            // method has already shown the message.
            var myInserter = insertFormulasOK(diag, contentsPageHandler, headerNames, timeCompressionVars, noOfPeriods);
            if (myInserter is null)
                return failPhase1("formula insertion failed");
            // Created after formula insertion so that it scans finished cells. Unlike
            // doDashboards, binding failures here are not caught.
            var DBHandler = new Dashboards.DashboardHandler((z) => Messaging.ShowAlertAllowHideAlways(UserMessageType.CantFindOBXValuesArgument, z, diag));
            DBHandler.FindCellsWithOBXValues(diag, _ssBook.Workbook as IWorkbook);
            // A cancel request throws ApplicationException from here or from insertSheetHeaders.
            // It is not caught in this method, so it reaches the caller.
            addExternalDataIfNeeded();
            insertSheetHeaders(myInserter, allInputsConstant(diag));
            // Grouping, FAST colouring, frozen panes, scenario input sheets and the review sheet
            // are all applied before the first save.
            applyInitialFormatting(out var sheetsToDelete, out var sheetsToColourDarkGrey);

            // now save so that XL can operate
            if (WaitForm.CancellationRequested)
                return failPhase1("cancelled");
            WaitForm.SetProgressValueAndMessage(8, "Saving workbook...");
            // First save, with the chosen name and format, so that Excel can open the file later.
            // A failure closes the wait form and ends the build.
            if (!_ssBook.SaveAs(_myOptions.OutputFileName, _myOptions.SaveFormat))
            {
                Messaging.ShowAlert("Unable to save the generated file. Please check your permissions for the target folder", MsgBoxStyle.Critical);
                WaitForm.CloseWaitForm();
                return failPhase1($"could not save the generated workbook to '{_myOptions.OutputFileName}'");
            }
            // Comments are located from each variable's cell, so this runs after all formulas and
            // headers are placed.
            var commentTable = storeComments(FunctionTree);
            if (commentTable is null)
                Messaging.ShowAlert("Could not add comments to the model. Proceeding without them.");
            // Recalculates with the workbook-set lock held, converts placeholders when they are
            // shown in place, and saves again.
            recalculateAndSave(primaryInputEquivs);

            // Sheet types and associated reports are copied into plain tables keyed by sheet name
            // so that the Excel stage can use them after the book is closed.
            var sheetTypeList = new Dictionary<string, MMSheetType>();
            foreach (WorksheetExtended ws in _ssBook.Worksheets())
                sheetTypeList.Add(ws.Name, ws.Type);
            var sheetReportTable = new Dictionary<string, List<IReport>>();
            foreach (WorksheetExtended sheetX in _ssBook.Worksheets())
                sheetReportTable.Add(sheetX.Name, sheetX.AssociatedReports);
            // The names returned here are what hideOrDeleteBlankSheets later offers to delete.
            _sheetNamesToHideOrDeleteAtEnd = _ssBook.Workbook.HideBlankSheets(_ssBook.OptimisationMacroNeeded);
            formatChecksAndAlerts(_ssBook, FunctionTree, _myOptions.TemplateBook);
            // The option only swaps the order of the two dashboard steps: processing cells first
            // when values go to named ranges, extending named ranges first otherwise.
            if (ModelMakerOptions.OBXValuesToNamedRange)
            {
                DBHandler.ProcessDBCells(FunctionTree);
                DBHandler.ExtendVisibleNamedRanges(FunctionTree, TimePeriods);
            }
            else
            {
                DBHandler.ExtendVisibleNamedRanges(FunctionTree, TimePeriods);
                DBHandler.ProcessDBCells(FunctionTree);
            }
            // An empty string marks that no table was added, and ConvertSourceModelToExcel tests
            // exactly that.
            string namedRangeTableSheetName = "";
            // add a sheet with named ranges in tabular format if needed
            if (ModelMakerOptions.IncludeTableOfNamedRanges)
            {
                try
                {
                    namedRangeTableSheetName = ((ISheet)DashboardHandler.InsertNamedRangeTable(FunctionTree, _ssBook.Workbook)).Name;
                }
                catch (MissingMethodException ex)
                {
                    Telemetry.ReportException(ex);
                    Messaging.ShowAlert("Your Calmeto installation appears to be damaged. We recommend uninstalling and reinstalling from www.product-site.example/download-page/", MsgBoxStyle.Critical);
                    return failPhase1("damaged installation: could not insert the named-range table");
                }
            }
            WorksheetExtended PBIsheet = null;
            if (ModelMakerOptions.PowerBITable)
            {
                if (WaitForm.CancellationRequested)
                    return failPhase1("cancelled");
                WaitForm.SetProgressValueAndMessage(9, "Adding PowerBI sheet...");
                try
                {
                    // A sheet that is too big only shows the exception's message. PBIsheet stays
                    // null and the build continues.
                    PBIsheet = ExcelMaker.AddPowerBiWorksheet(_ssBook.Workbook, FunctionTree, options, false, rep, TimePeriods[TimeAxis.Primary].NumberOfPeriods, powerBiDateFormat, modelPeriodsToExportToPowerBI(ModelMakerOptions.IncludeAllTimelinesOnPowerBI, TimePeriods));
                }
                catch (CalmetoSheetTooBigException ex)
                {
                    Messaging.ShowAlert(ex.Message);
                }
            }
            // Create a copy of the filename before closing the SG workbook (which wipes the _ssBook.FileName)
            string excelFileName = _ssBook.FileName;
            // Save a copy of whether we need optimisation macros
            var needsOptimisationMacros = _ssBook.OptimisationMacroNeeded;
            if (WaitForm.CancellationRequested)
                return failPhase1("cancelled");
            WaitForm.SetProgressValueAndMessage(10, "Applying final formatting...");
            // The Excel path scrubs here. The headless path passes false and scrubs later in
            // WriteXmlSourceHeadless.
            if (scrubHiddenNames)
            {
                // Also scrub and collapse dummy names for existing dummies not caught above
                scrubNamedRanges();
            }

            // Insert END text in any sheet identified using the Begin... End syntax
            SGManager.InsertENDOnAllSheets(_ssBook.Workbook, ModelMakerOptions.SheetEndText);

            // Clear the values that we put in bold etc so that unused cells are adequately 'clear'. 
            SGManager.ClearUnusedCells(_ssBook.Workbook);

            // Hide unused rows and columns in the workbook if needed.
            HideUnusedRowsColumns(_ssBook.Workbook);

            // Remove the blank private sheets and the Styles sheet in most cases
            hideOrDeleteBlankSheets(_ssBook.Workbook.UnderlyingBook, SheetNamesToDeleteAtEnd, diag);

            // Add a contents page sheet (needs to be done near the end so we know all the sheets that need to be listed)
            if (ModelMakerOptions.IncludeNavigationSheet)
            {
                // Runs after every sheet exists so the contents page lists them all. A null result
                // shows an informational alert and the build continues.
                if (contentsPageHandler.AddNavigationSheet(_ssBook, rep, _myGroups.TopLevelGroups(), true, 4, false) is null)
                    Messaging.ShowAlert("There was a problem adding the contents page. Calmeto will proceed with the rest of the build.", MsgBoxStyle.Information);
            }
            else
            {
                contentsPageHandler.RemoveNavigationSheetIfExists(_ssBook);
            }

            // Every field is filled on success, so FailureReason stays null and callers treat the
            // build as complete.
            return new Phase1BuildResult
            {
                GroupSheetNames = groupSheetNames,
                SheetTypeList = sheetTypeList,
                ReportSheetNamesTable = sheetReportTable,
                CommentTable = commentTable,
                NamedRangeTableSheetName = namedRangeTableSheetName,
                PBISheet = PBIsheet,
                NeedsOptimisationMacros = needsOptimisationMacros,
                ExcelFileName = excelFileName,
                SheetsToColourDarkGrey = sheetsToColourDarkGrey,
                Dashboards = DBHandler,
            };
        }

        /// <summary>
        /// Builds the SpreadsheetGear workbook without Excel (phase 1 only)
        /// and returns the same result the UI path consumes. Hidden names are
        /// not scrubbed here; call <see cref="WriteXmlSourceHeadless"/> afterwards.
        /// </summary>
        internal Phase1BuildResult BuildWorkbookHeadless(ModelMakerOptions options, IProject diag, List<string> headerNames, List<ISourceModelVariable> primaryInputEquivs, MMDimensions allDimensions, Dictionary<TimeCompressionFactorPair, ISourceModelVariable> timeCompressionVars, string powerBiDateFormat)
        {
            // Same pattern as ConvertSourceModelToExcel: automatic change marking is off for the
            // build, and the original value comes back in finally even when phase 1 throws.
            bool markExcelChangesAutomaticallyOriginal = ModelMakerOptions.MarkExcelChangesAutomatically;
            ModelMakerOptions.MarkExcelChangesAutomatically = false;
            try
            {
                return buildWorkbookPhase1(options, diag, headerNames, primaryInputEquivs, allDimensions, timeCompressionVars, powerBiDateFormat, false);
            }
            finally
            {
                ModelMakerOptions.MarkExcelChangesAutomatically = markExcelChangesAutomaticallyOriginal;
                WaitForm.CloseWaitForm();
            }
        }

        /// <summary>
        /// Called after <see cref="BuildWorkbookHeadless"/>: scrubs hidden and
        /// erroneous names, then writes the source model into the saved file.
        /// </summary>
        internal void WriteXmlSourceHeadless(IProject diag)
        {
            // Names are scrubbed before the source is written, so hidden and erroneous names are
            // gone before the file can be closed and rewritten.
            scrubNamedRanges();
            writeXMLSource(_ssBook, diag, FunctionTree);
        }

        /// <summary>True while a SpreadsheetGear workbook is open on this instance.</summary>
        internal bool WorkbookIsOpen => _ssBook is object;

        private static void hideOrDeleteBlankSheets(IWorkbook underlyingBook, List<string> sheetNamesToDeleteAtEnd, IProject proj)
        {
            // The prompt may be answered once and remembered per project. Nothing is hidden or
            // deleted unless the answer is Yes.
            if (Messaging.ShowAlertAllowAlwaysNever(UserMessageType.DeleteUnusedSheets, "", proj) == MsgBoxResult.Yes)
            {
                foreach (IWorksheet tSheet in underlyingBook.Worksheets)
                {
                    // The non-short-circuit | evaluates both tests for each sheet. A sheet is
                    // deleted if it is in the list or is named "Styles".
                    if (sheetNamesToDeleteAtEnd.Contains(tSheet.Name) | tSheet.Name == "Styles")
                        tSheet.Delete();
                }
            }
        }

        private static void formatChecksAndAlerts(SpreadsheetStructureAdder ssBook, SourceModelVariables functionTree, XLTemplateBook templateBook)
        {
            // A null template passes null for both master cells to FormatChecksAndAlerts.
            var checkCell = templateBook?.MasterCheckCell;
            var alertCell = templateBook?.MasterAlertCell;
            ssBook.FormatChecksAndAlerts(functionTree, checkCell, alertCell);
        }

        private static bool refersToError(IName tName)
        {
            // A null name counts as not erroneous, and so does one whose RefersTo cannot be read
            // (null reference or COM error).
            if (tName is null)
                return false;
            try
            {
                // Matches only this exact text. A reference broken in any other form is left alone
                // here and left to ScrubNamesWithErrors.
                return tName.RefersTo.ToString() == "=#REF!#REF!";
            }
            catch (NullReferenceException)
            {
                return false;
            }
            catch (COMException)
            {
                return false;
            }
        }

        private void scrubNamedRanges()
        {
            // A failure in either scrubber is reported but not rethrown. removeErrorNamedRanges
            // still runs because it sits outside the try.
            try
            {
                NameScrubber.ScrubInvisibleNames(_ssBook.Workbook.UnderlyingBook);
                NameScrubber.ScrubNamesWithErrors(_ssBook.Workbook.UnderlyingBook);
            }
            catch (Exception ex)
            {
                Telemetry.ReportException(ex);
            }
            removeErrorNamedRanges(_ssBook.Workbook.UnderlyingBook);
        }

        private static void removeErrorNamedRanges(IWorkbook updatedXLModel)
        {
            if (updatedXLModel is null)
            {
                Telemetry.SubmitIssue("Tried to remove named ranges from null model");
                return;
            }
            var allXLNames = updatedXLModel.Names;
            if (allXLNames is object)
            {
                if (allXLNames.Count > 0)
                {
                    // Walks from the last index down, so deleting a name never shifts a name not
                    // yet visited. With 5 names, deleting index 3 leaves indexes 0 to 2 as they
                    // were.
                    for (int n = allXLNames.Count - 1; n >= 0; n += -1)
                    {
                        var tName = allXLNames[n];
                        if (refersToError(tName))
                            tName.Delete();
                    }
                }
            }
        }

        private static void addOptimisationMacro(IExcelFormatter xlFormatter)
        {
            // The module path is the library folder plus "basic solver.bas". The button is only
            // attempted after the module was added.
            if (xlFormatter.AddOptimisationCode(ModelMakerOptions.LibraryLocation + @"\basic solver.bas"))
            {
                // Placed on the "Cover" sheet at F3, 100 by 50, running "MasterSolve". A null
                // return means no suitable sheet was found.
                if (xlFormatter.AddButton("Cover", "F3", 100f, 50f, "MasterSolve", "Solve model") is null)
                {
                    Messaging.ShowAlert("Could not add a button for the solver macro, because I could not find an appropriate sheet to add it to.");
                }
            }
            else
            {
                Messaging.ShowAlert("Calmeto could not add the solver macro to your model. Most likely, you need to allow access to the VBA object model. To do this: \r\nGo to Excel, then click File, Options, Trust Center Settings, Macro Settings. \r\nThen make sure the box next to 'Trust Access to the VBA project object model' is checked.\r\n\r\n You can also add the macro manually if you prefer. It is in your OBXComponents folder.");
            }
        }

        private void autoFitColumns(IExcelFormatter xlFormatter, double minWidth)
        {
            if (_myOptions.AutoFitColumns)
            {
                // Fixed set of columns: first time column, input name, constants and units. The
                // FAST totals column is added only when FastRowTotals is set.
                var colNumbers = new List<int>() { _myOptions.FirstTimeColumn, ModelMakerOptions.Instance.InputNameColumn, _myOptions.ConstantsColumn, _myOptions.InputUnitsColumn };
                if (_myOptions.FastRowTotals)
                    colNumbers.Add(_myOptions.FastTotalsColumn);
                // A failure is reported and shown, but the build carries on.
                try
                {
                    xlFormatter.AutoFitColumns(colNumbers, minWidth);
                }
                catch (Exception ex)
                {
                    Telemetry.ReportException(ex, null, false);
                    Messaging.ShowAlert("Could not auto fit the columns. Continuing with rest of model build.");
                }
            }
        }

        private void markPBISheetAsExcelTable(IExcelFormatter xlFormatter, WorksheetExtended PBIsheet)
        {
            if (PBIsheet is object)
            {
                try
                {
                    Sheets pbiSheets = xlFormatter.Workbook.Worksheets;
                    // Looks the sheet up by the SpreadsheetGear sheet's FullName. A null result is
                    // treated as inaccessible, and no Excel exception escapes this method.
                    var pbiSheetExcel = ExcelTrier.tryExcelFunction(() => pbiSheets[PBIsheet.FullName], false, true) as NetOffice.ExcelApi.Worksheet;
                    if (pbiSheetExcel is null)
                    {
                        Messaging.ShowAlert("There was a problem accessing the PowerBI table.");
                        Telemetry.SubmitIssue("Could not access the PBI table on sheet " + PBIsheet.FullName);
                    }
                    else
                    {
                        xlFormatter.MarkSheetAsPowerBISheetType(pbiSheetExcel.UsedRange);
                        // The used range is always tagged as the PBI sheet type, but it is
                        // formatted as a table named "tbl_PowerBiSourceTable" only for the
                        // StandardTable format.
                        if (ModelMakerOptions.PowerBIFormatChosen == PowerBIFormat.StandardTable)
                            xlFormatter.FormatRangeAsTable(pbiSheetExcel.UsedRange, "tbl_PowerBiSourceTable", "TableStyleLight9");
                    }
                }
                catch (Exception ex)
                {
                    Messaging.ShowAlert("There was a problem accessing the PowerBI table.");
                    Telemetry.SubmitIssue("Could not access the PBI table on sheet " + PBIsheet.FullName + " because " + ex.Message);
                }
            }
        }

        private void recalculateAndSave(List<ISourceModelVariable> primaryInputEquivs)
        {
            // The lock is held across calculation and placeholder conversion and released in
            // finally. The save comes after the lock is freed.
            var xlBook = _ssBook.Workbook;
            xlBook.WorkbookSet.GetLock();
            try
            {
                // As in managePlaceholders, placeholders are converted and their rows cleared only
                // with ShowPlaceholdersInPlace.
                xlBook.WorkbookSet.CalculateFullRebuild();
                if (ModelMakerOptions.ShowPlaceholdersInPlace)
                {
                    xlBook.ConvertToLocalPlaceholders(FunctionTree);
                    foreach (WorksheetExtended ws in _ssBook.Worksheets())
                        if (ws.Type == MMSheetType.InputSheet)
                            ws.ClearPlaceholderRows();
                }
            }
            finally
            {
                xlBook.WorkbookSet.ReleaseLock();
            }
            _ssBook.Save();
        }

        private void applyInitialFormatting(out List<string> sheetsToDelete, out List<string> sheetsToColourDarkGrey)
        {
            WaitForm.SetProgressValueAndMessage(7, "Applying initial formatting...");
            // Outline grouping by variable is skipped when the FAST block structure is on.
            if (_myOptions.GroupCalcResultBlocks && !_myOptions.FastBlockStructure)
                groupCalcAndResultsBlocks();
            // Find sheets that have nothing but headers, so that they can later be deleted
            sheetsToDelete = _ssBook.FindNamesOfBlankSheets();
            sheetsToColourDarkGrey = _ssBook.Workbook.SecondarySheetNames;
            var fastColourer = new FASTColourer();
            // FAST import and export colours are applied only for the FAST block structure.
            if (_myOptions.FastBlockStructure)
                fastColourer.FindCellsAndApplyColours(_ssBook.Worksheets(), FunctionTree, _myOptions.FastImportColour, _myOptions.FastExportColour);
            if (_myOptions.FreezeFrames)
                _ssBook.FreezeFrames();
            if (_myOptions.MultipleInputSheets)
                _ssBook.AddScenarioInputSheets(scenarioSelectorCellAddress, _myOptions.NumberOfInputSheets, _myGroups);
            _ssBook.AddReviewSheetIfNeeded(_myOptions.ReviewColumn);
        }

        private void addExternalDataIfNeeded()
        {
            // Cancellation is reported by throwing. The caller in phase 1 does not catch it, so it
            // ends the build.
            if (WaitForm.CancellationRequested)
                throw new ApplicationException("You pressed cancel");
            WaitForm.SetProgressValueAndMessage(5, "Adding external data...");
            foreach (var x in FunctionTree.Values)
            {
                // Only data variables write their values into the workbook.
                if (x.IsData)
                    x.InsertDataIntoExcel();
            }
        }

        private Dashboard addDashboardIfNeeded(ICollection<IReport> _myReports)
        {
            if (WaitForm.CancellationRequested)
                throw new ApplicationException("You pressed cancel");
            // Progress step 4 precedes AddDashboard, which returns null when there is no dashboard
            // report.
            WaitForm.SetProgressValueAndMessage(4, "Adding dashboard if needed...");
            return AddDashboard(_myReports);
        }

        private void insertSheetHeaders(FormulaInserter myInserter, bool allInputsConstant)
        {
            if (WaitForm.CancellationRequested)
                throw new ApplicationException("You pressed cancel");
            WaitForm.SetProgressValueAndMessage(6, "Inserting sheet headers...");
            // Output tables come first, then header pointers and master check and alert cells,
            // then subscript formatting.
            myInserter.AddOutputTables();
            _ssBook.AddPointersInHeader(_primaryHeaderVars, _secondaryHeaderVars, _reportHeaderVars, allInputsConstant);
            _ssBook.InsertMasterChecksInHeader(FunctionTree.ItemByName("Checks breached any period"));
            _ssBook.InsertMasterAlertsInHeader(FunctionTree.ItemByName("Alerts breached any period"));
            _ssBook.FormatSubscriptColumns();
            // Blank-row shrinking runs only with the small spacing option, using its configured
            // height.
            if (_myOptions.SpacingRowsSmall)
                shrinkBlankRows(_myOptions.SpacingRowsSize);
        }

        private FormulaInserter insertFormulasOK(IProject diag, ContentsPageHandler contentsPageHandler, List<string> headerNames, Dictionary<TimeCompressionFactorPair, ISourceModelVariable> timeCompressionVars, Dictionary<TimeAxis, int> noOfPeriods)
        {
            if (WaitForm.CancellationRequested)
                throw new ApplicationException("You pressed cancel");
            WaitForm.SetProgressValueAndMessage(3, "Inserting the formulas...");
            // Header matching runs before formula insertion because the compressed report headers
            // depend on the report sheets already created.
            if (!setHeaderVars(headerNames, timeCompressionVars))
            {
                WaitForm.CloseWaitForm();
                Messaging.ShowAlert("Could not set the headers. Please check the items in the Headers section and try again", MsgBoxStyle.Exclamation);
                return null;
            }
            StyleApplier.FASTFormatOverride = ModelMakerOptions.ApplyFASTNumberFormatsAndColours;
            var myInserter = new FormulaInserter(_myGroups, _myOptions, TimePeriods);
            // Looked up in the project, which may update it. Its Name, not the tree's
            // period-number name, is what new constant inputs are tied to.
            var periodNumberNode = diag.FindStandardNode(StandardNameEnum.PeriodNumber, updateIfNeeded: true);
            if (periodNumberNode is null)
            {
                WaitForm.CloseWaitForm();
                Messaging.ShowAlert("Could not find the period number in the model. It may have been removed accidentally.");
                return null;
            }

            var timeVarNames = FunctionTree.StandardTimeVariableNames();
            // Same dummy copy-paste variables as in GetResultsOnly, created only for the block
            // parts that exist.
            ISourceModelVariable dummyHistoric = _ssBook.OptimisationBlockHandler(_myGroups).HasHistorics
                ? (ISourceModelVariable)dummyCopyPasteVar(timeVarNames[StandardNameEnum.PeriodNumber], "Historic") : null;
            ISourceModelVariable dummyMain = _ssBook.OptimisationBlockHandler(_myGroups).HasNonHistorics
                ? (ISourceModelVariable)dummyCopyPasteVar(timeVarNames[StandardNameEnum.PeriodNumber], "Main") : null;
            bool hasTimeline = SourceVariablesHelper.ReviewModelForTimeline(FunctionTree);
            myInserter.InsertFormulas(FunctionTree, _ssBook, LatestReportSheets, contentsPageHandler, TimePeriods[TimeAxis.Primary], dummyMain, dummyHistoric, (scenarioInputSelector) => AddNewConstantInput(periodNumberNode.Name, scenarioInputSelector), _myOptions, timeCompressionVars, _myGroups, noOfPeriods, new TitleAdder(ModelMakerOptions.Instance), hasTimeline);
            return myInserter;
        }

        private ReportSheets createReportSheets(SheetCreator sheetAdder)
        {
            // Progress step 2. CreateReportSheets raises CalmetoReportException for a duplicate
            // report, which phase 1 catches.
            WaitForm.SetProgressValueAndMessage(2, "Creating the report sheets...");
            return sheetAdder.CreateReportSheets(FunctionTree, ModelMakerOptions.ReportsAtStart);
        }

        /// <summary>
        /// Checks if the exception was a catastrophic one
        /// </summary>
        private static bool isCatastrophicFailure(COMException ex)
        {
            try
            {
                // Decides only by a fixed fragment of the message text. If reading the message
                // itself fails, that is reported and the failure is treated as not catastrophic.
                return ex.Message.Contains("00000000046");
            }
            catch (Exception ex2)
            {
                Telemetry.ReportException(ex2, null, false);
                return false;
            }
        }

        private Dictionary<TimeAxis, string> modelPeriodsToExportToPowerBI(bool includeAllTimelinesOnPowerBI, Dictionary<TimeAxis, TimePeriod> timePeriods)
        {
            // With the option off, null is returned. Otherwise each axis maps to its period
            // description.
            if (includeAllTimelinesOnPowerBI)
            {
                var output = new Dictionary<TimeAxis, string>();
                foreach (var item in timePeriods)
                    output.Add(item.Key, item.Value.Description);
                return output;
            }
            else
                return null;
        }

        private static string localDateFormat(NetOffice.ExcelApi.Application xlApp)
        {
            // Reads Excel's international date-order setting. A failed read leaves the nullable
            // empty instead of throwing.
            int? locale = ExcelTrier.tryExcelFunction(() => Conversions.ToInteger(xlApp.International(NetOffice.ExcelApi.Enums.XlApplicationInternational.xlDateOrder)), false, false);
            if (locale.HasValue)
            {
                switch (locale.GetValueOrDefault())
                {
                    // Excel's date order codes: 0 is month-day-year, 1 is day-month-year and 2 is
                    // year-month-day, each mapped to a matching format.
                    case 0:
                        {
                            return "mmm-dd-yyyy";
                        }

                    case 1:
                        {
                            return "dd-mmm-yyyy";
                        }

                    case 2:
                        {
                            return "yyyy-mmm-dd";
                        }

                    default:
                        {
                            // Any other code throws. When called from ConvertSourceModelToExcel,
                            // the outer catch reports it and the conversion returns null.
                            throw new InvalidOperationException(locale.ToString() + " is not a recognised date order");
                        }
                }
            }
            else
            {
                Telemetry.SubmitIssue("Could not access the international date format");
                // When Excel cannot be asked, the month-first format is used and the issue is
                // reported.
                return "mmm-dd-yyyy";
            }
        }

        /// <summary>
        /// Ensures the excelformatter is set to off (in case Excel goes into a protection mode etc) so that the final save can work
        /// </summary>
        private NetOffice.ExcelApi.Workbook doFinalRecalcAndSave(IExcelFormatter xlFormatter, string xlFileName, bool setPassword, string password)
        {
            try
            {
                bool saveOK;
                // A failed save is only logged. The file is still closed and reopened below.
                saveOK = xlFormatter.Save(setPassword, password);
                if (!saveOK)
                {
                    Telemetry.SubmitIssue("There was a problem saving the file. It may be that the name is in use or Excel is busy.");
                }
                // Returns the saved file's path and quits that Excel session, so the workbook is
                // reopened in the constructor's Excel instance.
                string newFileName = xlFormatter.GetPathSaveAndQuit();

                var storedXlFormatterBook = ExcelFormatter.tryOpen(_xlApp, newFileName);
                return storedXlFormatterBook;
            }
            catch (OfficeException ex)
            {
                Telemetry.ReportException(ex);
                Telemetry.SubmitIssue("There was a problem saving the file. It may be that the name is in use or Excel is busy.");
                // On an Office error, the formatter's own workbook is returned instead of a
                // reopened copy.
                return xlFormatter.Workbook;
            }
            catch (InvalidComObjectException)
            {
                // If the COM object is already gone, a new Excel instance opens the file under its
                // original name.
                var storedXlWorkbook = openInNewExcel(xlFileName);
                return storedXlWorkbook;
            }
            finally
            {
                // Screen updating is switched back on whatever happened above, then the wait form
                // closes.
                xlFormatter.TrySetUpdatingOn(true, true);
                xlFormatter = null;
                WaitForm.CloseWaitForm();
            }
        }

        private void HideUnusedRowsColumns(IWorkbookExtended bookToHide)
        {
            try
            {
                if (_myOptions.HideUnusedRows || _myOptions.HideUnusedColumns)
                {
                    if (WaitForm.CancellationRequested)
                        throw new ApplicationException("You pressed cancel");
                    WaitForm.SetProgressValueAndMessage(13, "Hiding unused rows and columns...");
                    // Hiding starts one column after the first time column.
                    SGManager.HideUnusedCells(bookToHide, _myOptions.HideUnusedRows, _myOptions.HideUnusedColumns, _myOptions.FirstTimeColumn + 1);
                }
                if (_myOptions.StripUnnecessarySheetRefs)
                {
                    if (WaitForm.CancellationRequested)
                        throw new ApplicationException("You pressed cancel");
                    WaitForm.SetProgressValueAndMessage(13, "Tidying up sheet references...");
                    SGManager.StripUnnecessarySheetRefs(bookToHide);
                }
            }
            catch (COMException)
            {
            }
            // This happens if a sheet is deleted before the echo message updates
            catch (CalmetoReportException)
            {
            }
            // Exceptions thrown in response to WaitForm cancel requests should be rethrown
            catch (ApplicationException)
            {
                // Cancellation exceptions are rethrown so the build stops. This catch must stay
                // ahead of the general Exception catch.
                throw;
            }
            catch (Exception ex)
            {
                // Any other failure is reported and hiding is skipped.
                Telemetry.ReportException(ex, false);
            }
        }

        public static void SetSheetTypesAndNamesProperties(Dictionary<SheetNameAxisElements, MMGroup> sheetGroupTable, Dictionary<string, List<IReport>> sheetReportTable, Dictionary<string, MMSheetType> sheetTypes, IExcelFormatter xlFormatter)
        {
            // some users are having crash issues, which may be caused by this.
            if (xlFormatter.UpdatingOn)
            {
                Telemetry.SubmitIssue("Screen updating was on when tyring to set sheet types and properties! Trying to reset now");
                // Tagging needs screen updating off. If it cannot be turned off, the method
                // returns without tagging any sheet.
                if (!xlFormatter.TrySetUpdatingOn(false, false))
                {
                    Messaging.ShowAlert("Excel is not responding. It may be busy or have a dialog box open. We recommend switching to Excel to check.");
                    return;
                }
            }
            var sheetLinker = new SheetGroupLink(xlFormatter.Workbook);
            // Group and report names are set before the sheet types are assigned.
            sheetLinker.SetGroupOrReportNamesForSheets(sheetGroupTable, sheetReportTable);
            sheetLinker.SheetTypes = sheetTypes;
        }

        private static NetOffice.ExcelApi.Workbook openInNewExcel(string excelFileName)
        {
            // A fresh Excel application is started just to open the file. The caller receives its
            // workbook.
            var newExcel = new NetOffice.ExcelApi.Application();
            return ExcelFormatter.tryOpen(newExcel, excelFileName);
        }

        private bool setHeaderVars(List<string> headersList, Dictionary<TimeCompressionFactorPair, ISourceModelVariable> timeCompressionVars)
        {
            _primaryHeaderVars = new List<ISourceModelVariable>();
            foreach (var tHeaderName in headersList)
            {
                // Null names compare as empty strings. The first primary-axis variable with a
                // matching name wins, and header names with no match are skipped.
                var matchingVars = FunctionTree.Values.Where(x => x.MainAxis == TimeAxis.Primary && (x.Name ?? "") == (tHeaderName ?? ""));
                if (matchingVars.Any())
                    _primaryHeaderVars.Add(matchingVars.First());
            }
            // Secondary headers are gathered only when there is more than one time axis, and they
            // must belong to the headers group.
            if (TimePeriods.Count > 1)
            {
                _secondaryHeaderVars = new List<ISourceModelVariable>();
                foreach (var tHeaderName in headersList)
                {
                    var matchingVars = FunctionTree.Values.Where(x => x.Group.IsHeadersGroup && x.MainAxis == TimeAxis.Secondary && (x.Name ?? "") == (tHeaderName ?? ""));
                    if (matchingVars.Any())
                        _secondaryHeaderVars.Add(matchingVars.First());
                }
            }
            // Built from the current worksheets, so the report sheets must exist first.
            _reportHeaderVars = getAllReportHeaders(_primaryHeaderVars, _ssBook.Worksheets(), timeCompressionVars);
            // Only true can be returned. The callers' failure branches are reached only if an
            // exception is thrown instead.
            return true;
        }

        /// <summary>
        /// Keeps the sheet name and address as strings, so comment entries do not hold live
        /// SpreadsheetGear ranges.
        /// </summary>
        private class DashBoardSourceRange : ISourceRange
        {
            public string Worksheet { get; set; }
            public string RangeAddress { get; set; }

            public DashBoardSourceRange(IRange pRange)
            {
                Worksheet = pRange.Worksheet.Name;
                RangeAddress = pRange.Address;
            }
        }

        private Dictionary<ISourceRange, string> storeComments(SourceModelVariables vars)
        {
            var dashBoardRange = default(DashBoardSourceRange);
            var commentTable = new Dictionary<ISourceRange, string>();
            // Column offsets from a variable's cell back to the input name column. With the name
            // in column 3, constants in 5 and the first time column in 8, constants use -2 and
            // series use -5.
            int constantsOffset = ModelMakerOptions.Instance.InputNameColumn - _myOptions.ConstantsColumn;
            int variablesOffset = ModelMakerOptions.Instance.InputNameColumn - _myOptions.FirstTimeColumn;
            foreach (var varPair in vars)
            {
                // Report lines and variables without comments are skipped. Each entry is a new key
                // object, so no two entries collide.
                if (!varPair.Key.IsReportLine && varPair.Value.HasComment)
                {
                    var thisVar = varPair.Value;
                    int offset;
                    if (thisVar.IsConstant)
                        offset = constantsOffset;
                    else
                        offset = variablesOffset;
                    dashBoardRange = new DashBoardSourceRange(thisVar.GetWhereInExcel(null, false, thisVar.MainAxis).Offset(0, offset));
                    commentTable.Add(dashBoardRange, thisVar.Comment);
                }
            }
            return commentTable;
        }

        private void writeXMLSource(SpreadsheetStructureAdder ssBook, IProject sourceModel, SourceModelVariables fnTree)
        {
            FilePointer excelFilePointer;
            try
            {
                // A file name that cannot be parsed as a location ends the write with an alert,
                // before anything else is touched.
                excelFilePointer = new FilePointer(ssBook.FileName);
            }
            catch (UriFormatException ex)
            {
                Telemetry.SubmitIssue("Cannot process the URI: " + ssBook.FileName);
                Telemetry.ReportException(ex);
                Messaging.ShowAlert("There was a problem saving the file. This may be because it is on a network or internet location that is not available. Please try saving the file locally.");
                return;
            }

            // Only one source-model format is stored inside the workbook. For every other format
            // the book stays open.
            if (_myOptions.SourceModelFormat != SourceModelFormat.InsightMaker)
                return;
            insertNamedRangeRefsIntoSource(sourceModel, fnTree);
            // The book is saved and closed and _ssBook set to null before the file is rewritten,
            // so the custom XML is written to a closed file.
            _ssBook.Save();
            _ssBook.Close();
            _ssBook = null;
            string excelFileName = excelFilePointer.ToString();
            // The source is written to the file named by XLSMVersion. If that name differs from
            // the saved one, the original is then replaced with it.
            string newExcelFileName = XLSOpener.XLSMVersion(excelFileName);
            var sourceModelStorer = new CustomXMLStorerAndRetriever(newExcelFileName);
            // The project is serialised to JSON and stored with the options as custom XML in the
            // workbook.
            sourceModelStorer.RawNativeSourceModelDefn = OBZLoadSave.ToJson(sourceModel, null);
            sourceModelStorer.OptionInfo = _myOptions;
            sourceModelStorer.WriteToCustomXML(new FilePointer(newExcelFileName));
            if (excelFileName != newExcelFileName)
            {
                XLSOpener.ReplaceOrigFileWithOther(excelFileName, newExcelFileName);
            }
        }

        private void insertNamedRangeRefsIntoSource(IProject sourceModel, SourceModelVariables fnTree)
        {
            foreach (var var in fnTree.Values)
            {
                var eqn = sourceModel.FindEqnNodeByName(var.Name);
                if (eqn is object)
                {
                    // A null result means an undimensioned variable, which stores a single name.
                    // Otherwise one name per element combination is stored.
                    var allElements = var.ElementCombinations();
                    if (allElements is null)
                    {
                        if (var.HasAssociatedNamedRange())
                            eqn.ExcelNameName = var.GetAssociatedNamedRange().Name;
                    }
                    else
                    {
                        foreach (var element in allElements)
                        {
                            if (var.HasAssociatedNamedRange(element))
                            {
                                if (eqn.ExcelNameNames is null)
                                    eqn.ExcelNameNames = new ExcelNameDictionary();
                                // The first name recorded for an element combination is kept, and
                                // later ones are ignored.
                                if (!eqn.ExcelNameNames.ContainsKey(element))
                                    eqn.ExcelNameNames.Add(element, var.GetAssociatedNamedRange(element).Name);
                            }
                        }
                    }
                }
            }
        }

        private void shrinkBlankRows(double rowHeight)
        {
            foreach (WorksheetExtended sheetToProcess in _ssBook.Worksheets())
            {
                // Cover sheets keep their row heights.
                if (sheetToProcess.Type != MMSheetType.CoverSheet)
                    shrinkBlankRows(sheetToProcess, rowHeight);
            }
        }

        private void shrinkBlankRows(IWorksheet sheetToProcess, double rowHeight)
        {
            var checkRange = default(IRange);
            // Blankness is judged in the column just left of the input name column.
            int checkColumn = ModelMakerOptions.Instance.InputNameColumn - 1;
            // The scan ends at the last filled row found by jumping up from one row above LastRow.
            var firstBlankCell = sheetToProcess.Cells[_ssBook.LastRow - 1, checkColumn].EndUp;
            for (int row = ModelMakerOptions.Instance.FirstInputFunctionRow, loopTo = firstBlankCell.Row; row <= loopTo; row++)
            {
                checkRange = sheetToProcess.Cells[row, checkColumn];
                // A row is shrunk only when the check cell is empty and the cell reached by
                // jumping left from it is empty too.
                if (checkRange.ValueType == SpreadsheetGear.ValueType.Empty && checkRange.EndLeft.ValueType == SpreadsheetGear.ValueType.Empty)
                {
                    checkRange.EntireRow.RowHeight = rowHeight;
                }
            }
        }

        private void groupCalcAndResultsBlocks()
        {
            foreach (var var in FunctionTree.Values)
            {
                // Only non-input variables are outline-grouped.
                if (!var.IsInput)
                {
                    var.GroupOutline();
                }
            }
        }

        public IWorksheet CopySheet(IWorksheet OriginalSheet, string NameOfNewSheet)
        {
            if (OriginalSheet is null)
                throw new ArgumentNullException("OriginalSheet");
            // The copy is placed right after the original, then renamed within the sheet-name
            // length limit.
            var newSheet = ((ISheet)OriginalSheet).CopyAfter((ISheet)OriginalSheet);
            newSheet.Name = shortenedSheetNameIfNecessary(NameOfNewSheet);
            return (IWorksheet)newSheet;
        }

        private string shortenedSheetNameIfNecessary(string longName)
        {
            // Names shorter than the limit are returned unchanged.
            if (Strings.Len(longName) < GlobalConstants.GMaxSheetNameLength)
                return longName;
            string shortName = Strings.Left(longName, 30);
            int renameCounter = 1;
            while (_ssBook.ContainsSheet(shortName))
            {
                renameCounter += 1;
                // Clashes are resolved with a numeric suffix starting at 2. A 40-character name
                // whose first 30 characters clash becomes its first 29 characters plus "_2", then
                // "_3", and so on.
                shortName = Strings.Left(longName, 29) + "_" + renameCounter;
            }
            return shortName;
        }

        private bool rowAnchoringOptimised(IRange topLeftToOptimise)
        {
            var nextBlankCell = default(IRange);
            var topCopy = topLeftToOptimise.FormulaR1C1;
            string blankCopy;
            bool madeOptimisation = false;
            // Nothing is done when the cell below the top cell has no formula.
            if (string.IsNullOrEmpty(topLeftToOptimise.Offset(1, 0).FormulaR1C1))
                return false;
            nextBlankCell = topLeftToOptimise.Offset(1, 0);
            do
            {
                // An empty result means the two formulas cannot share an anchored form.
                blankCopy = anchoredFormulaToCopyDown(topCopy, topLeftToOptimise.Row, nextBlankCell);
                if (string.IsNullOrEmpty(blankCopy))
                {
                    // In that case a row is inserted below the cell, and the scan restarts
                    // recursively from the cell after it.
                    _ssBook.Worksheets()[nextBlankCell.Worksheet.Name].InsertRow(nextBlankCell.Row, 1, FunctionTree, null, true, true);
                    nextBlankCell = nextBlankCell.Offset(1, 0);
                    return madeOptimisation || rowAnchoringOptimised(nextBlankCell);
                }
                else
                {
                    // Both cells are rewritten only when the anchored formula differs from what
                    // the lower cell already holds.
                    if ((nextBlankCell.FormulaR1C1 ?? "") != (blankCopy ?? ""))
                    {
                        topLeftToOptimise.FormulaR1C1 = blankCopy;
                        nextBlankCell.FormulaR1C1 = blankCopy;
                        madeOptimisation = true;
                    }
                    nextBlankCell = nextBlankCell.Offset(1, 0);
                }
            }
            while (!string.IsNullOrEmpty(nextBlankCell.FormulaR1C1));
            return madeOptimisation;
        }

        private static string anchoredFormulaToCopyDown(string topFormulaR1C1, int topCellRow, IRange secondCell)
        {
            int startLoop1;
            int openBracketLoop1;
            int closeBracketLoop1;
            int startLoop2;
            int openBracketLoop2;
            int closeBracketLoop2;
            var blankFormula = secondCell.FormulaR1C1;
            string formulaToCopyDown = "";
            // Relative offsets are compared allowing for the rows between the cells. Reference
            // pairs are matched in the order they appear in the two formulas.
            int rowDifference = secondCell.Row - topCellRow;
            startLoop1 = 1;
            openBracketLoop1 = Strings.InStr(startLoop1, topFormulaR1C1, "R[", CompareMethod.Binary);
            startLoop2 = 1;
            openBracketLoop2 = Strings.InStr(startLoop2, blankFormula, "R[", CompareMethod.Binary);
            do
            {
                // If either formula runs out of "R[" references before the top one does, no common
                // form exists.
                if (openBracketLoop1 == 0 | openBracketLoop2 == 0)
                {
                    return "";
                }
                closeBracketLoop1 = Strings.InStr(openBracketLoop1, topFormulaR1C1, "]", CompareMethod.Binary);
                int rowPointerLoop1;
                rowPointerLoop1 = Conversions.ToInteger(Strings.Mid(topFormulaR1C1, openBracketLoop1 + 2, closeBracketLoop1 - openBracketLoop1 - 2));
                closeBracketLoop2 = Strings.InStr(openBracketLoop2, blankFormula, "]", CompareMethod.Binary);
                int rowPointerLoop2;
                rowPointerLoop2 = Conversions.ToInteger(Strings.Mid(blankFormula, openBracketLoop2 + 2, closeBracketLoop2 - openBracketLoop2 - 2));
                // Trace with the top cell in row 10 holding "=R[-1]C" and the next cell in row 11
                // holding "=R[-2]C": rowDifference is 1 and -2 + 1 = -1, so the output becomes "="
                // + "R10" (that is, -1 + 10 + 1). The remaining text then gives "=R10C".
                if (rowPointerLoop2 + rowDifference == rowPointerLoop1)
                {
                    formulaToCopyDown = formulaToCopyDown + Strings.Mid(topFormulaR1C1, startLoop1, openBracketLoop1 - startLoop1);
                    formulaToCopyDown = formulaToCopyDown + "R" + (rowPointerLoop1 + topCellRow + 1).ToString();
                    startLoop1 = closeBracketLoop1 + 1;
                    startLoop2 = closeBracketLoop2 + 1;
                }
                else if (rowPointerLoop2 == rowPointerLoop1)
                {
                    formulaToCopyDown = formulaToCopyDown + Strings.Mid(topFormulaR1C1, startLoop1, closeBracketLoop1 - startLoop1 + 1);
                    startLoop1 = closeBracketLoop1 + 1;
                    startLoop2 = closeBracketLoop2 + 1;
                }
                else
                {
                    // Any other pair of offsets cannot be reconciled, so the whole formula is
                    // rejected.
                    return "";
                }
                openBracketLoop1 = Strings.InStr(startLoop1, topFormulaR1C1, "R[", CompareMethod.Binary);
                openBracketLoop2 = Strings.InStr(startLoop2, blankFormula, "R[", CompareMethod.Binary);
            }
            while (openBracketLoop1 != 0);
            // The tail after the last matched bracket is copied from the top formula.
            formulaToCopyDown = formulaToCopyDown + Strings.Mid(topFormulaR1C1, closeBracketLoop1 + 1);
            return formulaToCopyDown;
        }

        private bool rowAnchoringOptimised(IWorksheet sheetToOptimise)
        {
            var firstColumn = sheetToOptimise.Cells[ModelMakerOptions.Instance.FirstInputFunctionRow - 1, _myOptions.ConstantsColumn - 1];
            var secondColumn = sheetToOptimise.Cells[ModelMakerOptions.Instance.FirstInputFunctionRow - 1, _myOptions.FirstTimeColumn - 1];
            // The start cells are one row above the first input row, just left of the constants
            // and first time columns. The || means the second column is examined only when the
            // first made no change.
            return rowAnchoringOptimiseOneColumn(firstColumn) || rowAnchoringOptimiseOneColumn(secondColumn);
        }

        private bool rowAnchoringOptimiseOneColumn(IRange topLeftCell)
        {
            bool optimisationMade = false;
            if (string.IsNullOrEmpty(topLeftCell.Formula))
            {
                // When the start cell is empty, the scan jumps down to the next filled cell. If
                // that is empty too, there is nothing to process.
                topLeftCell = topLeftCell.EndDown;
                if (string.IsNullOrEmpty(topLeftCell.Formula))
                    return false;
            }
            do
            {
                if (rowAnchoringOptimised(topLeftCell))
                    optimisationMade = true;
                // Two jumps down move past the current filled block and on to the start of the
                // next one.
                topLeftCell = topLeftCell.EndDown.EndDown;
            }
            while (!string.IsNullOrEmpty(topLeftCell.Formula));
            return optimisationMade;
        }

        public NativeModelConverter(NetOffice.ExcelApi.Application ExcelApp)
        {
            // The given Excel instance is kept for reopening the finished workbook in
            // doFinalRecalcAndSave.
            _xlApp = ExcelApp;
        }

        ~NativeModelConverter()
        {
            // Only drops the reference. The finalizer does not quit the Excel application.
            _xlApp = null;
        }
    }
}

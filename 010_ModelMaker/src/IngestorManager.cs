/*
 * Turns a block of spreadsheet rows into nodes of the project shown on the MainScreen; the rows
 * come either from Excel through NetOffice or from a SpreadsheetGear workbook. The entry points
 * are the clipboard, the Excel selection, an IRange with a file name, or edits to an already
 * linked range. Each one checks its input, settles the name, units, time, constants and totals
 * columns, fills the static RowNameReader state, and hands the block to a BlockIngester. The
 * ingester's parsed formulas, series inputs, constant inputs and named ranges are then written
 * into the project. Column choices and the last workbook name sit in static fields, so the column
 * dialog appears once per workbook, and node building is marshalled onto the AppContainer thread
 * when it requires invoke. Each full ingest runs inside one undo composite, and rows named with a
 * trailing " POS" take the place of their like-named nodes at the end.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using ClipboardLinker;
using ExcelManager;
using LambdaProcessor;
using LambdaProcessor.Converters;
using FenbeRo;
using Microsoft.VisualBasic;
using NetOffice.ExcelApi;
using NetOffice.ExcelApi.Enums;
using SpreadsheetGear;
using UINext;
using UINext.Compatibility;
using UINext.Views;
using Exception = System.Exception;
using Range = NetOffice.ExcelApi.Range;
using Application = NetOffice.ExcelApi.Application;

namespace ModelMaker
{

    /// <summary>
    /// Keeps the MainScreen it writes into for instance ingests. Most of the work is done by static
    /// methods that take the project and handler as arguments, so static callers such as
    /// IngestUserModifications can act on any project.
    /// </summary>
    public sealed  class IngestorManager
    {
        BlockIngester __blockDigester;
        /// <summary>
        /// The setter first detaches this manager's UserInputNeeded and PossibleArrayEvent handlers
        /// from the previous ingester, then attaches them to the new one. Swapping ingesters
        /// therefore never leaves the old one calling back, and a null value simply detaches.
        /// </summary>
        BlockIngester _blockDigester
        {
            // MethodImplOptions.Synchronized on an instance member locks on this object, so get
            // and set cannot interleave across threads.
            [MethodImpl(MethodImplOptions.Synchronized)]
            get { return __blockDigester; }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                if ((BlockIngester)__blockDigester != null)
                {
                    __blockDigester.UserInputNeeded -= new BlockIngester.UserInputNeededEventHandler(_blockDigester_UserInputNeeded);
                    __blockDigester.PossibleArrayEvent -= new BlockIngester.PossibleArrayEventHandler(__blockDigester_PossibleArrayEvent);
                }

                __blockDigester = value;
                if ((BlockIngester)__blockDigester != null)
                {
                    __blockDigester.UserInputNeeded += new BlockIngester.UserInputNeededEventHandler(_blockDigester_UserInputNeeded);
                    __blockDigester.PossibleArrayEvent += new BlockIngester.PossibleArrayEventHandler(__blockDigester_PossibleArrayEvent);
                }
            }
        }

        /// <summary>
        /// Every ingester built in this class uses this handler. It shows the request text as a
        /// Yes/No alert, and UserOKToProceed becomes true only when the result is Yes; any other
        /// result leaves the ingester told not to proceed.
        /// </summary>
        private static void __blockDigester_PossibleArrayEvent(object sender, PossibleArrayEventArgs e)
        {
            e.UserOKToProceed = Messaging.ShowAlert(e.RequestText, MsgBoxStyle.YesNo) == MsgBoxResult.Yes;
        }

        /// <summary>
        /// Supplies Project, SchematicReportHandler and StatusMessage to the instance ingest path.
        /// </summary>
        private MainScreen _mainUI;

        /// <summary>
        /// Full name of the workbook read by the last instance ingest; a different name brings up
        /// the column dialog. The field is static, so the value is shared by every IngestorManager.
        /// </summary>
        private static string nameOfLastModelIngested;
        /// <summary>
        /// These five fields hold the columns last accepted in the dialog. They are static, so the
        /// choices carry across managers and are copied into the options on every later ingest
        /// while alerts are shown. They hold 0 until a dialog is first accepted.
        /// </summary>
        private static int firstTimeCol;
        private static int labelCol;
        private static int unitsCol;
        private static int constantsCol;
        private static int totalsCol;
       
        
        /// <summary>
        /// With requireAppContainer set, the constructor throws unless an active, running
        /// AppContainer exists. When a container exists, its MainScreen is used, and one is built
        /// on the container's thread first if the container has none. Without a container (the test
        /// path), the static MainScreen.Instance is created once and reused.
        /// </summary>
        public IngestorManager(Application excelApp, bool requireAppContainer = true)
        {
            if (requireAppContainer)
            {
                if (AppContainer.ActiveContainer == null || !AppContainer.ActiveContainer.IsRunning)
                    throw new Exception("Tried to get the MainScreen.Instance, but there is no currently running AppContainer for the current thread.");
            }

            if (AppContainer.ActiveContainer != null)
            {
                if (AppContainer.ActiveContainer.MainScreen == null)
                {
                    //we don't have a main screen in this app container
                    System.Action action = () => new MainScreen(excelApp, true);
                    // Construction runs through the container's Invoke. The new object is not kept
                    // here; the field is then read back from the container's MainScreen property.
                    AppContainer.ActiveContainer.Invoke(action);
                }
                _mainUI = AppContainer.ActiveContainer.MainScreen;
                return;
            }


            //this branch is hit for tests. We are in a thread, but there is no AppContainer
            if (MainScreen.Instance == null)
            {
                MainScreen.Instance = new MainScreen(excelApp, true);
            }
            _mainUI = MainScreen.Instance;
        }

        /// <summary>
        /// Reads the copied block through ClipboardLinker, using the given row and column letters.
        /// Any failure is sent to telemetry and shown as an alert, which ends the call, and a null
        /// range ends the call without a message.
        /// </summary>
        public void IngestClipboard(ModelMakerOptions pOptions, char rowCapLetter, char colCapLetter)
        {
            Range range;

            try
            {
                range = ClipboardLinker.ClipboardLinker.GetRange(rowCapLetter, colCapLetter);
            }
            catch (Exception e)
            {

                Telemetry.ReportException(e, null, false);
                Messaging.ShowAlert(
                    "There was a problem accessing the clipboard. Please try copying the range from Excel again. If this problem persists, you may need to uninstall and reinstall Openbox.");
                return;
            }

            if (range != null)
            {
               // EntireRow widens the block to full rows, so the configured name, units and time
               // columns are read even when the copy covered only some columns.
               Ingest(range.EntireRow, pOptions);
            }

        }

        /// <summary>
        /// Ingests the current Excel selection, then runs the ingestion Easter egg check; both
        /// arguments must be non-null.
        /// </summary>
        public void IngestSelection(Application ExcelApp, ModelMakerOptions Options)
        {

            if (ExcelApp == null) throw new ArgumentNullException("ExcelApp");
            if (Options == null) throw new ArgumentNullException("Options");
            Range pRange = null;
            try
            {
                // The selection is cast with as, so a selection of shapes or charts gives null and
                // nothing is ingested.
                pRange = ExcelApp.Selection as Range;

                if (pRange == null)
                    return;


                var testIngested = Ingest(pRange.EntireRow, Options);

                // The Easter egg check runs only after a successful ingest. Its failures are
                // reported to telemetry and do not change the outcome.
                if (testIngested)
                {
                    try
                    {
                        EasterEgg.ShowKeyIfAvailable(EasterEggs.eggIngestSelection, pRange);
                    }
                    catch (Exception e)
                    {
                        Telemetry.ReportException(e, null, false);
                        Telemetry.SubmitIssue("Problem checking for ingestion Easter egg", null);
                    }
                }
            }
            finally
            {
                // The selection wrapper is disposed on every path, including the early return and
                // any exception thrown by Ingest.
                if (pRange != null)
                {
                    pRange.Dispose();
                }
            }
        }

        /// <summary>
        /// if the container is running, it will check to see that it is running (in case Excel is busy during ingestion).
        /// </summary>
        private static void checkAppContainerRunning()
        {
            if (AppContainer.Instance != null && !AppContainer.Instance.IsRunning)
            {
                //we start the appContainer so that the MainWindow will be visible.
                Telemetry.SubmitLog("AppContainer was not running while ingesting... attempting to start");
                AppContainer.Instance.Run();
                Telemetry.SubmitLog("Attempted to start AppContainer");
            }
        }

        public Dictionary<string, List<SheetRowRef>> DuplicateNameLocations {get; private set;}

        /// <summary>
        /// Drives one full ingest. It builds a BlockIngester over the block, parses it against the
        /// project's names, records duplicate row names and checks opening balance references. It
        /// then builds nodes through openMainScreen, on the container's thread when needed. The
        /// PossibleArrayEvent handler is attached for the whole run and removed in finally.
        /// </summary>
        static bool IngestEither(RangeEither blockToIngest, ModelMakerOptions optionsToUse, Dictionary<string, NameEither> names, IProject project,
            ISchematicReportHandler handler, string containerName, out Dictionary<string, List<SheetRowRef>> duplicateNames)
        {
            
            // The name column comes from the shared ModelMakerOptions.Instance, while the other
            // columns come from optionsToUse. The last column is the block's own last used column.
            var blockDigester =
                new BlockIngester(blockToIngest, ModelMakerOptions.Instance.InputNameColumn, optionsToUse.ConstantsColumn,
                    optionsToUse.FirstTimeColumn, blockToIngest.NumberOfLastColumn, optionsToUse.FastTotalsColumn,
                    optionsToUse.InputUnitsColumn, optionsToUse.FirstInputFunctionRow, names);

            blockDigester.PossibleArrayEvent += __blockDigester_PossibleArrayEvent;
            // Rows the ingester cannot label are resolved by asking the user. The answers are
            // checked against the top-level node names of this project.
            joinUserInput(blockDigester, project);
            

            // The project's equation node names are handed to Parse so the ingester can resolve
            // references to nodes that already exist.
            blockDigester.Parse(project.GetEquationNodeNames);

            // The out dictionary receives each duplicate name with its sheet rows, converted from
            // the ingester's ranges.
            duplicateNames = setDuplicateNameLocations(blockDigester.DuplicateNamesAndWhere);


            //Anything used inside a TIME function needs to be on the same sheet as the TIME function. Otherwise, you would (presumably) be
            //assigning an input value to a variable on some other sheet with no way to trace or make it obvious.
            blockDigester.CheckForOpeningBalanceRefs();
            
            // Errors do not stop this path. The ingest carries on, and
            // putIngestedFormulasInMainScreen later lists each error in an Errors group.
            if (blockDigester.ErrorsFoundDuringIngestion)
            {
                var temp = blockDigester.ErrorList[0];
                blockDigester.PossibleArrayEvent -= __blockDigester_PossibleArrayEvent;
            }

            checkAppContainerRunning();


            try
            {
                // Off the container's thread, node building is marshalled through the container's
                // Invoke; otherwise it runs directly.
                if (AppContainer.ActiveContainer != null && AppContainer.ActiveContainer.InvokeRequired)
                {
                    AppContainer.ActiveContainer.Invoke(new System.Action(() => openMainScreen(blockDigester, RowNameReader.UnitsByLine, RowNameReader.Constants, optionsToUse, project, handler, containerName)));
                }
                else
                {
                    //it turned out that this can happen when multi threading through background workers, hence special code for that situation.
                    openMainScreen(blockDigester, RowNameReader.UnitsByLine, RowNameReader.Constants, optionsToUse, project, handler, containerName);
                }
                // True means node building finished without an exception. This holds even if the
                // ingester recorded errors or the user declined the merge prompt inside
                // openMainScreen.
                return true;
            }
            catch (COMException)
            {
                Messaging.ShowAlert("There was a problem accessing Excel. it may be busy. Please try again in a few moments.");
                // Only COMException is turned into the busy-Excel alert and a false result; other
                // exceptions propagate to the caller after the finally block.
                return false;
            }
            finally
            {
                blockDigester.PossibleArrayEvent -= __blockDigester_PossibleArrayEvent;
            } 

        }

        /// <summary>
        /// Converts each duplicate name's list of ranges into SheetRowRef entries under the same
        /// key, and an empty input gives an empty dictionary. For example, {"Cost": [r1, r2]}
        /// becomes {"Cost": [SheetRowRef(r1), SheetRowRef(r2)]}.
        /// </summary>
        private static Dictionary<string, List<SheetRowRef>> setDuplicateNameLocations(Dictionary<string, List<RangeEither>> duplicateNamesAndWhere)
        {
            var ret = new Dictionary<string, List<SheetRowRef>>();
            foreach (var duplicateName in duplicateNamesAndWhere)
            {
                ret.Add(duplicateName.Key, new List<SheetRowRef>());
                foreach (var range in duplicateName.Value)
                {
                    ret[duplicateName.Key].Add(new SheetRowRef(range));
                }
            }
            return ret;
        }

        /// <summary>
        /// Ingests a SpreadsheetGear range. The original Excel file name travels with the range so
        /// the block keeps its source, and after a successful ingest the optional comments are
        /// attached to nodes by name.
        /// </summary>
        public bool Ingest(IRange pRange, ModelMakerOptions optionsToUse, string containerName, string fullNameOfOriginalExcelFile, Dictionary<string, string> comments)
        {
            if (pRange == null) throw new ArgumentNullException("pRange");
            if (optionsToUse == null) throw new ArgumentNullException("optionsToUse");

            var success = privIngest(new RangeEither(pRange, fullNameOfOriginalExcelFile), optionsToUse, containerName);

            // Comments are applied only on success, so a cancelled dialog or a protected sheet
            // leaves the project untouched.
            if (success && comments != null)
            {
                addComments(_mainUI.Project, comments);
            }

            return success;

        }

        /// <summary>
        /// Looks up each key as an equation node name and overwrites that node's Comment. Keys with
        /// no matching node are skipped, and a null dictionary does nothing.
        /// </summary>
        private static void addComments(IProject project, Dictionary<string, string> comments)
        {
            if(comments == null) return;
            foreach (var comment in comments)
            { 
                var node = project.FindEqnNodeByName(comment.Key, false);
                if (node != null)
                {
                    node.Comment = comment.Value;
                }
            }
        }

        /// <summary>
        /// Ingests an Excel range with an empty container name. Unless alerts are suppressed, the
        /// user is therefore asked to name the container after the formulas are added.
        /// </summary>
        public bool Ingest(Range pRange, ModelMakerOptions optionsToUse)
        {
            if (pRange == null) throw new ArgumentNullException("pRange");
            if (optionsToUse == null) throw new ArgumentNullException("optionsToUse");

            return privIngest(new RangeEither(pRange), optionsToUse, "");

        }

        /// <summary>
        /// Shared body of both Ingest overloads. It checks the sheet, settles the columns (possibly
        /// through the dialog), collects workbook names, reads row names and units for the whole
        /// used area, and runs IngestEither. The caller's option columns are put back in finally.
        /// </summary>
        bool privIngest(RangeEither pRange, ModelMakerOptions optionsToUse, string containerName)
        {
            var activeBook = pRange.Worksheet.Workbook;

            // int.MinValue marks a column not yet read from the options. These five values are
            // captured before the dialog can overwrite the options, so the finally block can
            // restore them.
            int optionsColTimeCol = int.MinValue;
            int optionsColNameCol = int.MinValue;
            int optionsColUnitsCol = int.MinValue;
            int optionsColConst = int.MinValue;
            int optionsColtotal = int.MinValue;
            // A failure while reading the options is ignored. The column that failed and every
            // later one stay at int.MinValue.
            try
            {
                optionsColTimeCol = optionsToUse.FirstTimeColumn;
                optionsColNameCol = optionsToUse.InputNameColumn;
                optionsColUnitsCol = optionsToUse.InputUnitsColumn;
                optionsColConst = optionsToUse.ConstantsColumn;
                optionsColtotal = optionsToUse.FastTotalsColumn;
            }
            catch (Exception)
            {
                
            }


            try
            {
                //Formulas are not available on a protected sheet, so you can't ingest it.
                //Don't try to ingest a sheet if the sheet is protected. It means formulas are hidden.
                //Show this error AFTER in case a protected sheet was silently loaded.
                if (pRange.Worksheet.ProtectContents)
                {
                    Messaging.ShowAlert("Formulas are not accessible on a protected sheet, and so you cannot ingest it. Please unprotect the sheet and try again.", MsgBoxStyle.Exclamation);
                    return false;
                }

                
                // Workbook-level names keyed by name; Add throws on a repeated key.
                var names = new Dictionary<string, NameEither>();

                string oldStatus = _mainUI.StatusMessage;

             
                var ourFileName = getFileNameFromRange(pRange);
               

                // The column dialog appears only when the workbook's full name differs from the
                // last ingest's. For example, ingesting from Book1 twice shows it once, and moving
                // on to Book2 shows it again; the same workbook reuses the cached columns.
                if (nameOfLastModelIngested != ourFileName) //if its a new file, prompt to ingest new file's information
                {
                    nameOfLastModelIngested = ourFileName;

                    // With alerts suppressed the dialog is skipped, but the workbook name is still
                    // recorded.
                    if (!UIGlobals.SuppressAlerts)
                    {
                        // The dialog opens seeded with the option values passed in; the name
                        // column again comes from the shared ModelMakerOptions.Instance.
                        var ioModal = new IngestionOptions(optionsToUse.FirstTimeColumn, ModelMakerOptions.Instance.InputNameColumn, optionsToUse.InputUnitsColumn, optionsToUse.ConstantsColumn, optionsToUse.FastTotalsColumn);

                        if (ioModal.ShowDialog().GetValueOrDefault())
                        {
                            firstTimeCol = ioModal.FirstTimeColumn;
                            labelCol = ioModal.NameColumn;
                            unitsCol = ioModal.UnitsColumn;
                            constantsCol = ioModal.ConstantsColumn;
                            totalsCol = ioModal.TotalsColumn;
                        }
                        else
                        {
                            // Clearing the remembered name on cancel makes the next ingest of the
                            // same workbook ask again, rather than reuse columns the user never
                            // confirmed.
                            nameOfLastModelIngested = "";
                            return false;
                        }
                    }
                }

                //never cache if we are just doing regression. Otherwise, we would skip to options step the second time.
                if (!UIGlobals.SuppressAlerts)
                {
                    // The cached dialog choices are written into the caller's options only for the
                    // length of this ingest; the finally block restores the captured values.
                    optionsToUse.FirstTimeColumn = firstTimeCol;
                    optionsToUse.InputNameColumn = labelCol;
                    optionsToUse.InputUnitsColumn = unitsCol;
                    optionsToUse.ConstantsColumn = constantsCol;
                    optionsToUse.FastTotalsColumn = totalsCol;
                }

                _mainUI.StatusMessage = "Reading from Excel...";



                // Names come from Excel through a guarded call, or straight from the
                // SpreadsheetGear workbook. Only visible names are kept in either case.
                if (pRange.FromExcel)
                {
                    tryToAddExcelNames(activeBook, names);
                }
                else
                {
                    foreach(IName name in activeBook.SSGearBook.Names)
                    {
                        if(name.Visible) names.Add(name.Name, new NameEither(name));
                    }
                }


                // RowNameReader is static shared state. Resetting it here drops rows left from any
                // earlier ingest before this workbook's names, units and sections are read.
                RowNameReader.Reset();

                // The scan covers the whole sheet from the top-left cell to the last used cell,
                // not only the selected block, so labels and sections outside the selection are
                // known. The formula check below applies to that same area.
                var workbench = pRange.Worksheet.TopLeftToLastCell(true);
                if (!workbench.HasAnyFormulas)
                {
                    Messaging.ShowAlert("There are no formulas in the selected cells");
                    return false;
                }
                RowNameReader.ProcessNamesAndUnitsForBlock(workbench,
                    ModelMakerOptions.Instance.InputNameColumn, optionsToUse.InputUnitsColumn,
                    optionsToUse.FirstTimeColumn);

                
                Dictionary<string, List<SheetRowRef>> duplicateNames = new Dictionary<string, List<SheetRowRef>>();
               

                bool bIngested = IngestEither(pRange, optionsToUse, names, _mainUI.Project, _mainUI.SchematicReportHandler, containerName, out duplicateNames);
                
                // Replaced on every ingest that reaches this line, so it always reflects the
                // latest run.
                DuplicateNames = duplicateNames;

                // The status text saved before reading is put back once node building returns.
                _mainUI.StatusMessage = oldStatus;

                return bIngested;
            }
            finally
            {
                // The caller's option columns are restored unless alerts are suppressed, in which
                // case they were never overwritten. The test compares the current FirstTimeColumn
                // against int.MinValue.
                if (!UIGlobals.SuppressAlerts && optionsToUse.FirstTimeColumn > int.MinValue)
                {
                    optionsToUse.FirstTimeColumn = optionsColTimeCol;
                    optionsToUse.InputNameColumn = optionsColNameCol;
                    optionsToUse.InputUnitsColumn = optionsColUnitsCol;
                    optionsToUse.ConstantsColumn = optionsColConst;
                    optionsToUse.FastTotalsColumn = optionsColtotal;
                }

            }
        }


        /// <summary>
        /// Collects the visible workbook names from Excel. Both the Names collection and each
        /// Visible flag are read through ExcelTrier, and a null collection leaves the dictionary
        /// unchanged.
        /// </summary>
        private void tryToAddExcelNames(WorkbookEither activeBook, Dictionary<string, NameEither> names)
        {
            
            var n = ExcelTrier.tryExcelFunction(() => (object)activeBook.ExcelBook.Names, false, false);

            if (n == null) return;
            try
            {
                foreach (var tName in (Names)n)
                {
                    // A null result from the guarded Visible read counts as not visible, so that
                    // name is skipped.
                    if (ExcelTrier.tryExcelFunction(() => tName.Visible, false, false) ?? false)
                    {
                        names.Add(tName.Name, new NameEither(tName));
                    }
                }
            }
            catch (Exception e)
            {
                // Any exception, including a repeated name rejected by Add, stops the loop but
                // keeps the names added so far. It is logged together with the total name count.
                Telemetry.SubmitIssue("Couldn't process names. " + e.Message + "\n There are :" + ((Names)n).Count, null);
            }
        }

        /// <summary>
        /// Duplicate row names found by the last instance ingest, each mapped to the sheet rows
        /// where it appears.
        /// </summary>
        public Dictionary<string, List<SheetRowRef>> DuplicateNames { get; private set; }


        /// <summary>
        /// The workbook's full name, path included, serves as the cache key for the column dialog.
        /// </summary>
        private static string getFileNameFromRange(RangeEither pRange)
        {
            return pRange.Worksheet.Workbook.FullName;

        }

        /// <summary>
        /// Fills RowNameReader from the sheet's whole used area without resetting it first, so the
        /// results add to whatever an earlier call stored. The method always returns true.
        /// </summary>
        public bool ProcessRowNamesOnSheet(WorksheetEither pSheet, ModelMakerOptions optionsToUse)
        {
            RowNameReader.ProcessNamesAndUnitsForBlock(pSheet.TopLeftToLastCell(true), optionsToUse.InputNameColumn, optionsToUse.InputUnitsColumn, optionsToUse.FirstTimeColumn);
            return true;
        }

        /// <summary>
        /// Same as the sheet version but limited to the given range. It also skips the reset and
        /// always returns true.
        /// </summary>
        public bool ProcessRowNamesInRange(RangeEither rng, ModelMakerOptions optionsToUse)
        {
            RowNameReader.ProcessNamesAndUnitsForBlock(rng, optionsToUse.InputNameColumn, optionsToUse.InputUnitsColumn, optionsToUse.FirstTimeColumn);
            return true;
        }

        
        /// <summary>
        /// Re-reads an already ingested block after the user edits it, and updates existing
        /// formulas, series inputs and constants in the given project. A protected sheet gets an
        /// alert and a false result. All other failures are caught, reported and shown, so callers
        /// only ever see false.
        /// </summary>
        public static bool IngestUserModifications(RangeEither pRange, ModelMakerOptions optionsToUse, IProject project,
            ISchematicReportHandler handler, bool useRangeMaxColumn = false)
        {
            if (pRange == null) throw new ArgumentNullException("pRange");
            if (optionsToUse == null) throw new ArgumentNullException("optionsToUse");
            if (project == null) throw new ArgumentNullException("project");

            // The number of primary-axis periods. It is used below to stretch the column count so
            // that every period's input cell is read.
            var lengthOfSeriesInputNumbers = project.TimeNode(TimeAxis.Primary).NumberOfPeriods;


            //Formulas are not available on a protected sheet, so you can't ingest it.
            //Don't try to ingest a sheet if the sheet is protected. It means formulas are hidden.
            //Show this error AFTER in case a protected sheet was silently loaded.
            if (pRange.Worksheet.ProtectContents)
            {
                Messaging.ShowAlert("Formulas are not accessible on a protected sheet, and so you cannot ingest it. Please unprotect the sheet and try again.", MsgBoxStyle.Exclamation);
                return false;
            }

            try
            {
                // An exception can arrive after some nodes were already updated; those changes
                // stay in the project.
                return IngestEitherUserModifications(pRange, optionsToUse, project, handler, lengthOfSeriesInputNumbers, useRangeMaxColumn);
            }
            catch (Exception e)
            {
                Messaging.ShowAlert("Sorry, there was a problem processing your changes to the spreadsheet. Some changes may not have been applied to the Openbox model.");
                
                Telemetry.ReportException(e, false, true);
                return false; //NOT ingested
            }
        }

        /// <summary>
        /// Parses the edited block and either reports the first error or applies the changes.
        /// Unlike IngestEither, a parse error stops the update here.
        /// </summary>
        static bool IngestEitherUserModifications(RangeEither pBlockToIngest, ModelMakerOptions optionsToUse, IProject project,
            ISchematicReportHandler handler, int lengthOfSeriesInputs, bool useRangeMaxColumn)
        {
            int columnCountToUse;
            if (useRangeMaxColumn)
            {
                // Nullable.Value throws when ColumnCount has no value; that exception reaches the
                // catch in IngestUserModifications.
                columnCountToUse = pBlockToIngest.ColumnCount.Value;
            }
            else
            {
                columnCountToUse = tryToGetLastColumn(pBlockToIngest);
            }

            //if negative, it means an exception occurred during GetLastnonemptyColumn.
            if (columnCountToUse < 0)
            {
                Messaging.ShowAlert(
                    "There was a problem accessing the workbook. This can occur if Excel is busy or it is in the middle of an editing operation. You may need to close and reopen the workbook.");
                return false;
            }

            // For example, with FirstTimeColumn 10 and 12 periods, columns up to 21 (the last
            // period) are read, even if the trailing cells are empty.
            if (!useRangeMaxColumn && columnCountToUse < optionsToUse.FirstTimeColumn + lengthOfSeriesInputs - 1)
                columnCountToUse = optionsToUse.FirstTimeColumn + lengthOfSeriesInputs - 1;

            // A SpreadsheetGear workbook set is locked while the ingester reads it and released in
            // finally. Excel ranges take no lock.
            IWorkbookSet workbookSet = null;
            try
            {
                if (!pBlockToIngest.FromExcel)
                {
                    workbookSet = pBlockToIngest.UnderlyingSSGearRange.WorkbookSet;
                    workbookSet.GetLock();
                }

                // Unlike IngestEither, this call passes null for workbook names and uses the
                // column count computed above.
                var blockDigestor = new BlockIngester(pBlockToIngest, optionsToUse.InputNameColumn,
                    optionsToUse.ConstantsColumn, optionsToUse.FirstTimeColumn, columnCountToUse,
                    optionsToUse.FastTotalsColumn,
                    optionsToUse.InputUnitsColumn, optionsToUse.FirstInputFunctionRow, null);

                blockDigestor.PossibleArrayEvent += __blockDigester_PossibleArrayEvent;
                joinUserInput(blockDigestor, project);
                
                blockDigestor.Parse(project.GetEquationNodeNames);
                blockDigestor.CheckForOpeningBalanceRefs();

                if (blockDigestor.ErrorsFoundDuringIngestion)
                {
                    return errorsFoundDuringIngestion(blockDigestor);
                }

                // Applies formulas first, then series inputs, then constants, so the later steps
                // can find nodes created or renamed by the earlier ones.
                return processedUserModifications(pBlockToIngest, optionsToUse, project, handler, blockDigestor);
            }
            finally
            {
                if (workbookSet != null) workbookSet.ReleaseLock();
            }
            
        }

        /// <summary>
        /// Applies the three kinds of change in a fixed order, detaches the array handler and
        /// reports success.
        /// </summary>
        private static bool processedUserModifications(RangeEither pBlockToIngest, ModelMakerOptions optionsToUse, IProject project,
            ISchematicReportHandler handler, BlockIngester blockDigestor)
        {
           
            processUserModificationsToFormulas(pBlockToIngest, optionsToUse, project, handler, blockDigestor);
            processUserModificationsSeriesInputs(project, blockDigestor, handler);
            ProcessUserModificationsConstantInputs(project, blockDigestor,optionsToUse, handler );
   
            blockDigestor.PossibleArrayEvent -= __blockDigester_PossibleArrayEvent;
            
            return true;
        }

        /// <summary>
        /// Writes each constant input value the ingester found into the project. A missing node is
        /// created as a constant input and moved into its row's section group under Inputs,
        /// creating that group if needed.
        /// </summary>
        private static void ProcessUserModificationsConstantInputs(IProject project, BlockIngester blockDigestor, ModelMakerOptions optionsToUse, ISchematicReportHandler handler)
        {
            var addedItems = false;
            var inputsGroup = project.InputsGroup;
            
            foreach (var newConstant in blockDigestor.ConstantInputValues)
            {
                MMElements elemsStuff;
                // The lookup can split a trailing bracketed subscript. For example, "Rate(UK)" can
                // return the "Rate" node together with the UK elements in elemsStuff.
                var itemExists = getNodeAndElemsUsingRegex(project, newConstant.Key, project.Dimensions,
                    out elemsStuff);

                if (itemExists == null)
                {
                    itemExists = addNewInput(newConstant.Key, true, handler, project);

                    if (inputsGroup != null)
                        itemExists.MoveToGroup(
                            expectedDestinationGroup(inputsGroup,
                                RowNameReader.GetSectionFor(itemExists.Name), true));
                    //true, which means add the group if we had to because we are adding new variables.

                }

                //make constant if not constant
                if (!itemExists.IsConstant)
                {
                    // Only inputs and placeholders are switched to constant. A formula node keeps
                    // its state, although the value below is still written to it.
                    if (itemExists.IsInput || itemExists.IsPlaceholder)
                    {
                        itemExists.IsConstant = true;
                    }
                }
                

                if (elemsStuff == null)
                {
                    addConstantScenarioValues(itemExists, null, newConstant.Value);
                }
                else
                {
                    addConstantScenarioValues(itemExists, elemsStuff, newConstant.Value);
                }

            }

            if (addedItems)
            {
                //pass in "" as a container name because we are passing in null for formulas to show,
                //which means there can't be any node whose name matches the container name, and all we really
                //want here is to get the equation node to be on the main ui.
                addNewItemsToModel(optionsToUse, project, handler, blockDigestor, "");

            }
        }

        /// <summary>
        /// Walks down from containerGroup, taking one child group per entry in list, and stops at
        /// the first empty entry. For example, ["Revenue", "Retail"] finds Revenue; if Retail is
        /// missing and createSubGroupIfNecessary is true, Retail is created under Revenue and
        /// returned. A null list returns containerGroup itself.
        /// </summary>
        private static FenbeRo.IGroupNode expectedDestinationGroup(FenbeRo.IGroupNode containerGroup, List<string> list, bool createSubGroupIfNecessary)
        {
            if (list == null) return containerGroup;
            var currGroup = containerGroup;
            for (var i = 0; i < list.Count; i++)
            {
                if (string.IsNullOrEmpty(list[i]))
                {
                    return currGroup;
                }
                // Only direct child groups are searched, with exact case-sensitive name matching.
                var search = currGroup.Children.OfType<IGroupNode>().Where(x => x.Name == list[i]).FirstOrDefault();
                if (search == null)
                {
                    if (createSubGroupIfNecessary)
                    {
                        // The new group is built with containerGroup's parent and then moved under
                        // the current group, so it ends up at the right depth.
                        var newChild = NodeFactory.Instance.GroupNode(containerGroup.Parent);
                        newChild.Name = list[i];
                        newChild.MoveToGroup(currGroup);
                        currGroup = newChild;
                    }
                    else
                    {
                        // Without permission to create, the deepest group found so far is
                        // returned.
                        return currGroup;
                    }
                }
                else
                {
                    currGroup = search;
                }
            }
            return currGroup;
        }

        /// <summary>
        /// Creates a variable through the handler, sets its constant flag and name, and places it
        /// in the project's Inputs group, or in the Unallocated group when the project has no
        /// Inputs group.
        /// </summary>
        private static FenbeRo.IEquationNode addNewInput(string itemName, bool isConstant, ISchematicReportHandler handler, IProject project)
        {
            var newInput = handler.AddVariable();
            newInput.IsConstant = isConstant;
            newInput.Name = itemName;
            var inputsGroup = project.InputsGroup;
            if (inputsGroup == null)
            {
                newInput.MoveToGroup(project.UnallocatedGroup);
            }
            else
            {
                newInput.MoveToGroup(inputsGroup);
            }

            return newInput;
        }

        /// <summary>
        /// Writes each series input the ingester found into the project. A missing node is created
        /// as a non-constant input with the row's units and moved into its section group.
        /// </summary>
        private static void processUserModificationsSeriesInputs(IProject project, BlockIngester blockDigestor, ISchematicReportHandler handler)
        {
            
            var inputsGroup = project.InputsGroup;
            
            foreach (var newInput in blockDigestor.SeriesInputValues)
            {
                MMElements elemsStuff;
               var itemExists = getNodeAndElemsUsingRegex(project , newInput.Key,project.Dimensions, out elemsStuff);
                if (itemExists == null)
                {

                    //we have to add the node, because there is (probably) not a subscript that corresponds to this input (the model is not premade with the subscripting required)
                    
                    itemExists = addNewInput(newInput.Key, false, handler, project);
                    // Units are set only on newly created nodes; existing nodes keep their units.
                    if (!String.IsNullOrEmpty(newInput.Value.Unit))
                    {
                        itemExists.Units = new Unit(newInput.Value.Unit);
                    }

                    if (inputsGroup != null)
                        itemExists.MoveToGroup(expectedDestinationGroup(inputsGroup,
                            RowNameReader.GetSectionFor(itemExists.Name),true )); 
                        //true - create section group if not found.

                }
                
                // ExcelSource is refreshed for new and existing nodes alike, so each node points
                // at the row just read.
                itemExists.ExcelSource = newInput.Value.ExcelSource;
                
                if (elemsStuff == null)
                {
                    //no subscripts
                    addSeriesValues(itemExists, newInput.Value);
                }
                else
                {
                    addSeriesValues(itemExists, elemsStuff, newInput.Value);
                }
            }
        }



        /// <summary>
        /// Updates the formula, units and pivot link of each parsed formula whose node already
        /// exists. If any name has no node, the whole ingester is handed on to addNewItemsToModel.
        /// </summary>
        private static void processUserModificationsToFormulas(RangeEither pBlockToIngest, ModelMakerOptions optionsToUse, IProject project,
            ISchematicReportHandler handler, BlockIngester blockDigestor)
        {
            bool addedItems = false;
            foreach (var pFormula in blockDigestor.ParsedFormulas)
            {
                var name = pFormula.Name;
                if (String.IsNullOrEmpty(name)) continue;

                //ending POS tells us to interpret this a little bit differently.
                if (name.EndsWith(" POS"))
                {
                    // Strips the 4-character suffix, so "Revenue POS" becomes "Revenue" and the
                    // formula updates the existing Revenue node.
                    name = name.Substring(0, name.Length - 4);
                }

                var itemExists = project.FindEqnNodeByName(name, false);
                if (itemExists == null)
                {
                    // Names without a node are not created here; they only mark that new items
                    // must be added afterwards.
                    addedItems = true;
                }
                else
                {
                    itemExists.EquationOBXInternal = pFormula.Formula;
                    itemExists.Units = new Unit(pFormula.Units);
                    if (pFormula.PivotTopLeft != null)
                    {
                        // The pivot table's top-left cell is stored as an absolute address,
                        // qualified with its sheet name when it lies on another sheet.
                        itemExists.PivotTableLink = WorkbookLevelAddress(pFormula.PivotTopLeft, pBlockToIngest, true, true);
                    }
                }
            }
            
            if (addedItems) //ie there was at least on "POS" that couldn't be matches
            {
                //pass in "" as a container name because we are passing in null for formulas to show,
                //which means there can't be any node whose name matches the container name, and all we really
                //want here is to get the equation node to be on the main ui.
                addNewItemsToModel(optionsToUse, project, handler, blockDigestor, "");

            }
        }

        /// <summary>
        /// Runs openMainScreen with UIGlobals.SuppressAlerts forced to true and puts the previous
        /// flag back afterwards. This keeps the naming dialog, the merge question and the main
        /// window from appearing while new nodes are added.
        /// </summary>
        private static void addNewItemsToModel(ModelMakerOptions optionsToUse, IProject project, ISchematicReportHandler handler, BlockIngester blockDigestor, string containerName)
        {
            var oldSuppressAlerts = UIGlobals.SuppressAlerts;
            UIGlobals.SuppressAlerts = true;

            if (AppContainer.ActiveContainer != null && AppContainer.ActiveContainer.InvokeRequired)
            {
                // Invoke waits for the work to finish before alerts are restored.
                AppContainer.ActiveContainer.Invoke(new System.Action(() => openMainScreen(blockDigestor, RowNameReader.UnitsByLine,
                    RowNameReader.Constants, optionsToUse, project, handler, containerName)));
            }
            else
            {
                openMainScreen(blockDigestor, RowNameReader.UnitsByLine,
                    RowNameReader.Constants, optionsToUse, project, handler, containerName);
            }

            UIGlobals.SuppressAlerts = oldSuppressAlerts;
        }

        /// <summary>
        /// Shows only the first error, with its sheet, row and description, then detaches the array
        /// handler and returns false.
        /// </summary>
        static bool errorsFoundDuringIngestion(BlockIngester blockDigestor)
        {
            var temp = blockDigestor.ErrorList[0];
            Messaging.ShowAlert("The section could not be ingested. There appears to be a problem on sheet " + temp.Worksheet + " at row " + temp.LocationOfError.Row + ": " + temp.Description + "\r\nYou should check that the right columns were specified for ingestion", MsgBoxStyle.Exclamation);
            blockDigestor.PossibleArrayEvent -= __blockDigester_PossibleArrayEvent;
            return false;
        }

        /// <summary>
        /// Writes a constant value. Multiple values go in as an array and require either subscript
        /// elements or a node that is already constant. A single value without elements becomes the
        /// equation text, for example 12 becomes "12". A single value with elements is stored for
        /// those elements only.
        /// </summary>
        private static void addConstantScenarioValues(IEquationNode itemExists, MMElements elements, ConstantInput value)
        {
            if (itemExists == null) throw new ArgumentNullException("itemExists");
            if (value == null) throw new ArgumentNullException("value");

            if (value.HasMultipleValues)
            {
                if (elements == null && (!itemExists.IsConstant))
                {
                    throw new InvalidOperationException("The value for " + itemExists.Name + " appears to have multiple values, but there is no indication in the name of the node that it is an array.");
                }
                itemExists.AddMultipleInputValues(elements, (object[])value.Value);

            }
            else if (elements == null)
            {
                itemExists.EquationLocal = value.Value.ToString();
            }
            else
            {
                itemExists.AddMultipleInputValue(elements, value.Value);
            }
        }

        /// <summary>
        /// Scans the trimmed key backwards, counting ")" up and "(" down, and returns the trailing
        /// balanced bracket group. For example, "Sales (North)" gives "(North)". A key whose last
        /// character is not a bracket gives just that last character. An unbalanced tail, or a
        /// group opening at index 0, gives "", because the loop never examines index 0.
        /// </summary>
        static string findPairedClosingBracketed(string key)
        {
            if (string.IsNullOrEmpty(key)) return "";
            var testKey = key.Trim();
            var open = testKey.Length - 1;
            var count = 0;
            do
            {
                if (testKey.Substring(open, 1) == ")")
                    count++;
                if (testKey.Substring(open, 1) == "(")
                    count--;
                open--;
            } while (open > 0 && count > 0);

            if (count == 0)
            {
                return testKey.Substring(open + 1);
            }
            else return "";
        }

        /// <summary>
        /// Finds the node for a key, splitting off a trailing subscript when the full key is not a
        /// node name. For example, "Sales (North)" gives the "Sales" node with elements parsed from
        /// "North". When the elements cannot be parsed, the node found for the full key is returned
        /// with null elements.
        /// </summary>
        static IEquationNode getNodeAndElemsUsingRegex(IProject project, string key, MMDimensions allDims, out MMElements elems)
        {
            elems = null;

            var testNode = project.FindEqnNodeByName(key, false);
            if (testNode != null) return testNode;

            //va34:z56  has no subscripts and is not a series input.
            //era87(di) no longer has square brackets

            var parenCombo = findPairedClosingBracketed(key);
            // Anything shorter than three characters, such as the single character returned for a
            // key with no closing bracket, cannot hold "(x)", so no subscript is tried.
            if (string.IsNullOrEmpty(parenCombo) || parenCombo.Length < 3) return null;

            var outp = key.Substring(0, key.LastIndexOf(parenCombo));
            var retNode  = project.FindEqnNodeByName(outp, false);
            if(retNode == null)
            {
                // TrimEnd with an empty character array removes trailing white space, so "Sales "
                // still finds "Sales".
                retNode = project.FindEqnNodeByName(
                    outp.TrimEnd(new char[] { }), false);
            }

            // The brackets are dropped and the inner text is parsed as elements, for example
            // "North" from "(North)".
            elems = getElemPart(parenCombo.ToString().Substring(1, parenCombo.Length - 2), retNode, allDims);
            if (elems == null)
            {
                return project.FindEqnNodeByName(key, false);
            }
            return retNode;


        }

        /// <summary>
        /// Parses subscript text into elements. With no node, the text is parsed against all
        /// project dimensions; with a node, against that node's own dimensions. An out-of-range
        /// failure returns null silently, and a duplicated-element failure shows an alert before
        /// returning null.
        /// </summary>
        private static MMElements getElemPart(string text, IEquationNode likelyNode, MMDimensions allDims)
        {
            try
            {
                if (likelyNode == null)
                    return new MMElements(text, allDims, false);

                return new MMElements(text, likelyNode.Dimensions, true);
            }
            catch (ArgumentOutOfRangeException )
            {
                return null;
            }
            catch (FenbeRo.CalmetoReportException)
            {
                var nameMsg = likelyNode?.Name;
                Messaging.ShowAlert("The array elements specified for " + nameMsg  + " don't make sense. Most likely, there is some duplication, where two elements from the same array have been used. Please check your spreadsheet and try again.");
                return null;
            }
        }

        /// <summary>
        /// Seems to work the trick to get the last column that is used within a range
        /// </summary>
        static int tryToGetLastColumn(RangeEither blockToIngest)
        {
            try
            {
                //this fails if the workbook is deep in an edit
                return blockToIngest.NumberOfLastColumn;
            }
            catch (COMException)
            {
                // -1 signals the failure; the caller treats any negative count as a busy or
                // mid-edit workbook and shows an alert.
                return -1;
            }
        }


        /// <summary>
        /// Gets the netoffice API to produce the excel address such that the downstream model maker parser
        /// can resolve it to something that SSGear can interpret. This is only one place around 4/19 that uses netoffice, everything else
        /// has been moved to SSGear
        /// </summary>
        /// <param name="xlRange"></param>
        /// <param name="rowAbsolute"></param>
        /// <param name="colAbsolute"></param>
        /// <returns></returns>
        private static string WorkbookLevelAddress(Range xlRange, RangeEither cellUsedIn, bool rowAbsolute, bool colAbsolute)
        {
            if (xlRange == null) throw new ArgumentNullException("xlRange");

            if (cellUsedIn != null)
            {
                // On the same sheet the result is a plain address such as "$B$3"; on another sheet
                // it is quoted and qualified, for example "'Pivot'!$B$3". A null cellUsedIn always
                // gives the qualified form.
                if ((xlRange.Worksheet.Name ?? "") == (cellUsedIn.Worksheet.Name ?? ""))
                    return xlRange.get_Address(rowAbsolute, colAbsolute, XlReferenceStyle.xlA1);
            }

            return "'" + xlRange.Worksheet.Name + "'!" + xlRange.get_Address(rowAbsolute, colAbsolute, XlReferenceStyle.xlA1);
        }




        /// <summary>
        /// Returns true at once when no parsed formula matches an existing node. Otherwise it asks
        /// the user, offering always and never answers, and goes ahead only on Yes.
        /// </summary>
        static bool okToMergeWithExistingNodes(List<ParsedFormulaProperties> formulasToShow, IProject proj)
        {
            var nodesWithSameName = getNodesSameNames(formulasToShow, proj);
            if (String.IsNullOrEmpty(nodesWithSameName)) return true;


            return Messaging.ShowAlertAllowAlwaysNever(UserMessageType.ItemsAlreadyExistWhenMerging, nodesWithSameName, proj) == MsgBoxResult.Yes;
        }

        /// <summary>
        /// Checks for name clashes with existing nodes and, if the user agrees, builds the ingested
        /// nodes. formulaUnits maps a row name to its units text, and listofConstants names the
        /// rows to mark constant.
        /// </summary>
        static void openMainScreen(BlockIngester blockIngester, Func<string, string> formulaUnits, List<string> listofConstants, ModelMakerOptions optionsToUse, IProject project,
            ISchematicReportHandler handler, string containerName)

        {
            var formulasToShow = blockIngester.ParsedFormulas;
            var seriesInputValues = blockIngester.SeriesInputValues;

            var addedVariables = new List<IEquationNode>(); //do not make an observable collection because we don't want the order we add in to be auto-order by some field.

            // Declining stops the ingest before any node is added and before the undo composite
            // opens.
            if(!okToMergeWithExistingNodes(formulasToShow, project)) return;
            
            putIngestedFormulasInMainScreen(blockIngester, formulaUnits, listofConstants, optionsToUse, project, handler, formulasToShow, seriesInputValues, ref addedVariables, containerName);

        }

        /// <summary>
        /// Builds everything from one ingester inside a single undo composite. It adds the formulas
        /// to a new container group, writes series, constant and named-range inputs, sets units and
        /// constancy, and checks diagram consistency. It then folds " POS" rows, lists errors and
        /// names the container.
        /// </summary>
        static void putIngestedFormulasInMainScreen(BlockIngester blockIngester, Func<string, string> formulaUnits, List<string> listofConstants, ModelMakerOptions optionsToUse, IProject project,
            ISchematicReportHandler handler, List<ParsedFormulaProperties> formulasToShow, Dictionary<string, BlockIngester.SeriesInputValue> seriesInputValues,
            ref List<IEquationNode> addedVariables, string containerName)
        {
            IGroupNode containerGroupVariable = null;

            // The composite is popped in finally, so a failing step still closes it.
            UndoManager.Instance.PushComposite("Ingest Excel Formulas");

            try
            {

                // The parent is chosen from the first formula's sheet, or is the Inputs group when
                // there are only inputs. A null parent makes AddGroup create the container at top
                // level.
                var parentGroupNode = getParentGroupNode(formulasToShow, blockIngester.SeriesInputValues.Any() || blockIngester.ConstantInputValues.Any(), project);

                // A container is created only when there are formulas. An inputs-only ingest
                // writes straight into existing or new input nodes and makes no container.
                if (formulasToShow.Any())
                {
                    if (Information.IsNothing(parentGroupNode))
                    {
                        containerGroupVariable = handler.AddGroup();
                    }
                    else
                    {
                        containerGroupVariable = handler.AddGroup(parentGroupNode);
                    }

                    foreach (var pFormula in formulasToShow)
                    {
                        addParsedFormula(pFormula, handler, containerGroupVariable, ref addedVariables, project);
                    }
                }

                // Inputs are written after the formula nodes exist so the name lookups can find
                // them. Units and constancy come last and touch only added nodes that still have
                // no units.
                processUserModificationsSeriesInputs(project, blockIngester, handler);
                ProcessUserModificationsConstantInputs(project, blockIngester, optionsToUse, handler);
                processNamedRangeValues(blockIngester, handler, project);
                //NOW set the units and constant status for all new variables.
                setUnitsAndConstancyForAllAddedNodes(addedVariables, listofConstants, formulaUnits);

                foreach (var thisNewVariable in addedVariables)
                {
                    // Stocks and nodes without a group are left out of the diagram consistency
                    // check.
                    if (!(thisNewVariable is StockNode) && thisNewVariable.Group != null)
                    {
                        DiagramValidator.EquationConsistentWithDiagram(thisNewVariable);
                    }
                }


                // " POS" folding runs over the whole project once every new node is in place.
                deleteItemsWithPos(project);

                if (blockIngester.ErrorList.Count > 0)
                {
                    // The Errors group sits under this run's container, or under Unallocated when
                    // no container was made.
                    var errorGroup = handler.AddGroup(containerGroupVariable ?? project.UnallocatedGroup);
                    errorGroup.Name = "Errors";
                    foreach (IngestionError pError in blockIngester.ErrorList)
                    {
                        //error is about node we couldn't add to the model
                        bool bWasNameMatch = false;
                        string tName = pError.Name;
                        // Builds a three-line note, for example "Address: C5", "Formula: =B5*2"
                        // and "Description:Unknown name", joined with Environment.NewLine.
                        string desc = string.Format("Address: {1}{0}Formula: {2}{0}Description:{3}", Environment.NewLine,
                            pError.CellReference, pError.Formula, pError.Description);

                        foreach (IEquationNode tFormulaNode in addedVariables) 
                        {
                            // The note goes to the first added input or placeholder with the
                            // error's name, appended on a new line when that node already has a
                            // comment.
                            if (tFormulaNode.Name == tName)
                            {
                                if (tFormulaNode.IsPlaceholder ||  tFormulaNode.IsInput)
                                {
                                    if (string.IsNullOrEmpty(tFormulaNode.Comment))
                                    {
                                        tFormulaNode.Comment = desc;
                                    }
                                    else
                                    {
                                        tFormulaNode.Comment = string.Format("{0}{1}{2}", tFormulaNode.Comment,
                                            Environment.NewLine, desc);
                                    }
                                    bWasNameMatch = true;
                                    break;
                                }
                            }
                        }

                        if (!bWasNameMatch)
                        {
                            var tNode = handler.AddVariable();
                            // UnusedName keeps the label unique, so two errors for the same name
                            // produce two distinct nodes.
                            tNode.Name = project.UnusedName(true, $"Error - {pError.Name}");
                            tNode.Comment = desc;
                            errorGroup.Children.Add(tNode);
                        
                        }


                    }
                }

                // The main window is shown only when alerts are not suppressed and it is hidden,
                // on the container's thread when required.
                var appContainer = AppContainer.ActiveContainer;
                if (!UIGlobals.SuppressAlerts)
                {
                    if (appContainer.IsMainWindowHidden)
                    {
                        if (appContainer.InvokeRequired)
                        {
                            System.Action action = () => appContainer.MainWindowServiceProvider.Show();
                            appContainer.Invoke(action);
                        }
                        else
                        {
                            appContainer.MainWindowServiceProvider.Show();
                        }
                    }
                }


                // Placeholder properties and bracket renaming apply only to nodes inside the
                // container made in this run.
                if (containerGroupVariable != null)
                {
                    setPropertiesOfPlaceholders(containerGroupVariable, blockIngester.FASTIngredients, seriesInputValues);
                    dealWithSquareBracketsInNames(containerGroupVariable);
                }

                
                // Naming rules for the container. With alerts suppressed it gets a unique
                // "Imported" name. Otherwise the user is asked with a unique suggestion when no
                // name was given, or a given name is made unique. An empty answer leaves the name
                // AddGroup gave.
                if (formulasToShow.Any())
                {

                    if (UIGlobals.SuppressAlerts)
                    {
                        containerGroupVariable.Name = GiveUniqueNameToContainer("Imported", project);
                    }
                    else
                    {
                        AppContainer.TryBringToFront();
                        if (string.IsNullOrEmpty(containerName))
                        {
                            containerName = Messaging.ShowInput("What should the imported component be called?",
                                GiveUniqueNameToContainer("Imported", project), ContainerNameValidator, project,
                                "That is not a valid module name.");
                        }
                        else
                        {
                            // For example, "Costs" becomes "Costs1" when a group called Costs
                            // already exists.
                            containerName = GiveUniqueNameToContainer(containerName, project);
                        }
                        if (!string.IsNullOrEmpty(containerName))
                        {
                            containerGroupVariable.Name = containerName;
                        }
                    }
                }
            }
            finally
            {
                
                UndoManager.Instance.PopComposite(false);
            }
        }

        /// <summary>
        /// Links each named range the ingester found to a node, creating a constant input when none
        /// exists. The name's current value is copied in, as a single value or as series values,
        /// for the whole node or for the subscript elements taken from the name.
        /// </summary>
        private static void processNamedRangeValues(BlockIngester blockIngester, ISchematicReportHandler handler, IProject project)
        {
            foreach (var namedRangeFound in blockIngester.NamedRangesFound)
            {
                MMElements elemsStuff;
                var itemExists = getNodeAndElemsUsingRegex(project, namedRangeFound.Key, project.Dimensions,
                    out elemsStuff);

                if (itemExists == null)
                {
                    itemExists = addNewInput(namedRangeFound.Key, true, handler, project);
                }

                itemExists.CustomNamedRange = namedRangeFound.Key; //so that we write back to excel.

                var value = getNamedRangeValues(namedRangeFound.Value);
                // Anything other than a List<object> is treated as a single value, including null
                // from a failed read. Convert.ToString turns that null into an empty string.
                var isSimpleValue = value as List<object> == null;
                if (elemsStuff == null)
                {
                    if (isSimpleValue)
                        itemExists.EquationLocal = Convert.ToString(value);
                    else
                        addSeriesValues(itemExists, null, value as List<object>, itemExists.TimeAxis);
                }
                else
                {
                    //Might be a scenario with array of constants for example
                    if (isSimpleValue)
                        itemExists.AddMultipleInputValue(elemsStuff, value);
                    else
                        addSeriesValues(itemExists, elemsStuff, value as List<object>, itemExists.TimeAxis);
                }
            }
        }

        /// <summary>
        /// Uses the referenced cells' value when the name points at cells, and otherwise the name's
        /// RefersTo text. Any exception gives null.
        /// </summary>
        private static object getNamedRangeValues(NameEither value)
        {
            try
            {
                var val = value.RefersToRange;
                if (val == null)
                    return value.RefersTo;
                else
                    return val.Value;
            }
            catch (Exception) //COM exception potentiall
            {
                return null;
                
            }
        }

        /// <summary>
        /// Adds worksheet LAMBDA functions as variables, on the container's thread when required.
        /// An empty list gets an alert and no work, and a failure is reported with the list and
        /// shown. The confirmation appears only when no exception occurred.
        /// </summary>
        public static void IngestLambdas(List<FunctionXL> listOfLambdas)
        {
            if(listOfLambdas == null) throw new ArgumentNullException("listOfLambdas");
            if (listOfLambdas.Count == 0)
            {
                Messaging.ShowAlert("The current workbook does not appear to contain any LAMBDAs.");
                return;
            }

            try
            {
                if (AppContainer.ActiveContainer != null && AppContainer.ActiveContainer.InvokeRequired)
                {
                    AppContainer.ActiveContainer.Invoke(
                        new System.Action(() =>
                        {
                            addLambdasToMainScreen(listOfLambdas);

                        }));
                }
                else
                {
                    //it turned out that this can happen when multi threading through background workers, hence special code for that situation.
                    addLambdasToMainScreen(listOfLambdas);

                }
            }
            catch (Exception)
            {
                Telemetry.SubmitIssue("Could not ingest these lambdas", listOfLambdas);
                Messaging.ShowAlert("Sorry there was a problem reading in those lambdas. This has been reported.");
                return;
            }
            Messaging.ShowAlert("Added the lambdas to the Openbox window", MsgBoxStyle.Information);

        }

        /// <summary>
        /// Converts each function and copies its name and equation onto a new variable from the
        /// active MainScreen's handler; the converted object itself is not added. Needs an active
        /// container that has a MainScreen.
        /// </summary>
        private static void addLambdasToMainScreen(List<FunctionXL> listOfLambdas)
        {
            var handler = AppContainer.ActiveContainer.MainScreen.SchematicReportHandler;
            foreach (var function in listOfLambdas)
            {
                var node = ConverterXLToEquationNode.Convert(function);
                var variable = handler.AddVariable();
                variable.Name = node.Name;
                variable.EquationOBXInternal = node.OBXEquation;
                variable.MakeConsistentWithDiagram();
            }
        }

        private static void dealWithSquareBracketsInNames(IGroupNode mainContainerVar)
        {

            //AddressRegex.FormulaRegex was changed so that Nodes could have reference in their names,
            //and our success with delimiting on [ ] has somewhat destroyed that. (It was to handle
            //cases like ABC[2010] where 2010 becomes an index, and we don't want ABC[2010]. Now there
            //seems to be a different reason to do this, which is to handle the case noted in GetSubscriptReference
            //about TimeR1C1 being an input... Since its input and the output is both named "Timer1C1" we
            //reach a stack overflow when trying to name the node, basically. So now, we have put parens back, for nodes.
            //There might be (probably are) repercussions to this, but we don't know what they are yet.

            foreach (var tVar in mainContainerVar.ChildrenEqnNodesIncludingSubGroups())
                {
                    string name = tVar.Name;
                    // Any name holding both brackets is renamed. For example, "ABC[2010]" becomes
                    // "ABC(2010)", or a unique variant from the parent when that name is taken.
                    if (name.Contains("[") && name.Contains("]"))
                    {
                        name = name.Replace("[", "(").Replace("]", ")");
                        tVar.Name = tVar.Parent.UnusedName(true, name);
                    }

                }
        }


        /// <summary>
        /// Fills in units for added nodes that have none, looked up by trimmed name; a stock's
        /// opening node receives the same units. Names found in the constants list are marked
        /// constant.
        /// </summary>
        static void setUnitsAndConstancyForAllAddedNodes(List<IEquationNode> addedVariables, List<string> listOfConstants, Func<string,string> formulaUnits)
        {
            foreach (var newVariable in addedVariables.Where(x => x.Units == null))
            {
                var nameToUse = Strings.Trim(newVariable.Name);

                try
                {
                    // A failure building the units is swallowed, leaving the node without units;
                    // the constant check below still runs.
                    newVariable.Units = new Unit(formulaUnits(nameToUse));
                    if (newVariable is StockNode)
                    {
                        var openingNode = ((StockNode)newVariable).InitialOpeningVariable;
                        if (openingNode != null)
                        {
                            openingNode.Units = newVariable.Units;
                        }

                    }
                }
                catch (Exception)
                {

                }

                // The constants list is matched against the untrimmed name, while the units lookup
                // above used the trimmed one.
                if (listOfConstants.Contains(newVariable.Name))
                {
                    newVariable.IsConstant = true;
                }
            }
        }

        /// <summary>
        /// Adds one parsed formula as a new node and either names it or merges it into an existing
        /// node of the same name. The new node, and for balances its opening variable, are recorded
        /// in addedVariables.
        /// </summary>
        static void addParsedFormula(ParsedFormulaProperties tFormula, ISchematicReportHandler handler, IGroupNode mainContainerVar, ref List<IEquationNode> addedVariables, IProject project)
        {

            // The lookup happens before the new, still unnamed node is created, so it can only
            // find a node that already existed.
            var itemExists = project.FindEqnNodeByName(tFormula.Name, false);

            IEquationNode newVariable, openingVariable;
            if (tFormula.IsBalance)
            {
                // A balance row becomes a stock. Its opening variable is tracked too, so it later
                // receives units and constancy.
                newVariable = handler.AddStock();
                openingVariable = ((IStockNode)newVariable).InitialOpeningVariable;
                addedVariables.Add(openingVariable);
            }
            else
            {
                newVariable = handler.AddVariable();
            }
            newVariable.ExcelSource = tFormula.ExcelSource;
            newVariable.Units = new Unit(tFormula.Units);
            if (tFormula.IsSeriesInput)
            {

                // A series input row stores its values as unsubscripted input values instead of an
                // equation.
                newVariable.AddMultipleInputValue(null, tFormula.SeriesInputValues.ToArray());
            }
            else
            {
                //turn off undo while setting equations.
                //It's a botch job, but seems to work for now.
                var temp = UIGlobals.PauseUpdates;
                // PauseUpdates is put back to its previous value even if setting the equation
                // throws.
                try
                {
                    UIGlobals.PauseUpdates = true;
                    newVariable.EquationOBXInternal = tFormula.Formula;
                }
                finally
                {
                    UIGlobals.PauseUpdates = temp;
                }
            }

            if (tFormula.IsConstantInput)
            {
                newVariable.IsConstant = true;
            }

            addedVariables.Add(newVariable);

            if (itemExists == null)
            {
                itemExists = project.FindEqnNodeByName(tFormula.Name, false);
            }

            if (itemExists == null)
            {
                //try to find the group that it should go in by working down the mainNodeAdded

                var tNames = RowNameReader.GetSectionFor(tFormula.Name);
                // A node with no existing match goes into the section groups recorded for its row
                // under this run's container, creating them as needed, or into Unallocated when
                // the row has no sections.
                if (tNames != null && tNames.Any())
                {
                    var finalGroup = expectedDestinationGroup(mainContainerVar, tNames, true);
                    newVariable.MoveToGroup(finalGroup);
                }
                else
                {
                    newVariable.MoveToGroup(project.UnallocatedGroup);
                }
                
            }

            if (itemExists == null)
            {
                newVariable.Name = tFormula.Name;
            }
            else
            {
                var merger = new MergeHelper();
                var errorMsg = "";
                // A node that already exists is merged with the new one. If the merge fails, the
                // old node's comment records that fact and both nodes remain.
                var mergedNode = merger.DoMerge(itemExists, newVariable, ref errorMsg);
                if (mergedNode == null)
                {
                    itemExists.Comment = itemExists.Comment + "\nCould not merge with " + newVariable.Name;
                }
                else
                {
                    // After a successful merge the result takes the name only when no node holds
                    // it any more. The merged node then replaces the new one in addedVariables.
                    if (project.FindEqnNodeByName(tFormula.Name, false) == null)
                    {
                        addedVariables.Remove(newVariable);
                        addedVariables.Add(mergedNode);
                        mergedNode.Name = tFormula.Name;
                    }
                }
            }

        }

        /// <summary>
        /// Picks an existing top-level group from the first formula's PossibleGroupName. The input
        /// sheet names map to "Inputs" and time sheet names to "Time"; when no group matches, the
        /// result is null.
        /// </summary>
        private static IGroupNode getParentGroupNode(List<ParsedFormulaProperties> formulasToShow, bool hasInputs, IProject project)
        {
            if (formulasToShow == null || !formulasToShow.Any())
            {
                if (hasInputs)
                {
                    return groupNodeIfExists("Inputs", project);
                }
                return null;
            }

            var possibleGroupName = formulasToShow.First().PossibleGroupName;

            if ((possibleGroupName ?? "") == GlobalConstants.SingleInputSheetName || (possibleGroupName ?? "") == "InpC")
            {
                return groupNodeIfExists("Inputs",project);

            }
             
            if (mightBeTimeSheetName(possibleGroupName))
            {
                return groupNodeIfExists("Time", project);
            }


            return groupNodeIfExists(possibleGroupName, project);

           
        }

        /// <summary>
        /// Exact, case-sensitive match on top-level groups; returns null when none matches.
        /// </summary>
        private static IGroupNode groupNodeIfExists(String pName, IProject project)
        {
            return project.TopLevelGroups.Where(x => x.Name == pName).FirstOrDefault();
        }

        /// <summary>
        /// For example, "Time - Quarterly" and "Time.Headers - Annual" return true, while
        /// "Timeline", null and empty return false.
        /// </summary>
        private static bool mightBeTimeSheetName(String pName)
        {
            if (String.IsNullOrEmpty(pName)) return false;
            if (pName.StartsWith("Time - ")) return true;
            if (pName.StartsWith("Time.Headers - ")) return true;
            return false;
        }

        /// <summary>
        /// Appends 1, 2, and so on until the name is free. For example, when "Imported" and
        /// "Imported1" exist the result is "Imported2"; a free base name is returned unchanged.
        /// </summary>
        private static string GiveUniqueNameToContainer(string baseName, IProject project)
        {
            if (project.ContainsGroupNodeOfName(baseName))
            {
                //keep trying with integers appended until we find
                int increment = 1;
                string testName;
                do
                {
                    testName = baseName + increment;
                    increment++;
                } while (project.ContainsGroupNodeOfName(testName));

                return testName;

            }

            else return baseName;
        }

        /// <summary>
        /// Case-insensitive match through ToUpper; returns null when there are no top-level nodes
        /// or none matches.
        /// </summary>
        private static INode GetTopLevelNodeByName(string testName, IProject project)
        {

            var col = project.TopLevelNodes;
            if (col == null || !col.Any()) return null;

            foreach (var node in col)
            {
                if (node.Name.ToUpper() == testName.ToUpper()) return node;
            }
            return null;
        }

        /// <summary>
        /// Folds "X POS" rows into X. The report lines of every node named X move to "X POS", those
        /// X nodes are removed, and "X POS" is renamed to X.
        /// </summary>
        static void deleteItemsWithPos(IProject proj)
        {

            // Length of " POS", which is 4.
            var posLength = "POS".Length + 1;

            // A snapshot list, so removing and renaming nodes below does not disturb the
            // enumeration or the matches.
            var lClone = proj.EquationNodes().ToList();
            if (lClone.Any())
            {
                string trimmedName;
                var posVars = new List<IEquationNode>();
                var oldVars = new List<IEquationNode>();

                foreach (var pVariable in lClone)
                {
                    if (pVariable.Name.EndsWith(" POS"))
                    {
                        trimmedName = pVariable.Name.Substring(0, pVariable.Name.Length - posLength);
                        // This is a deferred query over the snapshot, so it is evaluated each time
                        // it is used.
                        var match = lClone.Where(x => x.Name == trimmedName);

                        if (match.Any())
                        {
                            posVars.AddRange(match);
                        }
                        oldVars.Add(pVariable);

                        repointReportLines(pVariable, match);
                    }
                }
                // Removal comes before renaming, so each "X POS" node can take the name X that was
                // just freed.
                foreach (var tVar in posVars)
                {
                    proj.RemoveNode(tVar, true, true);
                }
                foreach (var bVar in oldVars)
                {
                    var tName = bVar.Name;
                    bVar.Name = tName.Substring(0, tName.Length - posLength);
                }
            }
        }
        /// <summary>
        /// Copies the lines into a new list so the source collection can be cleared without losing
        /// them.
        /// </summary>
        private static IEnumerable<IReportLine> cloneLines(IEnumerable<IReportLine> lines)
        {
           
            var tLines = new List<IReportLine>();
            foreach (var item in lines)
            {
                tLines.Add(item);
            }
            return tLines;

        }

        /// <summary>
        /// Moves every report line of each matched node onto tNode. SwitchSignForReport is read
        /// before the move and written back after it, so each line keeps the sign it had.
        /// </summary>
        private static void repointReportLines(IEquationNode tNode, IEnumerable<IEquationNode> negVars)
        {
            foreach (var pVar in negVars)
            {
                var tLines = cloneLines(pVar.ReportLines);
                pVar.ReportLines.Clear();
                foreach (var rl in tLines)
                {
                    var switchSign = rl.SwitchSignForReport;
                    rl.AssociatedSchematicNode = tNode;
                    rl.SwitchSignForReport = switchSign;
                }
            }
        }

        /// <summary>
        /// Lists the formula names that already exist as nodes. For example, Cost and Price give
        /// "Cost", then " ," and "Price", each followed by a new line. Empty text means no clash.
        /// </summary>
        private static String getNodesSameNames(List<ParsedFormulaProperties> formulasToShow, IProject proj)
        {
            var sb = new System.Text.StringBuilder("");
            foreach (var pFormula in formulasToShow)
            {
                if (proj.FindEqnNodeByName(pFormula.Name, false) != null)
                {
                    if (sb.Length != 0) sb.AppendLine(" ,");
                    sb.AppendLine(pFormula.Name);

                    
                }
            }
            return sb.ToString();
        }

        /// <summary>
        /// Walks the container and all its subgroups. An input or placeholder with a FAST
        /// ingredient becomes a constant with the constant-column value or an input with series
        /// values on the primary axis, and takes the ingredient's units. Series input values with
        /// the same name are applied after that.
        /// </summary>
        static void setPropertiesOfPlaceholders(IGroupNode mainContainerVar, Dictionary<string, LineItemIngester> FASTIngredients, Dictionary<string, BlockIngester.SeriesInputValue> SeriesInputValues)
        {
            foreach (var tNode in mainContainerVar.Children)
            {
                var tGroup = tNode as IGroupNode;
                if (tGroup != null)
                {
                    setPropertiesOfPlaceholders(tGroup,FASTIngredients,SeriesInputValues);
                }
                var tEq = tNode as IEquationNode;
                if (tEq != null)
                {
                    if (tEq.IsInput || tEq.IsPlaceholder)
                    {
                        if (FASTIngredients.ContainsKey(tEq.Name))
                        {
                            var thisIngester = FASTIngredients[tEq.Name];
                            if (thisIngester.IsConstantFormula)
                            {
                                tEq.IsConstant = true;
                                tEq.EquationLocal = thisIngester.ValueInConstantColumn;
                            }
                            else
                            {
                                tEq.IsConstant = false;
                                addSeriesValues(tEq, null, thisIngester.SeriesInputValues, TimeAxis.Primary);
                            }

                            tEq.Units = NodeFactory.Instance.Unit(thisIngester.UnitsText);


                        }

                        if (SeriesInputValues.ContainsKey(tEq.Name))
                        {
                            addSeriesValues(tEq, SeriesInputValues[tEq.Name]);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// An empty or null list clears the values, by setting the equation to empty text when
        /// there are no elements or by removing the values for those elements. Otherwise the values
        /// are added as an array. A secondary axis marks the node as non-primary input; the flag is
        /// never cleared here.
        /// </summary>
        private static void addSeriesValues(IEquationNode eqnNode, MMElements elems, List<Object> list, TimeAxis axis)
        {
            if (list == null || !list.Any())
            {
                if(elems == null)
                    eqnNode.EquationLocal = "";
                else
                    eqnNode.RemoveMultipleInputValues(elems, true);
            }
            else
            {
                eqnNode.AddMultipleInputValues(elems, list.ToArray());
            }

            if (axis == TimeAxis.Secondary)
            {
                eqnNode.NonPrimaryInput = true;
            }
            

        }
        /// <summary>
        /// Writes a series input to the whole node, with no subscript elements.
        /// </summary>
        private static void addSeriesValues(IEquationNode eqnNode, BlockIngester.SeriesInputValue seriesInputValue)
        {
            addSeriesValues(eqnNode, null, seriesInputValue.values, seriesInputValue.axis);
        }

        /// <summary>
        /// Writes a series input for the given subscript elements.
        /// </summary>
        private static void addSeriesValues(IEquationNode eqnNode, MMElements elems, BlockIngester.SeriesInputValue seriesInputValue)
        {
            addSeriesValues(eqnNode, elems, seriesInputValue.values, seriesInputValue.axis);
        }

        /// <summary>
        /// Returns false when the name matches any top-level node ignoring case; for example,
        /// "imported" clashes with "Imported". With no top-level nodes, every name passes.
        /// </summary>
        internal static bool ContainerNameValidator(string testName, IProject project)
        {
            var upperName = testName.ToUpper();
            var col = project.TopLevelNodes;
            if (col == null || !col.Any()) return true;
            foreach (var node in col)
            {
                if (node.Name.ToUpper() == upperName) return false;
            }
            return true;
        }

        /// <summary>
        /// Instance handler for ingesters assigned through the _blockDigester property. It asks the
        /// user and checks the answer against this manager's project.
        /// </summary>
        private void _blockDigester_UserInputNeeded(string UserMessage, string WorksheetWithIssue, RowAndColFromCellRef CellWithIssue, ref string UserResponse, ref bool UserCancel)
            => askUser(UserMessage, _mainUI.Project, ref UserResponse, ref UserCancel);

        /// <summary>
        /// Joins the question of the digesters made here (a used row without a label) to the user.
        /// </summary>
        static void joinUserInput(BlockIngester digester, IProject project)
        {
            // Each call adds one more subscription. Every ingester passed in here is newly built,
            // so each one gets a single handler.
            digester.UserInputNeeded += (string message, string sheet, RowAndColFromCellRef cell, ref string response, ref bool cancel) =>
                askUser(message, project, ref response, ref cancel);
        }

        /// <summary>
        /// Asks for a name, checked by ContainerNameValidator. An empty or null answer sets
        /// UserCancel, and the answer is passed back either way.
        /// </summary>
        private static void askUser(string UserMessage, IProject project, ref string UserResponse, ref bool UserCancel)
        {
            var testString = Messaging.ShowInput(UserMessage, "", ContainerNameValidator, project, "");

            if (string.IsNullOrEmpty(testString))
            {
                UserCancel = true;
            }
            else
            {
                UserCancel = false;
            }

            UserResponse = testString;
        }
    }
}

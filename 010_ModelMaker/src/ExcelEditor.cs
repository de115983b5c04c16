using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using System.Drawing;

using NetOffice.ExcelApi;
using DataIngestion;
using ExcelManager;
using FenbeRo;
using UISupport;
using UINext.Compatibility;
using Application = NetOffice.ExcelApi.Application;
using System.IO;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using NetOffice.ExcelApi.Enums;

namespace ModelMaker
{
    /// <summary>
    /// Has only static members, and its only fields are two colours, so every call works on the
    /// Excel objects and options passed in; methods that change Excel-wide settings read the old
    /// values first and put them back before returning.
    /// </summary>
    public sealed class ExcelEditor
    {
        /// <summary>
        /// Colour paired by name with new or modified rows, whose sheet names start with
        /// obxUserGreen.
        /// </summary>
        public static readonly Color NEWMODIFIEDROW = Color.Green;

        /// <summary>
        /// Colour paired by name with deleted rows, whose sheet names start with obxUserRed.
        /// </summary>
        public static readonly Color DELETEDROW = Color.Red;

        /// <summary>
        /// Entry point that gathers the flagged rows of the active workbook and applies them to the
        /// project held by mainScreen. Returns true only when both passes succeed; any exception
        /// from collecting or applying is reported and turned into false.
        /// </summary>
        public static bool IngestUserChanges(NetOffice.ExcelApi.Application excelApp, MainScreen mainScreen, ModelMakerOptions options)
        {
            if (excelApp == null) throw new ArgumentNullException("excelApp");
            if (mainScreen == null) throw new ArgumentNullException("mainScreen");
            if (options == null) throw new ArgumentNullException("options");

            try {
                return ExcelEditor.IngestUserChanges(WorkbookUserChanges(excelApp.ActiveWorkbook, options), excelApp, options, mainScreen);
            } catch (Exception ex) {
                // The inner steps drive the wait form's progress, so it is closed here; otherwise
                // a failure would leave it on screen.
                WaitForm.CloseWaitForm();
                Telemetry.ReportException(ex, null, true);
                return false;
            }
        }

        /// <summary>
        /// Wraps the NetOffice workbook in a WorkbookEither and collects its flagged rows, or
        /// returns null when there is no workbook, such as when Excel has no active one.
        /// </summary>
        public static UserChanges WorkbookUserChanges(NetOffice.ExcelApi.Workbook wb, ModelMakerOptions options)
        {
            if (wb == null) {
                // Caller will handle this: It may be that the firstrun hasn't been executed, so not a real problem
                return null;
            }

            WorkbookEither twb = new WorkbookEither(wb);
            return GetModifiedRows(twb, options);
        }

        /// <summary>
        /// Applies collected changes in a fixed order: new and modified rows first, then deleted
        /// rows. A failing first pass returns false before any node is deleted. Expects both
        /// UserChangesType keys to be present, as GetModifiedRows adds both even when they stay
        /// empty.
        /// </summary>
        public static bool IngestUserChanges(
            UserChanges userChanges,
            NetOffice.ExcelApi.Application excelApp,
            ModelMakerOptions options,
            MainScreen mainScreen)
        {
            WaitForm.SetProgressValueAndMessage(3, "Processing new/modified rows...");
            UserChangesOfOneType newModified = userChanges[UserChangesType.NewModified];

            // Any() is true only when at least one sheet has an entry, so the ingestor and its
            // workbook checks are skipped when nothing was flagged.
            if (newModified.Any() && !IngestNewModifiedRows(excelApp, options, newModified, mainScreen.Project, mainScreen.SchematicReportHandler)) {
                return false;
            }

            WaitForm.SetProgressValueAndMessage(4, "Processing deleted rows...");
            UserChangesOfOneType deleted = userChanges[UserChangesType.Deleted];
            if (deleted.Any() && !ExcelEditor.IngestDeletedRows(excelApp, mainScreen, options, deleted))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Builds a map from change type to sheet name to row numbers. For example, a sheet whose
        /// obxUserGreen names give rows 5 and 7 and whose obxUserRed name gives row 9 yields
        /// NewModified[sheet] = [5, 7] and Deleted[sheet] = [9].
        /// </summary>
        private static UserChanges GetModifiedRows(WorkbookEither wb, ModelMakerOptions options)
        {
            int rowNumber;
            UserChanges userModifications = new UserChanges
            {
                {
                    UserChangesType.NewModified,
                    new UserChangesOfOneType()
                },
                {
                    UserChangesType.Deleted,
                    new UserChangesOfOneType()
                }
            };

            foreach (WorksheetEither sht in wb.Worksheets.Values) {
                // Passing false excludes sheets whose matched property value is 0, so flags on the
                // cover sheet are never collected.
                if (IsOpenboxSheet(sht.UnderlyingXLSheet, false)) {
                    string shtName = sht.Name;
                    Dictionary<string, NameEither> shtNames = sht.Names;
                    if (shtNames.Count > 0) {
                        foreach (NameEither rangeName in shtNames.Values) {
                            string name = rangeName.Name;
                            if (name.StartsWith("obxUserGreen")) {
                                // The sheet entry is created before the row number is checked, so
                                // a sheet whose matching names yield no positive row ends up with
                                // an empty list.
                                if (!userModifications[UserChangesType.NewModified].ContainsKey(sht.Name)) {
                                    userModifications[UserChangesType.NewModified].Add(sht.Name, new List<int>());
                                }
                                rowNumber = NamedRangeHelper.ExtractRowNumberFromNamedRange(name);
                                // A row number of 0 or less is treated as no row and dropped.
                                if (rowNumber > 0) {
                                    userModifications[UserChangesType.NewModified][sht.Name].Add(rowNumber);
                                }
                            }
                            if (name.StartsWith("obxUserRed")) {
                                if (!userModifications[UserChangesType.Deleted].ContainsKey(sht.Name)) {
                                    userModifications[UserChangesType.Deleted].Add(sht.Name, new List<int>());
                                }
                                rowNumber = NamedRangeHelper.ExtractRowNumberFromNamedRange(name);
                                if (rowNumber > 0) {
                                    userModifications[UserChangesType.Deleted][sht.Name].Add(rowNumber);
                                }
                            }
                        }
                    }
                }
            }

            return userModifications;
        }

        /// <summary>
        /// Sends each sheet's flagged rows to IngestorManager as row blocks. Returns false on an
        /// unset column, an inaccessible workbook, the first block that fails, or any exception;
        /// sheets and blocks not yet reached stay unprocessed.
        /// </summary>
        private static bool IngestNewModifiedRows(
            NetOffice.ExcelApi.Application excelApp,
            ModelMakerOptions options,
            UserChangesOfOneType userModified,
            IProject project,
            ISchematicReportHandler handler)
        {
            // The column comes from the shared ModelMakerOptions.Instance, not from the options
            // argument; 0 means no column is set, and the pass stops before touching Excel.
            int iInputNameColumn = ModelMakerOptions.Instance.InputNameColumn;
            string currentSheetName = "";
            if (iInputNameColumn == 0) {
                Messaging.ShowAlert("Invalid input name column!", MsgBoxStyle.Exclamation);
                return false;
            }
            WorkbookEither wb;
            // A PropertyGetCOMException here means the active workbook could not be read, so the
            // user is asked to close dialogs and leave cell editing.
            try {
                wb = new WorkbookEither(excelApp.ActiveWorkbook);
            } catch (NetOffice.Exceptions.PropertyGetCOMException) {
                Messaging.ShowAlert(
                    "Could not access the active workbook. Please check that there are no dialog boxes open, and no cells are being edited, and try again.",
                    MsgBoxStyle.Exclamation);
                return false;
            }

            try {
                IngestorManager ingestManager = new IngestorManager(excelApp, true);
                // Reset once per run, before any sheet's row names are processed.
                RowNameReader.Reset();
                foreach (string sheetNameText in userModified.Keys) {
                    currentSheetName = sheetNameText;
                    // Row names for the whole sheet are processed before any of its blocks are
                    // ingested, so this call has to stay ahead of the inner loop.
                    ingestManager.ProcessRowNamesOnSheet(wb.Worksheets[sheetNameText], options);
                    // Each RowMinMaxPair is ingested as one range from Min to Max.
                    System.Collections.Generic.List<RowMinMaxPair> rowBlocks = userModified.BlocksForSheet(sheetNameText);
                    foreach (RowMinMaxPair rowBlock in rowBlocks) {
                        WaitForm.SetMessage("Processing changes on sheet " + sheetNameText);
                        // Rows are addressed relative to the sheet's TopLeftToLastCell(false)
                        // range, the same anchor IngestDeletedRows and ClearColors use.
                        RangeEither rangeEither = wb.Worksheets[sheetNameText].TopLeftToLastCell(false).RowNumber(rowBlock.Min, rowBlock.Max);
                        // Empty ranges are skipped rather than sent to the ingestor.
                        if (!rangeEither.IsEmpty) {
                            int numberOfPeriods = project.TimeNode(TimeAxis.Primary).NumberOfPeriods;
                            // One failed block aborts the whole pass; blocks already ingested are
                            // not undone.
                            if (!IngestorManager.IngestUserModifications(rangeEither, options, project, handler, false)) {
                                return false;
                            }
                        }
                    }
                }

                return true;
            } catch (CalmetoReportException) {
                var message = "There was a problem processing the changes on this sheet '" + currentSheetName + "' .Excel has stopped responding. Please check that there are no Excel dialog boxes open and try again.";
                Telemetry.SubmitIssue(message, null);
                Messaging.ShowAlert(message);
                return false;
            } catch (Exception ex) {
                Telemetry.ReportException(ex, null, true);
                Messaging.ShowAlert("There was an unexpected problem processing changes on sheet " + currentSheetName);
                return false;
            }
        }

        /// <summary>
        /// For each deleted row, reads the node name from the configured input-name column and
        /// deletes every project node with that name. A name with no node only raises an alert and
        /// the loop goes on; an exception stops the loop with false, and nodes already deleted stay
        /// deleted.
        /// </summary>
        private static bool IngestDeletedRows(
            NetOffice.ExcelApi.Application excelApp,
            MainScreen mainScreen,
            ModelMakerOptions options,
            Dictionary<string, List<int>> userDeleted)
        {
            int iInputNameColumn = options.InputNameColumn;
            if (iInputNameColumn == 0) {
                Messaging.ShowAlert("Invalid input name column!", MsgBoxStyle.Exclamation);
                return false;
            }
            var excelWb = new WorkbookEither(excelApp.ActiveWorkbook);
            IProject project = mainScreen.Project;
            // An empty map is reported and gives false, although IngestUserChanges only calls this
            // with at least one sheet.
            if (userDeleted.Keys == null || !userDeleted.Keys.Any()) {
                Telemetry.SubmitIssue("Nothing deleted", null);
                return false;
            }
            try {
                foreach (string sheetName in userDeleted.Keys) {
                    // A null row list for any sheet stops the whole pass with false, even after
                    // earlier sheets were processed.
                    if (userDeleted[sheetName] == null) {
                        Telemetry.SubmitIssue("Nothing deleted on sheet " + sheetName, null);
                        return false;
                    }
                    // Row numbers are taken relative to this anchor range, the same one
                    // ClearColors uses.
                    RangeEither firstCellOnSheet = excelWb.Worksheets[sheetName].TopLeftToLastCell(false);
                    foreach (int rowNum in userDeleted[sheetName]) {
                        RangeEither rangeEither = firstCellOnSheet.RowNumber(rowNum);
                        int column = rangeEither.NumberOfLastColumn;
                        rangeEither.Cells(1, column);
                        // Cells(1, column) is relative to the row range, so this reads the
                        // input-name cell of that row. An empty cell gives a null Value, whose
                        // ToString call throws and ends the pass in the catch block.
                        object obj = rangeEither.Cells(1, iInputNameColumn).Value;
                        var nodeToDelete = obj.ToString();
                        // A trailing " POS" suffix is removed before lookup: "Revenue POS" becomes
                        // "Revenue", while "POS" alone has no leading space and is kept.
                        if (nodeToDelete.EndsWith(" POS"))
                        {
                            nodeToDelete = nodeToDelete.Substring(0, nodeToDelete.Length - 4); //Remove " POS"
                        }
                        // FindNodesByName can return several nodes, and all of them are deleted
                        // together by project.Delete.
                        List<IEquationNode> list = project.FindNodesByName(nodeToDelete, false);
                        // The alert shows the row's full address so the user can find the row
                        // whose name matched nothing.
                        if (list.Count == 0) {
                            Messaging.ShowAlert(
                                string.Format(
                                    "Deleted user rows ({0}): there is no node named '{1}'!",
                                    rangeEither.FullAddress,
                                    nodeToDelete),
                                MsgBoxStyle.Exclamation);
                        } else {
                            project.Delete(list);
                        }
                    }
                }
                return true;
            } catch (Exception ex) {
                Telemetry.ReportException(ex, null, true);
                return false;
            }
        }

        /// <summary>
        /// Recomputes the flagged rows from the workbook's names and resets the fill of each such
        /// row, new/modified and deleted alike. Only the fill changes; the names stay in place, so
        /// a later GetModifiedRows call still finds the same rows.
        /// </summary>
        public static void ClearUserColors(WorkbookEither wb, ModelMakerOptions options)
        {
            if (wb == null) throw new ArgumentNullException("wb cannot be null");
            if (options == null) throw new ArgumentNullException("options");
            UserChanges modifiedRows = GetModifiedRows(wb, options);
            UserChangesOfOneType userModifiedRows = modifiedRows[UserChangesType.NewModified];
            if (userModifiedRows.Count > 0) {
                ClearColors(wb, userModifiedRows);
            }
            UserChangesOfOneType userDeletedRows = modifiedRows[UserChangesType.Deleted];
            if (userDeletedRows.Count > 0) {
                ClearColors(wb, userDeletedRows);
            }
        }

        private static void ClearColors(WorkbookEither wb, Dictionary<string, List<int>> userRows)
        {
            foreach (string sheetName in userRows.Keys) {
                RangeEither firstCellOnSheet = wb.Worksheets[sheetName].TopLeftToLastCell(false);
                foreach (int rowNum in userRows[sheetName]) {
                    // Each flagged row's range gets InteriorColorIndex 0, whatever colour it had
                    // before.
                    int? newModified = 0;
                    firstCellOnSheet.RowNumber(rowNum).InteriorColorIndex = newModified;
                }
            }
        }

        /// <summary>
        /// Compares Workbook.Name, the file name without its folder, using ordinal case-sensitive
        /// equality. An empty name is reported and gives false, and a COMException while reading
        /// the workbook list also gives false instead of propagating.
        /// </summary>
        public static bool IsWorkbookOpen(NetOffice.ExcelApi.Application excelApp, string wbName)
        {
            if (excelApp == null) {
                throw new ArgumentNullException("excelApp");
            } else if (string.IsNullOrEmpty(wbName)) {
                Telemetry.SubmitIssue("Tried to close a workbook with no name", null);
                return false;
            }
            try {
                // A null workbook list, when Excel could not be reached, counts as not open.
                Workbooks wbs = ExcelTrier.tryGetWorkbooks(excelApp, false);
                if (wbs == null) return false;
                return wbs.Any(x => x.Name == wbName);
            } catch (COMException) {
                return false;
            }
        }

        /// <summary>
        /// Rebuilds the open workbook named sourceWorkbookName around the sheets of newXLModel and
        /// returns the rebuilt workbook, or null on failure. All edits happen on a read-only copy
        /// in a temp file; the source is closed and its file deleted only after every other step
        /// has succeeded, and the copy is then saved under the source's full name. newXLModel is
        /// closed without saving and its file deleted in the finally block whatever the outcome, so
        /// callers must not use it afterwards.
        /// </summary>
        public static NetOffice.ExcelApi.Workbook UpdateWorkbook(
            NetOffice.ExcelApi.Application excelApp,
            NetOffice.ExcelApi.Workbook newXLModel,
            string sourceWorkbookName,
            ModelMakerOptions options,
            string rawSourceModelDefinition)
        {
            if (excelApp == null) {
                throw new ArgumentNullException("excelApp");
            } else if (newXLModel == null) {
                throw new ArgumentNullException("newXLModel");
            } else if (options == null) {
                throw new ArgumentNullException("options");
            }
            string tempFileName = "";
            // Read before the try so the finally block can restore them; newModelFullName is taken
            // while newXLModel is still open so its file can be deleted after it is closed.
            bool logAllMessages = WaitForm.LogAllMessages;
            XlCalculation? oldCalculation = ExcelTrier.tryGetCalculation(excelApp, false);
            string newModelFullName =
                ExcelTrier.tryExcelFunction(
                    delegate { return newXLModel.FullName; }, false, true) as string;

            try {
                // LogAllMessages is forced on for the run and restored in finally; the wait form
                // has eight steps, matching the progress values 1 to 8 below.
                WaitForm.LogAllMessages = true;
                WaitForm.ShowWaitForm("Please wait...", 0, 8, false, false);
                NetOffice.ExcelApi.Worksheet worksheet = null;
                // Screen updating, interactivity and automatic calculation are off while sheets
                // are deleted and moved; finally turns them back on, restoring calculation only
                // when the old mode could be read.
                ExcelTrier.TrySetUpdating(excelApp, false);
                ExcelTrier.TrySetInteractive(excelApp, false);
                ExcelTrier.trySetCalculation(excelApp, XlCalculation.xlCalculationManual);
                // A workbook that is not open gives null here rather than an exception.
                NetOffice.ExcelApi.Workbook sourceWb = ExcelEditor.tryGetWorkbookName(excelApp, sourceWorkbookName);
                if (sourceWb == null) {
                    Messaging.ShowAlert("There was a problem accessing the Excel workbook. Try saving it, then closing and restarting Excel.");
                    Telemetry.SubmitIssue("Could not access the workbook " + sourceWorkbookName);
                    return null;
                }
                string sourceWbFullName =
                    ExcelTrier.tryExcelFunction(
                        delegate { return sourceWb.FullName; }, false, false) as string;
                // Without the full name the copy could neither get the right extension nor be
                // saved back under that name, so the run stops.
                if (string.IsNullOrEmpty(sourceWbFullName)) {
                    Messaging.ShowAlert("Could not get the name of the Excel workbook to modify.");
                    Telemetry.SubmitIssue("Could not access the full name of workbook " + sourceWorkbookName);
                    return null;
                }

                WaitForm.SetProgressValueAndMessage(1, "Creating a temporary file...");
                // The temp name keeps the source extension so Excel opens the copy in the same
                // format; a source ending in .xlsm gives a temp path such as tmpAB12.xlsm in the
                // user's temp folder.
                tempFileName = ExcelEditor.getTempFileWithDesiredExtension(Path.GetExtension(sourceWbFullName));
                // SaveCopyAs leaves the source open under its own name; if it throws,
                // tryToSaveCopy falls back to saving under the temp name and back again.
                ExcelEditor.tryToSaveCopy(sourceWb, tempFileName);
                // Custom XML is written to the temp file on disk before Excel opens it; for source
                // formats other than InsightMaker this call does nothing.
                ExcelEditor.CopyXMLSource(rawSourceModelDefinition, tempFileName, options);
                WaitForm.SetProgressValueAndMessage(2, "Opening the temporary file...");
                // Opened read-only; the final save is a SaveAs under a new name, so the flag does
                // not block it.
                NetOffice.ExcelApi.Workbook sourceWm = ExcelEditor.tryOpen(excelApp, tempFileName, true);
                // tryOpen has already alerted the user, so only telemetry is added; the source
                // workbook is unchanged at this point.
                if (sourceWm == null) {
                    Telemetry.SubmitIssue("There was a problem accessing the updated model. The original model has not been modified.");
                    return null;
                }

                WaitForm.SetProgressValueAndMessage(3, "Getting the old list of sheets...");
                Telemetry.SubmitLog("Getting the old list of sheets");
                // The old order is recorded before anything is deleted so PositionUserSheets can
                // later place user sheets next to the same neighbours.
                List<string> sheetsOrderedList = ExcelEditor.GetSheetsOrderedList(sourceWm);
                WaitForm.SetProgressValueAndMessage(4, "Deleting old sheets...");
                // Deletes the model sheets from the copy; a PowerBISheet is cleared and kept
                // instead and handed back through worksheet, which stays null when the copy has
                // none.
                ExcelEditor.DeleteOpenboxSheets(sourceWm, ref worksheet);
                WaitForm.SetProgressValueAndMessage(5, "Removing out of date named ranges...");
                // Names that also exist in newXLModel are deleted from the copy first, so the
                // sheets moved in next do not meet a name that is already defined.
                ExcelEditor.removeWorkbookNamesInDestThatExistInSource(newXLModel, sourceWm);
                WaitForm.SetProgressValueAndMessage(6, "Inserting the new sheets...");
                // Read before the move, since newXLModel loses its moved sheets afterwards.
                List<string> newSheetsOrderedList =
                    ExcelEditor.GetSheetsOrderedList(newXLModel);
                // A failed move aborts with null while the source workbook is still open and
                // unchanged.
                if (!ExcelEditor.MoveOpenboxSheets(newXLModel, sourceWm, worksheet)) {
                    Messaging.ShowAlert("There was a problem moving sheets. Aborting...");
                    return null;
                }

                WaitForm.SetProgressValueAndMessage(7, "Arranging any additional sheets...");
                ExcelEditor.PositionUserSheets(sourceWm, sheetsOrderedList, newSheetsOrderedList);
                // Moved sheets can keep formula links to newXLModel's file; UpdateLinks points
                // each Excel link source at the rebuilt workbook itself.
                ExcelEditor.UpdateLinks(sourceWm);
                // Arguments are saveChanges false, deleteAfterClose true and askUserIfBusy false:
                // the source is closed without saving and its file deleted, which must happen
                // before the copy is saved under that same full name.
                if (!ExcelEditor.tryToClose(sourceWb, false, true, false)) {
                    Telemetry.SubmitIssue("There was a problem tidying up the edited model. The original model has not been modified.");
                    return null;
                }

                WaitForm.SetProgressValueAndMessage(8, "Saving and tidying up...");
                // When the delete or SaveAs fails, the copy keeps its temp name and only telemetry
                // records it; sourceWm is still returned.
                saveUpdatedWorkbook(sourceWorkbookName, sourceWbFullName, sourceWm);
                if (sourceWm != null) {
                    activateFirstSheet(sourceWm);
                }
                return sourceWm;
            } catch (Exception ex) {
                Telemetry.ReportException(ex, null, true);
                return null;
            } finally {
                WaitForm.LogAllMessages = logAllMessages;
                if (excelApp != null) {
                    ExcelTrier.TrySetUpdating(excelApp, true);
                    ExcelTrier.TrySetInteractive(excelApp, true);
                    if (oldCalculation != null) {
                        ExcelTrier.trySetCalculation(excelApp, oldCalculation.Value);
                    }
                }
                // After a successful SaveAs this removes the leftover temp copy; an empty name,
                // when the run stopped before a temp file was named, is ignored.
                ExcelEditor.tryToDeleteTempFile(tempFileName);
                if (newXLModel != null) {
                    ExcelEditor.tryCloseOnly(newXLModel);
                }
                ExcelEditor.tryToDeleteTempFile(newModelFullName);
                WaitForm.CloseWaitForm();
            }
        }

        /// <summary>
        /// Deletes the source file, resolved to a local path for cloud URLs, and saves the copy
        /// under the source's full name. The || short-circuits, so SaveAs is not tried when the
        /// delete fails, and either failure only submits an issue that names the temp file.
        /// </summary>
        private static void saveUpdatedWorkbook(string sourceWorkbookName, string sourceWbFullName, NetOffice.ExcelApi.Workbook sourceWbCopy)
        {
            if (!ExcelEditor.tryDelete(GetFileLocalPath(sourceWbFullName)) || !ExcelTrier.TrySaveAs(sourceWbCopy, sourceWbFullName)) {
                Telemetry.SubmitIssue("There was a problem saving the modified workbook under its original name. This may be because OneDrive or Dropbox was trying to synchronize it. The file has been saved with a new temporary name: " + sourceWbCopy.FullName);
            }
        }

        private static string getTempFileWithDesiredExtension(string extension)
        {
            // Path.GetTempFileName makes a unique name in the temp folder; only the extension of
            // the returned string is replaced.
            return Path.ChangeExtension(Path.GetTempFileName(), extension);
        }

        private static void tryToDeleteTempFile(string newFileName)
        {
            // Called from finally blocks, so an empty name is skipped and any delete error goes to
            // telemetry instead of being thrown.
            if (string.IsNullOrEmpty(newFileName)) return;
            try {
                File.Delete(newFileName);
            } catch (Exception ex) {
                Telemetry.SubmitIssue(ex.Message, null);
            }
        }

        /// <summary>
        /// sourceBook is the new model and destBook the workbook being rebuilt: names in destBook
        /// whose text matches any name in sourceBook are deleted from destBook.
        /// </summary>
        private static void removeWorkbookNamesInDestThatExistInSource(
            NetOffice.ExcelApi.Workbook sourceBook,
            NetOffice.ExcelApi.Workbook destBook)
        {
            NetOffice.ExcelApi.Names sourceNames =
                ExcelTrier.tryExcelFunction(
                    delegate { return sourceBook.Names; }, false, false) as NetOffice.ExcelApi.Names;
            NetOffice.ExcelApi.Names names =
                ExcelTrier.tryExcelFunction(
                    delegate { return destBook.Names; }, false, false) as NetOffice.ExcelApi.Names;
            var sourceNamesList = sourceNames.Select(x => x.Name).ToList();
            // Names is 1-based and shrinks on each delete, so the loop runs from Count down to 1;
            // with Count 3, deleting item 3 leaves items 1 and 2 at their indexes for the next
            // steps.
            for (int i = names.Count; i > 0; i--) {
                NetOffice.ExcelApi.Name name = names[i];
                if (hasNameOfName(sourceNamesList, name.Name)) {
                    ExcelEditor.tryDeleteName(name);
                }
            }
        }

        /// <summary>
        /// Errors are swallowed so one name that cannot be deleted does not stop removal of the
        /// others.
        /// </summary>
        private static void tryDeleteName(NetOffice.ExcelApi.Name destName)
        {
            try {
				ExcelTrier.tryExcelAction(destName.Delete);
            } catch (Exception ex) {
            }
        }

        private static bool hasNameOfName(List<string> sourceNames, string name)
        {
            // List.Contains, so the match is ordinal and case-sensitive on the whole name text.
            return sourceNames.Contains(name);
        }

        /// <summary>
        /// Looks the workbook up in Workbooks by name; a COMException is turned into null so the
        /// caller can show its own message.
        /// </summary>
        private static NetOffice.ExcelApi.Workbook tryGetWorkbookName(Application excelApp, string sourceWorkbookName)
        {
            NetOffice.ExcelApi.Workbook result;
            try {
                result =
                    ExcelTrier.tryExcelFunction(
                        delegate { return excelApp.Workbooks[sourceWorkbookName]; }, false, false) as NetOffice.ExcelApi.Workbook;
            } catch (COMException) {
                // Ignore, null will be returned
                result = null;
            }
            return result;
        }

        /// <summary>
        /// Tries SaveCopyAs first; when it throws, the exception is reported and saveCopy2 runs,
        /// whose own exceptions go to the caller.
        /// </summary>
        private static void tryToSaveCopy(NetOffice.ExcelApi.Workbook sourceWb, string newFileName)
        {
            try {
                sourceWb.SaveCopyAs(newFileName);
            } catch (Exception ex) {
                Telemetry.ReportException(ex, null, true);
                Telemetry.SubmitIssue("Could not save workbook as " + newFileName);
                ExcelEditor.saveCopy2(sourceWb, newFileName);
            }
        }

        /// <summary>
        /// Saves the workbook under newFileName and then straight back under its full name, so it
        /// ends up open under its own name while a copy exists at newFileName. The alert setting is
        /// restored in finally.
        /// </summary>
        private static void saveCopy2(NetOffice.ExcelApi.Workbook sourceWb, string newFileName)
        {
            NetOffice.ExcelApi.Application application = sourceWb.Application;
            bool value = application.DisplayAlerts;
            try {
                application.DisplayAlerts = false;
                string fullName = sourceWb.FullName;
                // Alerts are off, so an existing file at either name is overwritten without a
                // prompt.
                sourceWb.SaveAs(newFileName);
                sourceWb.SaveAs(fullName);
            } finally {
                if (application != null) {
                    application.DisplayAlerts = value;
                    DummyMarshal.ReleaseCOMObject(application);
                }
            }
        }

        private static void activateFirstSheet(NetOffice.ExcelApi.Workbook sourceWbCopy)
        {
            try {
                // Worksheets[1] is the first worksheet in tab order, skipping chart sheets.
                NetOffice.ExcelApi.Worksheet worksheet = (NetOffice.ExcelApi.Worksheet)sourceWbCopy.Worksheets[1];
                worksheet.Activate();
                if (worksheet != null) {
                    DummyMarshal.ReleaseCOMObject(worksheet);
                }
            } catch (COMException ex) {
                Messaging.ShowAlert(
                    "There was a problem switching to the new workbook - Excel is not responding. You should be able to switch to Excel manually by using Alt-Tab.");
                Telemetry.ReportException(ex, false, true);
            }
        }

        private static bool tryToSave(NetOffice.ExcelApi.Workbook wb)
        {
            // Up to three attempts one second apart, but only an IOException is retried; a
            // COMException shows an alert and returns false at once. The worst case waits about
            // three seconds before false.
            int tries = 3;
            int millisecondsToSleep = 1000;

            for (int i = 0; i < tries; i++) {
                try {
                    wb.Save();
                    return true;
                } catch (COMException ex) {
                    Messaging.ShowAlert("There was a problem saving " + wb.Name + " because Excel stopped responding. It may be an issue with file access.");
                    Telemetry.ReportException(ex, false, true);
                    return false;
                } catch (IOException) {
                    // It might be being synchronized with SharePoint
                    Thread.Sleep(millisecondsToSleep);
                }
            }

            return false;
        }

        /// <summary>
        /// Optionally saves, closes without saving, and optionally deletes the file. Returns false
        /// when saving fails, when the full name cannot be read or is empty, or when closing fails;
        /// a failed delete after a good close still returns true.
        /// </summary>
        private static bool tryToClose(NetOffice.ExcelApi.Workbook wb, bool saveChanges, bool deleteAfterClose, bool askUserIfBusy = true)
        {
            if (saveChanges && !ExcelEditor.tryToSave(wb)) {
                return false;
            }
            string name;
            try {
                name = ExcelTrier.tryExcelFunction(
                    delegate { return wb.FullName; }, askUserIfBusy, true) as string;
            } catch (OfficeException) {
                return false;
            }
            if (string.IsNullOrEmpty(name)) {
                return false;
            }
            // Cloud URLs are mapped to a synced local file so File.Delete can act on them after
            // the close.
            string fileLocalPath = GetFileLocalPath(name);
            if (!ExcelEditor.tryCloseOnly(wb)) {
                return false;
            }
            if (deleteAfterClose) {
                ExcelEditor.tryDelete(fileLocalPath);
            }
            return true;
        }

        /// <summary>
        /// Retries File.Delete up to three times, one second apart, on IOException. File.Delete
        /// does not throw for a file that does not exist, so an already deleted path returns true;
        /// other exception types propagate.
        /// </summary>
        public static bool tryDelete(string wbName)
        {
            int tries = 3;
            int millisecondsToSleep = 1000;

            for (int i = 0; i < tries; i++) {
                try {
                    File.Delete(wbName);
                    return true;
                } catch (IOException) {
                    // It might be being synchronized with SharePoint
                    Thread.Sleep(millisecondsToSleep);
                }
            }

            return false;
        }

        private static bool tryCloseOnly(NetOffice.ExcelApi.Workbook wb)
        {
            // Close(false) discards unsaved changes; the result is whatever tryExcelAction
            // reports.
            return ExcelTrier.tryExcelAction(
                delegate { wb.Close(false); }, false, false);
        }

        /// <summary>
        /// Opens a workbook with alerts and screen updating off and restores both afterwards.
        /// Excel's file-not-found message gets its own alert, every other COMException a generic
        /// one, and both return null.
        /// </summary>
        private static NetOffice.ExcelApi.Workbook tryOpen(NetOffice.ExcelApi.Application excelApp, string fileName, bool readOnly)
        {
            bool? excelVis = ExcelTrier.tryGetDisplayAlerts(excelApp, false);
            bool? excelUpdating = ExcelTrier.tryGetUpdating(excelApp, false);
            ExcelTrier.trySetDisplayAlerts(excelApp, false, false);
            ExcelTrier.TrySetUpdating(excelApp, false);

            Workbooks wbs = excelApp.Workbooks;
            try {
                // The second argument is Workbooks.Open's UpdateLinks, false so linked workbooks
                // are not refreshed on open.
                return wbs.Open(fileName, false, readOnly);
            } catch (COMException ex) {
                if (ex.Message.StartsWith("Sorry, we couldn't find")) {
                    Messaging.ShowAlert("The model '" + fileName + "' couldn't be found. We suggest you save your model in Openbox and try again.");
                } else {
                    Messaging.ShowAlert("There was a problem opening the file " + fileName + ".\r\nThis may be caused by an Excel dialog box. ");
                }

                Telemetry.ReportException(ex, false, true);
                return null;
            } finally {
                // When the old settings could not be read, GetValueOrDefault restores false for
                // both.
                ExcelTrier.trySetDisplayAlerts(excelApp, excelVis.GetValueOrDefault(), false);
                ExcelTrier.TrySetUpdating(excelApp, excelUpdating.GetValueOrDefault());
            }
        }

        /// <summary>
        /// Moves every sheet of wbSource into wbDest ahead of its existing sheets, keeping their
        /// order; a PowerBISheet is copied into shtPBI instead when shtPBI is set. Display alerts
        /// are off for the moves and restored in finally, and an unreachable application,
        /// unreadable alert state, missing sheet collection or any failed sheet ends with false.
        /// </summary>
        private static bool MoveOpenboxSheets(NetOffice.ExcelApi.Workbook wbSource, NetOffice.ExcelApi.Workbook wbDest, NetOffice.ExcelApi.Worksheet shtPBI)
        {
			var app = ExcelTrier.tryGetApplication(wbDest, 5, false, false);

			if (app == null) {
				Messaging.ShowAlert("Excel not responding...");
				return false;
			}

			// A null result means the alert setting could not be read, so nothing is moved.
			bool? displayAlerts = ExcelTrier.tryGetDisplayAlerts(app, false);
            if (displayAlerts == null) {
                Messaging.ShowAlert("There was a problem accessing Excel. It may be busy or have a dialog box open. Your workbook was not updated");
                return false;
            }

            ExcelTrier.trySetDisplayAlerts(app, false, false);

            try {
                Sheets shts =
                    ExcelTrier.tryExcelFunction(
                        delegate { return wbSource.Sheets; }, false, false) as Sheets;
                if (shts == null) {
                    Telemetry.SubmitIssue("Couldn't find the sheets for a workbook", null);
                    return false;
                }
                // Moving from the last sheet down, each in front of wbDest's first sheet, keeps
                // the order: for X, Y, Z, Z goes first, then Y in front of Z, then X in front of
                // Y. Going backwards also keeps lower indexes valid as sheets leave wbSource.
                for (int i = shts.Count; i >= 1; i--) {
                    if (!ExcelEditor.moveOneSheet(shts, i, wbDest, shtPBI)) {
                        return false;
                    }
                }
            } finally {
                if (app != null) {
                    ExcelTrier.trySetDisplayAlerts(app, displayAlerts.GetValueOrDefault(), false);
                }
            }
            return true;
        }

        /// <summary>
        /// Handles sheet i: a PowerBISheet has its used range copied to A1 of shtPBI, any other
        /// sheet is moved before wbDest's first sheet. A sheet with none of the three recognised
        /// custom properties fails the whole move.
        /// </summary>
        private static bool moveOneSheet(Sheets wbSheets, int i, NetOffice.ExcelApi.Workbook wbDest, NetOffice.ExcelApi.Worksheet shtPBI)
        {
            Range usedRange = null;
            
            Worksheet excelSheet = ExcelTrier.tryExcelFunction(
                delegate { return wbSheets[i]; }, false, false) as Worksheet;

            if (excelSheet == null)
                return false;

            CustomProperty oboxSheetType = OpenboxSheetProperty(excelSheet);
            if (oboxSheetType == null) return false;
            // GetInteger accepts an int or a numeric string, so a property value of 3 or "3"
            // compares the same.
            int? sheetTypeEnum = GetInteger(oboxSheetType.Value);
            if ( !(sheetTypeEnum == null) && (int)sheetTypeEnum == (int)MMSheetType.PowerBISheet && !(shtPBI is null))
            {
                usedRange =
                    ExcelTrier.tryExcelFunction(
                        delegate { return excelSheet.UsedRange; }, false, false
                    ) as Range;
                if (usedRange == null)
                {
                    return false;
                }
                if (!ExcelTrier.tryExcelAction(
                        delegate {
                            // shtPBI was cleared in DeleteOpenboxSheets, so pasting at A1 fills
                            // the kept sheet with the new contents; the new model's own sheet
                            // stays behind in wbSource.
                            usedRange.Copy(shtPBI.Cells[1, 1]);
                        }, false, false)) {
                    return false;
                }
            }
            else if (!ExcelTrier.tryExcelAction(
                    delegate {
                        excelSheet.Move(wbDest.Sheets[1]);
                    }, true, true)) {
                Messaging.ShowAlert(
                    "There was a problem moving one of the sheets to the updated model. We recommend you save your Openbox model, then close and restart Excel.");
                Telemetry.SubmitIssue("Could not move sheet " + excelSheet.Name);
                return false;
            }
            // Successfully moved the sheet
            return true;
        }

        /// <summary>
        /// Deletes model sheets from wb, walking backwards so each delete leaves the lower,
        /// unvisited indexes in place. The cover sheet is kept, and a PowerBISheet is cleared and
        /// returned through shtPBI rather than deleted. Alerts are off for each delete so Excel
        /// asks for no confirmation; alert and visibility settings are restored in finally,
        /// defaulting to true when they could not be read.
        /// </summary>
        private static void DeleteOpenboxSheets(NetOffice.ExcelApi.Workbook wb, ref NetOffice.ExcelApi.Worksheet shtPBI)
        {
            var shts =
                ExcelTrier.tryExcelFunction(
                    delegate { return wb.Sheets; }, false, false) as Sheets;
            Range range = null;
            var app = ExcelTrier.tryGetApplication(wb, 5, false, true);
            bool? newDisplayAlerts = ExcelTrier.tryGetDisplayAlerts(app, false);
            // Read up front so the finally block can put visibility back after the deletes.
            bool? oldVis =
                ExcelTrier.tryExcelFunction(
                    delegate { return app.Visible; }, false, false);

            try {
                for (int i = shts.Count; i >= 1; i--) {
                    var sht = ExcelTrier.tryExcelFunction(delegate {
                        return shts[i];
                    }, false, false) as Worksheet;

                    if (sht != null) {
                        bool isOpenboxSheet = IsOpenboxSheet(sht, false);
                        if (isOpenboxSheet) {
                            int? sheetType =
                                GetInteger(ExcelTrier.tryExcelFunction(delegate { return sht.CustomProperties[1].Value; }, false, false));

                            if (!(sheetType == null) && (int)sheetType == (int)MMSheetType.PowerBISheet) {
                                // Every PowerBISheet is cleared and none deleted; because the loop
                                // runs backwards, shtPBI ends as the one with the lowest index.
                                shtPBI = sht;
                                range = ExcelTrier.tryExcelFunction(
                                        delegate { return sht.Cells; }, false, false) as Range;
                                if (range != null) {
                                    range.Clear();
                                }
                            } else {
                                // Alerts are switched off again before each delete; a failure is
                                // only logged and the delete is still attempted.
                                if (!ExcelTrier.trySetDisplayAlerts(app, false, false)) {
                                    Telemetry.SubmitIssue("Could not set display alerts to false before deleting sheets even after checking");
                                }

                                tryDeleteOneSheet(sht);
                            }
                        }
                    }
                }
            } finally {
                if (app != null) {
                    ExcelTrier.trySetDisplayAlerts(app, newDisplayAlerts.GetValueOrDefault(true), false);
                    ExcelTrier.tryExcelAction(
                        delegate { app.Visible = oldVis.GetValueOrDefault(true); }, false, false);
                }
            }
        }
            

        /// <summary>
        /// Logs instead of throwing when the delete fails or Excel stops responding, so the
        /// caller's loop goes on to the next sheet.
        /// </summary>
        private static void tryDeleteOneSheet(Worksheet sht)
        {
            try {
                if (!ExcelTrier.TryDeleteSheet(sht, true)) {
                    Telemetry.SubmitIssue("There was a problem removing a sheet from the old model.");
                }
            } catch (CalmetoReportException) {
                Telemetry.SubmitIssue("Excel is not responding, when asked to delete an existing worksheet");
            }
        }

        /// <summary>
        /// Returns worksheet and chart names in tab order; other sheet kinds are skipped.
        /// Interactivity and screen updating are off while reading and restored afterwards, and a
        /// workbook without sheets throws InvalidOperationException.
        /// </summary>
        private static List<string> GetSheetsOrderedList(NetOffice.ExcelApi.Workbook wb)
        {
            List<string> result = new List<string>();

            if (wb == null) {
                throw new ArgumentNullException("wb");
            }

            Application application = wb.Application;
            // When the current setting cannot be read, true is assumed and is what gets restored.
            bool interactive = ExcelTrier.tryExcelFunction(
                delegate { return application.Interactive; }, false, false) ?? true;
            ExcelTrier.TrySetInteractive(application, false);
            bool updating = ExcelTrier.tryGetUpdating(application, false) ?? true;
            ExcelTrier.TrySetUpdating(application, false);
            try {
                Sheets sheets =
                    ExcelTrier.tryExcelFunction(
                        delegate { return wb.Sheets; }, false, false) as Sheets;
                if (sheets == null || sheets.Count == 0) {
                    throw new InvalidOperationException("the workbook " + wb.Name + " has no worksheets");
                }
                int sheetCount = ExcelTrier.tryExcelFunction(
                    delegate { return sheets.Count; }, false, false) ?? 0;
                // Sheets is 1-based, so the loop runs from 1 to the count read once above.
                for (int i = 1; i <= sheetCount; i++) {
                    object obj = ExcelTrier.tryExcelFunction(
                        delegate { return sheets[i]; }, false, false);
                    Worksheet sht =
                        obj as Worksheet;
                    if (sht != null) {
                        result.Add(ExcelTrier.tryExcelFunction(delegate { 
                            return sht.Name; }, false, false));
                    } else if (obj as Chart != null) {
                        Chart cht = (Chart)obj;
                        result.Add(ExcelTrier.tryExcelFunction(delegate { 
                            return cht.Name; }, false, false));
                    }
                }
                return result;
            } finally {
                if (application != null) {
                    ExcelTrier.TrySetInteractive(application, interactive);
                    ExcelTrier.TrySetUpdating(application, updating);
                }
            }
        }

        /// <summary>
        /// Runs only for the InsightMaker source format and stores the raw source model definition
        /// and the options as custom XML in the file on disk. XLSOpener.XLSMVersion can give a
        /// different file name; then the XML is written there and
        /// XLSOpener.ReplaceOrigFileWithOther is called with both names.
        /// </summary>
        private static void CopyXMLSource(string rawSourceModelDefinition, string destWbName, ModelMakerOptions options)
        {
            if (options.SourceModelFormat != SourceModelFormat.InsightMaker) {
                return;
            }
            string filename = XLSOpener.XLSMVersion(new FilePointer(destWbName).ToString());
            var instance = new CustomXMLStorerAndRetriever(filename) {
                RawNativeSourceModelDefn = rawSourceModelDefinition,
                OptionInfo = options
            };
            instance.WriteToCustomXML(new FilePointer(filename));
            if (filename != destWbName)
            {
                XLSOpener.ReplaceOrigFileWithOther(destWbName, filename);
            }
        }

        /// <summary>
        /// Visits every sheet of the rebuilt workbook and repositions user worksheets and every
        /// chart sheet. The count is read once before the loop. Since IsOpenboxSheet is called with
        /// false, a cover sheet is treated as a user sheet here. Any exception is reported and
        /// swallowed, so UpdateWorkbook carries on.
        /// </summary>
        private static void PositionUserSheets(
            NetOffice.ExcelApi.Workbook sourceWbCopy,
            List<string> sourceOrderedSheets,
            List<string> modelOrderedSheets)
        {
            try {
                Sheets shts =
                    ExcelTrier.tryExcelFunction(
                        delegate { return sourceWbCopy.Sheets; }, false, true) as Sheets;
                int sheetCount = ExcelTrier.tryExcelFunction(delegate { return shts.Count; }, false, true) ?? 0;
                for (int i = 1; i <= sheetCount; i++) {
                    object obj = ExcelTrier.tryExcelFunction(
                        delegate { return sourceWbCopy.Sheets[i]; }, false, false);
                    Worksheet sht = obj as Worksheet;
                    if (sht != null) {
                        if (!IsOpenboxSheet(sht, false)) {
                            PositionUserSheet(obj, sourceWbCopy, sourceOrderedSheets, modelOrderedSheets);
                        }
                    } else if (obj as Chart != null) {
                        PositionUserSheet(obj, sourceWbCopy, sourceOrderedSheets, modelOrderedSheets);
                    }
                }

            } catch (Exception ex) {
                Telemetry.ReportException(ex, null, true);
            }
        }

        /// <summary>
        /// Places one sheet by its index in the old order: index 0 goes before the first sheet, the
        /// last index after the last sheet, and an unknown sheet (-1) to the end. Any other sheet
        /// goes next to its nearest old neighbour that also exists in the new model.
        /// </summary>
        private static void PositionUserSheet(
            object genericSheet,
            NetOffice.ExcelApi.Workbook sourceWbCopy,
            List<string> sourceOrderedSheets,
            List<string> modelOrderedSheets)
        {
            string shtName = string.Empty;

            Worksheet sht = genericSheet as Worksheet;
            Chart sht1 = null;
            if ( sht != null ) {
                shtName =
                    ExcelTrier.tryExcelFunction(
                        delegate { return sht.Name; }, false, false);
            } else {
                sht1 = genericSheet as Chart;
                if (sht1 != null) {
                    shtName =
                        ExcelTrier.tryExcelFunction(
                            delegate { return sht1.Name; }, false, false);
                }
            }
            int sheetIndex = sourceOrderedSheets.IndexOf(shtName);
            // Tested first, so with a one-sheet old order, where index 0 is also the last index,
            // the sheet goes to the front.
            if (sheetIndex == 0) {
                // The user had inserted a sheet at the beginning
                object shtBefore =
                    ExcelTrier.tryExcelFunction(
                        delegate { return sourceWbCopy.Sheets[1]; }, false, false);
				if (sht != null) {
					ExcelTrier.tryExcelAction(
						delegate { sht.Move(shtBefore); }, false, false);
				} else if (sht1 != null) {
					ExcelTrier.tryExcelAction(
						delegate { sht1.Move(shtBefore); }, false, false);
				}
            } else if (sheetIndex == sourceOrderedSheets.Count - 1) {
                // The user had inserted a sheet at the end
                object shtAfter =
                    ExcelTrier.tryExcelFunction(
                        delegate { return sourceWbCopy.Sheets[sourceWbCopy.Sheets.Count]; }, false, false);
				if (sht != null) {
					ExcelTrier.tryExcelAction(
						delegate { sht.Move(null, shtAfter); }, false, false);
				} else if (sht1 != null) {
					ExcelTrier.tryExcelAction(
						delegate { sht1.Move(null, shtAfter); }, false, false);
				}
            } else {
                // This sheet was added by user in the middle somewhere
                // Place it next to a neighbouring sheet that does exist in the model
                if (sheetIndex == -1) {
                    // If for some reason we can't find this sheet, move it to the back
                    object shtAfter =
                        ExcelTrier.tryExcelFunction(
                            delegate { return sourceWbCopy.Sheets[sourceWbCopy.Sheets.Count]; }, false, false);
                    if (sht != null) {
                        ExcelTrier.tryExcelAction(
                            delegate {
                                sht.Move(null, shtAfter); }, false, false);
                    } else if (sht1 != null) {
                        ExcelTrier.tryExcelAction(
                            delegate {
                                sht1.Move(null, shtAfter); }, false, false);
                    }
                } else {
                    // Reached only when 0 < sheetIndex < Count - 1, so both first neighbours
                    // exist. Example: old order [A, U, B] with U at index 1; with i = 1, U goes
                    // after A if the new model has A, else before B if it has B; otherwise i
                    // becomes 2, 1 + 2 >= 3 ends the loop and U stays where it is.
                    bool positioned = false;
                    int i = 1;
                    string shtAfterName;
                    do {
                        // Try sheets before first
                        string shtBeforeName = sourceOrderedSheets[sheetIndex - i];
                        // The earlier neighbour is preferred, and the sheet goes right after it.
                        if (modelOrderedSheets.Contains(shtBeforeName)) {
                            object shtAfter =
                                ExcelTrier.tryExcelFunction(
                                    delegate { return sourceWbCopy.Sheets[shtBeforeName]; }, false, true);
							if (sht != null) {
								ExcelTrier.tryExcelAction(
									delegate { sht.Move(null, shtAfter); }, false, false);
							} else if (sht1 != null) {
								ExcelTrier.tryExcelAction(
									delegate { sht1.Move(null, shtAfter); }, false, false);
							}
							positioned = true;
                        } else {
                            // Try the sheets afterwards
                            shtAfterName = sourceOrderedSheets[sheetIndex + i];
                            // The later neighbour is tried only when the earlier one is not in the
                            // new model, and the sheet goes right before it.
                            if (modelOrderedSheets.Contains(shtAfterName)) {
                                object shtBefore =
                                    ExcelTrier.tryExcelFunction(
                                        delegate { return sourceWbCopy.Sheets[shtAfterName]; }, false, true);
								if (sht != null) {
									ExcelTrier.tryExcelAction(
										delegate { sht.Move(shtBefore); }, false, false);
								} else if (sht1 != null) {
									ExcelTrier.tryExcelAction(
										delegate { sht1.Move(shtBefore); }, false, false);
								}
								positioned = true;
                            } else {
                                // Try the next sheets out
                                i++;
                                // The loop also ends, without moving the sheet, once either side
                                // runs out of old sheets to test.
                                if (sheetIndex + i >= sourceOrderedSheets.Count | sheetIndex - i < 0) {
                                    positioned = true;
                                }
                            }
                        }
                    } while (!positioned);
                }
            }
        }

        /// <summary>
        /// Looking up a sheet name that does not exist throws, which becomes false; a sheet that is
        /// neither a worksheet nor a chart also gives false.
        /// </summary>
        public static bool SheetExistsAndIsWorksheetOrChart(string shtName, NetOffice.ExcelApi.Workbook wb)
        {
            object obj;
            try {
                obj =
                    ExcelTrier.tryExcelFunction(
                        delegate { return wb.Sheets[shtName]; }, false, true);
            } catch (Exception) {
                return false;
            }
            if (obj == null) {
                return false;
            }
            if (obj is Worksheet) {
                return true;
            }
            if (obj is Chart) {
                return true;
            }
            return false;
        }

        /// <summary>
        /// A sheet counts as a model sheet when it has an MMGroup, MMSheetType or MMTimeAxis custom
        /// property; with includeCoverSheet false, one whose matched property value is 0 is
        /// excluded.
        /// </summary>
        private static bool IsOpenboxSheet(Worksheet sht, bool includeCoverSheet)
        {
            var oboxSheetType = OpenboxSheetProperty(sht);
            if (oboxSheetType == null) return false;
            if (includeCoverSheet) return true;
            return !isCoverSheetProperty(oboxSheetType);
        }

        /// <summary>
        /// True only when the value parses as the integer 0, as for 0 or "0"; null, other numbers
        /// and non-numeric text give false.
        /// </summary>
        private static bool isCoverSheetProperty(CustomProperty obxProp)
        {
            object value =
                ExcelTrier.tryExcelFunction(
                    delegate { return obxProp.Value; }, false, false);
            if (value == null) {
                return false;
            }
            int num;
            if (int.TryParse(value.ToString(), out num)) {
                if (num == 0)
                    return true;// The cover sheet has sheet type 0
                return false;
            }
            return false;
        }

        /// <summary>
        /// Scans the custom properties from index 1 and returns the first named MMGroup,
        /// MMSheetType or MMTimeAxis, or null when there is none.
        /// </summary>
        private static CustomProperty OpenboxSheetProperty(Worksheet sht)
        {
            CustomProperties props = ExcelTrier.tryExcelFunction(
                delegate { return sht.CustomProperties; }, false, false) as CustomProperties;
            if (!(props is null) && props.Count > 0) {
                for (int i = 1; i <= props.Count; i++) {
                    CustomProperty customProperty2 =
                        ExcelTrier.tryExcelFunction(
                            delegate { return props[i]; }, false, false) as CustomProperty;
                    // A property that cannot be fetched ends the scan with null and a logged issue
                    // instead of moving to the next one.
                    if (customProperty2 == null) {
                        Telemetry.SubmitIssue("Could not find custom property");
                        return null;
                    }
                    if ((customProperty2.Name == "MMGroup" || customProperty2.Name == "MMSheetType") || customProperty2.Name == "MMTimeAxis") {
                        return customProperty2;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Lists the workbook's Excel link sources and calls ChangeLink on each so it points at
        /// wb.Name, the workbook itself. Each change is wrapped on its own so one failed link does
        /// not stop the rest; with no link sources the array is null and nothing happens.
        /// </summary>
        private static void UpdateLinks(NetOffice.ExcelApi.Workbook wb)
        {
            Array array =
                ExcelTrier.tryExcelFunction(
                    delegate { return wb.LinkSources(XlLink.xlExcelLinks); }, false, false) as Array;
            if (array != null) {
                IEnumerator enumerator = array.GetEnumerator();
                try {
                    while (enumerator.MoveNext()) {
                        object current = enumerator.Current;
                        ExcelTrier.tryExcelAction(
                            delegate { wb.ChangeLink(current.ToString(), wb.Name, XlLinkType.xlLinkTypeExcelLinks); }, false, true);
                    }
                } finally {
                    // The enumerator is disposed only when it implements IDisposable, as foreach
                    // would do.
                    var disposable = enumerator as IDisposable;
                    if (disposable != null) {
                        disposable.Dispose();
                    }
                }
            }
        }

        /// <summary>
        /// Maps a cloud URL of a synced file to a local path under a OneDrive folder. File paths
        /// come back as given, and a path that is not a valid absolute URI throws inside and also
        /// returns rawPath. With no variable naming an existing folder the result is an empty
        /// string, and with no existing candidate it is the last candidate built.
        /// </summary>
        private static string GetFileLocalPath(string rawPath)
        {
            try {
                Uri uri = new Uri(rawPath);
                // Local and UNC paths are file URIs and need no mapping.
                if (uri.IsFile) {
                    return rawPath;
                }
                string localPath = string.Empty;
                var cloudServiceEnvVars = new List<string> {
                    "OneDriveCommercial", "OneDrive", "onedrive"
                };
                // Variables are tried in this order, and the first existing local file wins.
                foreach (string envVarName in cloudServiceEnvVars) {
                    string environmentVariable = Environment.GetEnvironmentVariable(envVarName);
                    if (!string.IsNullOrEmpty(environmentVariable) && Directory.Exists(environmentVariable)) {
                        // The URL path is split on '/' and leading segments are dropped until a
                        // file exists. For LocalPath /a/Docs/Model.xlsx the segments are "", a,
                        // Docs and Model.xlsx, giving root\a\Docs\Model.xlsx twice (with and
                        // without the empty segment), then root\Docs\Model.xlsx, then
                        // root\Model.xlsx.
                        Queue<string> queue =
                            new Queue<string>(((IEnumerable<string>) uri.LocalPath.Split(new char[] {'/'})).ToList());
                        do {
                            string relativePath = string.Join("\\", queue);
                            if (environmentVariable.EndsWith("\\") || relativePath.StartsWith("\\")) {
                                localPath = string.Format("{0}{1}", environmentVariable, relativePath);
                            } else {
                                localPath = environmentVariable + "\\" + relativePath;
                            }
                            if (File.Exists(localPath)) {
                                return localPath;
                            }
                            // Dropping the first segment each round lets a match succeed even when
                            // leading URL folders have no local counterpart.
                            queue.Dequeue();
                        } while (queue != null && queue.Count<string>() > 0);
                    }
                }
                return localPath;
            } catch (Exception ex) {
                Telemetry.SubmitIssue("Problem with geting the local path for " + rawPath);
                Telemetry.ReportException(ex, null, false);
            }

            return rawPath;
        }

        /// <summary>
        /// For http paths, checks the local file GetFileLocalPath maps to; a mapping that is still
        /// an http path gives false, so the recursion goes at most one level.
        /// </summary>
        private static bool exists(string baseFileName)
        {
            if (baseFileName.StartsWith("http")) {
                string fileLocalPath = GetFileLocalPath(baseFileName);
                return !fileLocalPath.StartsWith("http") && exists(fileLocalPath);
            }
            return File.Exists(baseFileName);
        }
        
        /// <summary>
        /// Turns a custom property value into an int: an int is returned as it is, a string is
        /// parsed, and anything else, such as the double 3.0 or the text "abc", gives 0.
        /// </summary>
        private static int GetInteger(object o)
        {
            int num;
            if (o.GetType() == typeof(int)) {
                num = Conversions.ToInteger(o);
                return num;
            }
            if (o.GetType() == typeof(string) && int.TryParse(o.ToString(), out num)) {
                return num;
            }
            return 0;
        }
    }
}

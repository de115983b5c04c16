/*
 * Covers saving, clipboard copy and paste, opening a model in an existing screen, unit shortcuts,
 * grouping nodes into sections, moving placeholders to input sections, Excel imports, project
 * comparison, and validation with preview. Saving asks for a path whenever the current one is
 * missing or does not end in .obz, reads edits made in the preview back into the project first,
 * and clears undo history after a successful save. Validation runs the diagram validator and, when
 * no problem is critical, calculates the model into the preview and shows it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics;

using FenbeRo;
using ModelMaker.Models;
using ModelMaker.ErrorsEtc;
using ModelMaker.Undo;
using System.IO;
using System.Windows.Forms;
using ModelMaker.Commands;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Runtime.CompilerServices;
using DataImportExport;
using Ingestor;
using ModelMaker.Utilities;
using NetOffice.ExcelApi;
using UINext;
using UINext.Compatibility;
using Application = NetOffice.ExcelApi.Application;

namespace ModelMaker
{
    partial class MainScreen
    {

        #region misc
        #region save/load

        #region Save/Save As

        /// <summary>
        /// True with no screen or with alerts suppressed. Yes saves and returns whether the save
        /// worked, deleting the recovery backup when it did. No returns true without saving. Any
        /// other answer, including Cancel, returns false.
        /// </summary>
        internal static bool ConfirmClose(bool allowCancel, MainScreen screenToSave)
        {
            if (screenToSave == null)
                return true;

            if (UIGlobals.SuppressAlerts)
                return true;

            MsgBoxStyle msg;
            if (allowCancel)
            {
                msg = MsgBoxStyle.YesNoCancel;
            }
            else
            {
                msg = MsgBoxStyle.YesNo;
            }

            switch (Messaging.ShowAlert("Do you want to save the current model first?", msg))
            {
                case MsgBoxResult.Yes:
                    var saved = screenToSave.savePressed();
                    if (saved)
                    {
                        DeleteRecoveryBackupFile(screenToSave.Project.FilePathForRecoveryBackup);
                    }
                    return saved;

                case MsgBoxResult.No:
                    return true;

                default:
                    return false;
            }
        }

        internal static bool ConfirmClose(bool allowCancel)
        {
            // Always prompts for the factory's single screen instance.
            return ConfirmClose(allowCancel, MainScreenFactory.SingleScreenInstance);
        }

        public void Save(bool saveAs = false)
        {
            savePressed(saveAs);
        }

        /// <summary>
        /// Saves straight to the given path, with no dialog and no .obz check.
        /// </summary>
        public void Save(string saveName)
        {
            Project.FilePath = saveName;
            doSave();
        }

        /// <summary>
        /// Goes to Save As when the path is not a valid .obz path or saveAs is set; both operands
        /// are evaluated because | is used. Returns true only when the project ends clean.
        /// </summary>
        internal bool savePressed(bool saveAs = false)
        {
            if (!validFilePath(Project.FilePath) | saveAs)
            {
                return saveAsPressed();
            }
            else
            {
                doSave();
                return !Project.Dirty;
            }
        }

        /// <summary>
        /// An empty path is invalid. Otherwise the extension test is a case-sensitive EndsWith, so
        /// "model.OBZ" counts as invalid and leads to Save As.
        /// </summary>
        static bool validFilePath(string testPath)
        {
            if (string.IsNullOrEmpty(testPath))
            {
                return false;
            }

            return testPath.EndsWith(".obz");
        }

        /// <summary>
        /// Clears the selection and pulls changed preview cells back into the project before
        /// saving. A null reference while reading them gives a warning, but the save still goes
        /// ahead. On failure the project stays dirty; on success it is marked clean and undo
        /// history is cleared. PauseUpdates is turned off on both paths.
        /// </summary>
        private void doSave()
        {
            _project.Selection.DeselectAllItems();
            if (CalcBlockHandler != null && CalcBlockHandler.ChangedInputCells != null)
            {
                try
                {
                    (CalcBlockHandler.ChangedInputCells as ChangedInputRows).UpdateOpenBoxFromPreview(_project, _schematicReportHandler);
                }
                catch (NullReferenceException)
                {
                    Messaging.ShowAlert("There was an issue reading some changes from the preview window. The model will still be saved but some changes from the preview window may not be included.");
                }
            }

            UIGlobals.PauseUpdates = true;
            if (Project.Save() == false)
            {
                Messaging.ShowAlert("The model could not be saved. Most likely, " +
                                    "the file you are trying to save to is being used by " +
                                    "another program, or you do not have permission to save " +
                                    "a file in the location you specified. Please check and try again");
                UIGlobals.PauseUpdates = false;
                return;
            }

            Project.Dirty = false;
            UIGlobals.PauseUpdates = false;

            UndoManager.Instance.Clear();
        }

        /// <summary>
        /// Returns false without a dialog when alerts are suppressed. Otherwise the dialog starts
        /// in the last save folder with the current file name, and an accepted path is saved,
        /// becomes the title, and updates the remembered folder.
        /// </summary>
        private bool saveAsPressed()
        {
            if (UIGlobals.SuppressAlerts)
                return false;


            var sfd = new SaveFileDialog();
            sfd.InitialDirectory = ModelMakerOptions.LastModelSaveLocation;

            sfd.Filter = "Openbox files|*.obz";
            sfd.OverwritePrompt = true;
            sfd.Title = "Save Openbox file";

            if (!string.IsNullOrEmpty(Project.FilePath))
            {
                sfd.FileName = Path.GetFileName(Project.FilePath);
            }
            if (sfd.ShowDialog() == DialogResult.OK)
            {
                Project.FilePath = sfd.FileName;
                doSave();
                Title = Project.FilePath;
                ModelMakerOptions.LastModelSaveLocation = Path.GetDirectoryName(sfd.FileName);
                return !Project.Dirty;
            }
            return false;
        }
        #endregion
        /// <summary>
        /// Keeps a copy of the project's current selection for PasteSelection.
        /// </summary>
        internal bool CopySelection()
        {
            _lastCopy = _project.CopySelection();
            return true;
        }

        /// <summary>
        /// Excel content on the clipboard is ingested as data, and the clipboard is cleared
        /// afterwards. Otherwise the last internal copy is pasted inside one undo group, and each
        /// clone is placed where its original sits. Returns false only when there is neither Excel
        /// data nor a copy.
        /// </summary>
        internal bool PasteSelection()
        {
            if (ClipboardLinker.ClipboardLinker.ClipBoardContainsExcel())
            {
                var ingestManager = new IngestorManager(_excelApp, true);
                try
                {
                    WaitForm.ShowWaitForm("Reading data from Excel...", 1, 2, false, false);
                    ingestManager.IngestClipboard(ModelMakerOptions.Instance, GlobalConstants.RowCapLetter, GlobalConstants.ColCapLetter);
                }
                catch (FileLoadException)
                {
                    Messaging.ShowAlert("There was a problem accessing the clipboard. Your installation of Openbox may be damaged. If this problem persists, we recommend uninstalling Openbox and then downloading the latest version from www.modelvendor.example/download-page/");
                }
                catch (NotImplementedException)
                {
                }
                finally
                {
                    WaitForm.CloseWaitForm();
                }

                Clipboard.Clear(); //If we don't do this, displaying a node off the preview will give you a clipboard error... Will not otherwise free the clipboard for Excel to use
                return true;
            }

            if (Debugger.IsAttached && ClipboardLinker.ClipboardLinker.ClipBoardContainsText())
            {
                Debugger.Break();
            }

            // Each clone is placed against its original: top-level nodes at the original's
            // top-level position, nodes in a group beside the original in that group, and the rest
            // in the unallocated group.
            if (_lastCopy != null)
            {
                UndoManager.Instance.PushComposite("Paste");
                _project.PasteSelection(_lastCopy);

                var originals = _lastCopy.OriginalItems.OfType<INode>().ToList();
                var projectSelectionItems = Project.Selection;

                foreach (var originalNode in originals)
                {
                    var clone = (INode)_lastCopy.GetCloneOfOriginal(originalNode);
                    if (clone != null && originalNode != null)
                    {
                        var originalGroup = originalNode.Group;

                        if (originalGroup == null)
                        {
                            // top level nodes aren't in the tlg collection as such, but they should be before TLGS
                            if (originalNode.IsTopLevelNode)
                            {
                                // find the group lower than the current group
                                int originalPosition = Project.TopLevelNodes.IndexOf(originalNode);
                                if (originalPosition == -1)
                                {
                                    // if it's a group then it will not be in the top level, but we can assume that the TLG should come after the other top level nodes
                                    originalPosition = Project.NumberOfBuiltInGroups;
                                }

                                int clonePosition = Project.TopLevelNodes.IndexOf(clone);
                                if (clonePosition == -1)
                                {
                                    Project.TopLevelNodes.Insert(originalPosition, clone);
                                }
                                else
                                {
                                    Project.TopLevelNodes.Move(clonePosition, originalPosition);
                                }
                            }
                            else
                            {
                                // move the clone into the unallocated group
                                clone.MoveToGroup(Project.UnallocatedGroup);
                            }
                        }
                        else
                        {
                            // move the clone into the old group
                            clone.MoveToGroup(originalGroup, originalNode);
                        }
                    }
                }

                UndoManager.Instance.PopComposite(false);
            }
            else
            {
                return false;
            }
            return true;
        }

        internal void SelectAll()
        {
            SchematicReportHandler.SelectAllVisible();
        }


        #region Global IO

        /// <summary>
        /// Resets, clears create mode, and reads the project from a file or from JSON text. An
        /// unreadable source gives an alert and an empty project. Undo history is cleared,
        /// duplicate report nodes are removed, the project is marked clean and handed to the
        /// handler, and the preview is switched between embedded and separate window as the option
        /// says.
        /// </summary>
        private void loadModel(Application excelApp, string projectDescription, bool treatAsFileName)
        {
            Reset(excelApp);
            _createMode = false; // response to file action moved here from 'RestoreLinksFlagsTimeEtc' since this func used for create and open
            if (treatAsFileName)
            {
                _project = ModelMaker.Models.Project.Load(projectDescription, true, true);
            }
            else
            {
                _project = Project.FromJSONText(projectDescription, true);
            }
            if (_project == null)
            {
                Messaging.ShowAlert("That is not a valid Openbox file", MsgBoxStyle.Exclamation);
                _project = new ModelMaker.Models.Project();
            }

            UndoManager.Instance.Clear();
            // Run on every load, so a project holding duplicate report nodes is cleaned before
            // display.
            ExcelMaker.RemoveDuplicateReportNodes(_project);
            Project.Dirty = false;
            SchematicReportHandler.SetProject(_project, AppContainerManager.AIReviewEnabled);
            // Kept from Reset when one exists; created here only otherwise.
            if (CalcBlockHandler == null)
            {
                CalcBlockHandler = new MainScreenCalcBlockHandler(this.SpreadsheetPreviewManager.Spreadsheet, _excelApp, ModelMakerOptions.Instance);
            }
            CalcBlockHandler.UpdateSpreadsheetPreviewViewModel();

            var mainWindowViewModel = (UINext.ViewModels.MainWindowViewModel)ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>().MainWindowServiceProvider.DataContext;

            if (ModelMakerOptions.UsePreviewWindow)
            {
                mainWindowViewModel.SpreadsheetPreviewViewModel.IsEmbedded = false;
            }
            else
            {
                mainWindowViewModel.SpreadsheetPreviewViewModel.IsEmbedded = true;
            }

            Project.RefreshLinks();
        }

        private static void repairCorruptLoadedFile(IProject testImportProject)
        {
            // somewhere there is an un-explained null being added to the collection of reports that this deals with
            if (testImportProject.Reports != null && testImportProject.Reports.Any())
            {
                foreach (var rep in testImportProject.Reports.ToList())
                {
                    if (rep is null)
                    {
                        testImportProject.Reports.Remove(rep);
                    }
                    else
                    {
                        if (rep.ReportLines.Where(x => x is null).Any())
                        {
                            // The lines are rebuilt in their original order, without the nulls.
                            var oldRepLines = rep.ReportLines.ToList();
                            rep.ReportLines.Clear();
                            foreach (var oldRepLine in oldRepLines)
                            {
                                if (oldRepLine != null)
                                {
                                    rep.ReportLines.Add(oldRepLine);
                                }
                            }
                        }
                    }
                }
            }
        }

        private static bool notifyNotValidFile(string newFileName)
        {
            Messaging.ShowAlert(newFileName + " appears to be corrupted or is not a valid Openbox file.", MsgBoxStyle.Exclamation);
            return false;
        }

        /// <summary>
        /// Removes the file if it exists; a missing file is ignored.
        /// </summary>
        private static void DeleteRecoveryBackupFile(string filePath)
        {
            if (File.Exists(filePath))
            {
                File.Delete(filePath);
            }
        }

        #endregion

        #endregion

        /// <summary>
        /// Tells the user and changes nothing when the command refuses the nodes, for example when
        /// no default unit is set.
        /// </summary>
        public void cmdApplyDefaultUnits(List<IEquationNode> nodesToApplyTo)
        {
            var cmd = new DefaultUnitsCommand();

            if (!cmd.CanExecute(nodesToApplyTo))
            {
                Messaging.ShowAlert("Can't apply the default unit. Check that a default unit has been set and try again.");
                return;
            }

            cmd.Execute(nodesToApplyTo);
        }

        /// <summary>
        /// Sets the date unit on every selected equation node and clears any number-format
        /// override, as one undo step. The factor, percent and standard-format commands below
        /// follow the same pattern.
        /// </summary>
        internal static void cmdApplyDateUnits(IEnumerable<INode> selection)
        {
            if (selection is null)
            {
                return;
            }
            UndoManager.Instance.PushComposite("ApplyDateUnits");
            var u = new Unit("date");

            foreach (var node in selection.OfType<IEquationNode>())
            {
                node.Units = u;
                node.NumberFormatOverride = "";
            }

            UndoManager.Instance.PopComposite(false);
        }

        internal static void cmdApplyFactorUnits(IEnumerable<INode> selection)
        {
            if (selection is null)
            {
                return;
            }
            UndoManager.Instance.PushComposite("ApplyFactorUnits");
            var u = new Unit("factor");

            foreach (var node in selection.OfType<IEquationNode>())
            {
                node.Units = u;
                node.NumberFormatOverride = "";
            }

            UndoManager.Instance.PopComposite(false);
        }

        internal static void cmdApplyPercentUnits(IEnumerable<INode> selection)
        {
            if (selection is null)
            {
                return;
            }
            UndoManager.Instance.PushComposite("ApplyPercentUnits");

            var u = new Unit("%");

            foreach (var node in selection.OfType<IEquationNode>().ToList())
            {
                node.Units = u;
                node.NumberFormatOverride = "";
            }

            UndoManager.Instance.PopComposite(false);
        }

        internal static void cmdApplyStandardNumberFormat(IEnumerable<INode> selection)
        {
            if (selection is null)
            {
                return;
            }
            UndoManager.Instance.PushComposite("ApplyStandardNumberFormat");

            foreach (var node in selection.OfType<IEquationNode>())
            {
                node.NumberFormatOverride = "";
            }

            UndoManager.Instance.PopComposite(false);
        }

        #endregion

        #region Sections and time axes Commands

        /// <summary>
        /// When all selected nodes share an enclosing group, a new section is added in it at the
        /// earliest position any of them occupies, the nodes move into it, and it is selected and
        /// opened for renaming. A lone selected group instead gets a new empty subsection. Other
        /// selections get an alert.
        /// </summary>
        internal void cmdGroupSelectedNodesInNewSection()
        {
            // Lazy, ordered by vertical position, so the nodes move into the new section top to
            // bottom; it is evaluated again on every enumeration.
            var selectedNodes = Project.Nodes.Where(x => x.Selected).OrderBy(y => y.YPosition);
            if (!selectedNodes.Any())
            {
                Messaging.ShowAlert("You have not selected any calculations to group, or a section that you want to put the new section in.");
                return;
            }

            var enclosingGroup = groupThatContainsAllNodes(selectedNodes);
            if (enclosingGroup != null)
            {
                UndoManager.Instance.PushComposite("GroupSelectedNodesInNewSection");

                var newGroup = SchematicReportHandler.AddGroup(enclosingGroup, indexInGroup(enclosingGroup, selectedNodes));
                foreach (var node in selectedNodes)
                {
                    if (node.Group != null)
                    {
                        node.Group.RemoveChild(node);
                    }
                    newGroup.Children.Add(node);
                }
                Project.Selection.Clear();
                newGroup.Selected = true;

                UndoManager.Instance.PopComposite(false);

                SchematicReportHandler.BringIntoView(newGroup, false);
                SchematicReportHandler.EnterInPlaceEdit(newGroup);
            }
            else
            {
                //if one node is selected and it is a group
                if (selectedNodes.Count() == 1)
                {
                    var selectedGroup = selectedNodes.FirstOrDefault() as IGroupNode;
                    if (selectedGroup != null)
                    {
                        UndoManager.Instance.PushComposite("MakeNewSection");

                        var newGroup = SchematicReportHandler.AddGroup(selectedGroup);
                        Project.Selection.Clear();
                        newGroup.Selected = true;

                        UndoManager.Instance.PopComposite(false);

                        SchematicReportHandler.BringIntoView(newGroup, false);
                        SchematicReportHandler.EnterInPlaceEdit(newGroup);
                    }
                }
                else
                {
                    Messaging.ShowAlert("The calculations you have selected are not all in the same sheet, or you have selected a combination of sheets and calculations.");
                }
            }
        }

        // assumes the destinationGroup does actually contain all the nodes in the selection
        private int indexInGroup(IGroupNode destinationGroup, IEnumerable<INode> selectedNodes)
        {
            if (selectedNodes is null || !selectedNodes.Any())
            {
                return 0;
            }

            var deepestIndex = int.MaxValue;
            // could use  .Min but it's not clear by inspection what that does to the index once it encounters a non-IComparible
            foreach (var selectedNode in selectedNodes)
            {
                var thisIndex = positionInGroup(destinationGroup, selectedNode);
                if (thisIndex < deepestIndex)
                {
                    deepestIndex = thisIndex;
                }
            }

            return deepestIndex;
        }

        /// <summary>
        /// Climbs from the node through its groups until it reaches a direct child of pGroup, and
        /// returns that child's index. A group with no children gives int.MaxValue.
        /// </summary>
        private static int positionInGroup(IGroupNode pGroup, INode pNode)
        {
            if (!pGroup.HasChildren)
            {
                return int.MaxValue;
            }
            if (pGroup.Children.Contains(pNode))
            {
                return pGroup.Children.IndexOf(pNode);
            }
            else
            {
                return positionInGroup(pGroup, pNode.Group);
            }
        }

        // returns the nodes common parent group 
        private static IGroupNode groupThatContainsAllNodes(IEnumerable<INode> selectedNodes)
        {
            if (selectedNodes is null || !selectedNodes.Any())
            {
                return null;
            }
            var parentGroup = selectedNodes.First().Group;

            if (parentGroup is null)
            {
                return null;
            }

            while (!allNodesInGroup(parentGroup, selectedNodes))
            {
                parentGroup = parentGroup.Group;
                if (parentGroup is null)
                {
                    return null;
                }
            }

            return parentGroup;
        }

        private static bool allNodesInGroup(IGroupNode pGroup, IEnumerable<INode> nodes)
        {
            foreach (var node in nodes)
            {
                if (!pGroup.ContainsIncludingInSubGroups(node))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// With no sheet, every placeholder in the model moves. With a sheet, only placeholders
        /// inside it or its subgroups move.
        /// </summary>
        public void cmdMoveAllPlaceholdersToInputs(IGroupNode sheetToMove, bool moveToInputSectionOfSameName)
        {
            if (sheetToMove is null)
            {
                MoveEqnNodesToInputs(Project.EquationNodes().Where(x => x.IsPlaceholder), moveToInputSectionOfSameName);
            }
            else
            {
                MoveEqnNodesToInputs(sheetToMove.ChildrenEqnNodesIncludingSubGroups().Where(x => x.IsPlaceholder), moveToInputSectionOfSameName);
            }
        }

        /// <summary>
        /// Moves the nodes into the inputs group, or into a same-named input section for each node
        /// when asked. All of it forms one undo group, even when the list is empty.
        /// </summary>
        private static void MoveEqnNodesToInputs(IEnumerable<IEquationNode> nodeList, bool moveToInputSectionOfSameName)
        {
            UndoManager.Instance.PushComposite("MoveEquationNodesToInputs");
            if (nodeList != null && nodeList.Any())
            {
                var diag = nodeList.First().Parent;
                var oldInputsGroup = diag.InputsGroup; // so that it can always find it
                var targetSection = diag.InputsGroup;

                //where nodes need to be moved to  create or find a suitable input section
                foreach (var eqNode in nodeList.ToList())
                {
                    if (moveToInputSectionOfSameName)
                    {
                        targetSection = selectOrCreateInputsGroupOfName(eqNode.Group, oldInputsGroup); //this calls the inputs group 'Other' if there is no outer group
                    }

                    eqNode.MoveToGroup(targetSection);
                }
            }

            UndoManager.Instance.PopComposite(false);
        }

        // NOTE: if currentGroup is null, it needs to search immediately input node
        private static IGroupNode selectOrCreateInputsGroupOfName(IGroupNode currentGroup, IGroupNode inputsGroup)
        {
            if (currentGroup is null || currentGroup.IsUnallocatedGroup)
            {
                var otherInputsGroup = inputsGroup.Children.OfType<IGroupNode>().Where(x => x.Name == "Other").FirstOrDefault();

                if (otherInputsGroup is null)
                {
                    otherInputsGroup = NodeFactory.Instance.GroupNode(inputsGroup.Parent);
                    otherInputsGroup.Name = "Other";
                    otherInputsGroup.MoveToGroup(inputsGroup);
                }

                return otherInputsGroup;
            }

            // otherwise find another group with a matching name to the first top level ancestral group, and move this node to that group
            // if there isn't one, create a new group called say (headingname)inputs and use that

            var parentGrp = currentGroup;
            var grpName = parentGrp.Name;

            var inputsGroupForThisName = inputsGroup.Children.OfType<IGroupNode>().FirstOrDefault(x => x.Name == grpName);
            if (inputsGroupForThisName is null)
            {
                inputsGroupForThisName = NodeFactory.Instance.GroupNode(parentGrp.Parent);
                inputsGroupForThisName.Name = grpName;
                inputsGroupForThisName.MoveToGroup(inputsGroup);
            }

            return inputsGroupForThisName;
        }

        #endregion

        #region IMainScreenProxy
        /// <summary>
        /// Both overloads run the same validation; the first uses a fresh contents page handler.
        /// </summary>
        public List<IProblem> cmdDiagramValidation()
        {
            return doDiagramValidationRoutine(new ContentsPageHandler());
        }

        public List<IProblem> cmdDiagramValidation(ContentsPageHandler contentsPageHandler)
        {
            return doDiagramValidationRoutine(contentsPageHandler);
        }

        /// <summary>
        /// Opens a workbook picked by the user and lets each sheet be mapped to a type. Report
        /// sheets are copied and pasted through the report paster, Calculation sheets through the
        /// ordinary paste command, and Input and Other sheets are skipped. The source workbook
        /// closes without saving. Screen updating and alerts are switched back on in finally, and
        /// exceptions go to telemetry.
        /// </summary>
        public void cmdImportExcelIntoModel()
        {
            try
            {
                var sourceFile = string.Empty;
                using (OpenFileDialog saveDlg = new OpenFileDialog())
                {
                    if (saveDlg.ShowDialog() == DialogResult.OK)
                    {
                        sourceFile = saveDlg.FileName;
                    }
                    else
                    {
                        return;
                    }
                }
                if (string.IsNullOrEmpty(sourceFile))
                {
                    return;
                }
                _excelApp.ScreenUpdating = false;
                var sourceWorkbook = ExcelManager.ExcelFormatter.tryOpen(_excelApp, sourceFile);
                if (sourceWorkbook == null)
                {
                    Messaging.ShowAlert("Could not find or access the file " + sourceFile);
                    return;
                }

                var sheetNames = new List<string>();
                foreach (Worksheet sheet in sourceWorkbook.Worksheets)
                {
                    sheetNames.Add(sheet.Name);
                }
                using (var columnsMapping = new DTColumnsMapping(sheetNames, new string[] { "Sheet Name", "Sheet Type" }, new object[] { "Report", "Calculation", "Input", "Other" }))
                {
                    columnsMapping.ShowDialog();
                    var xlMap = columnsMapping.ColumnsMap;
                    if (xlMap == null)
                    {
                        _excelApp.DisplayAlerts = true;
                        _excelApp.ScreenUpdating = true;
                        return;
                    }
                    foreach (var sheetName in xlMap.Keys)
                    {
                        if (xlMap[sheetName] == "Report")
                        {
                            Worksheet wsCur;
                            // The mapped key is converted to an integer and used as the worksheet
                            // index.
                            wsCur = (Worksheet)sourceWorkbook.Worksheets[Conversions.ToInteger(sheetName)];
                            wsCur.UsedRange.Copy();
                            new CmdReportPaster().Execute(true);
                            if (wsCur != null)
                            {
                                DummyMarshal.ReleaseCOMObject(wsCur);
                                wsCur = null;
                            }
                        }
                        else if (xlMap[sheetName] == "Calculation")
                        {

                            Worksheet wsCur;
                            wsCur = (Worksheet)sourceWorkbook.Worksheets[Conversions.ToInteger(sheetName)];
                            wsCur.UsedRange.Copy();
                            new PasteCommand().Execute(null);
                            if (wsCur != null)
                            {
                                DummyMarshal.ReleaseCOMObject(wsCur);
                                wsCur = null;
                            }
                        }
                    }
                }
                // Alerts are off while closing, so Excel does not ask to save the source workbook.
                _excelApp.DisplayAlerts = false;
                sourceWorkbook.Close(false);
                if (sourceWorkbook != null)
                {
                    DummyMarshal.ReleaseCOMObject(sourceWorkbook);
                    sourceWorkbook = null;
                }

                BringToFront();
            }
            catch (Exception ex)
            {
                Telemetry.ReportException(ex, null, true);
                return;
            }
            finally
            {
                _excelApp.DisplayAlerts = true;
                _excelApp.ScreenUpdating = true;
            }
        }

        public System.Data.DataTable cmdDataTableImport()
        {
            // Returns the range the user picks in Excel as a DataTable.
            return DataTableImport.ImportRangeAsDataTable(_excelApp);
        }

        /// <summary>
        /// Imports a picked workbook or range. For the import, the name column is fixed to 1, time
        /// values start at column 2 and the constants column is 0; the previous column settings
        /// come back in finally, even after an error.
        /// </summary>
        public void cmdImportData()
        {
            var sourceObj = ImportData.ImportRangeOrWorkbook(_excelApp);
            if (sourceObj == null)
            {
                return;
            }
            // we don't know for sure what the user has on their sheet
            // so we attempt to import with all of the potential columns.
            // This way we can grab row labels, time column and constants
            // this is done in a try block so that if any of these fail, we can set them
            // back to what they were beforehand
            var opsToUse = ModelMakerOptions.Instance;
            var oldInputNamesCol = opsToUse.InputNameColumn;
            var oldFirstTimeCol = opsToUse.FirstTimeColumn;
            var oldConstsCol = opsToUse.ConstantsColumn;
            try
            {
                opsToUse.InputNameColumn = 1;
                opsToUse.FirstTimeColumn = 2;
                opsToUse.ConstantsColumn = 0;

                if (sourceObj is Workbook)
                {
                    var sourceWorkbook = sourceObj as Workbook;
                    IngestImportedRows(opsToUse, Project, _schematicReportHandler, sourceWorkbook);
                    // The source workbook is closed only when other workbooks stay open in Excel.
                    if (_excelApp.Workbooks.Count > 1)
                    {
                        sourceWorkbook.Close();
                    }
                    if (sourceWorkbook != null)
                    {
                        DummyMarshal.ReleaseCOMObject(sourceWorkbook);
                        sourceWorkbook = null;
                    }
                }
                else
                {
                    var sourceRange = sourceObj as Range;
                    IngestImportedRows(opsToUse, Project, _schematicReportHandler, sourceRange);
                    if (sourceRange != null)
                    {
                        DummyMarshal.ReleaseCOMObject(sourceRange);
                        sourceRange = null;
                    }
                }
            }
            catch (Exception exc)
            {
                Telemetry.ReportException(exc, null, true);
                Messaging.ShowAlert("There was an unexpected problem importing the data");
            }
            finally
            {
                // put the old columns back 
                opsToUse.InputNameColumn = oldInputNamesCol;
                opsToUse.FirstTimeColumn = oldFirstTimeCol;
                opsToUse.ConstantsColumn = oldConstsCol;
            }
        }

        /// <summary>
        /// Each worksheet's used block must pass the time-header check before its row names are
        /// read and its values merged. The first sheet that fails stops the import with false, and
        /// sheets already merged stay merged. A name column of 0 is refused at the start.
        /// </summary>
        private bool IngestImportedRows(ModelMakerOptions options, IProject project, ISchematicReportHandler handler, Workbook workbook)
        {
            var inputNameCol = options.InputNameColumn;
            var workSheetName = "";
            if (inputNameCol == 0)
            {
                Messaging.ShowAlert("Invalid input name column!", MsgBoxStyle.Exclamation);
                return false;
            }
            try
            {
                var inWorkbook = new WorkbookEither(workbook);
                var interpreter = new IngestorManager(_excelApp, true);
                RowNameReader.Reset();
                foreach (var nextKey in inWorkbook.Worksheets.Keys)
                {
                    if (!CompareTimeHeaders(project, inWorkbook.Worksheets[nextKey].TopLeftToLastCell(true).UnderlyingXLRange))
                    {
                        return false;
                    }
                    else
                    {
                        workSheetName = nextKey;
                    }

                    //process the rows and columns
                    interpreter.ProcessRowNamesOnSheet(inWorkbook.Worksheets[nextKey], options);
                    if (!IngestorManager.IngestUserModifications(inWorkbook.Worksheets[nextKey].TopLeftToLastCell(true), options, project, handler, false))
                    {
                        return false;
                    }
                }

                return true;
            }
            catch (Exception exc)
            {
                Telemetry.ReportException(exc, null, true);
                Messaging.ShowAlert("There was an unexpected problem processing sheet " + workSheetName);
                return false;
            }
        }

        /// <summary>
        /// The same steps for a single range, with the time-header check run before the row names
        /// are read.
        /// </summary>
        private bool IngestImportedRows(ModelMakerOptions options, IProject project, ISchematicReportHandler handler, Range rng)
        {
            var inputNameCol = options.InputNameColumn;
            if (inputNameCol == 0)
            {
                Messaging.ShowAlert("Invalid input name column!", MsgBoxStyle.Exclamation);
                return false;
            }



            if (!CompareTimeHeaders(project, rng))
            {
                return false;
            }


            //process the rows and columns
            try
            {
                var inRange = new RangeEither(rng);
                var interpreter = new IngestorManager(_excelApp, true);
                RowNameReader.Reset();
                interpreter.ProcessRowNamesInRange(inRange, options);
                //time axis label has already been intercepted
                //in CompareTimeHeaders

                if (!IngestorManager.IngestUserModifications(inRange, options, project, handler, true))
                {
                    return false;
                }

                return true;
            }
            catch (Exception exc)
            {
                Telemetry.ReportException(exc, null, true);
                Messaging.ShowAlert("There was an unexpected problem processing imported range");
                return false;
            }
        }

        /// <summary>
        /// Warns when the imported period count differs from the model's and stops if the user
        /// answers No. Extra imported periods are limited to the model's count only in the prompt's
        /// wording; continuing leads to the dates form, whose answer is returned. No readable
        /// headers, or any exception, gives false.
        /// </summary>
        private bool CompareTimeHeaders(IProject project, Range rng)
        {
            try
            {
                var numberOfCols = project.TimeNode(TimeAxis.Primary).NumberOfPeriods;
                var nonEmptyTimeHeaders = ImportData.GetImportedPeriods(rng);

                if (nonEmptyTimeHeaders == null)
                {
                    return false;
                }

                var numberOfImportTimeLabels = nonEmptyTimeHeaders.Count;

                if (numberOfCols < numberOfImportTimeLabels)
                {
                    var choice = Messaging.ShowAlert("The number of imported periods (" + numberOfImportTimeLabels + ") is greater than the number of periods in the model (" + numberOfCols + "). Do you want to import only the first (" + numberOfCols + ") time columns?", MsgBoxStyle.YesNo);
                    if (choice == MsgBoxResult.Yes)
                    {
                        // carry on
                    }
                    else if (choice == MsgBoxResult.No)
                    {
                        return false;
                    }
                }
                else if (numberOfCols > numberOfImportTimeLabels)
                {
                    var choice = Messaging.ShowAlert("The number of imported periods (" + numberOfImportTimeLabels + ") is smaller than the number of periods in the model (" + numberOfCols + "). Continue?", MsgBoxStyle.YesNo);
                    if (choice == MsgBoxResult.Yes)
                    {
                        // carry on
                    }
                    else if (choice == MsgBoxResult.No)
                    {
                        return false;
                    }
                }

                var allModelDates = project.TimeAxisLabels(TimeAxis.Primary).ToList();
                return ImportData.ShowDatesForm(allModelDates, nonEmptyTimeHeaders);
            }
            catch (Exception exc)
            {
                Telemetry.ReportException(exc, null, true);
                Messaging.ShowAlert("There was an unexpected problem processing imported range");
                return false;
            }
        }

        /// <summary>
        /// Comparison of both supplied projects
        /// To be used for testability and isolation from being applied on current project
        /// User should be available with a prompt to select each of the two projects to use
        /// on run-time.
        /// </summary>
        /// <param name="originalSource"></param>
        public void cmdCompareProjects(IProject originalSource)
        {
            System.Windows.Forms.DialogResult rslt = default(System.Windows.Forms.DialogResult);
            var compareModels = new CompareModels();
             new Importer();
            rslt = MessageBox.Show("Compare with current project?", "Compare projects", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);
            if (rslt == DialogResult.Cancel)
            {
                return;
            }

            string fileOriginal;
            if (rslt == DialogResult.No)
            {
                //Prompt user to open a project file as source
                using (var ofd = new OpenFileDialog())
                {
                    ofd.Title = "Select source project file";
                    if (ofd.ShowDialog() != DialogResult.OK)
                    {
                        return;
                    }
                    else
                    {
                        fileOriginal = ofd.FileName;
                    }
                }
                originalSource = ModelMaker.Models.Project.Load(fileOriginal, false, false);
            }

            string fileAlt;
            using (var ofd = new OpenFileDialog())
            {
                ofd.Title = "Select project file to be compared";
                if (ofd.ShowDialog() != DialogResult.OK)
                {
                    return;
                }
                else
                {
                    fileAlt = ofd.FileName;
                }
            }

            var altSource = ModelMaker.Models.Project.Load(fileAlt, true, false);

            //Parse both project files to ensure they are valid
            var obxSource = new NativeParser(originalSource);
            var obxAlt = new NativeParser(altSource);

            obxAlt.ParseFile(true);
            obxSource.ParseFile(true);
            if (obxSource.HadErrorsDuringParsing || obxAlt.HadErrorsDuringParsing)
            {
                return;
            }
            compareModels.Compare(obxSource, obxAlt);
            //Show result of comparison in a new Excel worksheet
            ShowCompareProjectsReport(compareModels);
        }

        /// <summary>
        /// Shows a message when nothing differs. Otherwise fills a new workbook's first sheet with
        /// property and count pairs from row 2 down, under the headings in row 1. Any error while
        /// writing is swallowed.
        /// </summary>
        private void ShowCompareProjectsReport(CompareModels myCompare)
        {
            try
            {
                var oDictionary = myCompare.GetReportProperties();
                if (oDictionary.Count == 0)
                {
                    MessageBox.Show("Projects are identical.", "Compare projects");
                }
                else
                {
                    Worksheet oWS = (Worksheet)_excelApp.Workbooks.Add().Worksheets[1];
                    oWS.Range("A1").Value = "Property";
                    oWS.Range("B1").Value = "Count";
                    var i = 1;
                    foreach (var item in oDictionary)
                    {
                        i = i + 1;
                        oWS.Cells[i, 1].Value = item.Key;
                        oWS.Cells[i, 2].Value = item.Value;
                    }
                    oWS.UsedRange.Columns.AutoFit();
                }
            }
            catch (Exception e)
            {
                var unused = e.Message;
            }
        }

        /// <summary>
        /// With no template book, returns one critical problem and does no work. Otherwise it
        /// checks report time bases, removes duplicate report nodes and validates. Only when no
        /// problem is critical does it calculate and preview, adding the calculation's problems to
        /// the list it returns.
        /// </summary>
        private List<IProblem> doDiagramValidationRoutine(ContentsPageHandler contentsPageHandler)
        {
            if (ModelMakerOptions.Instance.TemplateBook == null)
            {
                return new List<IProblem> {
                    new Problem(Severity.CriticalError, "Template book",
                                "The Excel template book is not valid, so " +
                                "model validation cannot proceed. Please check the Options window.", null)
                };
            }

            var validator = new DiagramValidator();
            WindowStatusBar = WindowStatusBarState.Validating;
            checkReportTimeBaseOK();

            ExcelMaker.RemoveDuplicateReportNodes(Project);
            _mostRecentValidation = new List<IProblem>();
            var newValidation = validator.ValidateDiagram(Project, SchematicReportHandler, ModelMakerOptions.Instance, ModelMakerOptions.Instance.CalcSheetLayout == LayoutOption.OneSheet, true, false, false);
            _mostRecentValidation = newValidation;

            if (newValidation == null || !newValidation.Any(p => p.Severity == Severity.CriticalError))
            {
                calculateAndPreview(contentsPageHandler, validator, newValidation);
            }

            WindowStatusBar = WindowStatusBarState.Ready;
            return newValidation;
        }

        /// <summary>
        /// The calculation and the spreadsheet preview (WPF), in a method of their own so that the
        /// validation above runs where WPF is missing (Mono).
        /// </summary>
        private void calculateAndPreview(ContentsPageHandler contentsPageHandler, DiagramValidator validator, List<IProblem> newValidation)
        {
            {
                List<IProblem> viewResults;
                var options = ModelMakerOptions.Instance;
                var ignorelist = varsWithConstantsToIgnore;
                using (FormulaConstancy.Use(validator.WorkedOutConstancy))
                {
                    viewResults = CalcBlockHandler.CalculateModel(Project, _schematicReportHandler, contentsPageHandler, options, ref ignorelist, true);
                }
                varsWithConstantsToIgnore = ignorelist;

                if (viewResults != null)
                {
                    newValidation.AddRange(viewResults);
                }

                // A calculation with no results, or with a critical problem of its own, reports a
                // validation failure instead of showing the preview.
                if (CalcBlockHandler.HasResults == false || (viewResults != null && viewResults.Any(p => p.Severity == Severity.CriticalError)))
                {
                    Messaging.ShowAlert("The model failed validation", MsgBoxStyle.Exclamation);
                }
                else
                {
                    CalcBlockHandler.InitialiseDisplay();
                    this.SpreadsheetPreviewManager.Show();
                }
            }
        }

        /// <summary>
        /// Brings report time steps into line with the primary axis and then notifies the
        /// time-settings callback.
        /// </summary>
        private void checkReportTimeBaseOK()
        {
            var timeNode = Project.TimeNode(TimeAxis.Primary);
            checkReportTimeBasis(timeNode);
            UpdateReportTimeSettings(timeNode);
        }

        /// <summary>
        /// Empties the shared ignore list in place, so every holder of the same list sees it empty.
        /// </summary>
        public void ResetIgnoreList()
        {
            varsWithConstantsToIgnore.Clear();
        }
        #endregion
    }
}

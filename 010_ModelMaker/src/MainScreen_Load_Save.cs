/*
 * Loads a saved model file, picked in an open dialog or given by path, and installs it as the
 * screen's project. Loading runs with alerts and updates paused and undo recording set inactive,
 * and the earlier flag values come back in finally. The loaded project is then repaired, handed to
 * the schematic handler and given a new preview manager and calculation handler. The replaced
 * model's recovery backup is deleted only after a successful load.
 */
using System;

using FenbeRo;
using System.IO;
using System.Windows.Forms;
using ModelMaker.Commands;
using ModelMaker.ErrorsEtc;
using ModelMaker.Models;
using ModelMaker.Undo;
using Microsoft.VisualBasic;
using UINext;
using UINext.Compatibility;
using DataImportExport;
using ModelMaker.Utilities;
using Exceptionless;

#nullable disable

namespace ModelMaker
{
    partial class MainScreen
    {
        /// <summary>
        /// Starts in the last save folder and remembers the folder of a chosen file; returns ""
        /// when the dialog is cancelled.
        /// </summary>
        private static string getOpenFileName()
        {
            using (var ofd = new OpenFileDialog())
            {
                ofd.InitialDirectory = ModelMakerOptions.LastModelSaveLocation;
                ofd.Filter = "Openbox files|*.obz";
                ofd.Multiselect = false;
                ofd.CheckFileExists = true;
                ofd.Title = "Load Openbox file";
                if (ofd.ShowDialog() == DialogResult.OK)
                {
                    ModelMakerOptions.LastModelSaveLocation = Path.GetDirectoryName(ofd.FileName);
                    return ofd.FileName;
                }
                return "";
            }
        }

        /// <summary>
        /// Returns whether a file was opened, and sets create mode after a successful open.
        /// </summary>
        public bool AskToOpenFile()
        {
            if (loadPressed())
            {
                _createMode = true;
                return true;
            }
            return false;
        }

        public bool loadPressed()
        {
            // Captured before loading, because LoadFile replaces Project and with it the backup
            // path.
            var oldRecoveryBackupPath = Project.FilePathForRecoveryBackup;
            if (Project.Dirty && !ConfirmClose(true))
            {
                return false;
            }

            var fileName = getOpenFileName();
            if (string.IsNullOrEmpty(fileName))
            {
                return false;
            }

            _createMode = true;
            if (LoadFile(fileName))
            {
                DeleteRecoveryBackupFile(oldRecoveryBackupPath);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Returns false and shows an alert when the file cannot be read. Otherwise, in order: it
        /// repairs nulls, installs the project, hands it to the handler, shows all nodes and
        /// restores links and time. It then fixes report parents, recolours nodes, rebuilds the
        /// preview manager and calculation handler, records the path, clears undo history and marks
        /// the project clean.
        /// </summary>
        public bool LoadFile(string newFileName)
        {
            IProject loadedProject;
            var oldSuppressAlerts = UIGlobals.SuppressAlerts;
            var oldPauseUpdates = UIGlobals.PauseUpdates;
            try
            {
                UIGlobals.SuppressAlerts = true;
                UIGlobals.PauseUpdates = true;
                UndoManager.Instance.PushActiveState(false);
                loadedProject = ModelMaker.Models.Project.Load(newFileName, true, true);
            }
            catch (Exception exc)
            {
                exc.ToExceptionless().Submit();
                // A load exception is submitted and shown as an invalid-file alert; the finally
                // block still restores the flags and the undo state.
                return notifyNotValidFile(newFileName);
            }
            finally
            {
                UndoManager.Instance.PopActiveState();
                UIGlobals.SuppressAlerts = oldSuppressAlerts;
                UIGlobals.PauseUpdates = oldPauseUpdates;
            }

            if (loadedProject == null)
            {
                return notifyNotValidFile(newFileName);
            }

            repairCorruptLoadedFile(loadedProject);
            var options = ModelMakerOptions.Instance;
            // The setter moves the ModuleLoaded subscription to the new project before the handler
            // sees it.
            _project = loadedProject;
            SchematicReportHandler.SetProject(_project, AppContainerManager.AIReviewEnabled);
            new ShowAllNodesCommand().Execute(_schematicReportHandler);
            RestoreLinksFlagsTimeEtc(newFileName);

            foreach (var report in _project.Reports)
            {
                if (report.Parent == null)
                {
                    // Reports loaded without a parent are attached to the new project.
                    report.ForceParent(_project);
                }
            }

            _project.UpdateNodeColours();
            var hostKind = GetSpreadsheetHostKind();
            this.SpreadsheetPreviewManager = new SpreadsheetPreviewManager(this, hostKind);
            // A new calculation handler is needed because it lives on the replaced project's
            // ResultHandler.
            CalcBlockHandler = new MainScreenCalcBlockHandler(this.SpreadsheetPreviewManager.Spreadsheet, _excelApp, options);
            Project.FilePath = newFileName;
            UndoManager.Instance.Clear();
            _project.Dirty = false;
            return true;
        }
    }
}

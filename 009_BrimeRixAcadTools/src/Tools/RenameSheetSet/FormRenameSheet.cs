/*
 * Reads the sheets of an AutoCAD sheet set through the Sheet Set Manager COM API into SSModel rows
 * and writes edited numbers, titles, revision numbers and custom properties back. Start shows
 * FormRenameSheet modally; GetSheetDBs and OpenSheetSet list or open sheet sets by name, and
 * GetSSModel fills _SSModel, in which the later write pass looks sheets up. On OK, SetSSModel
 * walks the same sheet set recursively through subsets, locking the sheet set database around each
 * sheet, and queues layout renames in _layoutModels. Those renames run afterwards through
 * SetLayoutName, against a matching open document or else against the DWG read from disk and saved
 * back.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.EditorInput;
using BrimeRix.ACADLib;
using BrimeRix.Acad.Tools;
using Mitero.Translations;

namespace BrimeRix.Acad.Tools.Tools.RenameSheetSet
{
    /// <summary>
    /// Layout rename queued by SetSheets and applied by Start: Hdl is the hex handle string from
    /// the sheet's layout reference, FileName the DWG that holds the layout.
    /// </summary>
    public class LayoutModel
    {
        public string Hdl;
        public string Name;
        public string FileName;
        public LayoutModel(string hdl, string name, string fileName)
        {
            Hdl = hdl;
            Name = name;
            FileName = fileName;
        }
    }

    public class RenameSSCtrl
    {
        /// <summary>
        /// Rows for the sheet set loaded by GetSSModel; SetSheets finds each sheet's edited values
        /// here by object id, so it must be filled from the same sheet set before a write.
        /// </summary>
        public List<SSModel> _SSModel;
        private ACSMCOMPONENTS26Lib.IAcSmEnumComponent currentCompEnum;
        private ACSMCOMPONENTS26Lib.AcSmDatabase currentDatabase;
        /// <summary>
        /// Reset by SetSSModel and printed by Start once the sheet writes and the layout renames
        /// are done.
        /// </summary>
        private int _layoutsRenamed;
        private int _sheetsRenamed;
        /// <summary>
        /// Created by Start just before SetSSModel; SetSheets adds to it, so it must not be null
        /// when the write pass runs.
        /// </summary>
        private List<LayoutModel> _layoutModels;
        /// <summary>
        /// Depth-first walk: each sheet becomes an SSModel row tagged with ssName, and each subset
        /// recurses with its own name, so top-level sheets carry the empty string passed by
        /// GetSSModel. A null enumerator ends the branch.
        /// </summary>
        private void GetSheets(ACSMCOMPONENTS26Lib.IAcSmEnumComponent compEnum, string ssName)
        {
            if (compEnum == null)
            {
                return;
            }
            ACSMCOMPONENTS26Lib.IAcSmComponent comp = compEnum.Next();

            while (comp != null)
            {
                string compType = comp.GetTypeName();

                if (compType == "AcSmSheet")
                {
                    SSModel cs = new SSModel();
                    ACSMCOMPONENTS26Lib.AcSmSheet s = comp as ACSMCOMPONENTS26Lib.AcSmSheet;
                    ACSMCOMPONENTS26Lib.IAcSmSheet2 s2 = comp as ACSMCOMPONENTS26Lib.IAcSmSheet2;
                    // Each Old* property keeps the value as read, so later code can tell what was
                    // edited; SetSheets compares LayoutName with OldLayoutName.
                    cs.RevisionNumber = s2.GetRevisionNumber();
                    cs.OldRevisionNumber = cs.RevisionNumber;
                    cs.acSmObjectId = s.GetObjectId();
                    cs.Number = s.GetNumber();
                    cs.OldNumber = cs.Number;
                    cs.Title = s.GetTitle();
                    cs.OldTitle = cs.Title;
                    cs.SubSet = ssName;
                    ACSMCOMPONENTS26Lib.AcSmAcDbLayoutReference layout = s.GetLayout();
                    cs.Drawing = layout.GetFileName();
                    // Reads the name from the drawing itself by handle; when that fails
                    // GetLayoutName returns the empty string.
                    cs.LayoutName = GetLayoutName(layout.GetAcDbHandle(), layout.GetFileName());
                    cs.OldLayoutName = cs.LayoutName;
                    ACSMCOMPONENTS26Lib.IAcSmEnumProperty EnumProp = s.GetCustomPropertyBag().GetPropertyEnumerator();
                    List<SSPropModel> SSPropModels = new List<SSPropModel>();
                    // The enumerator marks its end by returning a null name, which is the only
                    // exit from this loop.
                    while (EnumProp != null)
                    {
                        string outName = string.Empty;
                        ACSMCOMPONENTS26Lib.AcSmCustomPropertyValue outValue = null;
                        EnumProp.Next(out outName, out outValue);
                        if (outName == null)
                        {
                            break;
                        }
                        SSPropModels.Add(new SSPropModel(outName, outValue));
                    }
                    cs.CustomProps = SSPropModels;
                    _SSModel.Add(cs);
                }

                if (compType == "AcSmSubset")
                {
                    ACSMCOMPONENTS26Lib.AcSmSubset sSet = comp as ACSMCOMPONENTS26Lib.AcSmSubset;
                    GetSheets(sSet.GetSheetEnumerator(), sSet.GetName());
                }

                comp = compEnum.Next();
            }
        }

        /// <summary>
        /// With lockFlag true, returns true when the database was just locked or is already locked
        /// locally, and false otherwise. With false, it releases only a local lock and then returns
        /// false; any other status returns true.
        /// </summary>
        private bool LockDatabase(ref ACSMCOMPONENTS26Lib.AcSmDatabase database, bool lockFlag)
        {
            bool retVal = false;
            if (lockFlag)
            {
                if (database.GetLockStatus() == ACSMCOMPONENTS26Lib.AcSmLockStatus.AcSmLockStatus_UnLocked)
                {
                    database.LockDb(database);
                    retVal = true;
                }
                else
                {
                    retVal = database.GetLockStatus() == ACSMCOMPONENTS26Lib.AcSmLockStatus.AcSmLockStatus_Locked_Local;
                }
            }
            else
            {
                if (database.GetLockStatus() == ACSMCOMPONENTS26Lib.AcSmLockStatus.AcSmLockStatus_Locked_Local)
                {
                    database.UnlockDb(database, true);
                    retVal = false;
                }
                else
                {
                    retVal = true;
                }
            }
            return retVal;
        }

        /// <summary>
        /// Renames one layout by handle. If a drawing open in AutoCAD has this OriginalFileName,
        /// the change is made in that document under a document lock and not saved; otherwise the
        /// file is read into a side database, changed and written over itself with SaveAs.
        /// _layoutsRenamed grows only when the name was set.
        /// </summary>
        private void SetLayoutName(string hdl, string name, string fileName)
        {
            Editor ed = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;
            foreach (Document doc in Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager)
            {
                if (fileName == doc.Database.OriginalFileName)
                {
                    using (doc.LockDocument())
                    {
                        Database layoutsDb = doc.Database;
                        using (Transaction tr = layoutsDb.TransactionManager.StartTransaction())
                        {
                            try
                            {
                                // The handle string is hexadecimal: for example "1A2" parses to
                                // 418.
                                Handle hd = new Handle(Convert.ToInt64(hdl, 16));
                                ObjectId oid = layoutsDb.GetObjectId(false, hd, 0);
                                Layout lay = tr.GetObject(oid, OpenMode.ForWrite) as Layout;
                                lay.LayoutName = name;
                                _layoutsRenamed++;
                            }
                            catch
                            {
                                // Returning inside the using blocks disposes the transaction
                                // without Commit, which aborts it, and the side-database path
                                // below is not tried either.
                                return;
                            }
                            tr.Commit();
                        }
                        // Only the first open document with a matching file name is handled.
                        return;
                    }
                }
            }

            //Opening an external Database
            try
            {
                using (Database subDb = new Database(false, true))
                {
                    // CloseInput(true) reads the whole file into memory and releases it, so the
                    // same path can be overwritten by SaveAs below.
                    subDb.ReadDwgFile(fileName, FileOpenMode.OpenForReadAndAllShare, false, null);
                    subDb.CloseInput(true);
                    using (Transaction subTr = subDb.TransactionManager.StartTransaction())
                    {
                        try
                        {
                            Handle hd = new Handle(Convert.ToInt64(hdl, 16));
                            ObjectId oid = subDb.GetObjectId(false, hd, 0);
                            Layout lay = subTr.GetObject(oid, OpenMode.ForWrite) as Layout;
                            lay.LayoutName = name;
                            _layoutsRenamed++;
                        }
                        catch
                        {
                            // A failed lookup is ignored; the finally block still commits and the
                            // file is then saved without the change.
                            ;
                        }
                        finally
                        { subTr.Commit(); }
                    }
                    try
                    {
                        // Writes in the newest DWG format whatever the file's earlier version was.
                        subDb.SaveAs(fileName, DwgVersion.Newest);
                    }
                    catch
                    {
                        ed.WriteMessage("\nError while saving file".Translate() + " " + fileName);
                    }
                }
            }
            catch (System.Exception ex)
            {
                ed.WriteMessage(ex.ToString());
            }
        }

        /// <summary>
        /// Same lookup as SetLayoutName but read-only: it reads from the first open document with
        /// this OriginalFileName, otherwise from the DWG on disk, and returns the empty string on
        /// any failure.
        /// </summary>
        private string GetLayoutName(string hdl, string fileName)
        {
            Editor ed = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;
            foreach (Document doc in Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager)
            {
                if (fileName == doc.Database.OriginalFileName)
                {
                    Database layoutsDb = doc.Database;
                    using (Transaction tr = layoutsDb.TransactionManager.StartTransaction())
                    {
                        try
                        {
                            Handle hd = new Handle(Convert.ToInt64(hdl, 16));
                            ObjectId oid = layoutsDb.GetObjectId(false, hd, 0);
                            Layout lay = tr.GetObject(oid, OpenMode.ForRead) as Layout;
                            tr.Commit();
                            return lay.LayoutName;
                        }
                        catch { return string.Empty; }
                    }
                }
            }

            //Opening an external Database
            try
            {
                using (Database subDb = new Database(false, true))
                {
                    subDb.ReadDwgFile(fileName, FileOpenMode.OpenForReadAndAllShare, false, null);
                    subDb.CloseInput(true);
                    using (Transaction subTr = subDb.TransactionManager.StartTransaction())
                    {
                        try
                        {
                            Handle hd = new Handle(Convert.ToInt64(hdl, 16));
                            ObjectId oid = subDb.GetObjectId(false, hd, 0);
                            Layout lay = subTr.GetObject(oid, OpenMode.ForRead) as Layout;
                            subTr.Commit();
                            return lay.LayoutName;
                        }
                        catch
                        { }
                        subTr.Commit();
                    }
                }
            }
            catch (System.Exception ex)
            {
                ed.WriteMessage(ex.ToString());
            }
            return string.Empty;
        }

        /// <summary>
        /// Finds the sheet set with this name among those the Sheet Set Manager has open and
        /// rebuilds _SSModel from it; with no match, _SSModel and the current enumerator and
        /// database keep their previous values.
        /// </summary>
        public void GetSSModel(string ssName)
        {
            //Get SS Manager
            ACSMCOMPONENTS26Lib.AcSmSheetSetMgr ssMgr = new ACSMCOMPONENTS26Lib.AcSmSheetSetMgr();
            ACSMCOMPONENTS26Lib.IAcSmEnumDatabase dbEnum = ssMgr.GetDatabaseEnumerator();
            ACSMCOMPONENTS26Lib.IAcSmPersist db = dbEnum.Next();
            while (db != null)
            {
                ACSMCOMPONENTS26Lib.AcSmSheetSet ss = db.GetDatabase().GetSheetSet();
                if (ss.GetName() == ssName)
                {
                    currentCompEnum = ss.GetSheetEnumerator();
                    currentDatabase = db.GetDatabase();
                    _SSModel = new List<SSModel>();
                    GetSheets(currentCompEnum, string.Empty);
                    break;
                }

                db = dbEnum.Next();
            }
        }

        /// <summary>
        /// Write pass paired with GetSSModel: it resets both counters, finds the sheet set by name
        /// and walks it with SetSheets; only the first sheet set with that name is written.
        /// </summary>
        private void SetSSModel(string ssName, bool renameLayout)
        {
            _layoutsRenamed = 0;
            _sheetsRenamed = 0;
            ACSMCOMPONENTS26Lib.AcSmSheetSetMgr ssMgr = new ACSMCOMPONENTS26Lib.AcSmSheetSetMgr();
            ACSMCOMPONENTS26Lib.IAcSmEnumDatabase dbEnum = ssMgr.GetDatabaseEnumerator();
            ACSMCOMPONENTS26Lib.IAcSmPersist db = dbEnum.Next();
            while (db != null)
            {
                ACSMCOMPONENTS26Lib.AcSmSheetSet ss = db.GetDatabase().GetSheetSet();
                if (ss.GetName() == ssName)
                {
                    ACSMCOMPONENTS26Lib.AcSmDatabase database = db.GetDatabase();
                    SetSheets(ss.GetSheetEnumerator(), string.Empty, ref database, renameLayout);
                    return;
                }

                db = dbEnum.Next();
            }
        }

        /// <summary>
        /// Same walk as GetSheets, but writing: each sheet with a matching row in _SSModel gets
        /// that row's number, title, custom properties and, when it supports IAcSmSheet2, revision
        /// number. Sheets without a row are left alone, and each written sheet gets its own lock
        /// and unlock of the database.
        /// </summary>
        private void SetSheets(ACSMCOMPONENTS26Lib.IAcSmEnumComponent compEnum, string ssName, ref ACSMCOMPONENTS26Lib.AcSmDatabase database, bool renameLayout)
        {
            if (compEnum == null)
            {
                return;
            }
            ACSMCOMPONENTS26Lib.IAcSmComponent comp = compEnum.Next();

            while (comp != null)
            {
                string compType = comp.GetTypeName();

                if (compType == "AcSmSheet")
                {
                    ACSMCOMPONENTS26Lib.AcSmSheet s = comp as ACSMCOMPONENTS26Lib.AcSmSheet;
                    ACSMCOMPONENTS26Lib.IAcSmSheet2 s2 = comp as ACSMCOMPONENTS26Lib.IAcSmSheet2;
                    s.GetTitle();
                    s.GetNumber();
                    ACSMCOMPONENTS26Lib.IAcSmObjectId id = s.GetObjectId();
                    SSModel cs = _SSModel.Find(x => x.acSmObjectId == id);
                    if (cs != null)
                    {
                        // LockDatabase returns true both when it takes the lock and when a local
                        // lock already exists; in either case the unlock below releases it after
                        // this sheet.
                        if (LockDatabase(ref database, true) == true)
                        {
                            s.SetNumber(cs.Number);
                            s.SetTitle(cs.Title);
                            if (cs.CustomProps != null && cs.CustomProps.Count > 0)
                            {
                                ACSMCOMPONENTS26Lib.AcSmCustomPropertyBag bag = s.GetCustomPropertyBag();
                                foreach (SSPropModel prop in cs.CustomProps)
                                {
                                    // Each property's value object is updated from StringValue and
                                    // then stored back into the sheet's bag under its name.
                                    prop.Value.SetValue(prop.StringValue);
                                    bag.SetProperty(prop.Name, prop.Value);
                                }
                            }
                            if (s2 != null)
                            {
                                s2.SetRevisionNumber(cs.RevisionNumber);
                            }
                            _sheetsRenamed++;
                            ACSMCOMPONENTS26Lib.AcSmAcDbLayoutReference layout = s.GetLayout();
                            string hd = layout.GetAcDbHandle();
                            string name = layout.GetName();
                            string fileName = layout.GetFileName();
                            cs.SubSet = ssName;
                            // The database is unlocked before the layout rename is queued; the
                            // layout itself is renamed later, in Start.
                            LockDatabase(ref database, false);
                            if (renameLayout == true)
                            {
                                // Only layouts whose edited name differs from the one read are
                                // queued; Start is the only caller of SetSSModel and passes true.
                                if (cs.LayoutName != cs.OldLayoutName)
                                {
                                    _layoutModels.Add(new LayoutModel(hd, cs.LayoutName, fileName));
                                }
                            }
                        }
                        else
                        {
                            // Shown once for every matched sheet whose lock fails, so one failing
                            // sheet set can raise several message boxes.
                            System.Windows.MessageBox.Show("Sheet set could not be opened for write.".Translate());
                        }
                    }
                }

                if (compType == "AcSmSubset")
                {
                    ACSMCOMPONENTS26Lib.AcSmSubset sSet = comp as ACSMCOMPONENTS26Lib.AcSmSubset;
                    SetSheets(sSet.GetSheetEnumerator(), sSet.GetName(), ref database, renameLayout);
                }

                comp = compEnum.Next();
            }
        }

        /// <summary>
        /// Lists the name of every sheet set the Sheet Set Manager has open, in enumeration order;
        /// duplicate names are kept.
        /// </summary>
        public List<string> GetSheetDBs()
        {
            List<string> ss = new List<string>();
            ACSMCOMPONENTS26Lib.AcSmSheetSetMgr ssMgr = new ACSMCOMPONENTS26Lib.AcSmSheetSetMgr();
            ACSMCOMPONENTS26Lib.IAcSmEnumDatabase dbEnum = ssMgr.GetDatabaseEnumerator();
            ACSMCOMPONENTS26Lib.IAcSmPersist db = dbEnum.Next();
            while (db != null)
            {
                string name = db.GetDatabase().GetSheetSet().GetName();
                ss.Add(name);

                db = dbEnum.Next();
            }
            return ss;
        }

        /// <summary>
        /// Lets the user pick a .dst file, opens it in the Sheet Set Manager and returns its sheet
        /// set name, or the empty string when the dialog is cancelled.
        /// </summary>
        public string OpenSheetSet()
        {
            ACSMCOMPONENTS26Lib.AcSmSheetSetMgr ssMgr = new ACSMCOMPONENTS26Lib.AcSmSheetSetMgr();
            OpenFileDialog ofd = new OpenFileDialog();
            ofd.Title = "Select Sheet Set".Translate();
            ofd.Filter = @"Sheet Set (*.dst)|*.dst";
            if (ofd.ShowDialog() == DialogResult.OK)
            {
                return ssMgr.OpenDatabase(ofd.FileName, false).GetSheetSet().GetName();
            }
            return string.Empty;
        }

        /// <summary>
        /// Shows FormRenameSheet modally with this controller attached. Only on DialogResult.OK
        /// does it write the sheet set named by the form's SSName, then rename the queued layouts,
        /// regenerate the drawing and print both counters.
        /// </summary>
        public void Start()
        {
            Editor ed = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;
            FormRenameSheet f = new FormRenameSheet();
            f._SSCtrl = this;
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(f);
            if (f.DialogResult == DialogResult.OK)
            {
                // A fresh list for each run, so layouts queued in an earlier run are not renamed
                // again.
                _layoutModels = new List<LayoutModel>();
                SetSSModel(f.SSName, true);
                foreach (LayoutModel m in _layoutModels)
                {
                    SetLayoutName(m.Hdl, m.Name, m.FileName);
                }
                ed.Regen();
                ed.WriteMessage(string.Format("\nSheets renamed:{0}, Layouts renamed:{1}.".Translate(), _sheetsRenamed, _layoutsRenamed));
            }
        }
    }

    /// <summary>
    /// One custom property of a sheet: Name and the COM value object come from the sheet's bag;
    /// StringValue is not set by the constructor and is what SetSheets writes back into Value.
    /// </summary>
    public class SSPropModel
    {
        public string Name { get; set; }
        public string StringValue { get; set; }

        public ACSMCOMPONENTS26Lib.AcSmCustomPropertyValue Value { get; set; }

        public SSPropModel(string name, ACSMCOMPONENTS26Lib.AcSmCustomPropertyValue value)
        {
            this.Name = name;
            this.Value = value;
        }

    }

    /// <summary>
    /// One row per sheet. DisplayName supplies column captions where the list is data-bound; Old*
    /// properties hold the values as read, the unprefixed ones the values to write.
    /// </summary>
    public class SSModel
    {
        [DisplayName("Subset")]
        public string SubSet { get; set; }

        [DisplayName("Drawing")]
        public string Drawing { get; set; }

        [DisplayName("Old Sheet Number")]
        public string OldNumber { get; set; }

        [DisplayName("Old Sheet Title")]
        public string OldTitle { get; set; }

        [DisplayName("Old Layout Name")]
        public string OldLayoutName { get; set; }

        [DisplayName("Old Sheet Revision Number")]
        public string OldRevisionNumber { get; set; }

        [DisplayName("New Sheet Number")]
        public string Number { get; set; }

        [DisplayName("New Sheet Title")]
        public string Title { get; set; }

        [DisplayName("New Layout Name")]
        public string LayoutName { get; set; }

        /// <summary>
        /// Identifies the sheet when SetSheets looks for the row to write; matched with ==.
        /// </summary>
        public ACSMCOMPONENTS26Lib.IAcSmObjectId acSmObjectId { get; set; }

        [DisplayName("New Sheet Revision Number")]
        public string RevisionNumber { get; set; }

        public List<SSPropModel> CustomProps { get; set; }
    }
}

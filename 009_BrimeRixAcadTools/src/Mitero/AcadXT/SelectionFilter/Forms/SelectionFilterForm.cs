/*
 * Builds a selection-filter dialog for the active drawing and turns the user's ticks into a new
 * pickfirst set. The constructor reads entities (the pickfirst set if there is one, otherwise
 * visible or all entities of the current layout), wraps each in SelectionData, sorts them and
 * fills a checkbox tree grouped as chosen in the combo box. Grouping changes and the visibility
 * checkbox rebuild the tree through FillData. On OK, checked leaf nodes are highlighted and made
 * the implied selection. Entities are opened through the caller's transaction, which must stay
 * open until the dialog closes, because SelectionData keeps the opened Entity objects.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Mitero.Library.Components;
using Autodesk.AutoCAD.GraphicsInterface;
using BrimeRix.ACADLib;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Document = Autodesk.AutoCAD.ApplicationServices.Document;
using Telerik.WinControls.UI;
using Mitero.AutoCAD.Library;
using Mitero.Translations;
using Line = Autodesk.AutoCAD.DatabaseServices.Line;

namespace Mitero.AcadXT.SelectionFilter.Forms
{
    public partial class SelectionFilterForm : Form
    {
        /// <summary>
        /// Supplied by the caller; every entity read by GetSelection is opened through it.
        /// </summary>
        public Transaction _tr;

        private List<SelectionData> _selection;

        /// <summary>
        /// Collects the ids of checked leaf entities while HighlightElement walks the tree; rebuilt
        /// on each HighlightEntities call.
        /// </summary>
        private ObjectIdCollection _ids;

        private Document _doc;
        private Database _db;
        private Editor _ed;

        private int _defaultW;

        private int _defaultH;

        /// <summary>
        /// Set when the pickfirst set supplied the entities; nothing here sets it back to false, so
        /// later reloads keep checking all nodes.
        /// </summary>
        private bool _fromSelection;

        private RadTreeHelper _helper;

        private string BY_TYPE_NAME = "By Type".Translate();
        private string BY_LAYER_NAME = "By Layer".Translate();
        private string BY_TYPE_AND_LAYER_NAME = "By Type & Layer".Translate();

        private List<GroupingData> _grouping = new List<GroupingData>();

        /// <summary>
        /// Keeps chkSelectVisible_CheckedChanged from reloading while the constructor runs, when
        /// _doc is still unset.
        /// </summary>
        private bool _initalizing = true;

        private ToolTip _toolTip = new ToolTip();

        public SelectionFilterForm(Transaction tr)
        {
            _tr = tr;

            InitializeComponent();

            this.Translate();

            // Restoring the saved checkbox state below can raise CheckedChanged, which this flag
            // turns into a no-op.
            _initalizing = true;

            chkSelectVisible.Checked = Mitero.AcadXT.SelectionFilter.Properties.Settings.Default.SelectOnlyVisible;

            treeControl.TreeView.ThemeName = "Windows11CompactTheme";
            _helper = new RadTreeHelper(treeControl.TreeView);
            _helper.ShowCheckboxesWithoutSelection();

            _doc = Application.DocumentManager.MdiActiveDocument;
            _db = _doc.Database;
            _ed = _doc.Editor;

            int width = Mitero.AcadXT.SelectionFilter.Properties.Settings.Default.SelectionFilterFormWidth;
            int height = Mitero.AcadXT.SelectionFilter.Properties.Settings.Default.SelectionFilterFormHeight;

            // A saved size is used only if both values are non-zero and each is more than 100
            // pixels below the screen size; e.g. on a 1920x1080 screen a saved 1900x900 fails the
            // width test and the designer size stays.
            if (width != 0 && height != 0)
            {
                var bounds = Screen.FromControl(this).Bounds;

                if (bounds.Width - 100 > width && bounds.Height - 100 > height)
                {
                    this.Width = width;
                    this.Height = height;
                }
            }

            // The selection must exist before the combo's DataSource is set, since binding it
            // raises SelectedIndexChanged, which runs FillData over _selection.
            GetSelection(_db, _doc);

            _selection = _selection.OrderBy(s => s.Type).ToList();

            InitializeTree(treeControl);

            _grouping.Add(new GroupingData(BY_TYPE_NAME, "Type", "Description,Count", "Type", true));
            _grouping.Add(new GroupingData(BY_LAYER_NAME, "LayerName", "Description,Count", "LayerName", true));
            _grouping.Add(new GroupingData(BY_TYPE_AND_LAYER_NAME, "Type,LayerName", "Description,Count", "Type", true));

            cmbGrouping.DisplayMember = "DisplayName";
            cmbGrouping.DataSource = _grouping;

            // A stored index is applied only if it is smaller than the item count; with three
            // groupings a stored 5 is ignored and the binding's default item stays selected.
            if (cmbGrouping.Items.Count > Mitero.AcadXT.SelectionFilter.Properties.Settings.Default.GroupingSelectedIndex)
            {
                cmbGrouping.SelectedIndex = Mitero.AcadXT.SelectionFilter.Properties.Settings.Default.GroupingSelectedIndex;
            }

            if (_selection.Count > 0)
            {
                GroupingData gd = cmbGrouping.SelectedItem as GroupingData;

                if (gd != null)
                {
                    // Re-sorts by the grouping's SortBy property; this sort is done here only, not
                    // when the grouping changes later.
                    var sort = new SortSelectionData(gd.SortBy, gd.Ascending);
                    _selection.Sort(sort);
                }
            }

            SetDataSource(treeControl.TreeView);

            _initalizing = false;
        }

        /// <summary>
        /// Refills the tree; entities that came from an existing selection all start checked so OK
        /// keeps that selection, otherwise the tree starts fully collapsed.
        /// </summary>
        private void SetDataSource(RadTreeView tree)
        {
            FillData();

            if (_fromSelection)
            {
                treeControl.Mitero_CheckAllNodes();
            }
            else
            {
                tree.CollapseAll();
            }
        }

        /// <summary>
        /// Replaces _selection with the entities to offer, working under a document lock.
        /// </summary>
        private void GetSelection(Database db, Document doc)
        {
            using (DocumentLock loc = doc.LockDocument())
            {
                _selection = new List<SelectionData>();

                PromptSelectionResult ssRes = MiteroSelection.GetPickfirstEntities();

                // An Error status from the pickfirst query is taken to mean nothing was
                // preselected, so entities are read from the layout named by CTAB instead.
                if (ssRes.Status == PromptStatus.Error)
                {
                    string name = Application.GetSystemVariable("CTAB").ToString();

                    if (chkSelectVisible.Checked)
                    {
                        ssRes = MiteroSelection.GetVisibleEntities(name);
                    }
                    else
                    {
                        ssRes = MiteroSelection.GetAllEntities(name);
                    }
                }
                else
                {
                    // With a preselection the visibility filter has no effect, so the checkbox is
                    // disabled.
                    _fromSelection = true;
                    chkSelectVisible.Enabled = false;
                }

                if (ssRes.Status == PromptStatus.OK)
                {
                    SelectionSet ss  = ssRes.Value;

                    if (ss != null)
                    {
                        foreach (SelectedObject so in ss)
                        {
                            // Objects that are not entities are skipped.
                            Entity ent = _tr.GetObject(so.ObjectId, OpenMode.ForRead) as Entity;

                            if (ent != null)
                            {
                                // Only objects whose exact runtime type is BlockReference get
                                // their block name; derived types keep this default label.
                                string name = "Not a block";

                                if(typeof(BlockReference) == ent.GetType())
                                {
                                    var br = ent as BlockReference;

                                    if (br != null)
                                    {
                                        name = br.Name;
                                    }
                                }

                                _selection.Add(new SelectionData(ent, name));
                            }
                        }
                    }
                }
            }    
        }

        private void InitializeTree(TreeViewToolbar2 tree)
        {
            tree.ButtonExpandSelected.Visible = false;
            tree.ButtonCollapseSelected.Visible = false;
            tree.ToolStripSeparator2.Visible = false;
            tree.TextBoxFilter.Visible = false;
            tree.ToolStripLabel.Visible = false;
            tree.Mitero_ShowFilterButton = false;
            tree.TreeView.SelectedNode = null;
        }

        /// <summary>
        /// Clears the implied selection, collects checked leaf entities, then sets them as the new
        /// implied selection so they stay selected after the dialog closes.
        /// </summary>
        private void HighlightEntities()
        {
            Document doc = Application.DocumentManager.MdiActiveDocument;
            Database db = doc.Database;
            Editor ed = doc.Editor;

            using (DocumentLock loc = doc.LockDocument())
            {
                _ids = new ObjectIdCollection();

                ObjectId[] ids = { };

                ed.SetImpliedSelection(ids);

                HighlightElement(treeControl.TreeView.Nodes);

                ObjectId[] ids2 = new ObjectId[_ids.Count];
                _ids.CopyTo(ids2, 0);

                ed.SetImpliedSelection(ids2);
            }
        }

        /// <summary>
        /// Recurses through group nodes; only leaves are examined, so a group's own check state is
        /// ignored and only its checked children count.
        /// </summary>
        private void HighlightElement(RadTreeNodeCollection nodes)
        {
            foreach (RadTreeNode node in nodes)
            {
                if (node.Nodes.Count > 0)
                {
                    HighlightElement(node.Nodes);
                }
                else
                {
                    if (node.Checked)
                    {
                        if (node.Value != null)
                        {
                            var ss = node.Value as SelectionData;

                            if (ss != null)
                            {
                                ss.EntityObj.Highlight();
                                _ids.Add(ss.EntityObj.Id);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Saves size and grouping index before highlighting, so they persist even if the selection
        /// step fails.
        /// </summary>
        private void butOK_Click(object sender, EventArgs e)
        {
            Mitero.AcadXT.SelectionFilter.Properties.Settings.Default.SelectionFilterFormWidth = this.Width;
            Mitero.AcadXT.SelectionFilter.Properties.Settings.Default.SelectionFilterFormHeight = this.Height;

            Mitero.AcadXT.SelectionFilter.Properties.Settings.Default.GroupingSelectedIndex = cmbGrouping.SelectedIndex;

            Mitero.AcadXT.SelectionFilter.Properties.Settings.Default.Save();

            HighlightEntities();

            this.Close();
        }

        /// <summary>
        /// Reloads entities with the new visibility setting; the rebuilt list keeps selection-set
        /// order, since the constructor's sorting steps are not repeated here.
        /// </summary>
        private void chkSelectVisible_CheckedChanged(object sender, EventArgs e)
        {
            if (!_initalizing)
            {
                GetSelection(_db, _doc);

                SetDataSource(treeControl.TreeView);
            }
        }

        private void cmbGrouping_SelectedIndexChanged(object sender, EventArgs e)
        {
            FillData();            
        }

        /// <summary>
        /// Rebuilds the whole tree from _selection for the chosen grouping; with no grouping
        /// selected nothing changes.
        /// </summary>
        private void FillData()
        {
            GroupingData gd = cmbGrouping.SelectedItem as GroupingData;

            if (gd != null)
            {
                // Layout is resumed in the finally block, so a failure while filling cannot leave
                // the form suspended.
                this.SuspendLayout();

                try
                {
                    using (treeControl.TreeView.DeferRefresh())
                    {
                        treeControl.TreeView.BeginUpdate();

                        _helper.Init();

                        for (int i = 0, iCount = _selection.Count; i < iCount; i++)
                        {
                            var sd = _selection[i];

                            // The branch is picked by comparing DisplayName with the translated
                            // grouping names, so a GroupingData whose name matches none of them
                            // adds no nodes; the trailing arguments follow each grouping's GroupBy
                            // fields.
                            if (gd.DisplayName == BY_TYPE_NAME)
                            {
                                _helper.AddNewNode(sd.Description, sd, true, false, sd.Type);
                            }
                            else if (gd.DisplayName == BY_LAYER_NAME)
                            {
                                _helper.AddNewNode(sd.Description, sd, true, false, sd.LayerName);
                            }
                            else if (gd.DisplayName == BY_TYPE_AND_LAYER_NAME)
                            {
                                _helper.AddNewNode(sd.Description, sd, true, false, sd.Type, sd.LayerName);
                            }
                        }

                        _helper.SortAndUpdateCount(false);

                        treeControl.TreeView.EndUpdate();                        
                    }
                }
                finally
                {
                    this.ResumeLayout(true);
                }
            }
        }

        private void buttonX1_Click(object sender, EventArgs e)
        {
            System.Diagnostics.Process.Start("http://usa.toolsmith.example/");
        }

        private void btnEmail_Click(object sender, EventArgs e)
        {
            System.Diagnostics.Process.Start("mailto:info@toolsmith.example?subject=Toolsmith AutoCAD Tools - Selection Filter");
        }

        private void SelectionFilterForm_Load(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// If the restored form lies off every screen it is moved to (100, 100) so the user can
        /// reach it.
        /// </summary>
        private void SelectionFilterForm_Shown(object sender, EventArgs e)
        {
            if (!MiteroNetUtils.IsOnScreen(this))
            {
                Location = new Point(100, 100);
            }
        }
    }
    
    /// <summary>
    /// Compares two SelectionData items by a property named at construction, read by reflection and
    /// compared as strings; the name must match a public property or GetProperty returns null and
    /// Compare throws.
    /// </summary>
    class SortSelectionData : IComparer<SelectionData>
    {
        string _name = String.Empty;
        bool _ascending = true;
        public SortSelectionData(string name, bool ascending)
        {
            _name = name;
            _ascending = ascending;
        }

        public int Compare(SelectionData s1, SelectionData s2)
        {
            // The comparison is between ToString results, so numeric properties would order as
            // text, e.g. "10" before "9".
            string x = s1.GetType().GetProperty(_name).GetValue(s1, null).ToString();
            string y = s2.GetType().GetProperty(_name).GetValue(s2, null).ToString();

            if (_ascending)
            {
                return x.CompareTo(y);
            }
            else
            {
                return y.CompareTo(x);
            }
        }
    }

    /// <summary>
    /// Snapshot of one entity: type name, layer and handle are copied at construction, while the
    /// Entity itself is kept for highlighting and its id.
    /// </summary>
    class SelectionData
    {
        Entity _ent;

        public Entity EntityObj
        {
            get
            {
                return _ent;
            }
        }

        public string Type
        {
            get
            {
                return _type;
            }
        }

        public string LayerName
        {
            get
            {
                return _layer;
            }
        }

        /// <summary>
        /// First three characters of the layer name, or the whole name if shorter: "A-WALL" gives
        /// "A-W", "AB" gives "AB".
        /// </summary>
        public string LayerSorter
        {
            get
            {
                return _layer.Substring(0, _layer.Length > 3 ? 3 : _layer.Length);
            }
        }

        public string Description
        {
            get
            {
                // The format string passes through Translate and receives type, handle and layer
                // as arguments 0 to 2.
                return string.Format("{0}, Layer: {2}".Translate(), _type, _handle, _layer);
            }
        }

        /// <summary>
        /// Constant 1 for each entity.
        /// </summary>
        public int Count
        {
            get
            {
                return 1;
            }
        }

        public string BlockName { get; set; }
       
        string _type = String.Empty;
        string _layer = String.Empty;
        string _handle = String.Empty;

        public SelectionData(Entity ent, string blockName)
        {
            _ent = ent;
            // Handle value written as a decimal number.
            _handle = _ent.Handle.Value.ToString();
            _type = _ent.GetType().Name;
            _layer = _ent.Layer;
            
            // An empty block name falls back to the type name; GetSelection always passes a
            // non-empty name.
            if (blockName.Length > 0)
            {
                this.BlockName = blockName;
            }
            else
            {
                this.BlockName = _type;
            }
        }
    }

    /// <summary>
    /// One grouping choice: DisplayName is shown in the combo box and is also the key FillData
    /// branches on, SortBy names the SelectionData property used by SortSelectionData, and GroupBy
    /// and DisplayMembers hold comma-separated property names.
    /// </summary>
    class GroupingData
    {
        public string DisplayName { get; set; }
        public string GroupBy { get; set; }
        public string DisplayMembers { get; set; }
        public string SortBy { get; set; }
        public bool Ascending { get; set; }

        public GroupingData(string displayName, string groupBy, string displayMembers, string sortBy, bool ascending)
        {
            this.DisplayName = displayName;
            this.GroupBy = groupBy;
            this.DisplayMembers = displayMembers;
            this.SortBy = sortBy;
            this.Ascending = ascending;
        }
    }
}

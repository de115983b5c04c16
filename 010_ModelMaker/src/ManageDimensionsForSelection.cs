/*
 * Lists the project's arrays (dimensions) in a checked list so the user can create, edit, delete,
 * merge and reorder them and assign the checked set to the selected equation nodes. The
 * constructor fills the list through AddDimensionsToList, which derives each item's starting check
 * state from how many of selectedNodes use it. Check and selection changes feed
 * enableDisableButtons and UpdateButtonStates. New, Edit and Delete change mainSc.Project and then
 * rebuild the list from it. OK writes the checked names back to each selected node through
 * applyDimensionToNode and closes. List items are stored as names and resolved through
 * mainSc.Project.Dimensions each time they are used.
 */
using ModelMaker;
using FenbeRo;
using Microsoft.VisualBasic;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Linq;

namespace ModelMaker
{
    internal class ManageDimensionsForSelection : Form
    {
        // Controls
        private IContainer components;
        private Button _btnEdit;
        private Button _btnNew;
        private Button _btnDelete;
        private Button _btnSave;
        private Button _btnMerge;
        private CheckedListBox checkedListBox1;
        private Button btnUp;
        private Button btnDown;

        // Vars
        IEnumerable<IEquationNode> selectedNodes;
        /// <summary>
        /// Supplies the Project whose Dimensions indexer turns list item names back into
        /// MMDimension objects, and the SchematicReportHandler that new arrays are added through.
        /// </summary>
        MainScreen mainSc;
        private List<string> uncheckedItems = new List<string>();

        /// <summary>
        /// base.Dispose sits in finally so the form itself is disposed even if disposing the
        /// designer components throws.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && components != null)
                {
                    components.Dispose();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(ManageDimensionsForSelection));
            _btnEdit = new Button();
            _btnNew = new Button();
            _btnDelete = new Button();
            _btnSave = new Button();
            _btnMerge = new Button();
            checkedListBox1 = new CheckedListBox();
            btnUp = new Button();
            btnDown = new Button();
            SuspendLayout();
            // 
            // _btnEdit
            // 
            _btnEdit.Location = new Point(121, 193);
            _btnEdit.Margin = new Padding(2);
            _btnEdit.Name = "_btnEdit";
            _btnEdit.Size = new Size(79, 27);
            _btnEdit.TabIndex = 5;
            _btnEdit.Text = "Edit";
            _btnEdit.UseVisualStyleBackColor = true;
            _btnEdit.Click += new EventHandler(btnEdit_Click);
            // 
            // _btnNew
            // 
            _btnNew.Location = new Point(33, 193);
            _btnNew.Margin = new Padding(2);
            _btnNew.Name = "_btnNew";
            _btnNew.Size = new Size(79, 27);
            _btnNew.TabIndex = 6;
            _btnNew.Text = "New";
            _btnNew.UseVisualStyleBackColor = true;
            _btnNew.Click += new EventHandler(btnNew_Click);
            // 
            // _btnDelete
            // 
            _btnDelete.Location = new Point(121, 237);
            _btnDelete.Margin = new Padding(2);
            _btnDelete.Name = "_btnDelete";
            _btnDelete.Size = new Size(79, 27);
            _btnDelete.TabIndex = 7;
            _btnDelete.Text = "Delete";
            _btnDelete.UseVisualStyleBackColor = true;
            _btnDelete.Click += new EventHandler(btnDelete_Click);
            // 
            // _btnSave
            // 
            _btnSave.Location = new Point(215, 193);
            _btnSave.Margin = new Padding(2);
            _btnSave.Name = "_btnSave";
            _btnSave.Size = new Size(79, 27);
            _btnSave.TabIndex = 8;
            _btnSave.Text = "OK";
            _btnSave.UseVisualStyleBackColor = true;
            _btnSave.Click += new EventHandler(btnSave_Click);
            // 
            // _btnMerge
            // 
            _btnMerge.Location = new Point(33, 237);
            _btnMerge.Margin = new Padding(2);
            _btnMerge.Name = "_btnMerge";
            _btnMerge.Size = new Size(79, 27);
            _btnMerge.TabIndex = 11;
            _btnMerge.Text = "Merge";
            _btnMerge.UseVisualStyleBackColor = true;
            _btnMerge.Click += new EventHandler(_btnMerge_Click);
            // 
            // checkedListBox1
            // 
            checkedListBox1.FormattingEnabled = true;
            checkedListBox1.Location = new Point(24, 12);
            checkedListBox1.Name = "checkedListBox1";
            checkedListBox1.Size = new Size(312, 169);
            checkedListBox1.TabIndex = 12;
            // 
            // btnUp
            // 
            btnUp.Location = new Point(343, 42);
            btnUp.Name = "btnUp";
            btnUp.Size = new Size(35, 29);
            btnUp.TabIndex = 13;
            btnUp.Text = "↑";
            btnUp.UseVisualStyleBackColor = true;
            btnUp.Click += new EventHandler(btnUp_Click);
            // 
            // btnDown
            // 
            btnDown.Location = new Point(342, 77);
            btnDown.Name = "btnDown";
            btnDown.Size = new Size(35, 29);
            btnDown.TabIndex = 14;
            btnDown.Text = "↓";
            btnDown.UseVisualStyleBackColor = true;
            btnDown.Click += new EventHandler(btnDown_Click);
            // 
            // ManageDimensionsForSelection
            // 
            AutoScaleDimensions = new SizeF(6f, 13f);
            AutoScaleMode = AutoScaleMode.Font;
            BackColor = SystemColors.Window;
            ClientSize = new Size(390, 299);
            Controls.Add(btnDown);
            Controls.Add(btnUp);
            Controls.Add(checkedListBox1);
            Controls.Add(_btnMerge);
            Controls.Add(_btnSave);
            Controls.Add(_btnDelete);
            Controls.Add(_btnNew);
            Controls.Add(_btnEdit);
            FormBorderStyle = FormBorderStyle.FixedSingle;
            Icon = (Icon)resources.GetObject("$this.Icon");
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "ManageDimensionsForSelection";
            StartPosition = FormStartPosition.CenterParent;
            Text = "Manage arrays for selected items";
            ResumeLayout(false);
        }

        /// <summary>
        /// Each wrapper setter unhooks Click from the old button before hooking the new one, so the
        /// handler moves with the button instead of being attached twice; the same pattern repeats
        /// for New, Delete and Save.
        /// </summary>
        internal Button btnEdit
        {
            get { return _btnEdit; }
            set
            {
                if (_btnEdit != null)
                    _btnEdit.Click -= btnEdit_Click;
                _btnEdit = value;
                if (_btnEdit != null)
                    _btnEdit.Click += btnEdit_Click;
            }
        }

        internal Button btnNew
        {
            get { return _btnNew; }
            set
            {
                if (_btnNew != null)
                    _btnNew.Click -= btnNew_Click;
                _btnNew = value;
                if (_btnNew != null)
                    _btnNew.Click += btnNew_Click;
            }
        }

        internal Button btnDelete
        {
            get { return _btnDelete; }
            set
            {
                if (_btnDelete != null)
                    _btnDelete.Click -= btnDelete_Click;
                _btnDelete = value;
                if (_btnDelete != null)
                    _btnDelete.Click += btnDelete_Click;
            }
        }

        internal Button btnSave
        {
            get { return _btnSave; }
            set
            {
                if (_btnSave != null)
                    _btnSave.Click -= btnSave_Click;
                _btnSave = value;
                if (_btnSave != null)
                    _btnSave.Click += btnSave_Click;
            }
        }


        // Misc

        public ManageDimensionsForSelection(MMDimensions dimensions, IEnumerable<IEquationNode> selectedNodes, MainScreen _mainSc)
        {
            InitializeComponent();
            this.selectedNodes = selectedNodes;

            mainSc = _mainSc;

            // A null selection means the form manages the project's arrays alone: no item starts
            // checked and OK leaves nodes untouched.
            if (selectedNodes == null)
                Text = "Manage arrays";
            else
                Text = "Manage arrays for the selected item(s)";

            checkedListBox1.ItemCheck += CheckedListBox1_ItemCheck;
            checkedListBox1.SelectedValueChanged += CheckedListBox1_SelectedValueChanged;

            AddDimensionsToList(dimensions);

            _btnEdit.Name = "btnEdit";
            _btnNew.Name = "btnNew";
            _btnDelete.Name = "btnDelete";
            _btnSave.Name = "btnSave";
            checkedListBox1.Name = "checkedListBox";

            // Runs after the list is filled, so Delete, Merge and Edit start enabled only if some
            // array begins checked or partly checked, and the arrows start disabled because no
            // item is selected yet.
            enableDisableButtons();
            UpdateButtonStates();
        }

        /// <summary>
        /// Also fires during the RemoveAt, Insert and SelectedIndex changes made by the arrow
        /// buttons, where _pauseButtonUpdates turns the call into a no-op.
        /// </summary>
        private void CheckedListBox1_SelectedValueChanged(object sender, EventArgs e)
        {
            UpdateButtonStates();
        }

        private void CheckedListBox1_ItemCheck(object sender, ItemCheckEventArgs e)
        {
            // Deferred until the new check state has been stored; the constructor sets the
            // initial states itself before the handle exists.
            if (IsHandleCreated)
                BeginInvoke((MethodInvoker)(() => { enableDisableButtons(); UpdateButtonStates(); }));
        }
        /// <summary>
        /// Set while btnUp_Click or btnDown_Click moves an item, so UpdateButtonStates does not
        /// read the list mid-move; their finally blocks clear it and recompute once.
        /// </summary>
        bool _pauseButtonUpdates = false;


        /// <summary>
        /// A removed item loses its check state, so the state is read first and restored at the new
        /// index. Example: selecting index 2 of A, B, C, D gives A, C, B, D with C selected at
        /// index 1; index 0 or no selection (-1) returns.
        /// </summary>
        private void btnUp_Click(object sender, EventArgs e)
        {
            int idx = checkedListBox1.SelectedIndex;
            if (idx <= 0) return;

            var item = checkedListBox1.Items[idx];
            bool wasChecked = checkedListBox1.GetItemChecked(idx);

            _pauseButtonUpdates = true;
            try
            {
                checkedListBox1.Items.RemoveAt(idx);
                checkedListBox1.Items.Insert(idx - 1, item);
                checkedListBox1.SetItemChecked(idx - 1, wasChecked);
                checkedListBox1.SelectedIndex = idx - 1;
            }
            finally
            {
                _pauseButtonUpdates = false;
                UpdateButtonStates();
            }
        }

        private void btnDown_Click(object sender, EventArgs e)
        {
            int idx = checkedListBox1.SelectedIndex;
            // With 4 items, the last index 3 or no selection (-1) returns; index 1 moves to 2.
            if (idx < 0 || idx >= checkedListBox1.Items.Count - 1) return;

            var item = checkedListBox1.Items[idx];
            bool wasChecked = checkedListBox1.GetItemChecked(idx);

            _pauseButtonUpdates = true;
            try
            {
                checkedListBox1.Items.RemoveAt(idx);
                checkedListBox1.Items.Insert(idx + 1, item);
                checkedListBox1.SetItemChecked(idx + 1, wasChecked);
                checkedListBox1.SelectedIndex = idx + 1;
            }
            finally
            {
                _pauseButtonUpdates = false;
                UpdateButtonStates();
            }
        }
        private void checkedListBox1_SelectedIndexChanged(object sender, EventArgs e)
        {
            UpdateButtonStates();
        }


        /// <summary>
        /// The arrows are enabled only for a selected item that is checked or indeterminate, since
        /// GetItemChecked counts both as checked, and each is disabled at its end of the list; e.g.
        /// with 3 items, a checked item at 0 enables only Down.
        /// </summary>
        private void UpdateButtonStates()
        {
            if (_pauseButtonUpdates)
                return;
            int idx = checkedListBox1.SelectedIndex;
            bool hasItemSelected = idx >= 0;
            bool isChecked = hasItemSelected && checkedListBox1.GetItemChecked(idx);

            btnUp.Enabled = isChecked && idx > 0;
            btnDown.Enabled = isChecked && idx < checkedListBox1.Items.Count - 1;


        }

        /// <returns>Checked items in order defined by CheckedListBox.</returns>
        public List<string> GetOrderedCheckedItems()
        {
            // Indeterminate items count as checked here too; e.g. A checked, B unchecked, C
            // indeterminate gives [A, C].
            var names = new List<string>();
            for (int i = 0; i < checkedListBox1.Items.Count; i++)
            {
                if (checkedListBox1.GetItemChecked(i))
                {
                    names.Add(checkedListBox1.Items[i].ToString());
                }
            }
            return names;
        }

        // GUI

        private void checkedListBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            btnEdit.Enabled = checkedListBox1.SelectedItems.Count >= 1;
        }

        /// <summary>
        /// These three follow the number of checked or indeterminate items, not the selection,
        /// because Delete and Merge act on CheckedItems.
        /// </summary>
        private void enableDisableButtons()
        {
            var enableOnCheck = checkedListBox1.CheckedItems.Count > 0;
            btnDelete.Enabled = enableOnCheck;
            _btnMerge.Enabled = enableOnCheck;
            btnEdit.Enabled = enableOnCheck;
        }

        /// <summary>
        /// Rebuilds the list in the order of pDimensions. no tracks the index of the item just
        /// added, starting at -1 so the first item gets 0. An exception is reported and swallowed,
        /// leaving the list filled only up to that point.
        /// </summary>
        private void AddDimensionsToList(MMDimensions pDimensions)
        {
            try
            {

                checkedListBox1.Items.Clear();
                int no = -1;

                foreach (MMDimension d in pDimensions)
                {
                    checkedListBox1.Items.Add(d.Name);
                    no += 1;

                    // Without a selection, items keep the default Unchecked state.
                    if (!Information.IsNothing(selectedNodes))
                    {
                        bool someFound = false;
                        bool someNotFound = false;

                        // Check if this dimension is used by any of the selected nodes 
                        foreach (IEquationNode node in selectedNodes)
                        {
                            if (node.Dimensions?.Contains(d.Name) ?? false)
                            {
                                someFound = true;
                            }
                            else
                            {
                                someNotFound = true;
                            }
                        }

                        // Example: an array used by 1 of 2 selected nodes sets both flags and
                        // becomes Indeterminate; used by both, it becomes Checked; used by none,
                        // or with an empty selection, it stays Unchecked. A node with null
                        // Dimensions counts as not using it.
                        if (someFound)
                        {
                            if (someNotFound)
                            {
                                // Check it and add third state
                                checkedListBox1.SetItemCheckState(no, CheckState.Indeterminate);
                            }
                            else
                            {
                                // Check it 
                                checkedListBox1.SetItemCheckState(no, CheckState.Checked);
                            }
                        }
                        else
                        {
                            checkedListBox1.SetItemCheckState(no, CheckState.Unchecked);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Telemetry.ReportException(ex);
            }
        }

        /// <summary>
        /// Acts on the highlighted item, not the checked ones. It resolves that item by name in the
        /// project, then again by exact name through TryFindSubscript, before opening the edit
        /// dialog. On OK the list is rebuilt, which recomputes every check state from selectedNodes
        /// and replaces check changes not yet applied with OK.
        /// </summary>
        private void btnEdit_Click(object sender, EventArgs e)
        {
            try
            {
                if (Information.IsNothing(checkedListBox1.SelectedItems) || checkedListBox1.SelectedItems.Count == 0)
                {
                    // tell the user that it is required to choose an item. 
                    Messaging.ShowAlert("You need to select the array you want to edit first. Please click on one in the list.");
                    return;
                }

                MMDimension subscript = mainSc.Project.Dimensions[checkedListBox1.SelectedItem.ToString()];
                if (Information.IsNothing(subscript))
                {
                    Messaging.ShowAlert("That array doesn't seem to be used in the model. Please check and try again.");
                    return;
                }

                string subscriptName = subscript.Name;
                MMDimension foundDimension = TryFindSubscript(subscriptName);
                if (foundDimension != null)
                {
                    using (newSubscript editForm = new newSubscript(foundDimension, mainSc.Project))
                    {
                        if (editForm.ShowDialog() == DialogResult.OK)
                        {
                            // The dimension is not specific to the selected node, it has
                            // just been edited (e.g. new elements/lables added), so refresh the list.
                            AddDimensionsToList(mainSc.Project.Dimensions);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Telemetry.ReportException(ex);
            }
        }

        private void btnNew_Click(object sender, EventArgs e)
        {
            using (newSubscript newSubscriptForm = new newSubscript(mainSc.Project))
            {
                try
                {
                    // Groups everything done while adding the array into one undo step.
                    // PopComposite sits in finally so the group is closed even when the dialog
                    // yields no dimension and the method returns early, or when an exception is
                    // reported.
                    UndoManager.Instance.PushComposite("AddNewSubscript");
                    newSubscriptForm.ShowDialog();
                    if (newSubscriptForm.AddedOrModifiedDimension == null)
                        return;
                    if (!Information.IsNothing(selectedNodes))
                    {
                        // Apply the new dimension to all selected nodes
                        foreach (IEquationNode node in selectedNodes)
                        {
                            // Added to each selected node before the list is rebuilt, because the
                            // rebuild derives check states from the nodes.
                            mainSc.SchematicReportHandler.AddSubscript(newSubscriptForm.AddedOrModifiedDimension, node);
                        }
                    }

                    AddDimensionsToList(mainSc.Project.Dimensions);
                }
                catch (Exception ex)
                {
                    Telemetry.ReportException(ex);
                }
                finally
                {
                    UndoManager.Instance.PopComposite();
                }
            }
        }

        /// <summary>
        /// Collects CheckedItems, including indeterminate ones, in list order and resolves each
        /// name through the project's Dimensions indexer; Merge relies on this order to pick the
        /// array it keeps.
        /// </summary>
        private MMDimensions GetSelectedDimensions()
        {
            MMDimensions dimensions = new MMDimensions();

            int lastCount = checkedListBox1.CheckedItems.Count - 1;
            for (int count = 0; count <= lastCount; count++)
            {
                MMDimension dimension = mainSc.Project.Dimensions[checkedListBox1.CheckedItems[count].ToString()];
                dimensions.Add(dimension);
            }

            return dimensions;
        }

        /// <summary>
        /// Deletes every checked or indeterminate array after a Yes/No confirmation, then refreshes
        /// the project's list and rebuilds this one from it. With nothing checked it returns
        /// without asking.
        /// </summary>
        private void btnDelete_Click(object sender, EventArgs e)
        {
            try
            {
                MMDimensions dimensions = GetSelectedDimensions();

                // If any Subscripts are selected, then delete the boxes, otherwise just exit
                if (Information.IsNothing(dimensions) || dimensions.Count == 0)
                {
                    return;
                }

                if (Messaging.ShowAlert("Are you sure you want to delete all the selected arrays?", MsgBoxStyle.YesNo) == MsgBoxResult.Yes)
                {
                    mainSc.Project.DeleteDimensions(dimensions);
                    mainSc.Project.RefreshDimensionsList(false);
                    AddDimensionsToList(mainSc.Project.Dimensions);
                }
            }
            catch (Exception ex)
            {
                Telemetry.ReportException(ex);
            }
        }
       
        private void btnSave_Click(object sender, EventArgs e)
        {

            // Each node's dimensions are replaced by the checked set, so an indeterminate array
            // ends up on every selected node and an unchecked one is taken off all of them;
            // without a selection the form just closes.
            if (selectedNodes != null)
            {
                foreach (var node in selectedNodes)
                {
                    applyDimensionToNode(node);
                }

                // Loop through previously unchecked items
                foreach (string itemText in uncheckedItems)
                {
                    CheckIfDimensionIsInUse(itemText);
                }
            }

            Close();
        }

        /// <summary>
        /// Builds a fresh MMDimensions for each node instead of sharing one collection, then
        /// assigns it whole, replacing whatever the node had; e.g. A and C checked give the node
        /// exactly A, C in list order. A null node is skipped.
        /// </summary>
        void applyDimensionToNode(IEquationNode eqNode)
        {
            if (eqNode != null)
            {
                MMDimensions dims = new MMDimensions();

                int lastCount = checkedListBox1.CheckedItems.Count - 1;
                for (int count = 0; count <= lastCount; count++)
                {
                    MMDimension iSs = mainSc.Project.Dimensions[checkedListBox1.CheckedItems[count].ToString()];

                    dims.Add(iSs);
                }

                eqNode.Dimensions = dims;
            }
        }

        /// <summary>
        /// Scans every IEquationNode in the project and stops at the first one that uses the name;
        /// the user is warned only if none does. Nodes with null Dimensions count as not using it.
        /// </summary>
        void CheckIfDimensionIsInUse(string dimensionName)
        {
            // Check if the dimension is still used by a node
            bool isInUse = false;
            foreach (var node in mainSc.Project.Nodes.OfType<IEquationNode>())
            {
                if (node.Dimensions != null && node.Dimensions.Contains(dimensionName))
                {
                    isInUse = true;
                    break;
                }
            }

            // If the dimension is not used, tell the user that it'll be deleted once the model is closed
            if (!isInUse)
            {
                Messaging.ShowAlert($"'{dimensionName}' is now not used and will be deleted when the model is closed!");
            }
        }

        /// <summary>
        /// Finds the first dimension whose name matches exactly, using case-sensitive string
        /// equality. A null or empty name returns null without scanning, and dimensions with a null
        /// Name compare as empty, so they never match.
        /// </summary>
        private MMDimension TryFindSubscript(string subscriptName)
        {
            if (string.IsNullOrEmpty(subscriptName))
                return null;

            return mainSc.Project.Dimensions.Where(d => (d.Name ?? "") == (subscriptName ?? "")).FirstOrDefault<MMDimension>();
        }

        /// <summary>
        /// Keeps the first checked array and folds the others into it on every equation node: each
        /// other array found on a node is removed, and the kept one is added once if missing.
        /// Example: with A, B, C checked, a node with B and C ends with only A, while a node with
        /// none of B or C is untouched. The arrays themselves are not deleted here. Nodes are
        /// copied with ToList before the loop.
        /// </summary>
        private void _btnMerge_Click(object sender, EventArgs e)
        {
            try
            {
                MMDimensions dimensions = GetSelectedDimensions();

                // If any Subscripts are selected, then merge them, otherwise just exit
                if (Information.IsNothing(dimensions) || dimensions.Count == 0)
                {
                    return;
                }

                if (Messaging.ShowAlert("Are you sure you want to merge all the selected arrays?", MsgBoxStyle.YesNo) == MsgBoxResult.Yes)
                {
                    var newArray = dimensions.First(); // Select the first dimension as the one to keep for all connected nodes
                    var arraysToRemove = dimensions.Where(x => x != newArray); // Remove the rest

                    foreach (var node in mainSc.Project.EquationNodes().ToList())
                    {
                        foreach (var dimension in arraysToRemove)
                        {
                            if (node.Dimensions != null && node.Dimensions.Contains(dimension))
                            {
                                node.Dimensions.Remove(dimension);
                                if (!node.Dimensions.Contains(newArray))
                                    node.Dimensions.Add(newArray);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Telemetry.ReportException(ex);
            }
        }
    }
}

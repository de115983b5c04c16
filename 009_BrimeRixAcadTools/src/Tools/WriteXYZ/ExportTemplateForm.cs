/*
 * Shows the blocks and picked points collected by an ExtractBlockValues controller in a
 * four-column grid of name, easting, northing and elevation, lets the user edit, add, remove and
 * re-tag them, and writes the grid to a delimited text file. The controller supplies the rows
 * (blockListParam), the attribute tags offered in the two combo boxes, and the column names,
 * order, delimiter and precision in propNames. The form hands the chosen tags back, calls the
 * controller's Tool or RefreshTool and rereads its list. Names the user edits are kept per block
 * handle and put back after every reread. Export runs validation, then text assembly, then a save
 * dialog; closing saves settings and clears the controller's list.
 */
using Mitero.Translations;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Text;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using BrimeRix.ACADLib;

namespace BrimeRix.Acad.Tools.Tools.WriteXYZ
{
    /// <summary>
    /// Each grid row carries in its Tag either the literal "Picked_Point" or a block handle written
    /// as hex text; refreshing, removing and restoring names all branch on that value, and removal
    /// parses it back into a Handle.
    /// </summary>
    public class ExportTemplateForm : Form
    {
        /// <summary>
        /// From the constructor on this references controller.blockListParam itself, not a copy, so
        /// clearing BDP also empties that list while both names point to the same object.
        /// </summary>
        public List<BlockDataParameters> BDP = new List<BlockDataParameters>();
        /// <summary>
        /// True only between a Clear and the next Add; while set, Add does not hand the combo
        /// selections to the controller, since Clear has emptied both combo boxes.
        /// </summary>
        private bool listEmpty = false;
        PropertyTemplates PropTemp = new PropertyTemplates();
        /// <summary>
        /// The constructor overwrites this with the instance passed in.
        /// </summary>
        public ExtractBlockValues controller = new ExtractBlockValues();
        /// <summary>
        /// Maps a block handle (the row Tag) to the name the user typed in the Name column, so
        /// CellTagsToName can put edited names back after the rows are rebuilt from fresh data.
        /// </summary>
        public Dictionary<string, string> HandleToName = new Dictionary<string, string>();
        /// <summary>
        /// While true the combo-box handlers ignore SelectedIndexChanged, because clearing Items or
        /// setting SelectedIndex in code raises that event and would otherwise start a refresh in
        /// the middle of an update.
        /// </summary>
        bool formLoading = true;

        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.ComboBox NameBox1;
        private System.Windows.Forms.DataGridView TableAttData;
        private System.Windows.Forms.Button SaveButton1;
        private System.Windows.Forms.Button CancelButton1;
        private System.Windows.Forms.TextBox NameBox;
        private System.Windows.Forms.TextBox ElevationBox;
        private System.Windows.Forms.ComboBox NameBox2;
        private System.Windows.Forms.Button ClearButton;
        private System.Windows.Forms.ToolTip toolTip1;
        private System.Windows.Forms.Button AddButton1;
        private System.Windows.Forms.TextBox WarningEmpty;
        private System.Windows.Forms.Button RemoveItemButton;
        #region Main

        public ExportTemplateForm(ExtractBlockValues EBV)
        {
            InitializeComponent();
            this.Translate(true);
            controller = EBV;
            WarningEmpty.Hide();
            NameBox1.DropDownStyle = ComboBoxStyle.DropDownList;
            NameBox2.DropDownStyle = ComboBoxStyle.DropDownList;
            TableAttData.AllowUserToAddRows = false;
            TableAttData.AutoSize = true;
            TableAttData.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            TableAttData.EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2;
            FindUserTagsIndex();
            CheckForTags();
            TableAttData.ColumnCount = 4;
            // DataOrder maps each field to a 1-based column position, hence the minus one; e.g.
            // DataOrder["Name"] = 1 names column 0. The same lookup is used wherever a cell is
            // written, so headers and contents stay aligned.
            TableAttData.Columns[controller.propNames.DataOrder["Name"] - 1].Name = controller.propNames.Name;
            TableAttData.Columns[controller.propNames.DataOrder["Easting"] - 1].Name = controller.propNames.Easting;
            TableAttData.Columns[controller.propNames.DataOrder["Northing"] - 1].Name = controller.propNames.Northing;
            TableAttData.Columns[controller.propNames.DataOrder["Elevation"] - 1].Name = controller.propNames.Elevation;
            TableAttData.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Raised;
            TableAttData.ColumnHeadersDefaultCellStyle.Font = new Font(TableAttData.Font, FontStyle.Bold);
            TableAttData.RowHeadersVisible = false;
            BDP = controller.blockListParam;
            FillGrid();
            // Attached only now, after CheckForTags has set the initial selections, so that setup
            // does not fire a refresh.
            NameBox1.SelectedIndexChanged += new System.EventHandler(NameBox1_SelectedIndexChanged);
            NameBox2.SelectedIndexChanged += new System.EventHandler(NameBox2_SelectedIndexChanged);
            formLoading = false;
            // Column 0 is the Name column only when DataOrder puts Name first.
            TableAttData.Sort(TableAttData.Columns[0], ListSortDirection.Ascending);
        }

        /// <summary>
        /// Setting RowCount creates one empty row per BDP entry; each row then gets its four cells
        /// and the entry's handle as Tag.
        /// </summary>
        private void FillGrid()
        {
            TableAttData.Rows.Clear();
            TableAttData.RowCount = BDP.Count;
            for (int i = 0; i < BDP.Count; i++)
            {
                TableAttData.Rows[i].Cells[controller.propNames.DataOrder["Name"] - 1].Value = BDP[i].name;
                TableAttData.Rows[i].Cells[controller.propNames.DataOrder["Easting"] - 1].Value = BDP[i].easting;
                TableAttData.Rows[i].Cells[controller.propNames.DataOrder["Northing"] - 1].Value = BDP[i].northing;
                TableAttData.Rows[i].Cells[controller.propNames.DataOrder["Elevation"] - 1].Value = BDP[i].elevation;
                TableAttData.Rows[i].Tag = BDP[i].handle;
            }
        }

        private void ExportTemplateForm_Load(object sender, EventArgs e)
        {
        }

        #endregion
        /// <summary>
        /// Empties BDP, and with it the controller's list while they are shared, has the controller
        /// write its settings, forgets edited names and clears the controller's list before
        /// closing.
        /// </summary>
        private void CancelButton1_Click(object sender, EventArgs e)
        {
            BDP.Clear();
            controller.WriteJsonSettings();
            HandleToName.Clear();
            controller.ClearList();
            this.Close();
        }

        /// <summary>
        /// Exports only when the grid has rows and VerifyTableData passes; Activate brings the form
        /// back to the front after the save dialog or a failed check.
        /// </summary>
        private void SaveButton1_Click(object sender, EventArgs e)
        {
            if (TableAttData.RowCount != 0)
            {
                if (VerifyTableData())
                {
                    WarningEmpty.Hide();
                    SaveToTXTFile();
                }
                Activate();
            }
        }

        /// <summary>
        /// Returns the export text, or null when a cell fails the checks below.
        /// </summary>
        public StringBuilder CollectDataFromSpreadsheet() => CollectDataFromSpreadsheetInternal();

        /// <summary>
        /// Writes a header of the four column names joined by the delimiter, then one
        /// CRLF-terminated line per row, reading cells by column index 0 to 3, so the output
        /// follows index order even if the user dragged columns into another display order. Example
        /// with delimiter ",": cells "Pt 1", "10.500", "20.000" and a null elevation give the line
        /// Pt_1,10.500,20.000,0.
        /// </summary>
        private StringBuilder CollectDataFromSpreadsheetInternal()
        {
            StringBuilder takeData = new StringBuilder();
            takeData.Append(TableAttData.Columns[0].Name + controller.propNames.Delimiter);
            takeData.Append(TableAttData.Columns[1].Name + controller.propNames.Delimiter);
            takeData.Append(TableAttData.Columns[2].Name + controller.propNames.Delimiter);
            takeData.Append(TableAttData.Columns[3].Name);
            takeData.Append("\r\n");
            for (int i = 0; i < TableAttData.Rows.Count; i++)
            {
                for (int j = 0; j < 4; j++)
                {
                    var cellConent = TableAttData.Rows[i].Cells[j].Value;
                    if (cellConent != null)
                    {
                        string temp = cellConent.ToString();
                        // Spaces in column 0 become underscores, so a name like "Pt 1" stays one
                        // token in the delimited output.
                        if (j == 0)
                        {
                            if (temp.Contains(" "))
                            {
                                temp = temp.Replace(" ", "_");
                            }
                        }
                        // Empty or whitespace-only text in any column stops the export: the cell
                        // is highlighted and null is returned, so no partial text reaches the
                        // file.
                        if (!string.IsNullOrWhiteSpace(temp))
                        {
                            // The delimiter follows columns 0 to 2 only, so lines end without one.
                            if (j != 3)
                            {
                                takeData.Append(temp + controller.propNames.Delimiter);
                            }
                            else
                            {
                                takeData.Append(temp);
                            }
                        }
                        else
                        {
                            CellContentError(i, j);
                            return null;
                        }
                        continue;
                    }
                    else if (j == 3)
                    {
                        takeData.Append(0);
                        continue;
                    }
                    CellContentError(i, j);
                    return null;
                }
                takeData.Append("\r\n");
            }
            return takeData;
        }

        private void SaveToTXTFile()
        {
            StringBuilder takeData = CollectDataFromSpreadsheetInternal();
            if (takeData != null)
            {
                // The default file name is the active drawing's name without its extension.
                var fileName = Path.GetFileNameWithoutExtension(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Name);
                // Puts the last used extension first so the dialog preselects it, then each other
                // entry of fileType, then All files. Example: lastExtension "txt" and fileType
                // {"txt", "csv"} give "(*.txt)|*.txt|(*.csv)|*.csv|All files (*.*)|*.*".
                string filter = string.Empty;
                filter += "(*." + controller.propNames.lastExtension + ")";
                filter += "|";
                filter += "*." + controller.propNames.lastExtension;
                filter += "|";
                foreach (var item in controller.propNames.fileType)
                {
                    // Skipping the last extension keeps it from appearing twice.
                    if (item == controller.propNames.lastExtension) continue;
                    filter += "(*." + item + ")";
                    filter += "|";
                    filter += "*." + item;
                    filter += "|";
                }
                filter += "All files (*.*)|*.*";
                SaveFileDialog save_dialog = new SaveFileDialog();
                save_dialog.RestoreDirectory = true;
                save_dialog.FileName = fileName;
                save_dialog.Filter = filter;
                if (save_dialog.ShowDialog() == DialogResult.OK)
                {
                    File.WriteAllText(save_dialog.FileName.ToString(), takeData.ToString());
                    takeData.Clear();
                }
                else
                {
                    // Cancelling leaves lastExtension unchanged.
                    return;
                }
                // Remembers the text after the chosen file's last dot so the next export offers
                // that extension first.
                controller.propNames.lastExtension = save_dialog.FileName.Substring(save_dialog.FileName.LastIndexOf('.') + 1);
            }
        }
        private void TableAttData_CellClick(object sender, DataGridViewCellEventArgs e) { }

        /// <summary>
        /// Shows the warning and moves focus and the current cell to row i, column j, so the user
        /// lands on the offending cell.
        /// </summary>
        private void CellContentError(int i, int j)
        {
            WarningEmpty.Show();
            TableAttData.Focus();
            DataGridViewCell cell = TableAttData.Rows[i].Cells[j];
            TableAttData.CurrentCell = cell;
            TableAttData_CellClick(TableAttData, new DataGridViewCellEventArgs(i, j));
        }

        /// <summary>
        /// Rebuilds the block rows while keeping picked points: block rows are removed, the
        /// controller refreshes, and fresh entries are appended after the surviving rows. Example:
        /// 3 picked rows and 5 entries give RowCount 8, with rows 3 to 7 filled from BDP[0] to
        /// BDP[4].
        /// </summary>
        internal void RefreshList()
        {
            int rowCount = TableAttData.Rows.Count;
            // Removing from the bottom up keeps the indices of rows not yet visited valid.
            for (int i = rowCount - 1; i >= 0; i--)
            {
                if (TableAttData.Rows[i].Tag.ToString() != "Picked_Point")
                {
                    TableAttData.Rows.Remove(TableAttData.Rows[i]);
                }
            }
            // Number of picked-point rows that survived; new rows start at this index.
            rowCount = TableAttData.Rows.Count;
            controller.ResetDuplicates();
            BDP.Clear();
            controller.RefreshTool();
            // Read again after RefreshTool so BDP follows whatever list the controller now holds.
            BDP = controller.blockListParam;
            if (BDP.Count != 0)
            {
                TableAttData.RowCount = BDP.Count + rowCount;
                int j = 0;
                for (int i = rowCount; i < BDP.Count + rowCount; i++)
                {
                    TableAttData.Rows[i].Cells[controller.propNames.DataOrder["Name"] - 1].Value = BDP[j].name;
                    TableAttData.Rows[i].Cells[controller.propNames.DataOrder["Easting"] - 1].Value = BDP[j].easting;
                    TableAttData.Rows[i].Cells[controller.propNames.DataOrder["Northing"] - 1].Value = BDP[j].northing;
                    TableAttData.Rows[i].Cells[controller.propNames.DataOrder["Elevation"] - 1].Value = BDP[j].elevation;
                    TableAttData.Rows[i].Tag = BDP[j].handle;
                    j++;
                }
            }
            // Puts user-edited names back over the freshly extracted ones, keyed by handle.
            CellTagsToName();
            WarningEmpty.Hide();
            TableAttData.Sort(TableAttData.Columns[0], ListSortDirection.Ascending);
            this.Refresh();
        }

        /// <summary>
        /// Updates only the elevation cells of block rows, matched by handle, leaving row order,
        /// picked points and names in place; used when just the elevation tag changed.
        /// </summary>
        internal void RefreshListElevation()
        {
            // No rows are removed here, so the bottom-up order only sets the visiting order.
            List<int> rows = new List<int>();
            for (int i = TableAttData.Rows.Count - 1; i >= 0; i--)
            {
                if (TableAttData.Rows[i].Tag.ToString() != "Picked_Point")
                {
                    rows.Add(i);
                }
            }
            controller.ResetDuplicates();
            BDP.Clear();
            controller.RefreshTool();
            BDP = controller.blockListParam;
            if (BDP.Count != 0)
            {
                foreach (var row in rows)
                {
                    for (int i = 0; i < BDP.Count; i++)
                    {
                        // Each row is compared with every entry; rows whose handle no longer
                        // appears in BDP keep their old elevation.
                        if (TableAttData.Rows[row].Tag.ToString() == BDP[i].handle)
                        {
                            TableAttData.Rows[row].Cells[controller.propNames.DataOrder["Elevation"] - 1].Value = BDP[i].elevation;
                        }
                    }
                }
            }
            CellTagsToName();
            WarningEmpty.Hide();
            this.Refresh();
        }

        #region Data Management
        /// <summary>
        /// formLoading blocks the combo handlers while their items are cleared. ChangeTags runs
        /// before the boxes are emptied, so the current selections still reach the controller and
        /// propNames; listEmpty then tells the next Add to skip handing over tags from the empty
        /// boxes.
        /// </summary>
        private void ClearButton_Click(object sender, EventArgs e)
        {
            formLoading = true;
            TableAttData.Rows.Clear();
            controller.ResetDuplicates();
            BDP.Clear();
            for (int i = 0; i < controller.blockListParam.Count; i++)
            {
                controller.blockListParam[i].IsDuplicate = false;
            }
            HandleToName.Clear();
            controller.ClearList();
            ChangeTags();
            NameBox1.Items.Clear();
            NameBox2.Items.Clear();
            NameBox1.Enabled = false;
            NameBox2.Enabled = false;
            controller.dataForForm.IncludeALL = true;
            formLoading = false;
            listEmpty = true;
            this.Refresh();
        }

        /// <summary>
        /// Hides the form while controller.Tool runs, then rebuilds rows and tag lists if the list
        /// BDP refers to has entries.
        /// </summary>
        private void AddButton1_Click(object sender, EventArgs e)
        {
            this.Hide();
            formLoading = true;
            // Current selections go to the controller first, but only when the list was not just
            // cleared and both boxes have items.
            if (!listEmpty)
            {
                if (NameBox1.Items.Count != 0)
                {
                    if (NameBox2.Items.Count != 0)
                    {
                        ChangeTags();
                    }
                }
            }
            controller.Tool();
            // BDP.Count is read before BDP is reassigned on the next line, so it counts whatever
            // list BDP last referenced.
            if (BDP.Count != 0)
            {
                BDP = controller.blockListParam;
                // When the first entry is a picked point, the entries are appended as rows before
                // RefreshList, which keeps Picked_Point rows and rebuilds only block rows. Both
                // branches clear the combo boxes because CheckForTags below appends to them.
                if (controller.blockListParam[0].handle.ToString() == "Picked_Point")
                {
                    AddPointsToList();
                    NameBox1.Items.Clear();
                    NameBox2.Items.Clear();
                    RefreshList();
                }
                else
                {
                    NameBox1.Items.Clear();
                    NameBox2.Items.Clear();
                    RefreshList();
                }

                TableAttData.Sort(TableAttData.Columns[0], ListSortDirection.Ascending);
                // Tag positions are resolved again against the possibly changed tag list before
                // the boxes are refilled.
                FindUserTagsIndex();
                CheckForTags();
            }
            formLoading = false;
            listEmpty = false;
            this.Show();
            this.Activate();
        }

        /// <summary>
        /// Appends one row per BDP entry after the existing rows; row i takes entry i - RowCount.
        /// Example: 4 existing rows and 2 entries fill rows 4 and 5 from BDP[0] and BDP[1].
        /// formLoading is left set for the caller to clear.
        /// </summary>
        private void AddPointsToList()
        {
            formLoading = true;
            int RowCount = TableAttData.RowCount;
            TableAttData.RowCount = TableAttData.RowCount + BDP.Count;

            for (int i = RowCount; i < RowCount + BDP.Count; i++)
            {
                TableAttData.Rows[i].Cells[controller.propNames.DataOrder["Name"] - 1].Value = BDP[i - RowCount].name;
                TableAttData.Rows[i].Cells[controller.propNames.DataOrder["Easting"] - 1].Value = BDP[i - RowCount].easting;
                TableAttData.Rows[i].Cells[controller.propNames.DataOrder["Northing"] - 1].Value = BDP[i - RowCount].northing;
                TableAttData.Rows[i].Cells[controller.propNames.DataOrder["Elevation"] - 1].Value = BDP[i - RowCount].elevation;
                TableAttData.Rows[i].Tag = BDP[i - RowCount].handle;
            }
        }

        /// <summary>
        /// For each selected cell its row is removed; a block row first has its hex Tag parsed into
        /// an AutoCAD Handle, e.g. "2A3F" gives 0x2A3F, and that object is dropped from the
        /// controller. Afterwards the tags are recollected and both boxes rebuilt.
        /// </summary>
        private void RemoveItemButton_Click(object sender, EventArgs e)
        {
            formLoading = true;
            foreach (DataGridViewCell cell in TableAttData.SelectedCells)
            {
                if (cell.Selected && cell.RowIndex >= 0)
                {
                    // Picked points have no handle, so only their row is removed.
                    if (TableAttData.Rows[cell.RowIndex].Tag.ToString() != "Picked_Point")
                    {
                        Int64 oID = Convert.ToInt64(TableAttData.Rows[cell.RowIndex].Tag.ToString(), 16);

                        Handle handle = new Handle(oID);
                        controller.RemoveObjectId(handle);
                    }

                    TableAttData.Rows.RemoveAt(cell.RowIndex);
                }
            }
            NameBox1.Items.Clear();
            NameBox2.Items.Clear();
            controller.RecollectTags();
            FindUserTagsIndex();
            CheckForTags();
            WarningEmpty.Hide();
            this.Refresh();
            formLoading = false;
        }

        #endregion
        #region Tags and Comboboxes

        /// <summary>
        /// Sends both boxes' texts to the controller for extraction and stores them as the name and
        /// elevation attributes in propNames, where FindUserTagsIndex looks them up later.
        /// </summary>
        private void ChangeTags()
        {
            controller.ChangeTagsForExtraction(NameBox1.Text, NameBox2.Text);
            controller.propNames.AttributeName = NameBox1.Text;
            controller.propNames.AttributeElevation = NameBox2.Text;
        }

        /// <summary>
        /// A new name tag changes row names, so the block rows are rebuilt.
        /// </summary>
        private void NameBox1_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (!formLoading)
            {
                ChangeTags();
                RefreshList();
            }
        }
        /// <summary>
        /// A new elevation tag only changes elevations, so rows are updated in place.
        /// </summary>
        private void NameBox2_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (!formLoading)
            {
                ChangeTags();
                RefreshListElevation();
            }
        }
        #endregion

        /// <summary>
        /// Scans column by column, top to bottom, identifying columns by header name, and stops at
        /// the first bad cell: it sets the warning text, selects the cell, scrolls to it and
        /// returns false. Name must be non-blank; Easting and Northing must parse as numbers in the
        /// current culture; Elevation may be empty or a number. A null cell is read as empty text.
        /// </summary>
        internal bool VerifyTableData()
        {
            for (int i = 0; i < TableAttData.Columns.Count; i++)
            {
                for (int j = 0; j < TableAttData.Rows.Count; j++)
                {
                    string cell = TableAttData.Rows[j].Cells[i].Value != null ? TableAttData.Rows[j].Cells[i].Value.ToString() : string.Empty;
                    if (TableAttData.Columns[i].Name == controller.propNames.Name && string.IsNullOrWhiteSpace(cell.ToString()))
                    {
                        WarningEmpty.Text = "Name value cannot be null!".Translate();
                        WarningEmpty.Show();
                        TableAttData.Rows[j].Cells[i].Selected = true;
                        TableAttData.FirstDisplayedScrollingRowIndex = j;
                        return false;
                    }
                    else if (TableAttData.Columns[i].Name == controller.propNames.Northing && !double.TryParse(cell, out double test))
                    {
                        WarningEmpty.Text = "Cell content is not valid. Not a number!".Translate();
                        WarningEmpty.Show();
                        TableAttData.Rows[j].Cells[i].Selected = true;
                        TableAttData.FirstDisplayedScrollingRowIndex = j;
                        return false;
                    }
                    else if (TableAttData.Columns[i].Name == controller.propNames.Easting && !double.TryParse(cell, out double test2))
                    {
                        WarningEmpty.Text = "Cell content is not valid. Not a number!".Translate();
                        WarningEmpty.Show();
                        TableAttData.Rows[j].Cells[i].Selected = true;
                        TableAttData.FirstDisplayedScrollingRowIndex = j;
                        return false;
                    }
                    else if (TableAttData.Columns[i].Name == controller.propNames.Elevation && !double.TryParse(cell, out double test3) && cell != string.Empty)
                    {
                        WarningEmpty.Text = "Cell content is not valid. Not a number!".Translate();
                        WarningEmpty.Show();
                        TableAttData.Rows[j].Cells[i].Selected = true;
                        TableAttData.FirstDisplayedScrollingRowIndex = j;
                        return false;
                    }
                }
            }
            return true;
        }
        /// <summary>
        /// Checks whether the saved name and elevation tags still appear in attTags and, while
        /// their flags remain set, stores their current positions. This method can clear the flags
        /// but never sets them.
        /// </summary>
        private void FindUserTagsIndex()
        {
            if (controller.attTags.IndexOf(controller.propNames.AttributeName) == -1)
            {
                controller.dataForForm.UserNameTagValid = false;
            }
            if (controller.dataForForm.UserNameTagValid == true)
            {
                controller.dataForForm.UserNameTagIndex = controller.attTags.IndexOf(controller.propNames.AttributeName);
            }
            if (controller.attTags.IndexOf(controller.propNames.AttributeElevation) == -1)
            {
                controller.dataForForm.UserElevationTagValid = false;
            }
            if (controller.dataForForm.UserElevationTagValid == true)
            {
                controller.dataForForm.UserElevationTagIndex = controller.attTags.IndexOf(controller.propNames.AttributeElevation);
            }
        }
        /// <summary>
        /// Fills both boxes from attTags and picks their selection; tags are appended, so callers
        /// clear Items first. Setting SelectedIndex raises SelectedIndexChanged, which the handlers
        /// ignore while formLoading is true; formLoading is set false at the end.
        /// </summary>
        internal void CheckForTags()
        {
            // With no tags both boxes are disabled and emptied and both flags cleared.
            if (controller.attTags.Count == 0)
            {
                controller.dataForForm.UserNameTagValid = false;
                controller.dataForForm.UserElevationTagValid = false;
                NameBox1.Enabled = false;
                NameBox2.Enabled = false;
                if (NameBox1.Items.Count > 0 || NameBox2.Items.Count > 0)
                {
                    NameBox1.Items.Clear();
                    NameBox2.Items.Clear();
                }
            }
            else
            {
                NameBox1.Enabled = true;
                NameBox2.Enabled = true;
                for (int i = 0; i < controller.attTags.Count; i++)
                {
                    NameBox1.Items.Add(controller.attTags[i]);
                    NameBox2.Items.Add(controller.attTags[i]);
                }
            }
            // The name box takes the saved index when valid, otherwise the first tag.
            if (controller.dataForForm.UserNameTagValid)
            {
                NameBox1.SelectedIndex = controller.dataForForm.UserNameTagIndex;
            }
            else
            {
                if (controller.attTags.Count > 0)
                {
                    NameBox1.SelectedIndex = 0;
                }

            }
            // The elevation box is set only with two or more tags: the saved index when valid,
            // otherwise index 1, so by default name and elevation use different tags. With a
            // single tag its selection is not set here.
            if (controller.attTags.Count > 1)
            {
                if (controller.dataForForm.UserElevationTagValid)
                {
                    NameBox2.SelectedIndex = controller.dataForForm.UserElevationTagIndex;
                }
                else
                {
                    NameBox2.SelectedIndex = 1;
                }
            }

            formLoading = false;
        }

        /// <summary>
        /// Numeric columns are rewritten as fixed-point text with propNames.Precision decimals in
        /// invariant culture; e.g. Precision 3 turns "12.5" into "12.500". The Name column instead
        /// records the edit in HandleToName under the row Tag.
        /// </summary>
        private void TableAttData_CellEndEdit(object sender, DataGridViewCellEventArgs e)
        {
            // Every column other than Name is treated as numeric.
            if (e.ColumnIndex != controller.propNames.DataOrder["Name"] - 1)
            {
                try
                {
                    string format = "F" + controller.propNames.Precision.ToString();

                    // A cleared cell has a null Value, so ToString throws and the catch shows the
                    // warning.
                    string text = TableAttData.Rows[e.RowIndex].Cells[e.ColumnIndex].Value.ToString();
                    // The table's own numbers have a decimal point and are read invariantly; other
                    // text, e.g. "12,5" typed with a comma-decimal culture, with the current culture.
                    if (!double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out double cell))
                        cell = Convert.ToDouble(text);
                    TableAttData.Rows[e.RowIndex].Cells[e.ColumnIndex].Value = cell.ToString(format, CultureInfo.InvariantCulture);
                    WarningEmpty.Hide();
                }
                catch
                {
                    WarningEmpty.Text = "Cell content is not valid. Not a double!".Translate();
                    TableAttData.Rows[e.RowIndex].Cells[e.ColumnIndex].Selected = true;
                    TableAttData.FirstDisplayedScrollingRowIndex = e.RowIndex;
                    WarningEmpty.Show();
                }
            }
            else
            {
                try
                {
                    // All picked-point rows share the key "Picked_Point"; CellTagsToName skips
                    // them, so their edited names live only in the grid.
                    HandleToName[TableAttData.Rows[e.RowIndex].Tag.ToString()] = TableAttData.Rows[e.RowIndex].Cells[e.ColumnIndex].Value.ToString();
                    WarningEmpty.Hide();
                }
                catch
                {
                    WarningEmpty.Text = "Cell content is not valid. Value is null!".Translate();
                    WarningEmpty.Show();
                    TableAttData.Rows[e.RowIndex].Cells[e.ColumnIndex].Selected = true;
                    TableAttData.FirstDisplayedScrollingRowIndex = e.RowIndex;
                }
            }
        }

        /// <summary>
        /// Overwrites the Name cell of each block row whose handle has an entry in HandleToName;
        /// picked-point rows and unknown handles keep their current names.
        /// </summary>
        private void CellTagsToName()
        {
            for (int i = 0; i < TableAttData.Rows.Count; i++)
            {
                if (TableAttData.Rows[i].Tag.ToString() != "Picked_Point")
                {
                    if (HandleToName.ContainsKey(TableAttData.Rows[i].Tag.ToString()))
                    {
                        TableAttData.Rows[i].Cells[controller.propNames.DataOrder["Name"] - 1].Value = HandleToName[TableAttData.Rows[i].Tag.ToString()];
                    }
                }

            }
        }

        /// <summary>
        /// The base handler runs first and raises FormClosing; the cleanup matching the Close
        /// button then runs only for user closes and exit calls.
        /// </summary>
        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            base.OnFormClosing(e);
            if (e.CloseReason == CloseReason.UserClosing || e.CloseReason == CloseReason.ApplicationExitCall)
            {
                BDP.Clear();
                controller.WriteJsonSettings();
                HandleToName.Clear();
                controller.ClearList();
            }
        }

        /// <summary>
        /// Checked when the form is first displayed, once it has its final location.
        /// </summary>
        private void ExportTemplateForm_Shown(object sender, EventArgs e)
        {
            if (this.IsOnScreen()) return;

            // Still here. So move the form to a visible position.
            Location = new Point(100, 100);
        }

        /// <summary>
        /// The components container holds toolTip1, so it is disposed with the form.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the controls and their layout. CellEndEdit and the button Click handlers are
        /// wired here, while the combo-box SelectedIndexChanged handlers are attached in the
        /// constructor after the boxes are first filled.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ExportTemplateForm));
            this.NameBox1 = new System.Windows.Forms.ComboBox();
            this.TableAttData = new System.Windows.Forms.DataGridView();
            this.SaveButton1 = new System.Windows.Forms.Button();
            this.CancelButton1 = new System.Windows.Forms.Button();
            this.NameBox = new System.Windows.Forms.TextBox();
            this.ElevationBox = new System.Windows.Forms.TextBox();
            this.NameBox2 = new System.Windows.Forms.ComboBox();
            this.ClearButton = new System.Windows.Forms.Button();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.AddButton1 = new System.Windows.Forms.Button();
            this.RemoveItemButton = new System.Windows.Forms.Button();
            this.WarningEmpty = new System.Windows.Forms.TextBox();
            ((System.ComponentModel.ISupportInitialize)(this.TableAttData)).BeginInit();
            this.SuspendLayout();
            // 
            // NameBox1
            // 
            this.NameBox1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.NameBox1.Cursor = System.Windows.Forms.Cursors.Hand;
            this.NameBox1.FormattingEnabled = true;
            this.NameBox1.Location = new System.Drawing.Point(100, 36);
            this.NameBox1.Name = "NameBox1";
            this.NameBox1.Size = new System.Drawing.Size(320, 21);
            this.NameBox1.TabIndex = 0;
            this.toolTip1.SetToolTip(this.NameBox1, "Change tag to collect new data from selected blocks");
            // 
            // TableAttData
            // 
            this.TableAttData.AllowUserToOrderColumns = true;
            this.TableAttData.AllowUserToResizeColumns = false;
            this.TableAttData.AllowUserToResizeRows = false;
            this.TableAttData.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.TableAttData.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.ColumnHeader;
            this.TableAttData.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.TableAttData.Location = new System.Drawing.Point(28, 137);
            this.TableAttData.Name = "TableAttData";
            this.TableAttData.Size = new System.Drawing.Size(392, 392);
            this.TableAttData.TabIndex = 1;
            this.TableAttData.CellEndEdit += new System.Windows.Forms.DataGridViewCellEventHandler(this.TableAttData_CellEndEdit);
            // 
            // SaveButton1
            // 
            this.SaveButton1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.SaveButton1.Cursor = System.Windows.Forms.Cursors.Hand;
            this.SaveButton1.Location = new System.Drawing.Point(28, 557);
            this.SaveButton1.Name = "SaveButton1";
            this.SaveButton1.Size = new System.Drawing.Size(75, 23);
            this.SaveButton1.TabIndex = 5;
            this.SaveButton1.Text = "Export";
            this.toolTip1.SetToolTip(this.SaveButton1, "Export data shown on table");
            this.SaveButton1.UseVisualStyleBackColor = true;
            this.SaveButton1.Click += new System.EventHandler(this.SaveButton1_Click);
            // 
            // CancelButton1
            // 
            this.CancelButton1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.CancelButton1.Cursor = System.Windows.Forms.Cursors.Hand;
            this.CancelButton1.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.CancelButton1.Location = new System.Drawing.Point(345, 557);
            this.CancelButton1.Name = "CancelButton1";
            this.CancelButton1.Size = new System.Drawing.Size(75, 23);
            this.CancelButton1.TabIndex = 6;
            this.CancelButton1.Text = "Close";
            this.CancelButton1.UseVisualStyleBackColor = true;
            this.CancelButton1.Click += new System.EventHandler(this.CancelButton1_Click);
            // 
            // NameBox
            // 
            this.NameBox.BackColor = System.Drawing.SystemColors.Menu;
            this.NameBox.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.NameBox.Cursor = System.Windows.Forms.Cursors.Default;
            this.NameBox.Location = new System.Drawing.Point(28, 36);
            this.NameBox.Name = "NameBox";
            this.NameBox.Size = new System.Drawing.Size(66, 13);
            this.NameBox.TabIndex = 7;
            this.NameBox.Text = "Name tag:";
            // 
            // ElevationBox
            // 
            this.ElevationBox.BackColor = System.Drawing.SystemColors.Menu;
            this.ElevationBox.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.ElevationBox.Cursor = System.Windows.Forms.Cursors.Default;
            this.ElevationBox.Location = new System.Drawing.Point(28, 63);
            this.ElevationBox.Name = "ElevationBox";
            this.ElevationBox.Size = new System.Drawing.Size(66, 13);
            this.ElevationBox.TabIndex = 10;
            this.ElevationBox.Text = "Elevation tag:";
            // 
            // NameBox2
            // 
            this.NameBox2.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.NameBox2.Cursor = System.Windows.Forms.Cursors.Hand;
            this.NameBox2.FormattingEnabled = true;
            this.NameBox2.Location = new System.Drawing.Point(100, 63);
            this.NameBox2.Name = "NameBox2";
            this.NameBox2.Size = new System.Drawing.Size(320, 21);
            this.NameBox2.TabIndex = 9;
            this.toolTip1.SetToolTip(this.NameBox2, "Change tag to collect new data from selected blocks");
            // 
            // ClearButton
            // 
            this.ClearButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.ClearButton.Cursor = System.Windows.Forms.Cursors.Hand;
            this.ClearButton.Image = ((System.Drawing.Image)(resources.GetObject("ClearButton.Image")));
            this.ClearButton.Location = new System.Drawing.Point(397, 108);
            this.ClearButton.Name = "ClearButton";
            this.ClearButton.Size = new System.Drawing.Size(23, 23);
            this.ClearButton.TabIndex = 12;
            this.toolTip1.SetToolTip(this.ClearButton, "Clean whole list");
            this.ClearButton.UseVisualStyleBackColor = true;
            this.ClearButton.Click += new System.EventHandler(this.ClearButton_Click);
            // 
            // AddButton1
            // 
            this.AddButton1.Cursor = System.Windows.Forms.Cursors.Hand;
            this.AddButton1.Image = ((System.Drawing.Image)(resources.GetObject("AddButton1.Image")));
            this.AddButton1.Location = new System.Drawing.Point(28, 108);
            this.AddButton1.Name = "AddButton1";
            this.AddButton1.Size = new System.Drawing.Size(23, 23);
            this.AddButton1.TabIndex = 13;
            this.toolTip1.SetToolTip(this.AddButton1, "Add new item to list");
            this.AddButton1.UseVisualStyleBackColor = true;
            this.AddButton1.Click += new System.EventHandler(this.AddButton1_Click);
            // 
            // RemoveItemButton
            // 
            this.RemoveItemButton.Cursor = System.Windows.Forms.Cursors.Hand;
            this.RemoveItemButton.Image = ((System.Drawing.Image)(resources.GetObject("RemoveItemButton.Image")));
            this.RemoveItemButton.Location = new System.Drawing.Point(57, 108);
            this.RemoveItemButton.Name = "RemoveItemButton";
            this.RemoveItemButton.Size = new System.Drawing.Size(23, 23);
            this.RemoveItemButton.TabIndex = 16;
            this.toolTip1.SetToolTip(this.RemoveItemButton, "Delete row from list");
            this.RemoveItemButton.UseVisualStyleBackColor = true;
            this.RemoveItemButton.Click += new System.EventHandler(this.RemoveItemButton_Click);
            // 
            // WarningEmpty
            // 
            this.WarningEmpty.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.WarningEmpty.BackColor = System.Drawing.SystemColors.Menu;
            this.WarningEmpty.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.WarningEmpty.Cursor = System.Windows.Forms.Cursors.Default;
            this.WarningEmpty.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.WarningEmpty.Location = new System.Drawing.Point(28, 535);
            this.WarningEmpty.Name = "WarningEmpty";
            this.WarningEmpty.Size = new System.Drawing.Size(326, 13);
            this.WarningEmpty.TabIndex = 15;
            this.WarningEmpty.Text = "Can\'t export empty cells or entries with spaces!";
            // 
            // ExportTemplateForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.CancelButton = this.CancelButton1;
            this.ClientSize = new System.Drawing.Size(447, 604);
            this.Controls.Add(this.RemoveItemButton);
            this.Controls.Add(this.WarningEmpty);
            this.Controls.Add(this.AddButton1);
            this.Controls.Add(this.ClearButton);
            this.Controls.Add(this.ElevationBox);
            this.Controls.Add(this.NameBox2);
            this.Controls.Add(this.NameBox);
            this.Controls.Add(this.CancelButton1);
            this.Controls.Add(this.SaveButton1);
            this.Controls.Add(this.TableAttData);
            this.Controls.Add(this.NameBox1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ExportTemplateForm";
            this.ShowInTaskbar = false;
            this.Text = "Export XYZ";
            this.toolTip1.SetToolTip(this, "Clean all list");
            this.Load += new System.EventHandler(this.ExportTemplateForm_Load);
            this.Shown += new System.EventHandler(this.ExportTemplateForm_Shown);
            ((System.ComponentModel.ISupportInitialize)(this.TableAttData)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
    }
}

/*
 * Shows the objects held by _PSC as an editable grid, one row per object. FillGrid rebuilds
 * everything from _PSC.MyEntities: the fixed Handle and Type columns first, then the first
 * object's property names sorted without regard to case. Cell edits are recorded in _changed and
 * tinted. Apply converts those cells to typed values, sends them to _PSC.PushProperties as partial
 * objects, and refills the grid. Selecting cells highlights the matching objects by handle, and
 * closing the form clears the highlight and resets the controller's open flag.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using BrimeRix.Acad.Tools.Tools.Utils;
using BrimeRix.ACADLib;
using Mitero.Translations;

namespace BrimeRix.Acad.Tools.Tools.SpreadsheetProperties
{
    /// <summary>
    /// The property spreadsheet (modeless): one row per selected object, one column per property
    /// they all have (and per attribute tag). Edited cells are written back with Apply; the
    /// selected rows are highlighted in the drawing; the sheet can be saved as a workbook.
    /// </summary>
    public class SpreadsheetPropertiesForm : Form
    {
        /// <summary>
        /// Source of the rows and target of writes, selection and highlighting; FillGrid
        /// dereferences it without a null check, so it must be assigned before Load fires.
        /// </summary>
        public PropertySpreadsheetController _PSC;

        /// <summary>
        /// The two fixed leading columns take indices 0 and 1, which the edit handler skips by
        /// index.
        /// </summary>
        private const string HandleColumn = "Handle";
        private const string TypeColumn = "Type";

        /// <summary>
        /// Holds the objects in grid row order; Apply maps a changed row index back to its object
        /// through this list.
        /// </summary>
        private List<AcEntity> _entities = new List<AcEntity>();
        /// <summary>
        /// Keyed by row index and property column name; editing one cell twice keeps a single
        /// entry, and Apply reads the cell's latest text.
        /// </summary>
        private readonly HashSet<(int row, string property)> _changed = new HashSet<(int, string)>();
        /// <summary>
        /// True only while FillGrid rebuilds the grid, so the change and selection handlers ignore
        /// the events that the rebuild itself raises.
        /// </summary>
        private bool _filling;

        private DataGridView dgvProperties = new DataGridView { Name = "dgvProperties", Dock = DockStyle.Fill, AllowUserToAddRows = false, AllowUserToDeleteRows = false, SelectionMode = DataGridViewSelectionMode.CellSelect };
        private FlowLayoutPanel pnlButtons = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 36, FlowDirection = FlowDirection.RightToLeft };
        private Button btnClose = new Button { Name = "btnClose", Text = "Close", Size = new Size(90, 25) };
        private Button btnApply = new Button { Name = "btnApply", Text = "Apply", Size = new Size(90, 25) };
        private Button btnExport = new Button { Name = "btnExport", Text = "Save to Excel", Size = new Size(110, 25) };
        private Button btnSelectAll = new Button { Name = "btnSelectAll", Text = "Select all", Size = new Size(90, 25) };
        private Button btnSelect = new Button { Name = "btnSelect", Text = "Select", Size = new Size(90, 25) };

        public SpreadsheetPropertiesForm()
        {
            Text = "Spreadsheet properties";
            Size = new Size(900, 500);
            StartPosition = FormStartPosition.CenterScreen;
            pnlButtons.Controls.AddRange(new Control[] { btnClose, btnApply, btnExport, btnSelectAll, btnSelect });
            Controls.Add(dgvProperties);
            Controls.Add(pnlButtons);
            btnClose.Click += (s, e) => Close();
            btnApply.Click += (s, e) => Apply();
            btnExport.Click += btnExport_Click;
            // The grid is rebuilt only when _PSC.Select returns true.
            btnSelect.Click += (s, e) => { if (_PSC.Select()) FillGrid(); };
            btnSelectAll.Click += (s, e) => { _PSC.SelectAll(); FillGrid(); };
            dgvProperties.CellValueChanged += dgvProperties_CellValueChanged;
            dgvProperties.SelectionChanged += (s, e) => HighlightSelectedRows();
            Load += (s, e) => FillGrid();
            // A window that IsOnScreen reports as off screen is moved to (100, 100).
            Shown += (s, e) => { if (!MiteroNetUtils.IsOnScreen(this)) Location = new Point(100, 100); };
            FormClosed += SpreadsheetPropertiesForm_FormClosed;
            this.Translate();
        }

        /// <summary>Reads the controller's objects again into the grid.</summary>
        public void FillGrid()
        {
            // Set before any cell is written, so the writes below are not recorded as user edits.
            _filling = true;
            // Pending edits are dropped because their row indices stop being valid after the
            // rebuild.
            _changed.Clear();
            _entities = _PSC.MyEntities;
            dgvProperties.Columns.Clear();
            dgvProperties.Rows.Clear();
            dgvProperties.Columns.Add(HandleColumn, HandleColumn);
            dgvProperties.Columns.Add(TypeColumn, TypeColumn);
            dgvProperties.Columns[HandleColumn].ReadOnly = true;
            dgvProperties.Columns[TypeColumn].ReadOnly = true;
            // Columns come from the first object only, and each object is then indexed by the same
            // names, so every object must carry each of them. An empty list leaves only Handle and
            // Type. Example: "Layer" and "color" give the columns color, Layer.
            var names = _entities.Count == 0 ? new List<string>() : _entities[0].Properties.Keys.OrderBy(k => k, StringComparer.OrdinalIgnoreCase).ToList();
            foreach (var name in names)
                dgvProperties.Columns.Add(name, name);
            foreach (var entity in _entities)
            {
                int row = dgvProperties.Rows.Add();
                dgvProperties.Rows[row].Cells[HandleColumn].Value = entity.Handle.ToString();
                dgvProperties.Rows[row].Cells[TypeColumn].Value = entity.Name;
                foreach (var name in names)
                {
                    var prop = entity.Properties[name];
                    var cell = dgvProperties.Rows[row].Cells[name];
                    cell.Value = SpreadsheetUtils.ToText(prop.obValue);
                    // A cell is locked when the property is read-only or its value type is not one
                    // that IsEditable accepts (string, double, int, short, bool, enums, Point3d);
                    // locked cells are greyed.
                    cell.ReadOnly = prop.Readonly || !SpreadsheetUtils.IsEditable(prop.obValue.GetType());
                    if (cell.ReadOnly) cell.Style.ForeColor = SystemColors.GrayText;
                }
            }
            _filling = false;
        }

        private void dgvProperties_CellValueChanged(object sender, DataGridViewCellEventArgs e)
        {
            // Skips events raised by filling, the header row (index -1), and the Handle and Type
            // columns.
            if (_filling || e.RowIndex < 0 || e.ColumnIndex < 2) return;
            _changed.Add((e.RowIndex, dgvProperties.Columns[e.ColumnIndex].Name));
            // The tint marks the edit as pending; FillGrid recreates the cells without it.
            dgvProperties.Rows[e.RowIndex].Cells[e.ColumnIndex].Style.BackColor = Color.LightYellow;
        }

        /// <summary>Writes the edited cells to their objects; a cell whose text does not fit its property is reported and left out.</summary>
        public void Apply()
        {
            // One partial object per row, carrying only name, handle and the converted properties,
            // so each object reaches PushProperties once.
            var toPush = new Dictionary<int, AcEntity>();
            var errors = new List<string>();
            foreach (var (row, property) in _changed)
            {
                var entity = _entities[row];
                var old = entity.Properties[property];
                try
                {
                    // The text is converted to the runtime type of the current value. Example:
                    // "1,2" for a Point3d becomes (1, 2, 0), while "abc" for an int throws
                    // FormatException.
                    var value = SpreadsheetUtils.ToValue(Convert.ToString(dgvProperties.Rows[row].Cells[property].Value), old.obValue.GetType());
                    if (!toPush.TryGetValue(row, out var changed))
                        toPush[row] = changed = new AcEntity { Name = entity.Name, Handle = entity.Handle, Properties = new Dictionary<string, AcProperty>() };
                    changed.Properties[property] = new AcProperty { obValue = value };
                }
                catch (Exception ex) when (ex is FormatException || ex is ArgumentException || ex is InvalidCastException || ex is OverflowException)
                {
                    // A failing cell is listed by handle and property and not pushed; the other
                    // cells in the same row still are.
                    errors.Add(entity.Handle + " " + property);
                }
            }
            if (toPush.Count > 0) _PSC.PushProperties(toPush.Values.ToList());
            if (errors.Count > 0)
                MessageBox.Show("Values that could not be read:".Translate() + "\n" + string.Join("\n", errors));
            // The rebuild shows the controller's current values and clears both _changed and the
            // tints.
            FillGrid();
        }

        private void HighlightSelectedRows()
        {
            if (_filling || _PSC == null) return;
            // A row with several selected cells counts once; handles are read as the Handle column
            // text.
            var handles = dgvProperties.SelectedCells.Cast<DataGridViewCell>().Select(c => c.RowIndex).Distinct()
                .Select(r => Convert.ToString(dgvProperties.Rows[r].Cells[HandleColumn].Value)).ToList();
            _PSC.HighLightEntities(handles);
        }

        private void btnExport_Click(object sender, EventArgs e)
        {
            using (var sfd = new SaveFileDialog { Filter = "Excel workbook (*.xlsx)|*.xlsx", Title = "Save to Excel".Translate() })
            {
                if (sfd.ShowDialog() == DialogResult.OK) SaveTest(sfd.FileName);
            }
        }

        /// <summary>Saves the sheet as it is shown to the workbook fileName.</summary>
        public void SaveTest(string fileName)
        {
            // A form that was never loaded has no columns, so the grid is filled first and the
            // workbook gets data.
            if (dgvProperties.Columns.Count == 0) FillGrid();
            SpreadsheetUtils.SaveToExcel(dgvProperties, fileName);
        }

        /// <summary>Fills the sheet with the controller's objects and saves it to fileName, without showing the window.</summary>
        public void Test(string fileName)
        {
            // Fills explicitly because, without showing the form, Load never fires.
            FillGrid();
            SaveTest(fileName);
        }

        private void SpreadsheetPropertiesForm_FormClosed(object sender, FormClosedEventArgs e)
        {
            _PSC?.UnHighLightAll();
            // A static flag on the controller, reset here whatever way the form is closed.
            PropertySpreadsheetController._isDialogueOpened = false;
        }
    }
}

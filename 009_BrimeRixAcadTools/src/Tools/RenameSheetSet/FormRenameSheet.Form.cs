/*
 * Renames the sheets of a sheet set and the layouts of the active drawing. FormRenameSheet loads a
 * sheet set through _SSCtrl into a grid and tags each row with its SSModel. Every change, whether
 * typed by hand, made by find and replace or made by a pattern, is written as a cell value, and
 * CellValueChanged copies it into the tagged model through SetValue and bolds the row if the sheet
 * has changed. Hidden columns and saved patterns are kept in two separate settings stores. The
 * lower part reads the active drawing's layouts into cmbLayoutNames and renames them at once
 * through LayoutManager.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using BrimeRix.ACADLib;
using Mitero.Translations;
using AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace BrimeRix.Acad.Tools.Tools.RenameSheetSet
{
    /// <summary>
    /// Layout names of the active drawing, in tab order (model space left out).
    /// </summary>
    public class cmbLayoutNames : ComboBox
    {
        public cmbLayoutNames()
        {
            // DropDownList allows only names that are in the list, which FillLayouts fills with
            // plain strings.
            DropDownStyle = ComboBoxStyle.DropDownList;
        }

        /// <summary>
        /// Clears the list first, so calling it again replaces the names rather than adding to
        /// them.
        /// </summary>
        public void FillLayouts(Database db)
        {
            Items.Clear();
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                var dict = (DBDictionary)tr.GetObject(db.LayoutDictionaryId, OpenMode.ForRead);
                var layouts = new List<Layout>();
                foreach (DBDictionaryEntry entry in dict)
                {
                    var layout = (Layout)tr.GetObject(entry.Value, OpenMode.ForRead);
                    // ModelType is true only for the Model layout, so model space never appears in
                    // the list.
                    if (!layout.ModelType) layouts.Add(layout);
                }
                // Sorts by tab position, so layouts with TabOrder 2 and 1 are listed as 1 then 2.
                // The items are strings, which lets Items.Contains(current) in
                // btnGetSnapshot_Click compare by name.
                Items.AddRange(layouts.OrderBy(l => l.TabOrder).Select(l => (object)l.LayoutName).ToArray());
                // The transaction only reads, and committing it ends it.
                tr.Commit();
            }
        }
    }

    /// <summary>The saved patterns of the rename dialog.</summary>
    public class RenamePatternsModel
    {
        /// <summary>
        /// The order of this list is the order in which the saved patterns appear in comboPatterns.
        /// </summary>
        public List<string> Patterns = new List<string>();
    }

    /// <summary>
    /// Renames the sheets of a sheet set: their numbers, titles, revisions, custom properties and
    /// layout names are edited in the grid (by hand, by find and replace, or by a pattern such as
    /// "{Number} - {Title}"), and "Rename" hands the sheet set to RenameSSCtrl to write. The lower
    /// part renames the layouts of the active drawing directly.
    /// </summary>
    public partial class FormRenameSheet : Form
    {
        /// <summary>
        /// Must be set before the form is shown, because FormRenameSheet_Shown calls GetSheetDBs on
        /// it at once.
        /// </summary>
        public RenameSSCtrl _SSCtrl;

        /// <summary>The sheet set to write, set when the dialog closes with OK.</summary>
        public string SSName;

        /// <summary>
        /// Custom property columns are named "Prop:" plus the property name, so "Prop:Client"
        /// stands for the property "Client". GetValue and SetValue strip the prefix again.
        /// </summary>
        private const string PropPrefix = "Prop:";
        /// <summary>
        /// These columns hold the values the sheet started with. MarkChanged compares against them,
        /// and cmbLayNames_SelectedIndexChanged matches rows on Drawing and OldLayoutName, so they
        /// must not be edited.
        /// </summary>
        private static readonly string[] ReadOnlyColumns = { "SubSet", "Drawing", "OldNumber", "OldTitle", "OldLayoutName", "OldRevisionNumber" };
        private static readonly string[] EditColumns = { "Number", "Title", "LayoutName", "RevisionNumber" };

        private readonly RenameSheetSettings _settings = new RenameSheetSettings("MiteroRenameSheet");
        private readonly DefaultSettings<RenamePatternsModel> _patterns = new DefaultSettings<RenamePatternsModel>("MiteroRenameSheetPatterns");
        /// <summary>
        /// True while FillGrid writes cells, so CellValueChanged does not write the loaded values
        /// back into the models or restyle rows.
        /// </summary>
        private bool _filling;

        public FormRenameSheet()
        {
            InitializeComponent();
            this.Translate();
            // The item order must match the column array in btnPatternTest_Click: 0 is LayoutName,
            // 1 is Title and 2 is Number.
            comboPatternTest.Items.AddRange(new object[] { "New Layout Name", "New Sheet Title", "New Sheet Number" });
            comboPatternTest.SelectedIndex = 0;
            dgvSheets.ColumnHeaderMouseClick += dgvSheets_ColumnHeaderMouseClick;
            // Double-clicking the label that lists the hidden columns clears the stored list and
            // shows every column again.
            lblHiddenText.DoubleClick += (s, e) => { _settings.Settings.HiddenColumns.Clear(); _settings.SaveSettings(); ApplyHiddenColumns(); };
        }

        private void FormRenameSheet_Shown(object sender, EventArgs e)
        {
            // Moves the dialog to 100,100 when its saved position lies off screen.
            if (!MiteroNetUtils.IsOnScreen(this))
                Location = new System.Drawing.Point(100, 100);
            ssCombo.Items.Clear();
            // Distinct drops repeated sheet set names. Selecting index 0 raises
            // ssCombo_SelectedIndexChanged, which loads the model and fills the grid.
            ssCombo.Items.AddRange(_SSCtrl.GetSheetDBs().Distinct().Select(n => (object)n).ToArray());
            if (ssCombo.Items.Count > 0) ssCombo.SelectedIndex = 0;
            comboPatterns.Items.AddRange(_patterns.Settings.Patterns.Select(p => (object)p).ToArray());
            // Runs after the grid is filled, so selecting the current layout can find and select
            // its row.
            btnGetSnapshot_Click(sender, e);
        }

        #region sheet set grid

        private void ssCombo_SelectedIndexChanged(object sender, EventArgs e)
        {
            // GetSSModel must run first, because FillGrid reads _SSCtrl._SSModel.
            _SSCtrl.GetSSModel(ssCombo.Text);
            FillGrid();
        }

        private void openBtn_Click(object sender, EventArgs e)
        {
            string name = _SSCtrl.OpenSheetSet();
            // An empty name leaves the current sheet set and grid as they are.
            if (name == string.Empty) return;
            if (!ssCombo.Items.Contains(name)) ssCombo.Items.Add(name);
            // The grid reloads only when this changes the selected index. Choosing the set that is
            // already selected does not refill it.
            ssCombo.SelectedItem = name;
        }

        /// <summary>One row per sheet (the row's Tag is its SSModel), a column per property and per custom property.</summary>
        private void FillGrid()
        {
            _filling = true;
            dgvSheets.Rows.Clear();
            // Columns are rebuilt each time because the custom properties differ from one sheet
            // set to another.
            dgvSheets.Columns.Clear();
            var sheets = _SSCtrl._SSModel ?? new List<SSModel>();
            // Only string properties become columns, named after the property, so GetValue and
            // SetValue can find them again by reflection.
            var props = typeof(SSModel).GetProperties().Where(p => p.PropertyType == typeof(string)).ToList();
            foreach (var p in props)
            {
                // The caption is the DisplayName attribute when there is one, otherwise the
                // property name, and it is translated either way.
                var caption = ((System.ComponentModel.DisplayNameAttribute)Attribute.GetCustomAttribute(p, typeof(System.ComponentModel.DisplayNameAttribute)))?.DisplayName ?? p.Name;
                int c = dgvSheets.Columns.Add(p.Name, caption.Translate());
                dgvSheets.Columns[c].ReadOnly = ReadOnlyColumns.Contains(p.Name);
            }
            // Takes the union of the custom property names over all sheets. A sheet without one of
            // these properties gets an empty cell, and SetValue ignores edits to it because Find
            // returns null.
            var customNames = sheets.Where(s => s.CustomProps != null).SelectMany(s => s.CustomProps.Select(c => c.Name)).Distinct().ToList();
            foreach (var name in customNames)
                dgvSheets.Columns.Add(PropPrefix + name, name);
            foreach (var sheet in sheets)
            {
                int r = dgvSheets.Rows.Add();
                var row = dgvSheets.Rows[r];
                row.Tag = sheet;
                foreach (var p in props) row.Cells[p.Name].Value = p.GetValue(sheet);
                foreach (var prop in sheet.CustomProps ?? new List<SSPropModel>())
                {
                    // StringValue is filled from Value only the first time. After that, edits
                    // change StringValue alone.
                    if (prop.StringValue == null) prop.StringValue = Convert.ToString(prop.Value?.GetValue());
                    row.Cells[PropPrefix + prop.Name].Value = prop.StringValue;
                }
            }
            // Clears the pattern results listed for the previously loaded sheet set.
            comboPatternTestValue.Items.Clear();
            ApplyHiddenColumns();
            _filling = false;
        }

        private void ApplyHiddenColumns()
        {
            foreach (DataGridViewColumn c in dgvSheets.Columns)
                c.Visible = !_settings.Settings.HiddenColumns.Contains(c.Name);
            lblHiddenText.Text = string.Join(", ", _settings.Settings.HiddenColumns);
        }

        /// <summary>A right click on a column header hides the column (a double click on the hidden list shows them all again).</summary>
        private void dgvSheets_ColumnHeaderMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            if (e.Button != MouseButtons.Right) return;
            _settings.Settings.HiddenColumns.Add(dgvSheets.Columns[e.ColumnIndex].Name);
            _settings.SaveSettings();
            ApplyHiddenColumns();
        }

        private void dgvSheets_CellBeginEdit(object sender, DataGridViewCellCancelEventArgs e)
        {
            e.Cancel = dgvSheets.Columns[e.ColumnIndex].ReadOnly;
        }

        private void dgvSheets_CellValueChanged(object sender, DataGridViewCellEventArgs e)
        {
            // A negative row index is the header row.
            if (_filling || e.RowIndex < 0) return;
            var row = dgvSheets.Rows[e.RowIndex];
            // Convert.ToString turns a cleared cell (null) into an empty string before it is
            // stored.
            SetValue((SSModel)row.Tag, dgvSheets.Columns[e.ColumnIndex].Name, Convert.ToString(row.Cells[e.ColumnIndex].Value));
            MarkChanged(row);
        }

        private void dgvSheets_Sorted(object sender, EventArgs e)
        {
            // Sorting can leave row fonts out of step with the rows, so every row is styled again.
            foreach (DataGridViewRow row in dgvSheets.Rows) MarkChanged(row);
        }

        /// <summary>Changed sheets are shown in bold.</summary>
        private void MarkChanged(DataGridViewRow row)
        {
            var s = (SSModel)row.Tag;
            // Only these four fields count as changes. An edited custom property does not make the
            // row bold.
            bool changed = s.Number != s.OldNumber || s.Title != s.OldTitle || s.LayoutName != s.OldLayoutName || s.RevisionNumber != s.OldRevisionNumber;
            row.DefaultCellStyle.Font = changed ? new System.Drawing.Font(dgvSheets.Font, System.Drawing.FontStyle.Bold) : null;
        }

        private static string GetValue(SSModel sheet, string column)
        {
            if (column.StartsWith(PropPrefix))
                return sheet.CustomProps?.Find(p => p.Name == column.Substring(PropPrefix.Length))?.StringValue;
            return (string)typeof(SSModel).GetProperty(column).GetValue(sheet);
        }

        private static void SetValue(SSModel sheet, string column, string value)
        {
            if (column.StartsWith(PropPrefix))
            {
                var prop = sheet.CustomProps?.Find(p => p.Name == column.Substring(PropPrefix.Length));
                if (prop != null) prop.StringValue = value;
            }
            else typeof(SSModel).GetProperty(column).SetValue(sheet, value);
        }

        /// <summary>The rows the grid has selected, or all rows when none is.</summary>
        private List<DataGridViewRow> TargetRows()
        {
            // Several selected cells in one row give that row only once.
            var rows = dgvSheets.SelectedCells.Cast<DataGridViewCell>().Select(c => c.OwningRow).Distinct().ToList();
            return rows.Count > 0 ? rows : dgvSheets.Rows.Cast<DataGridViewRow>().ToList();
        }

        private void SetCell(DataGridViewRow row, string column, string value)
        {
            row.Cells[column].Value = value; // CellValueChanged writes it to the sheet
        }

        #endregion

        #region find and replace in the sheets

        private void browseBtn_Click(object sender, EventArgs e)
        {
            using (var ofd = new OpenFileDialog { Title = "Select list of replacements".Translate(), Filter = "Text (*.txt;*.csv)|*.txt;*.csv|All files (*.*)|*.*" })
            {
                // Cancelling clears the path, so replaceBtn_Click falls back to the search box.
                rowLblTxt.Text = ofd.ShowDialog() == DialogResult.OK ? ofd.FileName : string.Empty;
            }
        }

        /// <summary>
        /// Replaces the search text (or each pair of the list file: "find;replace" a line) in the
        /// chosen columns of the target rows: number, title, custom properties whose name holds the
        /// filter text, and the layout name when asked.
        /// </summary>
        private void replaceBtn_Click(object sender, EventArgs e)
        {
            var pairs = new List<KeyValuePair<string, string>>();
            // A list file that exists takes precedence, and the search and replace boxes are then
            // ignored.
            if (rowLblTxt.Text != string.Empty && File.Exists(rowLblTxt.Text))
            {
                foreach (var line in File.ReadAllLines(rowLblTxt.Text))
                {
                    // Fields are split on ';' or tab, and fields after the second are ignored. A
                    // line such as "A-;B-" becomes one pair, and lines with an empty find text are
                    // skipped.
                    var parts = line.Split(';', '\t');
                    if (parts.Length >= 2 && parts[0] != string.Empty) pairs.Add(new KeyValuePair<string, string>(parts[0], parts[1]));
                }
            }
            else if (searchTxt.Text != string.Empty)
                pairs.Add(new KeyValuePair<string, string>(searchTxt.Text, replaceTxt.Text));

            var columns = new List<string>();
            if (numberChk.Checked) columns.Add("Number");
            if (titleChk.Checked) columns.Add("Title");
            if (renameLayoutChk.Checked) columns.Add("LayoutName");
            // The filter is a case-insensitive substring of the full column name, prefix included,
            // so the filter "Prop" selects every custom property column.
            if (customFilterTxt.Text.Trim() != string.Empty)
                columns.AddRange(dgvSheets.Columns.Cast<DataGridViewColumn>().Select(c => c.Name)
                    .Where(n => n.StartsWith(PropPrefix) && n.IndexOf(customFilterTxt.Text.Trim(), StringComparison.OrdinalIgnoreCase) >= 0));

            foreach (var row in TargetRows())
                foreach (var column in columns)
                {
                    string value = GetValue((SSModel)row.Tag, column) ?? string.Empty;
                    // The pairs are applied in order to the running value, so the pairs "A;B" then
                    // "B;C" turn "A" into "C".
                    foreach (var pair in pairs)
                        value = Replace(value, pair.Key, pair.Value, matchCaseChk.Checked, replaceFirstChk.Checked);
                    // Writes even when the value is unchanged, which still goes through
                    // CellValueChanged.
                    SetCell(row, column, value);
                }
        }

        /// <summary>Replaces the text in value: every occurrence, or the first only.</summary>
        public static string Replace(string value, string find, string replace, bool matchCase, bool firstOnly)
        {
            // Escaping makes the find text match literally. None of the callers pass an empty find
            // text, which would match between every pair of characters.
            var regex = new Regex(Regex.Escape(find), matchCase ? RegexOptions.None : RegexOptions.IgnoreCase);
            // Doubling '$' keeps a replacement such as "$1" literal. A count of 1 replaces only
            // the first match.
            return firstOnly ? regex.Replace(value, replace.Replace("$", "$$"), 1) : regex.Replace(value, replace.Replace("$", "$$"));
        }

        #endregion

        #region patterns

        /// <summary>
        /// The pattern's text with each {Name} replaced by the sheet's value: Number, Title, Layout,
        /// Revision, Subset, Old Number, Old Title, or a custom property's name. Unknown names stay.
        /// </summary>
        public static string ApplyPattern(string pattern, SSModel sheet)
        {
            // Names are trimmed and matched without regard to case. For example, "{ number } -
            // {Title}" with Number "A101" and Title "Plan" gives "A101 - Plan", while "{Foo}" with
            // no such property stays "{Foo}".
            return Regex.Replace(pattern, @"\{([^}]+)\}", m =>
            {
                switch (m.Groups[1].Value.Trim().ToLowerInvariant())
                {
                    case "number": return sheet.Number;
                    case "title": return sheet.Title;
                    case "layout": return sheet.LayoutName;
                    case "revision": return sheet.RevisionNumber;
                    case "subset": return sheet.SubSet;
                    case "old number": return sheet.OldNumber;
                    case "old title": return sheet.OldTitle;
                }
                // A custom property is matched by name, ignoring case, only when none of the fixed
                // names above applies.
                var prop = sheet.CustomProps?.Find(p => string.Equals(p.Name, m.Groups[1].Value.Trim(), StringComparison.OrdinalIgnoreCase));
                return prop != null ? prop.StringValue : m.Value;
            });
        }

        /// <summary>Writes the pattern into the chosen column of the target rows and lists the new values.</summary>
        private void btnPatternTest_Click(object sender, EventArgs e)
        {
            if (txtPattern.Text == string.Empty) return;
            // Math.Max turns an empty selection (-1) into index 0, the layout name column.
            string column = new[] { "LayoutName", "Title", "Number" }[Math.Max(0, comboPatternTest.SelectedIndex)];
            comboPatternTestValue.Items.Clear();
            foreach (var row in TargetRows())
            {
                string value = ApplyPattern(txtPattern.Text, (SSModel)row.Tag);
                // SetCell goes through CellValueChanged, so the model is updated and the row
                // bolded.
                SetCell(row, column, value);
                comboPatternTestValue.Items.Add(value);
            }
            if (comboPatternTestValue.Items.Count > 0) comboPatternTestValue.SelectedIndex = 0;
        }

        private void btnSavePattern_Click(object sender, EventArgs e)
        {
            string pattern = txtPattern.Text;
            // Empty patterns and patterns already saved are ignored.
            if (pattern == string.Empty || _patterns.Settings.Patterns.Contains(pattern)) return;
            _patterns.Settings.Patterns.Add(pattern);
            _patterns.SaveSettings();
            comboPatterns.Items.Add(pattern);
        }

        private void btnDeletePattern_Click(object sender, EventArgs e)
        {
            string pattern = comboPatterns.Text;
            // Remove returns false when the text is not a saved pattern, and nothing else then
            // happens.
            if (!_patterns.Settings.Patterns.Remove(pattern)) return;
            _patterns.SaveSettings();
            comboPatterns.Items.Remove(pattern);
            comboPatterns.Text = string.Empty;
        }

        private void btnClear_Click(object sender, EventArgs e)
        {
            txtPattern.Text = string.Empty;
            comboPatterns.Text = string.Empty;
        }

        private void comboPatterns_SelectedIndexChanged(object sender, EventArgs e)
        {
            // SelectedItem is null while text is being typed, so typing does not overwrite the
            // pattern box.
            if (comboPatterns.SelectedItem != null) txtPattern.Text = (string)comboPatterns.SelectedItem;
        }

        private void comboPatterns_TextChanged(object sender, EventArgs e)
        {
            // Delete is enabled only when the text exactly equals a saved pattern.
            btnDeletePattern.Enabled = _patterns.Settings.Patterns.Contains(comboPatterns.Text);
        }

        private void txtPattern_TextChanged(object sender, EventArgs e)
        {
            btnSavePattern.Enabled = txtPattern.Text != string.Empty;
            btnPatternTest.Enabled = txtPattern.Text != string.Empty;
        }

        #endregion

        #region active drawing

        /// <summary>Reads the layouts of the active drawing again and selects the current one.</summary>
        private void btnGetSnapshot_Click(object sender, EventArgs e)
        {
            var db = AcApp.DocumentManager.MdiActiveDocument.Database;
            cmbLayNames.FillLayouts(db);
            lblFrom.Text = AcApp.DocumentManager.MdiActiveDocument.Name;
            // Selects the drawing's current layout if it is in the list, which raises
            // cmbLayNames_SelectedIndexChanged. Otherwise the first layout is selected.
            string current = LayoutManager.Current.CurrentLayout;
            if (cmbLayNames.Items.Contains(current)) cmbLayNames.SelectedItem = current;
            else if (cmbLayNames.Items.Count > 0) cmbLayNames.SelectedIndex = 0;
        }

        /// <summary>Shows the sheet of the chosen layout (of the active drawing) and selects its row.</summary>
        private void cmbLayNames_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Rows are matched on the drawing path, ignoring case, and on OldLayoutName, so a row
            // still matches after its layout name has been edited in the grid.
            string file = AcApp.DocumentManager.MdiActiveDocument.Database.OriginalFileName;
            lblLayName.Text = cmbLayNames.Text;
            lblName.Text = lblTitle.Text = string.Empty;
            foreach (DataGridViewRow row in dgvSheets.Rows)
            {
                var sheet = (SSModel)row.Tag;
                if (string.Equals(sheet.Drawing, file, StringComparison.OrdinalIgnoreCase) && sheet.OldLayoutName == cmbLayNames.Text)
                {
                    lblName.Text = sheet.Number;
                    lblTitle.Text = sheet.Title;
                    dgvSheets.ClearSelection();
                    row.Selected = true;
                    // Only the first matching row is selected.
                    break;
                }
            }
        }

        /// <summary>Selects the next layout whose name holds the text.</summary>
        private void btnFind_Click(object sender, EventArgs e)
        {
            var comparison = chkSensitive.Checked ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            int n = cmbLayNames.Items.Count;
            // Searches forward from the layout after the selected one and wraps around, with the
            // selected one tried last. With 4 items and index 2 selected, it tries 3, 0, 1 and 2.
            // With no selection (-1) it tries 0 to 3, and with no items the loop does not run.
            for (int k = 1; k <= n; k++)
            {
                int i = (cmbLayNames.SelectedIndex + k) % n;
                if (((string)cmbLayNames.Items[i]).IndexOf(txtFind.Text, comparison) >= 0)
                {
                    cmbLayNames.SelectedIndex = i;
                    return;
                }
            }
        }

        private void btnReplace_Click(object sender, EventArgs e)
        {
            if (cmbLayNames.SelectedItem != null) RenameLayouts(new[] { (string)cmbLayNames.SelectedItem });
        }

        private void btnReplaceAll_Click(object sender, EventArgs e)
        {
            // Cast<string> works because FillLayouts adds only strings.
            RenameLayouts(cmbLayNames.Items.Cast<string>().ToList());
        }

        /// <summary>Renames the layouts of the active drawing, replacing the find text in their names.</summary>
        private void RenameLayouts(IEnumerable<string> names)
        {
            if (txtFind.Text == string.Empty) return;
            var doc = AcApp.DocumentManager.MdiActiveDocument;
            // One lock is held for all the renames and released before the list is read again.
            using (doc.LockDocument())
            {
                // The names are copied first, so renaming does not change the collection being
                // enumerated.
                foreach (var name in names.ToList())
                {
                    string newName = Replace(name, txtFind.Text, txtReplace.Text, chkSensitive.Checked, false);
                    // Skips names the replacement leaves unchanged, and names it would leave
                    // blank.
                    if (newName != name && newName.Trim() != string.Empty)
                        LayoutManager.Current.RenameLayout(name, newName);
                }
            }
            // Reloads the list so it shows the new names.
            btnGetSnapshot_Click(this, EventArgs.Empty);
        }

        #endregion

        /// <summary>Ends the editing and closes with OK: RenameSSCtrl writes the sheet set.</summary>
        private void repBtn_Click(object sender, EventArgs e)
        {
            // Commits a cell still being edited, so its value reaches the model through
            // CellValueChanged before the dialog closes.
            dgvSheets.EndEdit();
            // With no sheet set chosen, the dialog stays open.
            if (ssCombo.Text == string.Empty) return;
            SSName = ssCombo.Text;
            DialogResult = DialogResult.OK;
            Close();
        }

        private void cancelBtn_Click(object sender, EventArgs e)
        {
            // Closes without setting SSName, so the result is not OK.
            Close();
        }
    }
}

/*
 * Defines a settings type for ElevationEditorSettings and the elevation editor window. Every
 * toolbar button, and the end of a cell edit, goes through Run: Run first asks the engine whether
 * the document is current, then runs the action, then rebinds the grid to the engine's _gridPoints
 * and restores the selected rows. Elevation changes send row indexes and new Z values to
 * SetElevationPoint, then refresh with GetGridPoints(false). Closing the window clears transient
 * graphics, stores the window size in the settings, saves the settings and resets the open flag.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Mitero.Translations;
using BrimeRix.ACADLib;

namespace BrimeRix.Acad.Tools
{
    /// <summary>
    /// Ties DefaultSettings to ElevationEditorSettings. The dialog reads and writes Settings and
    /// calls SaveSettings through it.
    /// </summary>
    public class MySettingsElevationEditor : DefaultSettings<ElevationEditorSettings>
    {
        public MySettingsElevationEditor(string FileName) : base(FileName)
        {
        }
    }

    /// <summary>
    /// The elevation editor's modeless window: the vertices and elevation points of the selected
    /// feature line in a grid (ElevationEditorEngine._gridPoints), whose elevations can be typed,
    /// raised or lowered by a step, interpolated, deleted, or added by picking a station. One window
    /// at a time (_isDialogueOpened).
    /// </summary>
    public class ElevationEditorDialog : Form
    {
        /// <summary>
        /// The constructor sets this and FormClosed clears it. It is static, so it is shared by
        /// every instance and can be read without one.
        /// </summary>
        public static bool _isDialogueOpened;

        private readonly ElevationEditorEngine _engine;
        private readonly MySettingsElevationEditor _settings;

        /// <summary>
        /// Columns come from the bound items. Whole-row selection is what SelectedIndexes reads,
        /// and the code treats a row's index as the index of the point in the engine's lists.
        /// </summary>
        private DataGridView dgvPoints = new DataGridView { Name = "dgvPoints", Dock = DockStyle.Fill, AutoGenerateColumns = true, AllowUserToAddRows = false, AllowUserToDeleteRows = false, SelectionMode = DataGridViewSelectionMode.FullRowSelect };
        private ToolStrip toolStrip = new ToolStrip { Name = "toolStrip", Dock = DockStyle.Top };
        private ToolStripButton btnSelect = new ToolStripButton("Select") { Name = "btnSelect" };
        private ToolStripButton btnPick = new ToolStripButton("Pick vertices") { Name = "btnPick" };
        private ToolStripButton btnAdd = new ToolStripButton("Add point") { Name = "btnAdd" };
        private ToolStripButton btnDelete = new ToolStripButton("Delete") { Name = "btnDelete" };
        private ToolStripButton btnRaise = new ToolStripButton("Raise") { Name = "btnRaise" };
        private ToolStripButton btnLower = new ToolStripButton("Lower") { Name = "btnLower" };
        /// <summary>
        /// Holds the step as text. Shift parses it each time and, when the value is valid, stores
        /// it back in the settings.
        /// </summary>
        private ToolStripTextBox txtStep = new ToolStripTextBox { Name = "txtStep", Width = 60 };
        private ToolStripButton btnInterpolate = new ToolStripButton("Interpolate") { Name = "btnInterpolate" };

        public ElevationEditorDialog(ElevationEditorEngine engine, MySettingsElevationEditor settings)
        {
            _engine = engine;
            _settings = settings;
            _isDialogueOpened = true;
            Text = "Elevation editor";
            Size = new Size(_settings.Settings.DialogWidth, _settings.Settings.DialogHeight);
            StartPosition = FormStartPosition.CenterScreen;
            // ToString and the later TryParse both use the current culture, so the saved step
            // reads back the same way.
            txtStep.Text = _settings.Settings.RaiseLowerValue.ToString();
            toolStrip.Items.AddRange(new ToolStripItem[] { btnSelect, btnPick, btnAdd, btnDelete, new ToolStripSeparator(), btnRaise, btnLower, txtStep, new ToolStripSeparator(), btnInterpolate });
            Controls.Add(dgvPoints);
            // The Fill grid is added before the Top tool strip, so the strip takes the top edge
            // and the grid fills the rest.
            Controls.Add(toolStrip);
            dgvPoints.DataSource = _engine._gridPoints;

            // Select passes true to GetGridPoints. Every other action refreshes with false after
            // changing points.
            btnSelect.Click += (s, e) => Run(() => _engine.GetGridPoints(true));
            // The indexes that GetPolylineVertexes returns become the new row selection. Run then
            // keeps that selection across the rebind.
            btnPick.Click += (s, e) => Run(() => SelectRows(_engine.GetPolylineVertexes(SelectedIndexes())));
            btnAdd.Click += (s, e) => Run(() => { _engine.AddElevationPoint(); _engine.GetGridPoints(false); });
            // The selected indexes are read before the delete. Afterwards Run restores the same
            // row numbers, and SelectRows skips any that now fall past the end.
            btnDelete.Click += (s, e) => Run(() => { _engine.DeleteElevationPoint(SelectedIndexes().ToArray()); _engine.GetGridPoints(false); });
            btnRaise.Click += (s, e) => Run(() => Shift(1));
            btnLower.Click += (s, e) => Run(() => Shift(-1));
            btnInterpolate.Click += (s, e) => Run(() => { _engine.InterpolatePointsFromFirstToLast(SelectedIndexes()); _engine.GetGridPoints(false); });
            dgvPoints.CellEndEdit += DgvPoints_CellEndEdit;
            // Fires on every selection change, including those made by ClearSelection and
            // SelectRows, so the markers follow the grid. It does nothing until an object is
            // loaded.
            dgvPoints.SelectionChanged += (s, e) => { if (_engine.IsObjectSelected && _engine._elevPoints != null) _engine.AddTransientMarker(SelectedIndexes()); };
            FormClosed += ElevationEditorDialog_FormClosed;
            // If the title bar lies on no screen's working area, the window is moved to 100,100.
            Shown += (s, e) => { if (!MiteroNetUtils.IsOnScreen(this)) Location = new Point(100, 100); };
            this.Translate();
        }

        /// <summary>The grid rows selected, as point indexes, in order.</summary>
        public List<int> SelectedIndexes()
        {
            // SelectedRows follows the order in which rows were picked, so the indexes are sorted.
            // The list is empty when no row is selected.
            return dgvPoints.SelectedRows.Cast<DataGridViewRow>().Select(r => r.Index).OrderBy(i => i).ToList();
        }

        /// <summary>
        /// Indexes outside the grid's rows are ignored.
        /// </summary>
        private void SelectRows(List<int> indexes)
        {
            dgvPoints.ClearSelection();
            foreach (var i in indexes)
                if (i >= 0 && i < dgvPoints.Rows.Count) dgvPoints.Rows[i].Selected = true;
        }

        /// <summary>Raises (1) or lowers (-1) the selected points by the step.</summary>
        private void Shift(int direction)
        {
            double step;
            // When parsing fails, nothing is changed and the step is not saved.
            if (!double.TryParse(txtStep.Text, out step))
            {
                MessageBox.Show("Enter a valid number for the step.".Translate());
                return;
            }
            // The valid step is saved even when no row is selected.
            _settings.Settings.RaiseLowerValue = step;
            var indexes = SelectedIndexes();
            if (indexes.Count == 0) return;
            // New values are built from the engine's _elevPoints, not from the grid. For example,
            // Z 12.3 with step 0.5 and direction -1 gives 11.8.
            var elevations = indexes.Select(i => _engine._elevPoints[i].Z + direction * step).ToArray();
            _engine.SetElevationPoint(_engine._currentObjectId, indexes.ToArray(), elevations);
            _engine.GetGridPoints(false);
            SelectRows(indexes);
        }

        private void DgvPoints_CellEndEdit(object sender, DataGridViewCellEventArgs e)
        {
            // The edited row's bound item already holds the typed value. Only its Elevation is
            // sent, whichever column was edited.
            var point = (GridPointModel)dgvPoints.Rows[e.RowIndex].DataBoundItem;
            Run(() =>
            {
                _engine.SetElevationPoint(_engine._currentObjectId, new[] { e.RowIndex }, new[] { point.Elevation });
                _engine.GetGridPoints(false);
            });
        }

        /// <summary>Runs an editor action when the window's document is the current one.</summary>
        private void Run(Action action)
        {
            // When this fails, the action is skipped and the grid is not rebound.
            if (!_engine.CheckCurrentDocument()) return;
            action();
            // GetGridPoints gives the engine a new list each time: the grid takes the one it holds, keeping its selection.
            var selected = SelectedIndexes();
            dgvPoints.DataSource = _engine._gridPoints;
            SelectRows(selected);
        }

        /// <summary>
        /// Transient graphics are cleared first. The size is written into the settings before
        /// SaveSettings, so the saved file holds the last size.
        /// </summary>
        private void ElevationEditorDialog_FormClosed(object sender, FormClosedEventArgs e)
        {
            _engine.ClearTransGraphics();
            _settings.Settings.DialogWidth = Width;
            _settings.Settings.DialogHeight = Height;
            _settings.SaveSettings();
            _isDialogueOpened = false;
        }
    }
}

/*
 * Lets the user edit the north-arrow and layout-name fields of the VPSettingsDefaults passed to
 * the constructor. Load copies those fields into the controls, and the OK handler parses and
 * checks them, writing back to _settings only when every check passes. The insertion point is
 * stored as a combo index and cast to and from NorthInsertionPoint, so the item order in Load must
 * match that enum's numbering. Cancel closes without writing anything. Shown moves the form to a
 * fixed spot if it would open off screen.
 */
using System;
using System.Windows.Forms;
using Mitero.Translations;
using BrimeRix.ACADLib;
using MessageBox = System.Windows.MessageBox;

namespace BrimeRix.Acad.Tools.Tools.LayoutFromPolyline;

public partial class NorthArrowSettingsDialog : Form
{    
    private VPSettingsDefaults _settings;
    public NorthArrowSettingsDialog(VPSettingsDefaults settings)
    {
        InitializeComponent();
        this.Translate(true);
        _settings = settings;
    }

    private void NorthArrowSettingsDialog_Load(object sender, System.EventArgs e)
    {
        textBoxFilePath.Text = _settings.northArrowFileName;
        textBoxLayoutName.Text = _settings.newLayoutName;

        // Clearing first keeps the list at exactly these four items, so index 0 to 3 lines up with
        // the enum cast below and in the OK handler; reordering these lines changes which corner a
        // stored value selects.
        comboBoxInsertionPoint.Items.Clear();
        comboBoxInsertionPoint.Items.Add("Top Right".Translate());
        comboBoxInsertionPoint.Items.Add("Bottom Right".Translate());
        comboBoxInsertionPoint.Items.Add("Bottom Left".Translate());
        comboBoxInsertionPoint.Items.Add("Top Left".Translate());
        // A stored value outside 0 to 3 makes the SelectedIndex setter throw
        // ArgumentOutOfRangeException during Load.
        comboBoxInsertionPoint.SelectedIndex = (int)_settings.northInsertionPoint;

        textBoxOffsetX.Text = _settings.northOffsetX.ToACADString();
        textBoxOffsetY.Text = _settings.northOffsetY.ToACADString(); 
        textBoxScale.Text = _settings.northArrowScale.ToACADString();
        checkBoxDrawArrow.Checked = _settings.drawNorthArrow;
    }

    private void buttonBrowse_Click(object sender, System.EventArgs e)
    {
        using (var openFileDialog = new OpenFileDialog())
        {
            openFileDialog.Filter = "DWG files (*.dwg)|*.dwg|All files (*.*)|*.*";
            openFileDialog.Title = "Select North Arrow Block".Translate();
            openFileDialog.CheckFileExists = true; 

            if (openFileDialog.ShowDialog() == DialogResult.OK)
            {
                textBoxFilePath.Text = openFileDialog.FileName;
            }
        }
    }

    /// <summary>
    /// Rejects blank names, "Model" in any letter case, and names holding any listed character; for
    /// example "Sheet:1" fails on ':' while "Sheet 1" passes.
    /// </summary>
    private bool IsValidLayoutName(string name)
    {
        if (string.IsNullOrWhiteSpace(name))
            return false;

        if (name.Equals("Model", System.StringComparison.OrdinalIgnoreCase))
            return false;

        char[] invalidCharacters = { '<', '>', '/', '\\', '"', ':', ';', '?', '*', '|', '=', ',' };
        if (name.IndexOfAny(invalidCharacters) >= 0)
            return false;

        return true; 
    }

    private void buttonOK_Click(object sender, System.EventArgs e)
    {
        try
        {
            // Checks run in order, and the first failure shows a message, focuses its box and
            // returns with _settings untouched; the offsets accept any parsed double, including
            // negatives.
            if (!double.TryParse(textBoxOffsetX.Text, out double newOffsetX))
            {
                MessageBox.Show("Invalid value for Offset X.".Translate());
                textBoxOffsetX.Focus();
                return;
            }

            if (!double.TryParse(textBoxOffsetY.Text, out double newOffsetY))
            {
                MessageBox.Show("Invalid value for Offset Y.".Translate());
                textBoxOffsetY.Focus();
                return;
            }

            // The scale must parse and be above zero, so "0" or "-1.5" is rejected.
            if (!double.TryParse(textBoxScale.Text, out double newScale) || newScale <= 0)
            {
                MessageBox.Show("Invalid value for scale".Translate());
                textBoxScale.Focus();
                return;
            }

            if (!IsValidLayoutName(textBoxLayoutName.Text))
            {
                MessageBox.Show("Invalid layout name. Layout names cannot be empty, contain invalid characters, or be named 'Model'.".Translate());
                textBoxLayoutName.Focus();
                return;
            }

            // Reached only after all four checks pass; the block path is copied as is and may be
            // empty.
            _settings.northArrowFileName = textBoxFilePath.Text;
            _settings.northInsertionPoint = (NorthInsertionPoint)comboBoxInsertionPoint.SelectedIndex;
            _settings.northOffsetX = newOffsetX;
            _settings.northOffsetY = newOffsetY;
            _settings.northArrowScale = newScale;
            _settings.drawNorthArrow = checkBoxDrawArrow.Checked;
            _settings.newLayoutName = textBoxLayoutName.Text;

            this.DialogResult = DialogResult.OK;
            this.Close();
        }
        catch (System.Exception ex)
        {
            MessageBox.Show("Error applying settings: ".Translate() + ex.Message);
        }
    }

    private void buttonCancel_Click(object sender, System.EventArgs e)
    {
        this.DialogResult = DialogResult.Cancel;
        this.Close();
    }

    private void NorthArrowSettingsDialog_Shown(object sender, EventArgs e)
    {
        // Off-screen forms, for example after a monitor is removed, are placed at (100, 100) so
        // the user can reach them.
        if (!this.IsOnScreen())
        {
            this.Location = new System.Drawing.Point(100, 100);
        }
    }
}

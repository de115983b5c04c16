/*
 * Dialog that collects offset values for _MO, previews them as the user types and runs the final
 * offset on OK. passSettings must be called before the form is shown, because every handler reads
 * _MO. The combo is bound to the list held in _MO's settings, so adding an entry changes that
 * stored list directly. Every way out passes through FormClosing, which clears the preview and
 * hands the list back as settingsToSave, and FormClosed then asks _MO to save it.
 */
using System;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Geometry;
using BrimeRix.Acad.Tools.Properties;
using System.Collections.Generic;
using BrimeRix.ACADLib;
using Mitero.Translations;

namespace BrimeRix.Acad.Tools.Tools.MultipleOffset
{
    public partial class MultipleOffsetForm : Form
    {
        
        public string _offsets;
        public BrimeRix.Acad.Tools.MultipleOffset _MO;
        List<string> _offsetsList = new List<string>();

        public MultipleOffsetForm()
        {
            InitializeComponent();
            this.Translate(true);
            var tooltip = new System.Windows.Forms.ToolTip();
            tooltip.SetToolTip(this.offsetCombo, "Offset values, Example:".Translate() + " 2, 5, 3*2, 2.5");
            tooltip.SetToolTip(this.addBtn, "Save current offset".Translate());
            tooltip.SetToolTip(this.removeBtn, "Remove saved offsets".Translate());
            tooltip.SetToolTip(this.changeSide, "Switch side for offseting.".Translate());
        }

        /// <summary>
        /// Binds the combo to the saved offset list and clears the selection; the TextChanged
        /// handler is attached only afterwards, so the binding itself does not start a preview.
        /// </summary>
        public void passSettings(BrimeRix.Acad.Tools.MultipleOffset MO)
        {
            _MO = MO;
            _offsetsList = _MO._mySettings.Settings.offsets;
            offsetCombo.DataSource = _offsetsList;
            offsetCombo.SelectedIndex = -1;
            offsetCombo.TextChanged += new EventHandler(OffsetCombo_TextChanged);
        }

        private void okBtn_Click(object sender, EventArgs e)
        {
            // Uses the combo's text rather than the selected item, so typed values that were never
            // saved work too.
            _offsets = offsetCombo.Text;
            _MO.ClearTransientGraphics();
            _MO.settingsToSave = _offsetsList;
            _MO.Offset(_offsets, _MO._selected);
            Close();
        }

        private void addBtn_Click(object sender, EventArgs e)
        {
            string offsetText = offsetCombo.Text;
            // Skips empty text and values already in the list; Add appends, so after the rebind
            // the new entry is the last item and gets selected.
            if (offsetText != string.Empty && !_MO._mySettings.Settings.offsets.Contains(offsetText))
            {
                _MO._mySettings.Settings.offsets.Add(offsetText);
                refreshCombo();
                offsetCombo.SelectedIndex = offsetCombo.Items.Count - 1;
            }
        }

        private void removeBtn_Click(object sender, EventArgs e)
        {
            RemoveSettingsForm f = new RemoveSettingsForm();
            f.passSettings(_MO, this);
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(f);
        }

        private void cancelBtn_Click(object sender, EventArgs e)
        {
            _MO.ClearTransientGraphics();
            _MO.settingsToSave = _offsetsList;
            Close();
        }

        public void refreshCombo()
        {
            _offsetsList = _MO._mySettings.Settings.offsets;
            // Clearing DataSource first forces a rebind, because assigning the same list instance
            // again would not refresh the items.
            offsetCombo.DataSource = null;
            offsetCombo.DataSource = _offsetsList;
            
        }

        private void OffsetCombo_TextChanged(object sender, EventArgs e)
        {
            
            _offsets = offsetCombo.Text;
            // Empty or single-space text clears the preview; any other text redraws it through
            // Offset called with true as third argument.
            if (offsetCombo.Text == "" || offsetCombo.Text == " ")
            {
                _MO.ClearTransientGraphics();
            }

            if(_offsets != string.Empty && _offsets != " ")
            {
                _MO.Offset(_offsets, _MO._selected, true);
            }
        }

 

        /// <summary>
        /// Runs for every close, including after OK and Cancel, which already did the same two
        /// steps.
        /// </summary>
        private void MultipleOffsetForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            _MO.ClearTransientGraphics();
            _MO.settingsToSave = _offsetsList;
        }

        private void changeSide_Click(object sender, EventArgs e)
        {
            _MO.ChangeSide(_offsets);
        }

        private void MultipleOffsetForm_FormClosed(object sender, FormClosedEventArgs e)
        {
            _MO.SaveNewSettings();
        }

        private void MultipleOffsetForm_Load(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Moves the dialog to (100, 100) when MiteroNetUtils reports it is not on screen.
        /// </summary>
        private void MultipleOffsetForm_Shown(object sender, EventArgs e)
        {
            if (!MiteroNetUtils.IsOnScreen(this))
            {
                this.Location = new System.Drawing.Point(100, 100);
            }
        }
    }
}

using Mitero.Translations;
using BrimeRix.ACADLib;
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace BrimeRix.Acad.Tools.Tools.MultipleOffset
{
    public partial class RemoveSettingsForm : Form
    {
        /// <summary>
        /// The MultipleOffset class object
        /// </summary>
        BrimeRix.Acad.Tools.MultipleOffset _MO;

        /// <summary>
        /// Database of settings for multiple offset
        /// </summary>
        List<string> _offsets;

        MultipleOffsetForm _dialog;
        public RemoveSettingsForm()
        {
            InitializeComponent();
            this.Translate();
        }

        /// <summary>
        /// Must be called before the form is shown. OK and the list both rely on the references
        /// stored here, and removals change the same offsets list held in the settings.
        /// </summary>
        public void passSettings(BrimeRix.Acad.Tools.MultipleOffset MO, MultipleOffsetForm dialog)
        {
            // Access to the MO class
            this._MO = MO;
            this._dialog = dialog;
            // Get Offsets from MO object
            this._offsets = this._MO._mySettings.Settings.offsets;

            // Fill the list
            settingsCLB.Items.Clear();
            // Binds the list box directly to the settings list, so each entry shows as its own
            // string.
            settingsCLB.DataSource = _offsets;
        }

        /// <summary>
        /// Close the form because all is done
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void cancelBtn_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        #region GENERATED CODE

        private void settingsGV_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            // Do nothing
        }

        #endregion

        /// <summary>
        /// Remove the checked settings from the offsets
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void okBtn_Click(object sender, EventArgs e)
        {
            // Loop throughout check box
            foreach (string cb in settingsCLB.CheckedItems)
            {
                // Remove the checked items from offsets
                this._MO._mySettings.Settings.offsets.Remove(cb);
            }

            // The parent dialog's combo lists the same offsets and goes stale unless refreshed
            // after removal.
            _dialog.refreshCombo();
            this.Close();
        }

        private void RemoveSettingsForm_Load(object sender, EventArgs e)
        {
        }

        private void RemoveSettingsForm_Shown(object sender, EventArgs e)
        {
            // Try find initial location
            if (!MiteroNetUtils.IsOnScreen(this))
            {
                // Falls back to a fixed spot when the form would open off every screen.
                Location = new System.Drawing.Point(100, 100);
            }
        }
    }
}

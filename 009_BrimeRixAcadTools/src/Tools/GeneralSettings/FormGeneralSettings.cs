/*
 * A settings dialog that copies the static GeneralSettings values into three check boxes on load
 * and, on Ok, writes them back, adds or removes the feature-line overrule to match the
 * extended-polyline choice, and saves to disk. The Cancel button carries DialogResult.Cancel, so
 * it closes the dialog without changing any setting.
 */
using System;
using System.Windows;
using Mitero.Translations;
using BrimeRix.ACADLib;
using static BrimeRix.Acad.Tools.ElevationEditorEngine;

namespace BrimeRix.Acad.Tools.Tools.GeneralSettings
{
    public partial class FormGeneralSettings : System.Windows.Forms.Form
    {
        public FormGeneralSettings()
        {
            InitializeComponent();
            this.Translate();
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            GeneralSettings.EnableExtendedPolylines = this.chkEnableXPline.Checked;
            if (GeneralSettings.EnableExtendedPolylines)
            {
                mitero_featureline_add_overrule();
            }
            else
            {
                mitero_featureline_remove_overrule();
            }

            // Compared before the assignment below, so the restart notice appears only when the
            // contextual-menu choice actually changes.
            if(GeneralSettings.ShowContextualMenus != chkContMenus.Checked)
            {
                MessageBox.Show("You need to restart AutoCAD to apply changes.".Translate());
            }

            GeneralSettings.ShowContextualMenus = this.chkContMenus.Checked;
            GeneralSettings.DisableDynamicUpdates = this.checkBoxDisableUpdates.Checked;
            GeneralSettings.SaveSettings();
            // Setting this closes the dialog when it was opened with ShowDialog.
            this.DialogResult = System.Windows.Forms.DialogResult.OK;
        }

        private void FormGeneralSettings_Load(object sender, EventArgs e)
        {
            this.chkContMenus.Checked = GeneralSettings.ShowContextualMenus;
            this.chkEnableXPline.Checked = GeneralSettings.EnableExtendedPolylines;
            this.checkBoxDisableUpdates.Checked = GeneralSettings.DisableDynamicUpdates;
        }

        private void FormGeneralSettings_Shown(object sender, EventArgs e)
        {
            // Moves the dialog to a fixed spot when IsOnScreen reports it is not visible.
            if (MiteroNetUtils.IsOnScreen(this) == false)
            {
                this.Location = new System.Drawing.Point(100, 100);
            }
        }
    }
}

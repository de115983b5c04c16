/*
 * Shows the grouped totals held by a TotalLength object in a read-only grid. Below the grid it
 * shows the overall count and the rounded overall length, and it copies that length to the
 * clipboard on request.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using BrimeRix.ACADLib;
using BrimeRix.Acad.Tools.Properties;
using Mitero.Translations;

namespace BrimeRix.Acad.Tools
{
    public partial class TotalLengthForm : Form
    {
        private readonly TotalLength _control;

        public TotalLengthForm(TotalLength controller)
        {
            InitializeComponent();
            this.Translate(true);
            _control = controller;
        }

        private void TotalLengthForm_Load(object sender, EventArgs e)
        {
            txtTotalCount.BorderStyle = BorderStyle.None;
            txtTotalLength.BorderStyle = BorderStyle.None;

            dgvTotals.DataSource = null;
            // Clearing the source first makes the grid rebuild its columns from the list. The
            // generated columns are named after the TotalLengthModel properties, and the switch
            // below relies on those names.
            dgvTotals.DataSource = _control.totalLengthList;

            foreach (DataGridViewColumn column in dgvTotals.Columns)
            {
                column.ReadOnly = true;
                column.Visible = true;
                column.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells;
                switch (column.Name)
                {
                    case "TotalCount":
                        column.DefaultCellStyle.NullValue = "0";
                        break;
                    case "TotalLength":
                        column.DefaultCellStyle.NullValue = "0";
                        // Precision 3 gives the format "F3", so 12.5 shows as "12.500".
                        column.DefaultCellStyle.Format = "F" + _control.GetPrecision();
                        column.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
                        break;
                }
            }

            txtTotalCount.Text = _control.totalLengthList.Sum(item => item.TotalCount).ToString();
            // The group totals are already rounded, but their sum is rounded again to the same
            // precision before it is formatted.
            txtTotalLength.Text =
                _control.Rounding(_control.totalLengthList.Sum(item => item.TotalLength))
                        .ToString("F" + _control.GetPrecision());
        }

        private void btnCopyTotalLength_Click(object sender, EventArgs e)
        {
            Clipboard.SetText(txtTotalLength.Text);
            _control.Spit("Total length copied to clipboard.\n".Translate());
            // The button stays disabled for the rest of the dialog's life. DoEvents lets the
            // change repaint at once.
            btnCopyTotalLength.Enabled = false;
            Application.DoEvents();
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            Close();
        }

        private void TotalLengthForm_Shown(object sender, EventArgs e)
        {
            // Moves the dialog to a fixed position when IsOnScreen reports that it is not on
            // screen.
            if (!MiteroNetUtils.IsOnScreen(this)) this.Location = new System.Drawing.Point(100, 100);
        }
    }
}

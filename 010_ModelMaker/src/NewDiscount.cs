/*
 * Dialog that collects a name and a period basis. On Add it builds a DiscountDescription for the
 * given project, then hides itself so the caller can read DiscountDesired and DialogResult.
 */
using System;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using FenbeRo;

namespace ModelMaker
{
    partial class NewDiscount
    {
        private IProject _diag;
        private DiscountDescription _discountDescription = null;

        public NewDiscount(IProject diag)
        {
            InitializeComponent();
            _diag = diag;
            // Renamed after InitializeComponent so the buttons' Name values drop the leading
            // underscore.
            _btnCancel.Name = "btnCancel";
            _btnAddFlag.Name = "btnAddFlag";
        }

        internal DiscountDescription DiscountDesired
        {
            // Null until Add passes validation.
            get { return _discountDescription; }
        }

        private void btnAddFlag_Click(object sender, EventArgs e)
        {
            if (inputsValid())
            {
                // Starts at the enum default; each checked radio button overrides it, and End
                // period starts checked.
                PeriodBasis lPeriodBasis = default(PeriodBasis);
                if (rdoEndPeriod.Checked)
                    lPeriodBasis = PeriodBasis.BasisEnd;
                if (rdoStartPeriod.Checked)
                    lPeriodBasis = PeriodBasis.BasisStart;
                if (rdoMidPeriod.Checked)
                    lPeriodBasis = PeriodBasis.BasisMid;

                // Built with the entered name, the current time, zero and the chosen basis.
                _discountDescription = new DiscountDescription(txtName.Text, DateAndTime.Now, 0, lPeriodBasis, _diag);
                DialogResult = System.Windows.Forms.DialogResult.OK;
                this.Hide();
            }
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.Hide();
        }

        private bool inputsValid()
        {
            // Only the name is checked; an empty name shows an alert and keeps the dialog open.
            if (string.IsNullOrEmpty(txtName.Text))
            {
                Messaging.ShowAlert("You must enter a name for the discount rate.");
                return false;
            }

            return true;
        }
    }
}

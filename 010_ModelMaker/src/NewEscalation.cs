/*
 * Collects a name, an escalation frequency and how the index period is handled, then builds an
 * EscalationDescription from them when Add is pressed. The rate starts at zero, the base date is
 * now and the first escalation is one day later. The caller reads EscalationDesired after the form
 * hides.
 */
#pragma warning disable CS0108
using FenbeRo;
using System.Windows.Forms;

using Microsoft.VisualBasic;

namespace ModelMaker
{
[Microsoft.VisualBasic.CompilerServices.DesignerGenerated]
sealed partial class NewEscalation :
	global::System.Windows.Forms.Form
{

	private EscalationDescription _escalationDescription;
	private IProject _diag;
	public NewEscalation(IProject diag)
	{
		InitializeComponent();
		_diag = diag;
		_btnCancel.Name = "btnCancel";
		_btnAddFlag.Name = "btnAddFlag";
	}

	public EscalationDescription EscalationDesired
	{
		get
		{
			return _escalationDescription;
		}
	}

	private void btnAddFlag_Click(object sender, System.EventArgs e)
	{
		if (inputsValid())
		{

			// The description is created only after validation passes, so EscalationDesired stays
			// null if the user cancels without a successful Add.
			_escalationDescription = new EscalationDescription(txtName.Text, _diag);
			EscalationDescription esD = _escalationDescription;
			esD.EscalationRate = 0d;
			esD.BaseDate = DateAndTime.Now;
			esD.FirstEscalationDate = DateAndTime.DateAdd(DateInterval.Day, 1d, DateAndTime.Now);
			// The radio buttons in a group exclude each other, so at most one of these branches
			// sets the frequency. "Smooth" leaves it null.
			if (rdoMonth.Checked)
				esD.EscalationFrequency = timeStep.Month;
			if (rdoQuarters.Checked)
				esD.EscalationFrequency = timeStep.Quarter;
			if (rdoSemiAnnual.Checked)
				esD.EscalationFrequency = timeStep.SemiAnnual;
			if (rdoYear.Checked)
				esD.EscalationFrequency = timeStep.Year;
			if (rdoSmooth.Checked)
				esD.EscalationFrequency = null;
			if (rdoMidPeriod.Checked)
			{
				esD.AllowMidPeriod = true;
				esD.AllowStartPeriod = false;
			}
			if (rdoStartPeriod.Checked)
			{
				esD.AllowMidPeriod = false;
				esD.AllowStartPeriod = true;
			}
			// "Allow either" turns on both mid-period and start-period.
			if (rdoSwitchPeriod.Checked)
			{
				esD.AllowMidPeriod = true;
				esD.AllowStartPeriod = true;
			}
			DialogResult = System.Windows.Forms.DialogResult.OK;
			this.Hide();
		}

	}

	private void btnCancel_Click(object sender, System.EventArgs e)
	{
		DialogResult = System.Windows.Forms.DialogResult.Cancel;
		this.Hide();
	}

	private bool inputsValid()
	{
		// Only an empty name is rejected, so a name made only of spaces is accepted.
		if (global::System.String.IsNullOrEmpty(txtName.Text))
		{
			Messaging.ShowAlert("You must enter a name for the escalation.");
			return false;
		}
		return true;
	}
}
}

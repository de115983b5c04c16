/*
 * Edits the margins and page-centering settings of one printable object. SetPrintableObject stores
 * the object and refreshes the controls. InitializeControlValuesFromSmart then loads the six
 * margins and two centering flags from the object's page setup, or fixed defaults when there is
 * none, converting points into the saved display scale. Going the other way,
 * InitializeSmartValueFromControl writes back only the setting that belongs to the control that
 * changed. The Print and Print Preview buttons hand the current object to the base Print method.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

partial class PanelPageSetupMargins : PanelSmart
{
	/// <summary>
	/// Designer entry point: it chains to the internal constructor with a null host.
	/// </summary>
	public PanelPageSetupMargins() : this(null)
	{
	}

	internal PanelPageSetupMargins(SmartHost smartHost) : base(smartHost)
	{
		InitializeComponent();
		// The named wrappers below are built after InitializeComponent because they wrap the
		// NumericUpDown instances that the designer code creates.
		AdjustOtherControlSizes();

		// Named NumericUpDown controls on [TableLayoutPaneMargins] 
		m_namedTopMargin = CreateNamedNumericUpDown(m_numericUpDownTopMargin, SizeScale.Default, 0, 0);
		m_namedLeftMargin = CreateNamedNumericUpDown(m_numericUpDownLeftMargin, SizeScale.Default, 0, 0);
		m_namedHeaderMargin = CreateNamedNumericUpDown(m_numericUpDownHeaderMargin, SizeScale.Default, 0, 0);
		m_namedBottomMargin = CreateNamedNumericUpDown(m_numericUpDownBottomMargin, SizeScale.Default, 0, 0);
		m_namedRightMargin = CreateNamedNumericUpDown(m_numericUpDownRightMargin, SizeScale.Default, 0, 0);
		m_namedFooterMargin = CreateNamedNumericUpDown(m_numericUpDownFooterMargin, SizeScale.Default, 0, 0);
	}

	internal override void EnableControls()
	{
		base.EnableControls();

		// The &= keeps any disable the base class already applied, and also turns the whole panel
		// off while no printable object is set.
		this.Enabled &= IsPageSetupAvailable();

		// Disable 'Center on page' for Chart.
		m_tableLayoutPanelCenterOnPage.Enabled = this.Enabled && !(m_printableObject is SpreadsheetGear.Charts.IChart);
	}

	internal void SetPrintableObject(SpreadsheetGear.IPrintable printableObject)
	{
		m_printableObject = printableObject;
		// The object is stored before the refresh so that the reload reads margins from the new
		// object rather than the previous one.
		base.RefreshControls();
	}

	internal override void InitializeControlValuesFromSmart()
	{
		double topMargin;
		double leftMargin;
		double headerMargin;
		double bottomMargin;
		double rightMargin;
		double footerMargin;
		bool centerHorizontally;
		bool centerVertically;

		if (IsPageSetupAvailable())
		{
			topMargin = GetPageSetup().TopMargin;
			leftMargin = GetPageSetup().LeftMargin;
			headerMargin = GetPageSetup().HeaderMargin;
			bottomMargin = GetPageSetup().BottomMargin;
			rightMargin = GetPageSetup().RightMargin;
			footerMargin = GetPageSetup().FooterMargin;
			centerHorizontally = GetPageSetup().CenterHorizontally;
			centerVertically = GetPageSetup().CenterVertically;
		}
		else
		{
			// These fallbacks are in points and are shown only while no object is set. For
			// example, 54.0 points is 0.75 inch at 72 points per inch.
			topMargin = 54.0;
			leftMargin = 50.4;
			headerMargin = 21.6;
			bottomMargin = 54.0;
			rightMargin = 50.4;
			footerMargin = 21.6;
			centerHorizontally = false;
			centerVertically = false;
		}

		// Stored margins are in points, so each one is converted to the saved scale before
		// display. InitializeSmartValueFromControl applies the reverse conversion with ToPoints.
		m_namedTopMargin.SetValue(SizeConverter.FromPoints(GetSavedScale(), topMargin));
		m_namedLeftMargin.SetValue(SizeConverter.FromPoints(GetSavedScale(), leftMargin));
		m_namedHeaderMargin.SetValue(SizeConverter.FromPoints(GetSavedScale(), headerMargin));
		m_namedBottomMargin.SetValue(SizeConverter.FromPoints(GetSavedScale(), bottomMargin));
		m_namedRightMargin.SetValue(SizeConverter.FromPoints(GetSavedScale(), rightMargin));
		m_namedFooterMargin.SetValue(SizeConverter.FromPoints(GetSavedScale(), footerMargin));
		m_checkBoxCenterHorizontal.Checked = centerHorizontally;
		m_checkBoxCenterVertical.Checked = centerVertically;
	}

	internal override void InitializeSmartValueFromControl(object sender)
	{
		// Nothing is written while no object is set. A sender that matches none of these controls
		// is ignored, and only the single matching setting is updated.
		if (IsPageSetupAvailable())
		{
			if (sender == m_numericUpDownTopMargin)
				GetPageSetup().TopMargin = SizeConverter.ToPoints(GetSavedScale(), m_namedTopMargin.GetValue());
			else if (sender == m_numericUpDownLeftMargin)
				GetPageSetup().LeftMargin = SizeConverter.ToPoints(GetSavedScale(), m_namedLeftMargin.GetValue());
			else if (sender == m_numericUpDownHeaderMargin)
				GetPageSetup().HeaderMargin = SizeConverter.ToPoints(GetSavedScale(), m_namedHeaderMargin.GetValue());
			else if (sender == m_numericUpDownBottomMargin)
				GetPageSetup().BottomMargin = SizeConverter.ToPoints(GetSavedScale(), m_namedBottomMargin.GetValue());
			else if (sender == m_numericUpDownRightMargin)
				GetPageSetup().RightMargin = SizeConverter.ToPoints(GetSavedScale(), m_namedRightMargin.GetValue());
			else if (sender == m_numericUpDownFooterMargin)
				GetPageSetup().FooterMargin = SizeConverter.ToPoints(GetSavedScale(), m_namedFooterMargin.GetValue());
			else if (sender == m_checkBoxCenterHorizontal)
				GetPageSetup().CenterHorizontally = m_checkBoxCenterHorizontal.Checked;
			else if (sender == m_checkBoxCenterVertical)
				GetPageSetup().CenterVertically = m_checkBoxCenterVertical.Checked;
		}
	}

	internal override string GetHelpTextLabel()
	{
		return "Select or enter page setup options";
	}

	private bool IsPageSetupAvailable()
	{
		// Availability depends only on whether an object has been set, so a chart counts as
		// available too.
		return m_printableObject != null;
	}

	private SpreadsheetGear.IPageSetup GetPageSetup()
	{
		// The page setup is looked up again on every call instead of being cached, so it always
		// follows the object currently stored.
		return SizeConverter.GetPageSetup(m_printableObject);
	}

	private void HandleCheckBoxCheckedChanged(object sender, EventArgs e)
	{
		// Both centering check boxes route their changes through the shared base handler with
		// themselves as the sender.
		base.HandleControlValueChanged(sender);
	}

	private void HandlePrintClick(object sender, EventArgs e)
	{
		Print(m_printableObject, false, true);
	}

	private void HandlePrintPreviewClick(object sender, EventArgs e)
	{
		Print(m_printableObject, true, false);
	}

	/// <summary>
	/// Empty on purpose: this panel needs no extra sizing beyond its designer layout.
	/// </summary>
	protected override void AdjustOtherControlSizes()
	{
	}
}

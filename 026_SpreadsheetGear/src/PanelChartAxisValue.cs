/*
 * Builds and drives a Windows Forms property panel for a chart's value axis. It covers display
 * options (show axis, gridlines, reverse order, tick marks, tick label position), the scale
 * (minimum, maximum, major and minor unit, logarithmic base) and where the axis crosses.
 * Initialize stores the axis and asks the base class to refresh; UpdateFromPanel copies axis
 * properties into the controls, and UpdateEnabled switches controls on or off from the
 * FormatChangedInputElements flags that AxisControlHelp reports for the axis. Control events reach
 * OnSender, which sorts the sender into a group and passes one chart command to base.OnSender.
 * MakeUI must run before the NumInputer wrappers are made, because they wrap text boxes that
 * MakeUI creates.
 */
#pragma warning disable CS1591
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using SpreadsheetGear;
using SpreadsheetGear.Commands;
using SpreadsheetGear.Charts;

/// <summary>
/// Panel for one value axis at a time. All state that matters between calls lives in m_axis and in
/// the six NumInputer wrappers; every other field is a control built by MakeUI. Most of the logic
/// turns on the identity of the sending control: OnFormatChanged and OnSender both compare sender
/// against specific fields to decide what to do.
/// </summary>
internal class PanelChartAxisValue : PanelChartAxis
{
	/// <summary>
	/// Axis being edited. It is null until Initialize is called, and GetEnabled reports the panel
	/// as disabled while it stays null. Frame, ActiveChart and GetIsXValueAxis all read it through
	/// a cast to AxisAdapter.
	/// </summary>
	private IAxis m_axis;
	/// <summary>
	/// Wraps textBoxMin. OnSender calls ParseInput on it and then reads Number to get the minimum
	/// to send, and UpdateFromPanel sets its Text from the axis.
	/// </summary>
	private NumInputer numInputerMinimum;
	private NumInputer numInputerMaximum;
	/// <summary>
	/// Major and minor unit inputs start with NumericFormat.Positive. OnFormatChanged changes their
	/// format and lower bound when the Logarithmic box is ticked.
	/// </summary>
	private NumInputer numInputerMajor;
	private NumInputer numInputerMinor;
	/// <summary>
	/// Wraps textBoxLogBase. Its Number is both the base sent with a scale type change and, on a
	/// log scale, the lower bound that OnFormatChanged gives the major and minor unit inputs.
	/// </summary>
	private NumInputer numInputerLogarithmic;
	/// <summary>
	/// Wraps textBoxCrosses. Its Number is always sent as crossesAt, whichever crossing radio
	/// button is checked.
	/// </summary>
	private NumInputer numInputerCrossesAt;

	/// <summary>
	/// Container released by Dispose when it is not null. MakeUI does not assign it.
	/// </summary>
	private System.ComponentModel.IContainer components;
	private TableLayoutPanel tableLayoutPanelMain;
	private LabelSeparatorControl lineLabelDisplayOptions;
	private TableLayoutPanel tableLayoutPanelDisplayOptions;
	private TableLayoutPanel tableLayoutPanelOptions;
	private AxisCheckBox checkBoxHasAxis;
	private AxisCheckBox checkBoxHasMajorGridlines;
	private AxisCheckBox checkBoxHasMinorGridlines;
	private AxisCheckBox checkBoxReversed;
	private LabelSeparatorControl lineLabelScale;
	private ComboBox comboBoxMajorTickMark;
	private ComboBox comboBoxTickLabelPosition;
	private ComboBox comboBoxMinorTickMark;
	private Label labelTickLabelPosition;
	private Label labelMajorTickMark;
	private Label labelMinorTickMark;
	private TableLayoutPanel tableLayoutPanelScale;
	private Label labelMin;
	private Label labelMax;
	private Label labelMajor;
	private Label labelMinor;
	private AxisCheckBox checkBoxLogarithmic;
	private AxisRadioButton radioButtonMinAuto;
	private AxisRadioButton radioButtonMinManual;
	private AxisRadioButton radioButtonMaxAuto;
	private AxisRadioButton radioButtonMaxManual;
	private AxisRadioButton radioButtonMajorAuto;
	private AxisRadioButton radioButtonMajorManual;
	private AxisRadioButton radioButtonMinorAuto;
	private TextBox textBoxMin;
	private TextBox textBoxMax;
	private TextBox textBoxMajor;
	private TextBox textBoxMinor;
	private TableLayoutPanel tableLayoutPanelCrosses;
	private AxisRadioButton radioButtonCrossesAuto;
	private AxisRadioButton radioButtonCrossesMin;
	private AxisRadioButton radioButtonCrossesMax;
	private AxisRadioButton radioButtonCrossesCustom;
	private TextBox textBoxCrosses;
	private LabelSeparatorControl lineLabelCrosses;
	private TableLayoutPanel tableLayoutPanelMin;
	private TableLayoutPanel tableLayoutPanelMax;
	private TableLayoutPanel tableLayoutPanelMajor;
	private TableLayoutPanel tableLayoutPanelMinor;
	private TableLayoutPanel tableLayoutPanelTickLabels;
	private TableLayoutPanel tableLayoutPanelLogarithmic;
	private AxisRadioButton radioButtonMinorManual;
	private Label labelLogBase;
	private TextBox textBoxLogBase;

	/// <summary>
	/// Chains to the window constructor with a null window, so the panel can be created without
	/// arguments.
	/// </summary>
	public PanelChartAxisValue() : this(null)
	{
	}

	/// <summary>
	/// Order matters. MakeUI creates the controls, UpdateFromResource (on the base) runs against
	/// them, and only then are the text boxes wrapped in NumInputer objects. Calling MakeNumInputer
	/// before MakeUI would pass null text boxes.
	/// </summary>
	internal PanelChartAxisValue(Window window) : base(window)
	{
		MakeUI();
		UpdateFromResource();
           // The last two arguments are 0 and 0 for the scale and crossing inputs, and 2 and 1000
           // for the log base. Only the log base gets a non-zero pair here. The unit inputs get
           // their bounds from OnFormatChanged when the scale is logarithmic.
           numInputerMinimum = MakeNumInputer(this.textBoxMin, NumericFormat.General, 0, 0);
		numInputerMaximum = MakeNumInputer(this.textBoxMax, NumericFormat.General, 0, 0);
		numInputerMajor = MakeNumInputer(this.textBoxMajor, NumericFormat.Positive, 0, 0);
		numInputerMinor = MakeNumInputer(this.textBoxMinor, NumericFormat.Positive, 0, 0);
		numInputerLogarithmic = MakeNumInputer(this.textBoxLogBase, NumericFormat.Number, 2, 1000);
		numInputerCrossesAt = MakeNumInputer(this.textBoxCrosses, NumericFormat.General, 0, 0);
	}

	/// <summary>
	/// Callback that lets the panel change the format and bounds a NumInputer applies, based on
	/// which text box is asking and whether the Logarithmic box is currently ticked. It starts from
	/// the values in args and writes all three back. A sender that matches none of the branches,
	/// such as the log base box, gets its own values back unchanged, so the 2 and 1000 set in the
	/// constructor stay in force.
	/// </summary>
	internal override void OnFormatChanged(object sender, NumInputer.FormatArgs args)
	{
		NumericFormat format = args.NumericFormat;
		double minimum = args.Minimum;
		double maximum = args.Maximum;
		// Read from the check box rather than the axis, so the formats follow what the user has
		// just ticked even before a command has changed the axis.
		bool log = this.checkBoxLogarithmic.Checked;
		// Minimum, maximum and crossing point share one rule. On a log scale they must be
		// positive, because a logarithm of zero or a negative number is undefined. On a linear
		// scale any number in General format is accepted. The bounds in args are kept as they
		// arrived.
		if (sender == this.textBoxMin || sender == this.textBoxMax || sender == this.textBoxCrosses)
		{
			if (log)
				format = NumericFormat.Positive;
			else
				format = NumericFormat.General;
		}
		else if (sender == this.textBoxMajor || sender == this.textBoxMinor)
		{
			if (log)
			{
				format = NumericFormat.Decimal;
				// Reads the base input's last parsed Number, not the text currently typed in the
				// box, so an unparsed base edit does not affect the unit bounds yet.
				minimum = this.numInputerLogarithmic.Number;
			}
			else
			{
				format = NumericFormat.Positive;
				minimum = 0;
			}
		}
		// All three values are written back even when unchanged, so the caller sees a consistent
		// set whatever branch ran.
		args.NumericFormat = format;
		args.Minimum = minimum;
		args.Maximum = maximum;
	}

	// PanelPublic overrides

	internal override void UpdateUI()
	{
		// The panel's Enabled is true only when an axis has been set. Disabling the panel also
		// disables every child control, including the display check boxes and tick mark combos
		// that UpdateEnabled never touches.
		this.Enabled = GetEnabled();
		// Refines the enabled state control by control after the panel-wide switch above.
		UpdateEnabled();
	}

	// PanelChartAxisValue members

	internal void Initialize(IAxis axis)
	{
		// Stores the axis before asking the base class to refresh, so anything the refresh calls
		// into (Axis, Frame, ActiveChart) sees the new axis.
		m_axis = axis;
		base.UpdatePanel();
	}


	// PanelChart overrides

	internal override void UpdateFromPanel()
	{
		// Bit flags saying which optional groups this kind of axis supports. Groups whose flag is
		// clear are not written here, so their controls keep whatever they last showed.
		// UpdateEnabled uses the same flags to decide what is enabled.
		FormatChangedInputElements fce = AxisControlHelp.GetChangedInputElements(this.Axis);

		// Display options
		this.checkBoxHasAxis.Checked = this.Frame.HasAxis();
		this.checkBoxHasMajorGridlines.Checked = this.Axis.HasMajorGridlines;
		this.checkBoxHasMinorGridlines.Checked = this.Axis.HasMinorGridlines;
		// The combo index is the enum value cast to int. This only holds while the item order in
		// MakeUI (None, Inside, Outside, Cross) matches the TickMark numbering; OnSender casts the
		// index back the same way.
		this.comboBoxMajorTickMark.SelectedIndex = (int)this.Axis.MajorTickMark;
		this.comboBoxMinorTickMark.SelectedIndex = (int)this.Axis.MinorTickMark;
		if ((fce & FormatChangedInputElements.ReversePlotOrder) != 0)
			this.checkBoxReversed.Checked = this.Axis.ReversePlotOrder;
		if ((fce & FormatChangedInputElements.TickLabelPosition) != 0)
			this.comboBoxTickLabelPosition.SelectedIndex = (int)this.Axis.TickLabelPosition;
		// Scale
		if ((fce & FormatChangedInputElements.ScaleMinimumMaximum) != 0)
		{
			// Each call writes the value into the inputer's Text and checks either the Auto or the
			// Manual radio button from the axis's IsAuto flag.
			UpdateFromPanel(radioButtonMinAuto, radioButtonMinManual, numInputerMinimum, this.Axis.MinimumScale, this.Axis.MinimumScaleIsAuto);
			UpdateFromPanel(radioButtonMaxAuto, radioButtonMaxManual, this.numInputerMaximum, this.Axis.MaximumScale, this.Axis.MaximumScaleIsAuto);
		}
		if ((fce & FormatChangedInputElements.MajorMinorUnit) != 0)
		{
			UpdateFromPanel(this.radioButtonMajorAuto, this.radioButtonMajorManual, this.numInputerMajor, this.Axis.MajorUnit, this.Axis.MajorUnitIsAuto);
			UpdateFromPanel(this.radioButtonMinorAuto, this.radioButtonMinorManual, this.numInputerMinor, this.Axis.MinorUnit, this.Axis.MinorUnitIsAuto);
		}
		if ((fce & FormatChangedInputElements.ScaleType) != 0)
		{
			// When the axis is linear, 10 is shown as the base instead of the axis's LogBase. That
			// way the box holds a usable base if the user then ticks Logarithmic, and OnSender
			// sends 10 with the scale type.
			bool isLogarithmic = this.Axis.ScaleType == ScaleType.Logarithmic;
			double base_ = isLogarithmic ? this.Axis.LogBase : 10.0;
			this.checkBoxLogarithmic.Checked = isLogarithmic;
			// The base is written with double.ToString, which uses the current culture; the
			// NumInputer then parses that text when UpdateFromPanel runs below.
			this.numInputerLogarithmic.Text = base_.ToString();
		}
		// The crossing section is filled only when the axis group reports an X value axis, which
		// is the same condition UpdateEnabled uses to enable it. For other axes these controls
		// keep their previous contents.
		if (this.GetIsXValueAxis())
		{
			this.numInputerCrossesAt.Text = this.Axis.CrossesAt.ToString();
			// A Crosses value not matched by any case leaves every crossing radio button as it
			// was.
			switch (this.Axis.Crosses)
			{
				case AxisCrosses.Automatic: this.radioButtonCrossesAuto.Checked = true; break;
				case AxisCrosses.Minimum: this.radioButtonCrossesMin.Checked = true; break;
				case AxisCrosses.Maximum: this.radioButtonCrossesMax.Checked = true; break;
				case AxisCrosses.Custom: this.radioButtonCrossesCustom.Checked = true; break;
			}
		}
		// Runs after every Text assignment above, so each inputer refreshes from the text it was
		// just given. Inputers whose group was skipped refresh from their existing text.
		this.numInputerMinimum.UpdateFromPanel();
		this.numInputerMaximum.UpdateFromPanel();
		this.numInputerMajor.UpdateFromPanel();
		this.numInputerMinor.UpdateFromPanel();
		this.numInputerLogarithmic.UpdateFromPanel();
		this.numInputerCrossesAt.UpdateFromPanel();
	}

	/// <summary>
	/// Receives the control that changed and turns it into one chart command. Each flag is a plain
	/// identity test against a field. Because the three branches below are an if / else if chain,
	/// at most one command is built per call. A sender outside every group produces no command at
	/// all.
	/// </summary>
	internal override void OnSender(Object sender)
	{
		bool isHasAxis = (sender == this.checkBoxHasAxis);
		bool isHasMajorGridlines = (sender == this.checkBoxHasMajorGridlines);
		bool isHasMinorGridlines = (sender == this.checkBoxHasMinorGridlines);
		bool isReversed = (sender == this.checkBoxReversed);
		bool isComboBoxMajor = (sender == this.comboBoxMajorTickMark);
		bool isComboBoxMinor = (sender == this.comboBoxMinorTickMark);
		bool isTickLabelPosition = (sender == this.comboBoxTickLabelPosition);
		// A scale row can be touched through either of its radio buttons or its text box. Any of
		// the three sends the row's current number together with its Auto state.
		bool isMin = (sender == this.radioButtonMinAuto || sender == this.radioButtonMinManual || sender == this.textBoxMin);
		bool isMax = (sender == this.radioButtonMaxAuto || sender == this.radioButtonMaxManual || sender == this.textBoxMax);
		bool isMajor = (sender == this.radioButtonMajorAuto || sender == this.radioButtonMajorManual || sender == this.textBoxMajor);
		bool isMinor = (sender == this.radioButtonMinorAuto || sender == this.radioButtonMinorManual || sender == this.textBoxMinor);
		// Ticking Logarithmic and editing the base both fall into the same case, because the scale
		// type and the base are sent together.
		bool isLog = (sender == this.checkBoxLogarithmic || sender == this.textBoxLogBase);
		bool isCrosses = (
			sender == this.radioButtonCrossesAuto ||
			sender == this.radioButtonCrossesMin || 
			sender == this.radioButtonCrossesMax || 
			sender == this.radioButtonCrossesCustom || sender == this.textBoxCrosses);
		
		// Display options are independent of one another. Each change becomes a SetAxisCommand
		// carrying only the one property that changed, chosen by the else-if chain below.
		if (isHasAxis || isHasMajorGridlines || isHasMinorGridlines || isReversed || isComboBoxMajor || isComboBoxMinor || isTickLabelPosition)
		{
			// Built from ActiveChart and Axis, both of which go through the AxisAdapter cast, so
			// this path needs a non-null axis.
			ChartCommands.SetAxisCommand ac = new ChartCommands.SetAxisCommand(ActiveChart, this.Axis);
			if (isHasAxis)
				ac.SetHasAxis(this.checkBoxHasAxis.Checked);
			else if (isHasMajorGridlines)
				ac.SetHasMajorGridlines(this.checkBoxHasMajorGridlines.Checked);
			else if (isHasMinorGridlines)
				ac.SetHasMinorGridlines(this.checkBoxHasMinorGridlines.Checked);
			else if (isReversed)
				ac.SetReversePlotOrder(this.checkBoxReversed.Checked);
			else if (isComboBoxMajor)
				ac.SetMajorTickMark((TickMark)this.comboBoxMajorTickMark.SelectedIndex);
			else if (isComboBoxMinor)
				ac.SetMinorTickMark((TickMark)this.comboBoxMinorTickMark.SelectedIndex);
			else if (isTickLabelPosition)
				ac.SetTickLabelPosition((TickLabelPosition)this.comboBoxTickLabelPosition.SelectedIndex);
			// Hands the finished command to the base class, which owns what happens to it next.
			base.OnSender((Command)ac);
		}
		else if (isMin || isMax || isMajor || isMinor || isLog)
		{
			// One scale command is built per change. The ifs below are separate rather than
			// else-if, but a sender matches only one of the groups, so in practice only one setter
			// runs.
			ChartCommands.SetAxisScaleCommand sasc = new ChartCommands.SetAxisScaleCommand(ActiveChart, this.Axis);
			if (isMin)
			{
				// ParseInput comes before Number is read, so the value sent reflects the text
				// currently in the box rather than the last parsed value.
				numInputerMinimum.ParseInput();
				// The second argument is true when Auto is checked. The parsed number is still
				// passed in that case, so the command receives both the number and the Auto flag.
				sasc.SetMinimum(this.numInputerMinimum.Number, this.radioButtonMinAuto.Checked);
			}
			if (isMax)
			{
				numInputerMaximum.ParseInput();
				sasc.SetMaximum(this.numInputerMaximum.Number, this.radioButtonMaxAuto.Checked);
			}
			if (isMajor)
			{
				numInputerMajor.ParseInput();
				// Major and minor units follow the same parse-then-send pattern. The bounds
				// OnFormatChanged set for the current scale type are whatever the inputer applies
				// during ParseInput.
				sasc.SetMajor(this.numInputerMajor.Number, this.radioButtonMajorAuto.Checked);
			}
			if (isMinor)
			{
				numInputerMinor.ParseInput();
				sasc.SetMinor(this.numInputerMinor.Number, this.radioButtonMinorAuto.Checked);
			}
			if (isLog)
			{
				numInputerLogarithmic.ParseInput();
				// Unticking Logarithmic sends Linear but still passes the base that was parsed.
				// Ticking it sends Logarithmic with that base, which is 10 if UpdateFromPanel
				// filled the box for a linear axis.
				sasc.SetScaleType(this.checkBoxLogarithmic.Checked ? ScaleType.Logarithmic : ScaleType.Linear, this.numInputerLogarithmic.Number);
			}
			base.OnSender((Command)sasc);
			// Re-evaluated after the command because a scale change can flip what should be
			// enabled. Choosing Manual enables its text box, and ticking Logarithmic enables the
			// base label and box.
			UpdateEnabled();
		}
		else if (isCrosses)
		{
			// The crossing value is parsed whatever radio button is checked, because it is always
			// sent with the command.
			numInputerCrossesAt.ParseInput();
			AxisCrosses crosses;
			// Radio buttons are tested in the order Auto, Maximum, Minimum. Anything else,
			// including the Custom button or no button at all, is treated as Custom.
			if (this.radioButtonCrossesAuto.Checked)
				crosses = AxisCrosses.Automatic;
			else if (this.radioButtonCrossesMax.Checked)
				crosses = AxisCrosses.Maximum;
			else if (this.radioButtonCrossesMin.Checked)
				crosses = AxisCrosses.Minimum;
			else
				crosses = AxisCrosses.Custom;
			double crossesAt = numInputerCrossesAt.Number;
			// A single command carries both the crossing mode and the crossing value, so the axis
			// is never left with a new mode and an old value.
			ChartCommands.SetAxisValueCrossesAndCrossesAtCommand sasc = new ChartCommands.SetAxisValueCrossesAndCrossesAtCommand(ActiveChart, this.Axis, crosses, crossesAt);
               base.OnSender((Command)sasc);
			// Refreshed here because picking or leaving Custom switches textBoxCrosses on or off.
			UpdateEnabled();
           }
	}

	// PanelChartAxisValue private members
	
	internal override string GetFriendlyName() { return "Select or enter value axis options"; }

	// This is the axis that is actively being selected.
	private IAxis Axis
	{
		// May be null before Initialize. Callers that go through Frame need it set.
		get { return m_axis; }
	}

	// This is the frame axis that is actively being selected.
	private AxisAdapter Frame
	{
		// Cast rather than a type test. It fails with InvalidCastException if the axis is not an
		// AxisAdapter, and returns null when m_axis is null.
		get { return (AxisAdapter)m_axis; }
	}

	// This is the chart that the axis that is actively being selected is on.
	private IChart ActiveChart 
	{
		// Returns the Chart itself typed as IChart, which is the form the command constructors in
		// OnSender take.
		get { return ActiveChartAsChart; }
	}

	// This is the chart that holds the active axis.
	private Chart ActiveChartAsChart  
	{
		// Reads Chart from Frame, so it throws NullReferenceException when no axis is set.
		get { return this.Frame.Chart; }
	}

	// If the Value axis hasn't been clicked on then it makes no sense to 
	// enable it's property panel.
	private bool GetEnabled() { return (this.Axis != null); }
       
	/// <summary>
	/// Dereferences Frame, so it needs a set axis. UpdateEnabled only calls it after checking
	/// isEnabled, relying on &amp;&amp; short-circuit evaluation.
	/// </summary>
	private bool GetIsXValueAxis() { return this.Frame.Group.IsXValueAxis; }

	/// <summary>
	/// Sets the enabled state of each optional control from two inputs: the group flag from
	/// GetChangedInputElements, and a condition made of the panel-level isEnabled plus, for text
	/// boxes, whether the matching Manual, Logarithmic or Custom choice is selected. The show-axis,
	/// gridline and tick mark controls are not listed, so they follow only the panel's own Enabled
	/// from UpdateUI.
	/// </summary>
	private void UpdateEnabled()
	{
		bool isEnabled = this.GetEnabled();
		FormatChangedInputElements fce = AxisControlHelp.GetChangedInputElements(this.Axis);
           bool hasReversePlotOrder = ((fce & FormatChangedInputElements.ReversePlotOrder) != 0);
		bool hasTickLabelPosition = ((fce & FormatChangedInputElements.TickLabelPosition) != 0);
		bool hasScaleMinMax = ((fce & FormatChangedInputElements.ScaleMinimumMaximum) != 0);
		bool hasScaleMajorMinor = ((fce & FormatChangedInputElements.MajorMinorUnit) != 0);
		bool hasScaleType = ((fce & FormatChangedInputElements.ScaleType) != 0);
		// The crossing section has no FormatChangedInputElements flag. Its group test is whether
		// the axis is an X value axis, checked only when an axis exists.
		bool hasCrossesAt = isEnabled && GetIsXValueAxis();
		AxisControlHelp.SetEnabled(this.checkBoxReversed, hasReversePlotOrder, isEnabled);
		AxisControlHelp.SetEnabled(this.labelTickLabelPosition, hasTickLabelPosition, isEnabled);
		AxisControlHelp.SetEnabled(this.comboBoxTickLabelPosition, hasTickLabelPosition, isEnabled);
		AxisControlHelp.SetEnabled(this.tableLayoutPanelLogarithmic, hasScaleType, isEnabled);
		// The base label and box need the scale-type group and a ticked Logarithmic box. With
		// Logarithmic unticked, only the check box in that row stays usable.
		AxisControlHelp.SetEnabled(this.labelLogBase, hasScaleType, isEnabled && this.checkBoxLogarithmic.Checked);
		AxisControlHelp.SetEnabled(this.textBoxLogBase, hasScaleType, isEnabled && this.checkBoxLogarithmic.Checked);
		AxisControlHelp.SetEnabled(this.tableLayoutPanelMin, hasScaleMinMax, isEnabled);
		AxisControlHelp.SetEnabled(this.labelMin, hasScaleMinMax, isEnabled);
		// Each scale text box is usable only while its Manual radio is checked, so in Auto mode
		// the shown value can be seen but not edited.
		AxisControlHelp.SetEnabled(this.textBoxMin, hasScaleMinMax, isEnabled && this.radioButtonMinManual.Checked);
		AxisControlHelp.SetEnabled(this.tableLayoutPanelMax, hasScaleMinMax, isEnabled);
		AxisControlHelp.SetEnabled(this.labelMax, hasScaleMinMax, isEnabled);
		AxisControlHelp.SetEnabled(this.textBoxMax, hasScaleMinMax, isEnabled && this.radioButtonMaxManual.Checked);
		AxisControlHelp.SetEnabled(this.tableLayoutPanelMajor, hasScaleMajorMinor, isEnabled);
		AxisControlHelp.SetEnabled(this.labelMajor, hasScaleMajorMinor, isEnabled);
		AxisControlHelp.SetEnabled(this.textBoxMajor, hasScaleMajorMinor, isEnabled && this.radioButtonMajorManual.Checked);
		AxisControlHelp.SetEnabled(this.tableLayoutPanelMinor, hasScaleMajorMinor, isEnabled);
		AxisControlHelp.SetEnabled(this.labelMinor, hasScaleMajorMinor, isEnabled);
		AxisControlHelp.SetEnabled(this.textBoxMinor, hasScaleMajorMinor, isEnabled && this.radioButtonMinorManual.Checked);
		AxisControlHelp.SetEnabled(this.tableLayoutPanelCrosses, hasCrossesAt, isEnabled);
		AxisControlHelp.SetEnabled(this.lineLabelCrosses, hasCrossesAt, isEnabled);
		// The crossing value box is usable only with Custom selected, although OnSender sends its
		// number for every mode.
		AxisControlHelp.SetEnabled(this.textBoxCrosses, hasCrossesAt, isEnabled && this.radioButtonCrossesCustom.Checked);
	}

	/// <summary>
	/// Shared by the four scale rows. Text is assigned before a radio button is checked, so a
	/// handler raised by that CheckedChanged sees the new text rather than the old one.
	/// </summary>
	private void UpdateFromPanel(RadioButton rbAuto, RadioButton rbManual, NumInputer ni, double val, bool isAuto)
	{
           // double.ToString follows the current culture, for example 0.5 shows as "0,5" where the
           // comma is the decimal separator.
           ni.Text = val.ToString();
		if (isAuto)
			rbAuto.Checked = true;
		else
			rbManual.Checked = true;
	}

	// Common Spreadsheet event handlers that call base methods, notify listeners if the value changed.

	private void OnChanged(object sender, System.EventArgs e) { base.OnControlChanged(sender); }
       /// <summary>
       /// A radio group raises CheckedChanged on the button that turns off and on the one that
       /// turns on. Forwarding only the checked button keeps one switch from producing two
       /// commands. The cast assumes every control wired here derives from RadioButton.
       /// </summary>
       private void OnCheckedChanged(object sender, System.EventArgs e) { if (((RadioButton)sender).Checked) base.OnControlChanged(sender); }
       /// <summary>
       /// Used by the three combos, all DropDownList style, so a change can only come from picking
       /// an item.
       /// </summary>
       private void OnSelectedIndexChanged(object sender, System.EventArgs e) { base.OnControlChanged(sender); }
       
	#region Component Designer generated code
	/// <summary>
	/// Disposes the component container when called through Dispose, then lets the base class
	/// release the control and its children.
	/// </summary>
	protected override void Dispose( bool disposing )
	{
		if( disposing )
		{
			if (components != null) 
			{
				components.Dispose();
			}
		}
		base.Dispose( disposing );
	}

	/// <summary>
	/// Required method for Designer support - do not modify
	/// the contents of this method with the code editor.
	/// </summary>
	private void MakeUI()
	{
           // Every control is created first and configured afterwards, so the Controls.Add calls
           // below can place controls that are defined later in the method.
           this.tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
           this.tableLayoutPanelCrosses = new System.Windows.Forms.TableLayoutPanel();
           this.radioButtonCrossesAuto = new AxisRadioButton();
           this.radioButtonCrossesMin = new AxisRadioButton();
           this.radioButtonCrossesMax = new AxisRadioButton();
           this.radioButtonCrossesCustom = new AxisRadioButton();
           this.textBoxCrosses = new System.Windows.Forms.TextBox();
           this.lineLabelCrosses = new LabelSeparatorControl();
           this.lineLabelScale = new LabelSeparatorControl();
           this.lineLabelDisplayOptions = new LabelSeparatorControl();
           this.tableLayoutPanelDisplayOptions = new System.Windows.Forms.TableLayoutPanel();
           this.tableLayoutPanelOptions = new System.Windows.Forms.TableLayoutPanel();
           this.checkBoxHasAxis = new AxisCheckBox();
           this.checkBoxHasMajorGridlines = new AxisCheckBox();
           this.checkBoxHasMinorGridlines = new AxisCheckBox();
           this.checkBoxReversed = new AxisCheckBox();
           this.tableLayoutPanelTickLabels = new System.Windows.Forms.TableLayoutPanel();
           this.comboBoxMinorTickMark = new System.Windows.Forms.ComboBox();
           this.comboBoxTickLabelPosition = new System.Windows.Forms.ComboBox();
           this.comboBoxMajorTickMark = new System.Windows.Forms.ComboBox();
           this.labelTickLabelPosition = new System.Windows.Forms.Label();
           this.labelMajorTickMark = new System.Windows.Forms.Label();
           this.labelMinorTickMark = new System.Windows.Forms.Label();
           this.tableLayoutPanelScale = new System.Windows.Forms.TableLayoutPanel();
           this.labelMajor = new System.Windows.Forms.Label();
           this.labelMax = new System.Windows.Forms.Label();
           this.labelMin = new System.Windows.Forms.Label();
           this.labelMinor = new System.Windows.Forms.Label();
           this.tableLayoutPanelMin = new System.Windows.Forms.TableLayoutPanel();
           this.radioButtonMinAuto = new AxisRadioButton();
           this.radioButtonMinManual = new AxisRadioButton();
           this.textBoxMin = new System.Windows.Forms.TextBox();
           this.tableLayoutPanelMax = new System.Windows.Forms.TableLayoutPanel();
           this.radioButtonMaxAuto = new AxisRadioButton();
           this.radioButtonMaxManual = new AxisRadioButton();
           this.textBoxMax = new System.Windows.Forms.TextBox();
           this.tableLayoutPanelMajor = new System.Windows.Forms.TableLayoutPanel();
           this.radioButtonMajorAuto = new AxisRadioButton();
           this.radioButtonMajorManual = new AxisRadioButton();
           this.textBoxMajor = new System.Windows.Forms.TextBox();
           this.tableLayoutPanelMinor = new System.Windows.Forms.TableLayoutPanel();
           this.textBoxMinor = new System.Windows.Forms.TextBox();
           this.radioButtonMinorManual = new AxisRadioButton();
           this.radioButtonMinorAuto = new AxisRadioButton();
           this.tableLayoutPanelLogarithmic = new System.Windows.Forms.TableLayoutPanel();
           this.checkBoxLogarithmic = new AxisCheckBox();
           this.labelLogBase = new System.Windows.Forms.Label();
           this.textBoxLogBase = new System.Windows.Forms.TextBox();
           // Layout is suspended on the panel and on each table while properties and children are
           // set, so positions are not recomputed after every assignment. Each table's
           // ResumeLayout and PerformLayout at the end of the method match these calls.
           this.tableLayoutPanelMain.SuspendLayout();
           this.tableLayoutPanelCrosses.SuspendLayout();
           this.tableLayoutPanelDisplayOptions.SuspendLayout();
           this.tableLayoutPanelOptions.SuspendLayout();
           this.tableLayoutPanelTickLabels.SuspendLayout();
           this.tableLayoutPanelScale.SuspendLayout();
           this.tableLayoutPanelMin.SuspendLayout();
           this.tableLayoutPanelMax.SuspendLayout();
           this.tableLayoutPanelMajor.SuspendLayout();
           this.tableLayoutPanelMinor.SuspendLayout();
           this.tableLayoutPanelLogarithmic.SuspendLayout();
           this.SuspendLayout();
           // 
           // tableLayoutPanelMain
           // 
           this.tableLayoutPanelMain.ColumnCount = 1;
           // One column at 100 percent, so each section takes the full panel width.
           this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
           // Rows of the main table: 0 display label, 1 display options, 2 a 5-pixel gap, 3 scale
           // label, 4 scale table, 5 logarithmic row, 6 another 5-pixel gap, 7 crossing label, 8
           // crossing table. The crossing pair is added first, but cell coordinates, not call
           // order, decide placement.
           this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelCrosses, 0, 8);
           this.tableLayoutPanelMain.Controls.Add(this.lineLabelCrosses, 0, 7);
           this.tableLayoutPanelMain.Controls.Add(this.lineLabelScale, 0, 3);
           this.tableLayoutPanelMain.Controls.Add(this.lineLabelDisplayOptions, 0, 0);
           this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelDisplayOptions, 0, 1);
           this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelScale, 0, 4);
           this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelLogarithmic, 0, 5);
           this.tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Fill;
           this.tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
           this.tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0);
           this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
           // Padding of 8, 5, 8 and 8 pixels (left, top, right, bottom) keeps the sections off the
           // panel edges.
           this.tableLayoutPanelMain.Padding = new System.Windows.Forms.Padding(8, 5, 8, 8);
           this.tableLayoutPanelMain.RowCount = 9;
           this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
           // Row 2 and row 6 are fixed 5-pixel gaps. Every other row sizes to its content.
           this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
           this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
           this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelMain.Size = new System.Drawing.Size(480, 480);
           this.tableLayoutPanelMain.TabIndex = 0;
           // 
           // tableLayoutPanelCrosses
           // 
           this.tableLayoutPanelCrosses.AutoSize = true;
           // GrowAndShrink lets the table fit its children exactly rather than keeping a larger
           // design size.
           this.tableLayoutPanelCrosses.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
           // Columns 0 to 3 hold the four crossing radio buttons, column 4 holds the value box,
           // and column 5 is a fixed 40-pixel tail.
           this.tableLayoutPanelCrosses.ColumnCount = 6;
           this.tableLayoutPanelCrosses.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelCrosses.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelCrosses.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelCrosses.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelCrosses.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelCrosses.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 40F));
           this.tableLayoutPanelCrosses.Controls.Add(this.radioButtonCrossesAuto, 0, 0);
           this.tableLayoutPanelCrosses.Controls.Add(this.radioButtonCrossesMin, 1, 0);
           this.tableLayoutPanelCrosses.Controls.Add(this.radioButtonCrossesMax, 2, 0);
           this.tableLayoutPanelCrosses.Controls.Add(this.radioButtonCrossesCustom, 3, 0);
           this.tableLayoutPanelCrosses.Controls.Add(this.textBoxCrosses, 4, 0);
           this.tableLayoutPanelCrosses.Location = new System.Drawing.Point(11, 303);
           this.tableLayoutPanelCrosses.Name = "tableLayoutPanelCrosses";
           this.tableLayoutPanelCrosses.RowCount = 1;
           this.tableLayoutPanelCrosses.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelCrosses.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23F));
           this.tableLayoutPanelCrosses.Size = new System.Drawing.Size(384, 23);
           this.tableLayoutPanelCrosses.TabIndex = 6;
           // 
           // radioButtonCrossesAuto
           // 
           this.radioButtonCrossesAuto.AutoSize = true;
           this.radioButtonCrossesAuto.Location = new System.Drawing.Point(3, 3);
           this.radioButtonCrossesAuto.Name = "radioButtonCrossesAuto";
           this.radioButtonCrossesAuto.Size = new System.Drawing.Size(47, 17);
           this.radioButtonCrossesAuto.TabIndex = 0;
           this.radioButtonCrossesAuto.TabStop = true;
           // The ampersand marks the letter used with the Alt key to reach the control, here the
           // "o".
           this.radioButtonCrossesAuto.Text = "Aut&o";
           this.radioButtonCrossesAuto.UseVisualStyleBackColor = true;
           // All four crossing buttons go through OnCheckedChanged, so only the newly checked one
           // reaches OnSender.
           this.radioButtonCrossesAuto.CheckedChanged += new System.EventHandler(this.OnCheckedChanged);
           // 
           // radioButtonCrossesMin
           // 
           this.radioButtonCrossesMin.AutoSize = true;
           this.radioButtonCrossesMin.Location = new System.Drawing.Point(56, 3);
           this.radioButtonCrossesMin.Name = "radioButtonCrossesMin";
           this.radioButtonCrossesMin.Size = new System.Drawing.Size(66, 17);
           this.radioButtonCrossesMin.TabIndex = 1;
           this.radioButtonCrossesMin.TabStop = true;
           this.radioButtonCrossesMin.Text = "M&inimum";
           this.radioButtonCrossesMin.UseVisualStyleBackColor = true;
           this.radioButtonCrossesMin.CheckedChanged += new System.EventHandler(this.OnCheckedChanged);
           // 
           // radioButtonCrossesMax
           // 
           this.radioButtonCrossesMax.AutoSize = true;
           this.radioButtonCrossesMax.Location = new System.Drawing.Point(128, 3);
           this.radioButtonCrossesMax.Name = "radioButtonCrossesMax";
           this.radioButtonCrossesMax.Size = new System.Drawing.Size(69, 17);
           this.radioButtonCrossesMax.TabIndex = 2;
           this.radioButtonCrossesMax.TabStop = true;
           this.radioButtonCrossesMax.Text = "Ma&ximum";
           this.radioButtonCrossesMax.UseVisualStyleBackColor = true;
           this.radioButtonCrossesMax.CheckedChanged += new System.EventHandler(this.OnCheckedChanged);
           // 
           // radioButtonCrossesCustom
           // 
           this.radioButtonCrossesCustom.AutoSize = true;
           this.radioButtonCrossesCustom.Location = new System.Drawing.Point(203, 3);
           this.radioButtonCrossesCustom.Name = "radioButtonCrossesCustom";
           this.radioButtonCrossesCustom.Size = new System.Drawing.Size(60, 17);
           this.radioButtonCrossesCustom.TabIndex = 3;
           this.radioButtonCrossesCustom.TabStop = true;
           this.radioButtonCrossesCustom.Text = "&Custom";
           this.radioButtonCrossesCustom.UseVisualStyleBackColor = true;
           this.radioButtonCrossesCustom.CheckedChanged += new System.EventHandler(this.OnCheckedChanged);
           // 
           // textBoxCrosses
           // 
           this.textBoxCrosses.Location = new System.Drawing.Point(269, 0);
           this.textBoxCrosses.Margin = new System.Windows.Forms.Padding(3, 0, 0, 0);
           this.textBoxCrosses.Name = "textBoxCrosses";
           this.textBoxCrosses.Size = new System.Drawing.Size(75, 20);
           this.textBoxCrosses.TabIndex = 4;
           // 
           // lineLabelCrosses
           // 
           this.lineLabelCrosses.Dock = System.Windows.Forms.DockStyle.Top;
           this.lineLabelCrosses.Location = new System.Drawing.Point(11, 282);
           this.lineLabelCrosses.Name = "lineLabelCrosses";
           this.lineLabelCrosses.Size = new System.Drawing.Size(458, 15);
           this.lineLabelCrosses.TabIndex = 5;
           this.lineLabelCrosses.TabStop = false;
           this.lineLabelCrosses.Text = "Axis crosses";
           // 
           // lineLabelScale
           // 
           this.lineLabelScale.Dock = System.Windows.Forms.DockStyle.Top;
           this.lineLabelScale.Location = new System.Drawing.Point(11, 132);
           this.lineLabelScale.Name = "lineLabelScale";
           this.lineLabelScale.Size = new System.Drawing.Size(458, 15);
           this.lineLabelScale.TabIndex = 2;
           this.lineLabelScale.TabStop = false;
           this.lineLabelScale.Text = "Value scale";
           // 
           // lineLabelDisplayOptions
           // 
           this.lineLabelDisplayOptions.Dock = System.Windows.Forms.DockStyle.Top;
           this.lineLabelDisplayOptions.Location = new System.Drawing.Point(11, 8);
           this.lineLabelDisplayOptions.Name = "lineLabelDisplayOptions";
           this.lineLabelDisplayOptions.Size = new System.Drawing.Size(458, 15);
           this.lineLabelDisplayOptions.TabIndex = 0;
           this.lineLabelDisplayOptions.TabStop = false;
           this.lineLabelDisplayOptions.Text = "Display options";
           // 
           // tableLayoutPanelDisplayOptions
           // 
           this.tableLayoutPanelDisplayOptions.AutoSize = true;
           this.tableLayoutPanelDisplayOptions.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
           // Two columns side by side: the check box table on the left and the tick mark table on
           // the right.
           this.tableLayoutPanelDisplayOptions.ColumnCount = 2;
           this.tableLayoutPanelDisplayOptions.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelDisplayOptions.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelDisplayOptions.Controls.Add(this.tableLayoutPanelOptions, 0, 0);
           this.tableLayoutPanelDisplayOptions.Controls.Add(this.tableLayoutPanelTickLabels, 1, 0);
           this.tableLayoutPanelDisplayOptions.Location = new System.Drawing.Point(8, 26);
           this.tableLayoutPanelDisplayOptions.Margin = new System.Windows.Forms.Padding(0);
           this.tableLayoutPanelDisplayOptions.Name = "tableLayoutPanelDisplayOptions";
           this.tableLayoutPanelDisplayOptions.RowCount = 1;
           this.tableLayoutPanelDisplayOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelDisplayOptions.Size = new System.Drawing.Size(319, 98);
           this.tableLayoutPanelDisplayOptions.TabIndex = 1;
           // 
           // tableLayoutPanelOptions
           // 
           this.tableLayoutPanelOptions.AutoSize = true;
           this.tableLayoutPanelOptions.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
           this.tableLayoutPanelOptions.ColumnCount = 1;
           this.tableLayoutPanelOptions.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           // Check boxes are stacked one per row in the order show axis, major gridlines, minor
           // gridlines, reverse scale.
           this.tableLayoutPanelOptions.Controls.Add(this.checkBoxHasAxis, 0, 0);
           this.tableLayoutPanelOptions.Controls.Add(this.checkBoxHasMajorGridlines, 0, 1);
           this.tableLayoutPanelOptions.Controls.Add(this.checkBoxHasMinorGridlines, 0, 2);
           this.tableLayoutPanelOptions.Controls.Add(this.checkBoxReversed, 0, 3);
           this.tableLayoutPanelOptions.Location = new System.Drawing.Point(3, 3);
           this.tableLayoutPanelOptions.Name = "tableLayoutPanelOptions";
           this.tableLayoutPanelOptions.RowCount = 4;
           this.tableLayoutPanelOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelOptions.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
           this.tableLayoutPanelOptions.Size = new System.Drawing.Size(100, 92);
           this.tableLayoutPanelOptions.TabIndex = 0;
           // 
           // checkBoxHasAxis
           // 
           this.checkBoxHasAxis.AutoSize = true;
           this.checkBoxHasAxis.Location = new System.Drawing.Point(3, 3);
           this.checkBoxHasAxis.Name = "checkBoxHasAxis";
           this.checkBoxHasAxis.Size = new System.Drawing.Size(74, 17);
           this.checkBoxHasAxis.TabIndex = 0;
           this.checkBoxHasAxis.Text = "&Show axis";
           this.checkBoxHasAxis.UseVisualStyleBackColor = true;
           // OnChanged forwards both ticking and unticking, which OnSender turns into SetHasAxis
           // with the new Checked value.
           this.checkBoxHasAxis.CheckedChanged += new System.EventHandler(this.OnChanged);
           // 
           // checkBoxHasMajorGridlines
           // 
           this.checkBoxHasMajorGridlines.AutoSize = true;
           this.checkBoxHasMajorGridlines.Location = new System.Drawing.Point(3, 26);
           this.checkBoxHasMajorGridlines.Name = "checkBoxHasMajorGridlines";
           this.checkBoxHasMajorGridlines.Size = new System.Drawing.Size(93, 17);
           this.checkBoxHasMajorGridlines.TabIndex = 1;
           this.checkBoxHasMajorGridlines.Text = "Major gridlin&es";
           this.checkBoxHasMajorGridlines.UseVisualStyleBackColor = true;
           this.checkBoxHasMajorGridlines.CheckedChanged += new System.EventHandler(this.OnChanged);
           // 
           // checkBoxHasMinorGridlines
           // 
           this.checkBoxHasMinorGridlines.AutoSize = true;
           this.checkBoxHasMinorGridlines.Location = new System.Drawing.Point(3, 49);
           this.checkBoxHasMinorGridlines.Name = "checkBoxHasMinorGridlines";
           this.checkBoxHasMinorGridlines.Size = new System.Drawing.Size(93, 17);
           this.checkBoxHasMinorGridlines.TabIndex = 2;
           this.checkBoxHasMinorGridlines.Text = "Minor gri&dlines";
           this.checkBoxHasMinorGridlines.UseVisualStyleBackColor = true;
           this.checkBoxHasMinorGridlines.CheckedChanged += new System.EventHandler(this.OnChanged);
           // 
           // checkBoxReversed
           // 
           this.checkBoxReversed.AutoSize = true;
           this.checkBoxReversed.Location = new System.Drawing.Point(3, 72);
           this.checkBoxReversed.Name = "checkBoxReversed";
           this.checkBoxReversed.Size = new System.Drawing.Size(94, 17);
           this.checkBoxReversed.TabIndex = 3;
           // This box stays disabled for axes whose flags lack ReversePlotOrder, as set in
           // UpdateEnabled.
           this.checkBoxReversed.Text = "&Reverse scale";
           this.checkBoxReversed.UseVisualStyleBackColor = true;
           this.checkBoxReversed.CheckedChanged += new System.EventHandler(this.OnChanged);
           // 
           // tableLayoutPanelTickLabels
           // 
           this.tableLayoutPanelTickLabels.AutoSize = true;
           this.tableLayoutPanelTickLabels.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
           // Labels go in column 0 and combos in column 1. Rows are major tick, minor tick, then
           // label position.
           this.tableLayoutPanelTickLabels.ColumnCount = 2;
           this.tableLayoutPanelTickLabels.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelTickLabels.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelTickLabels.Controls.Add(this.comboBoxMinorTickMark, 1, 1);
           this.tableLayoutPanelTickLabels.Controls.Add(this.comboBoxTickLabelPosition, 1, 2);
           this.tableLayoutPanelTickLabels.Controls.Add(this.comboBoxMajorTickMark, 1, 0);
           this.tableLayoutPanelTickLabels.Controls.Add(this.labelTickLabelPosition, 0, 2);
           this.tableLayoutPanelTickLabels.Controls.Add(this.labelMajorTickMark, 0, 0);
           this.tableLayoutPanelTickLabels.Controls.Add(this.labelMinorTickMark, 0, 1);
           this.tableLayoutPanelTickLabels.Location = new System.Drawing.Point(109, 3);
           this.tableLayoutPanelTickLabels.Name = "tableLayoutPanelTickLabels";
           this.tableLayoutPanelTickLabels.RowCount = 3;
           this.tableLayoutPanelTickLabels.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelTickLabels.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelTickLabels.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelTickLabels.Size = new System.Drawing.Size(207, 81);
           this.tableLayoutPanelTickLabels.TabIndex = 1;
           // 
           // comboBoxMinorTickMark
           // 
           this.comboBoxMinorTickMark.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
           this.comboBoxMinorTickMark.FormattingEnabled = true;
           // Item order must match the TickMark enum numbering, because the panel converts between
           // index and enum with plain casts.
           this.comboBoxMinorTickMark.Items.AddRange(new object[] {
           "None",
           "Inside",
           "Outside",
           "Cross"});
           this.comboBoxMinorTickMark.Location = new System.Drawing.Point(104, 30);
           this.comboBoxMinorTickMark.Name = "comboBoxMinorTickMark";
           this.comboBoxMinorTickMark.Size = new System.Drawing.Size(100, 21);
           this.comboBoxMinorTickMark.TabIndex = 3;
           this.comboBoxMinorTickMark.SelectedIndexChanged += new System.EventHandler(this.OnSelectedIndexChanged);
           // 
           // comboBoxTickLabelPosition
           // 
           this.comboBoxTickLabelPosition.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
           this.comboBoxTickLabelPosition.FormattingEnabled = true;
           // Item order must match the TickLabelPosition enum numbering for the same cast-based
           // round trip.
           this.comboBoxTickLabelPosition.Items.AddRange(new object[] {
           "None",
           "Low",
           "High",
           "Next to Axis"});
           this.comboBoxTickLabelPosition.Location = new System.Drawing.Point(104, 57);
           this.comboBoxTickLabelPosition.Name = "comboBoxTickLabelPosition";
           this.comboBoxTickLabelPosition.Size = new System.Drawing.Size(100, 21);
           this.comboBoxTickLabelPosition.TabIndex = 5;
           this.comboBoxTickLabelPosition.SelectedIndexChanged += new System.EventHandler(this.OnSelectedIndexChanged);
           // 
           // comboBoxMajorTickMark
           // 
           this.comboBoxMajorTickMark.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
           this.comboBoxMajorTickMark.FormattingEnabled = true;
           // Same item list and order as the minor tick combo, since both cast to TickMark.
           this.comboBoxMajorTickMark.Items.AddRange(new object[] {
           "None",
           "Inside",
           "Outside",
           "Cross"});
           this.comboBoxMajorTickMark.Location = new System.Drawing.Point(104, 3);
           this.comboBoxMajorTickMark.Name = "comboBoxMajorTickMark";
           this.comboBoxMajorTickMark.Size = new System.Drawing.Size(100, 21);
           this.comboBoxMajorTickMark.TabIndex = 1;
           this.comboBoxMajorTickMark.SelectedIndexChanged += new System.EventHandler(this.OnSelectedIndexChanged);
           // 
           // labelTickLabelPosition
           // 
           this.labelTickLabelPosition.Anchor = System.Windows.Forms.AnchorStyles.Left;
           this.labelTickLabelPosition.AutoSize = true;
           this.labelTickLabelPosition.Location = new System.Drawing.Point(3, 61);
           this.labelTickLabelPosition.Name = "labelTickLabelPosition";
           this.labelTickLabelPosition.Size = new System.Drawing.Size(95, 13);
           this.labelTickLabelPosition.TabIndex = 4;
           this.labelTickLabelPosition.Text = "Tick label &position:";
           // 
           // labelMajorTickMark
           // 
           this.labelMajorTickMark.Anchor = System.Windows.Forms.AnchorStyles.Left;
           this.labelMajorTickMark.AutoSize = true;
           this.labelMajorTickMark.Location = new System.Drawing.Point(3, 7);
           this.labelMajorTickMark.Name = "labelMajorTickMark";
           this.labelMajorTickMark.Size = new System.Drawing.Size(87, 13);
           this.labelMajorTickMark.TabIndex = 0;
           this.labelMajorTickMark.Text = "Major tic&k marks:";
           // 
           // labelMinorTickMark
           // 
           this.labelMinorTickMark.Anchor = System.Windows.Forms.AnchorStyles.Left;
           this.labelMinorTickMark.AutoSize = true;
           this.labelMinorTickMark.Location = new System.Drawing.Point(3, 34);
           this.labelMinorTickMark.Name = "labelMinorTickMark";
           this.labelMinorTickMark.Size = new System.Drawing.Size(87, 13);
           this.labelMinorTickMark.TabIndex = 2;
           this.labelMinorTickMark.Text = "Minor tic&k marks:";
           // 
           // tableLayoutPanelScale
           // 
           this.tableLayoutPanelScale.AutoSize = true;
           this.tableLayoutPanelScale.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
           // Labels sit in column 0 and the Auto/Manual/value tables in column 1. Rows are
           // minimum, maximum, major unit, minor unit.
           this.tableLayoutPanelScale.ColumnCount = 2;
           this.tableLayoutPanelScale.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelScale.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelScale.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
           this.tableLayoutPanelScale.Controls.Add(this.labelMajor, 0, 2);
           this.tableLayoutPanelScale.Controls.Add(this.labelMax, 0, 1);
           this.tableLayoutPanelScale.Controls.Add(this.labelMin, 0, 0);
           this.tableLayoutPanelScale.Controls.Add(this.labelMinor, 0, 3);
           this.tableLayoutPanelScale.Controls.Add(this.tableLayoutPanelMin, 1, 0);
           this.tableLayoutPanelScale.Controls.Add(this.tableLayoutPanelMax, 1, 1);
           this.tableLayoutPanelScale.Controls.Add(this.tableLayoutPanelMajor, 1, 2);
           this.tableLayoutPanelScale.Controls.Add(this.tableLayoutPanelMinor, 1, 3);
           this.tableLayoutPanelScale.Location = new System.Drawing.Point(11, 153);
           this.tableLayoutPanelScale.Name = "tableLayoutPanelScale";
           this.tableLayoutPanelScale.RowCount = 4;
           this.tableLayoutPanelScale.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelScale.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelScale.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelScale.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelScale.Size = new System.Drawing.Size(299, 92);
           this.tableLayoutPanelScale.TabIndex = 3;
           // 
           // labelMajor
           // 
           this.labelMajor.Anchor = System.Windows.Forms.AnchorStyles.Left;
           this.labelMajor.AutoSize = true;
           this.labelMajor.Location = new System.Drawing.Point(3, 51);
           this.labelMajor.Name = "labelMajor";
           this.labelMajor.Size = new System.Drawing.Size(56, 13);
           this.labelMajor.TabIndex = 4;
           // This label is switched with the major unit group in UpdateEnabled, separately from
           // its row table and text box.
           this.labelMajor.Text = "Major unit:";
           // 
           // labelMax
           // 
           this.labelMax.Anchor = System.Windows.Forms.AnchorStyles.Left;
           this.labelMax.AutoSize = true;
           this.labelMax.Location = new System.Drawing.Point(3, 28);
           this.labelMax.Name = "labelMax";
           this.labelMax.Size = new System.Drawing.Size(54, 13);
           this.labelMax.TabIndex = 2;
           this.labelMax.Text = "Maximum:";
           // 
           // labelMin
           // 
           this.labelMin.Anchor = System.Windows.Forms.AnchorStyles.Left;
           this.labelMin.AutoSize = true;
           this.labelMin.Location = new System.Drawing.Point(3, 5);
           this.labelMin.Name = "labelMin";
           this.labelMin.Size = new System.Drawing.Size(51, 13);
           this.labelMin.TabIndex = 0;
           this.labelMin.Text = "Minimum:";
           // 
           // labelMinor
           // 
           this.labelMinor.Anchor = System.Windows.Forms.AnchorStyles.Left;
           this.labelMinor.AutoSize = true;
           this.labelMinor.Location = new System.Drawing.Point(3, 74);
           this.labelMinor.Name = "labelMinor";
           this.labelMinor.Size = new System.Drawing.Size(56, 13);
           this.labelMinor.TabIndex = 6;
           this.labelMinor.Text = "Minor unit:";
           // 
           // tableLayoutPanelMin
           // 
           this.tableLayoutPanelMin.AutoSize = true;
           this.tableLayoutPanelMin.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
           // Every scale row has the same shape: Auto radio, Manual radio, value box, then a fixed
           // 40-pixel spacer.
           this.tableLayoutPanelMin.ColumnCount = 4;
           this.tableLayoutPanelMin.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelMin.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelMin.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelMin.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 40F));
           // The two radios share this table as their container, so WinForms treats them as one
           // group and checking one clears the other.
           this.tableLayoutPanelMin.Controls.Add(this.radioButtonMinAuto, 0, 0);
           this.tableLayoutPanelMin.Controls.Add(this.radioButtonMinManual, 1, 0);
           this.tableLayoutPanelMin.Controls.Add(this.textBoxMin, 2, 0);
           this.tableLayoutPanelMin.Location = new System.Drawing.Point(62, 0);
           // Zero margin lines the nested row up with the scale table's label column.
           this.tableLayoutPanelMin.Margin = new System.Windows.Forms.Padding(0);
           this.tableLayoutPanelMin.Name = "tableLayoutPanelMin";
           this.tableLayoutPanelMin.RowCount = 1;
           this.tableLayoutPanelMin.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelMin.Size = new System.Drawing.Size(237, 23);
           this.tableLayoutPanelMin.TabIndex = 1;
           // 
           // radioButtonMinAuto
           // 
           this.radioButtonMinAuto.AutoSize = true;
           this.radioButtonMinAuto.Location = new System.Drawing.Point(3, 3);
           this.radioButtonMinAuto.Name = "radioButtonMinAuto";
           this.radioButtonMinAuto.Size = new System.Drawing.Size(47, 17);
           this.radioButtonMinAuto.TabIndex = 0;
           this.radioButtonMinAuto.TabStop = true;
           // Each Auto and Manual button carries its own access letter. The letters differ between
           // rows, such as "A" here and "u" in the maximum row.
           this.radioButtonMinAuto.Text = "&Auto";
           this.radioButtonMinAuto.UseVisualStyleBackColor = true;
           this.radioButtonMinAuto.CheckedChanged += new System.EventHandler(this.OnCheckedChanged);
           // 
           // radioButtonMinManual
           // 
           this.radioButtonMinManual.AutoSize = true;
           this.radioButtonMinManual.Location = new System.Drawing.Point(56, 3);
           this.radioButtonMinManual.Name = "radioButtonMinManual";
           this.radioButtonMinManual.Size = new System.Drawing.Size(60, 17);
           this.radioButtonMinManual.TabIndex = 1;
           this.radioButtonMinManual.TabStop = true;
           this.radioButtonMinManual.Text = "&Manual";
           this.radioButtonMinManual.UseVisualStyleBackColor = true;
           // Manual also goes through OnCheckedChanged, so choosing it sends the minimum with
           // isAuto false and enables the text box after UpdateEnabled runs.
           this.radioButtonMinManual.CheckedChanged += new System.EventHandler(this.OnCheckedChanged);
           // 
           // textBoxMin
           // 
           this.textBoxMin.Location = new System.Drawing.Point(122, 0);
           // A left margin only, so the box sits flush with the top of the row next to the radios.
           this.textBoxMin.Margin = new System.Windows.Forms.Padding(3, 0, 0, 0);
           this.textBoxMin.Name = "textBoxMin";
           this.textBoxMin.Size = new System.Drawing.Size(75, 20);
           this.textBoxMin.TabIndex = 2;
           // 
           // tableLayoutPanelMax
           // 
           this.tableLayoutPanelMax.AutoSize = true;
           this.tableLayoutPanelMax.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
           this.tableLayoutPanelMax.ColumnCount = 4;
           this.tableLayoutPanelMax.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelMax.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelMax.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelMax.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 40F));
           // Same three-part layout as the minimum row, in its own container so its radios form a
           // separate group.
           this.tableLayoutPanelMax.Controls.Add(this.radioButtonMaxAuto, 0, 0);
           this.tableLayoutPanelMax.Controls.Add(this.radioButtonMaxManual, 1, 0);
           this.tableLayoutPanelMax.Controls.Add(this.textBoxMax, 2, 0);
           this.tableLayoutPanelMax.Location = new System.Drawing.Point(62, 23);
           this.tableLayoutPanelMax.Margin = new System.Windows.Forms.Padding(0);
           this.tableLayoutPanelMax.Name = "tableLayoutPanelMax";
           this.tableLayoutPanelMax.RowCount = 1;
           this.tableLayoutPanelMax.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelMax.Size = new System.Drawing.Size(237, 23);
           this.tableLayoutPanelMax.TabIndex = 3;
           // 
           // radioButtonMaxAuto
           // 
           this.radioButtonMaxAuto.AutoSize = true;
           this.radioButtonMaxAuto.Location = new System.Drawing.Point(3, 3);
           this.radioButtonMaxAuto.Name = "radioButtonMaxAuto";
           this.radioButtonMaxAuto.Size = new System.Drawing.Size(47, 17);
           this.radioButtonMaxAuto.TabIndex = 0;
           this.radioButtonMaxAuto.TabStop = true;
           this.radioButtonMaxAuto.Text = "A&uto";
           this.radioButtonMaxAuto.UseVisualStyleBackColor = true;
           this.radioButtonMaxAuto.CheckedChanged += new System.EventHandler(this.OnCheckedChanged);
           // 
           // radioButtonMaxManual
           // 
           this.radioButtonMaxManual.AutoSize = true;
           this.radioButtonMaxManual.Location = new System.Drawing.Point(56, 3);
           this.radioButtonMaxManual.Name = "radioButtonMaxManual";
           this.radioButtonMaxManual.Size = new System.Drawing.Size(60, 17);
           this.radioButtonMaxManual.TabIndex = 1;
           this.radioButtonMaxManual.TabStop = true;
           this.radioButtonMaxManual.Text = "Ma&nual";
           this.radioButtonMaxManual.UseVisualStyleBackColor = true;
           this.radioButtonMaxManual.CheckedChanged += new System.EventHandler(this.OnCheckedChanged);
           // 
           // textBoxMax
           // 
           this.textBoxMax.Location = new System.Drawing.Point(122, 0);
           this.textBoxMax.Margin = new System.Windows.Forms.Padding(3, 0, 0, 0);
           this.textBoxMax.Name = "textBoxMax";
           this.textBoxMax.Size = new System.Drawing.Size(75, 20);
           this.textBoxMax.TabIndex = 2;
           // 
           // tableLayoutPanelMajor
           // 
           this.tableLayoutPanelMajor.AutoSize = true;
           this.tableLayoutPanelMajor.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
           this.tableLayoutPanelMajor.ColumnCount = 4;
           this.tableLayoutPanelMajor.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelMajor.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelMajor.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelMajor.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 40F));
           // The major unit row repeats the layout. Its text box is validated as a unit, not a
           // scale value, by OnFormatChanged.
           this.tableLayoutPanelMajor.Controls.Add(this.radioButtonMajorAuto, 0, 0);
           this.tableLayoutPanelMajor.Controls.Add(this.radioButtonMajorManual, 1, 0);
           this.tableLayoutPanelMajor.Controls.Add(this.textBoxMajor, 2, 0);
           this.tableLayoutPanelMajor.Location = new System.Drawing.Point(62, 46);
           this.tableLayoutPanelMajor.Margin = new System.Windows.Forms.Padding(0);
           this.tableLayoutPanelMajor.Name = "tableLayoutPanelMajor";
           this.tableLayoutPanelMajor.RowCount = 1;
           this.tableLayoutPanelMajor.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelMajor.Size = new System.Drawing.Size(237, 23);
           this.tableLayoutPanelMajor.TabIndex = 5;
           // 
           // radioButtonMajorAuto
           // 
           this.radioButtonMajorAuto.AutoSize = true;
           this.radioButtonMajorAuto.Location = new System.Drawing.Point(3, 3);
           this.radioButtonMajorAuto.Name = "radioButtonMajorAuto";
           this.radioButtonMajorAuto.Size = new System.Drawing.Size(47, 17);
           this.radioButtonMajorAuto.TabIndex = 0;
           this.radioButtonMajorAuto.TabStop = true;
           this.radioButtonMajorAuto.Text = "Au&to";
           this.radioButtonMajorAuto.UseVisualStyleBackColor = true;
           this.radioButtonMajorAuto.CheckedChanged += new System.EventHandler(this.OnCheckedChanged);
           // 
           // radioButtonMajorManual
           // 
           this.radioButtonMajorManual.AutoSize = true;
           this.radioButtonMajorManual.Location = new System.Drawing.Point(56, 3);
           this.radioButtonMajorManual.Name = "radioButtonMajorManual";
           this.radioButtonMajorManual.Size = new System.Drawing.Size(60, 17);
           this.radioButtonMajorManual.TabIndex = 1;
           this.radioButtonMajorManual.TabStop = true;
           this.radioButtonMajorManual.Text = "Man&ual";
           this.radioButtonMajorManual.UseVisualStyleBackColor = true;
           this.radioButtonMajorManual.CheckedChanged += new System.EventHandler(this.OnCheckedChanged);
           // 
           // textBoxMajor
           // 
           this.textBoxMajor.Location = new System.Drawing.Point(122, 0);
           this.textBoxMajor.Margin = new System.Windows.Forms.Padding(3, 0, 0, 0);
           this.textBoxMajor.Name = "textBoxMajor";
           this.textBoxMajor.Size = new System.Drawing.Size(75, 20);
           this.textBoxMajor.TabIndex = 2;
           // 
           // tableLayoutPanelMinor
           // 
           this.tableLayoutPanelMinor.AutoSize = true;
           this.tableLayoutPanelMinor.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
           this.tableLayoutPanelMinor.ColumnCount = 4;
           this.tableLayoutPanelMinor.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelMinor.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelMinor.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelMinor.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 40F));
           // Children are added in reverse order compared with the other rows, but the cell
           // coordinates give the same left-to-right layout.
           this.tableLayoutPanelMinor.Controls.Add(this.textBoxMinor, 2, 0);
           this.tableLayoutPanelMinor.Controls.Add(this.radioButtonMinorManual, 1, 0);
           this.tableLayoutPanelMinor.Controls.Add(this.radioButtonMinorAuto, 0, 0);
           this.tableLayoutPanelMinor.Location = new System.Drawing.Point(62, 69);
           this.tableLayoutPanelMinor.Margin = new System.Windows.Forms.Padding(0);
           this.tableLayoutPanelMinor.Name = "tableLayoutPanelMinor";
           this.tableLayoutPanelMinor.RowCount = 1;
           this.tableLayoutPanelMinor.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelMinor.Size = new System.Drawing.Size(237, 23);
           this.tableLayoutPanelMinor.TabIndex = 7;
           // 
           // textBoxMinor
           // 
           this.textBoxMinor.Location = new System.Drawing.Point(122, 0);
           this.textBoxMinor.Margin = new System.Windows.Forms.Padding(3, 0, 0, 0);
           this.textBoxMinor.Name = "textBoxMinor";
           this.textBoxMinor.Size = new System.Drawing.Size(75, 20);
           this.textBoxMinor.TabIndex = 2;
           // 
           // radioButtonMinorManual
           // 
           this.radioButtonMinorManual.AutoSize = true;
           this.radioButtonMinorManual.Location = new System.Drawing.Point(56, 3);
           this.radioButtonMinorManual.Name = "radioButtonMinorManual";
           this.radioButtonMinorManual.Size = new System.Drawing.Size(60, 17);
           this.radioButtonMinorManual.TabIndex = 1;
           this.radioButtonMinorManual.TabStop = true;
           this.radioButtonMinorManual.Text = "Man&ual";
           this.radioButtonMinorManual.UseVisualStyleBackColor = true;
           this.radioButtonMinorManual.CheckedChanged += new System.EventHandler(this.OnCheckedChanged);
           // 
           // radioButtonMinorAuto
           // 
           this.radioButtonMinorAuto.AutoSize = true;
           this.radioButtonMinorAuto.Location = new System.Drawing.Point(3, 3);
           this.radioButtonMinorAuto.Name = "radioButtonMinorAuto";
           this.radioButtonMinorAuto.Size = new System.Drawing.Size(47, 17);
           this.radioButtonMinorAuto.TabIndex = 0;
           this.radioButtonMinorAuto.TabStop = true;
           this.radioButtonMinorAuto.Text = "Aut&o";
           this.radioButtonMinorAuto.UseVisualStyleBackColor = true;
           // Auto is wired like the other rows, so only the radio that becomes checked is
           // forwarded.
           this.radioButtonMinorAuto.CheckedChanged += new System.EventHandler(this.OnCheckedChanged);
           // 
           // tableLayoutPanelLogarithmic
           // 
           this.tableLayoutPanelLogarithmic.AutoSize = true;
           this.tableLayoutPanelLogarithmic.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
           // Columns: check box, a fixed 5-pixel gap, the base label, the base box, and a fixed
           // 40-pixel tail.
           this.tableLayoutPanelLogarithmic.ColumnCount = 5;
           this.tableLayoutPanelLogarithmic.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelLogarithmic.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 5F));
           this.tableLayoutPanelLogarithmic.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelLogarithmic.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
           this.tableLayoutPanelLogarithmic.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 40F));
           this.tableLayoutPanelLogarithmic.Controls.Add(this.checkBoxLogarithmic, 0, 0);
           this.tableLayoutPanelLogarithmic.Controls.Add(this.labelLogBase, 2, 0);
           this.tableLayoutPanelLogarithmic.Controls.Add(this.textBoxLogBase, 3, 0);
           this.tableLayoutPanelLogarithmic.Location = new System.Drawing.Point(11, 251);
           this.tableLayoutPanelLogarithmic.Name = "tableLayoutPanelLogarithmic";
           this.tableLayoutPanelLogarithmic.RowCount = 1;
           this.tableLayoutPanelLogarithmic.RowStyles.Add(new System.Windows.Forms.RowStyle());
           this.tableLayoutPanelLogarithmic.Size = new System.Drawing.Size(221, 20);
           this.tableLayoutPanelLogarithmic.TabIndex = 4;
           // 
           // checkBoxLogarithmic
           // 
           this.checkBoxLogarithmic.Anchor = System.Windows.Forms.AnchorStyles.Left;
           this.checkBoxLogarithmic.AutoSize = true;
           this.checkBoxLogarithmic.Location = new System.Drawing.Point(6, 1);
           // A 6-pixel left margin indents the check box relative to the scale rows above.
           this.checkBoxLogarithmic.Margin = new System.Windows.Forms.Padding(6, 0, 0, 0);
           this.checkBoxLogarithmic.Name = "checkBoxLogarithmic";
           this.checkBoxLogarithmic.Size = new System.Drawing.Size(80, 17);
           this.checkBoxLogarithmic.TabIndex = 0;
           this.checkBoxLogarithmic.Text = "&Logarithmic";
           this.checkBoxLogarithmic.UseVisualStyleBackColor = true;
           // Uses OnChanged rather than OnCheckedChanged, because both ticking and unticking must
           // send a scale type command.
           this.checkBoxLogarithmic.CheckedChanged += new System.EventHandler(this.OnChanged);
           // 
           // labelLogBase
           // 
           this.labelLogBase.Anchor = System.Windows.Forms.AnchorStyles.Left;
           this.labelLogBase.AutoSize = true;
           this.labelLogBase.Location = new System.Drawing.Point(97, 3);
           // The base label has its own margin so it sits apart from the check box, and it is
           // enabled only while Logarithmic is ticked.
           this.labelLogBase.Margin = new System.Windows.Forms.Padding(6, 0, 3, 0);
           this.labelLogBase.Name = "labelLogBase";
           this.labelLogBase.Size = new System.Drawing.Size(34, 13);
           this.labelLogBase.TabIndex = 1;
           this.labelLogBase.Text = "&Base:";
           // 
           // textBoxLogBase
           // 
           this.textBoxLogBase.Location = new System.Drawing.Point(134, 0);
           // Zero margin; the width of 47 is narrower than the other value boxes.
           this.textBoxLogBase.Margin = new System.Windows.Forms.Padding(0);
           this.textBoxLogBase.Name = "textBoxLogBase";
           this.textBoxLogBase.Size = new System.Drawing.Size(47, 20);
           this.textBoxLogBase.TabIndex = 2;
           // 
           // PanelChartAxisValue
           // 
           this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
           this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
           // The main table is the panel's only direct child; everything else hangs below it.
           this.Controls.Add(this.tableLayoutPanelMain);
           this.Name = "PanelChartAxisValue";
           this.Size = new System.Drawing.Size(480, 480);
           // Resumes layout from the outermost table inward. PerformLayout applies the pending
           // changes, and the panel's own layout resumes last to pair with the SuspendLayout on
           // the panel.
           this.tableLayoutPanelMain.ResumeLayout(false);
           this.tableLayoutPanelMain.PerformLayout();
           this.tableLayoutPanelCrosses.ResumeLayout(false);
           this.tableLayoutPanelCrosses.PerformLayout();
           this.tableLayoutPanelDisplayOptions.ResumeLayout(false);
           this.tableLayoutPanelDisplayOptions.PerformLayout();
           this.tableLayoutPanelOptions.ResumeLayout(false);
           this.tableLayoutPanelOptions.PerformLayout();
           this.tableLayoutPanelTickLabels.ResumeLayout(false);
           this.tableLayoutPanelTickLabels.PerformLayout();
           this.tableLayoutPanelScale.ResumeLayout(false);
           this.tableLayoutPanelScale.PerformLayout();
           this.tableLayoutPanelMin.ResumeLayout(false);
           this.tableLayoutPanelMin.PerformLayout();
           this.tableLayoutPanelMax.ResumeLayout(false);
           this.tableLayoutPanelMax.PerformLayout();
           this.tableLayoutPanelMajor.ResumeLayout(false);
           this.tableLayoutPanelMajor.PerformLayout();
           this.tableLayoutPanelMinor.ResumeLayout(false);
           this.tableLayoutPanelMinor.PerformLayout();
           this.tableLayoutPanelLogarithmic.ResumeLayout(false);
           this.tableLayoutPanelLogarithmic.PerformLayout();
           this.ResumeLayout(false);
       }
	#endregion
}

/*
 * Edits a chart category axis through a WinForms panel. Axis values are copied into check boxes,
 * combo boxes, radio buttons and numeric text boxes, and each user edit is turned into one axis
 * command. SetAxis stores the axis and then asks the base to reload. Control events pass the
 * sender to the base HandleChange; ApplyChange finds which control it was by reference and builds
 * an options, tick-spacing or crosses command. Feature flags and the adapter's axis info decide
 * which values LoadValues copies and which controls UpdateControlStates enables.
 */
using System;
using System.Windows.Forms;

using SpreadsheetGear.Charts;

class PanelChartAxisCategory : PanelChartAxisBase
{
	/// <summary>
	/// Set only by SetAxis. Every other member reads the axis through this field, so SetAxis must
	/// run before LoadValues, ApplyChange or UpdateControlStates.
	/// </summary>
	private IAxis axis;
	/// <summary>
	/// These three editors wrap the three numeric text boxes. ApplyChange reads the typed values
	/// through them after calling EndEdit.
	/// </summary>
	private NumericTextBoxEditor tickMarkSpacingEditor;
	private NumericTextBoxEditor tickLabelSpacingEditor;
	private NumericTextBoxEditor crossesAtEditor;
	private System.ComponentModel.IContainer components;
	private TableLayoutPanel tableLayoutPanelMain;
	private LabelSeparatorControl lineLabelDisplayOptions;
	private TableLayoutPanel tableLayoutPanelOptions2;
	private PanelCheckBox checkBoxHasAxis;
	private PanelCheckBox checkBoxHasMajorGridlines;
	private PanelCheckBox checkBoxReversed;
	private LabelSeparatorControl lineLabelScale;
	private Label labelMajorTickMark;
	private Label labelTickLabelPosition;
	private ComboBox comboBoxMajorTickMark;
	private ComboBox comboBoxTickLabelPosition;
	private Label labelTickMarkSpacing;
	private Label labelTickLabelSpacing;
	private PanelRadioButton radioButtonTickLabelSpacingAuto;
	private PanelRadioButton radioButtonTickLabelSpacingManual;
	private TextBox textBoxTickMarkSpacing;
	private TextBox textBoxTickLabelSpacing;
	private TableLayoutPanel tableLayoutPanelCrosses;
	private PanelRadioButton radioButtonCrossesAuto;
	private PanelRadioButton radioButtonCrossesMax;
	private PanelRadioButton radioButtonCrossesCustom;
	private TextBox textBoxCrosses;
	private LabelSeparatorControl lineLabelCrosses;
	private TableLayoutPanel tableLayoutPanelOptions;
	private TableLayoutPanel tableLayoutPanelDisplayOptions;
	private TableLayoutPanel tableLayoutPanelTickLabelSpacing;
	private TableLayoutPanel tableLayoutPanelScale;
	private PanelCheckBox checkBoxCrossBetween;
	private PanelRadioButton radioButtonCrossesMin;
	private PanelCheckBox checkBoxHasMinorGridlines;
	private ComboBox comboBoxMinorTickMark;
	private Label labelMinorTickMark;

	#region Constructors
	/// <summary>
	/// Passes a null context. The cast picks the PanelChartContext overload.
	/// </summary>
	public PanelChartAxisCategory() : this((PanelChartContext)null){ }
	internal PanelChartAxisCategory(PanelChartContext context) : base(context)
	{
		InitializeComponent();
		this.InitializePanel();
		// All three editors get the same bounds, 1 to int.MaxValue - 1. This includes the Double
		// editor for the crossing value.
		double min = 1;  double max = int.MaxValue - 1;
        // This must follow InitializeComponent, because the text boxes passed in are created
        // there.
        tickMarkSpacingEditor = CreateNumericEditor(textBoxTickMarkSpacing, NumericKind.Integer, min, max);
		tickLabelSpacingEditor = CreateNumericEditor(textBoxTickLabelSpacing, NumericKind.Integer, min, max);
		crossesAtEditor = CreateNumericEditor(textBoxCrosses, NumericKind.Double, min, max);
    }
	#endregion

    #region UpdateEnabledState()
	/// <summary>
	/// Disables the whole panel when the host cannot edit. It then refreshes the enabled state of
	/// each feature-dependent control.
	/// </summary>
	internal override void UpdateEnabledState()
	{
        Enabled = IsEditable;
        UpdateControlStates();
	}

    #endregion

    #region SetAxis(IAxis)
    /// <summary>
    /// The field is assigned before Reload, so anything the reload reaches already sees the new
    /// axis.
    /// </summary>
    internal void SetAxis(IAxis value)
    {
        axis = value;
        base.Reload();
    }
	#endregion

    #region LoadValues() / ApplyChange(object)
	/// <summary>
	/// The gridline, tick mark and show-axis values are always copied. The guarded sections are
	/// skipped for unsupported features, and those controls keep whatever they showed before. Each
	/// combo index is the enum value cast to int, so item order must match the numeric order of the
	/// TickMark and TickLabelPosition values.
	/// </summary>
	internal override void LoadValues()
	{
        var features = ChartPanelUtil.GetAxisFeatures(Axis);
		checkBoxHasAxis.Checked = Adapter.GetHasAxis();
		checkBoxHasMajorGridlines.Checked = Axis.HasMajorGridlines;
		checkBoxHasMinorGridlines.Checked = Axis.HasMinorGridlines;
		comboBoxMajorTickMark.SelectedIndex = (int)Axis.MajorTickMark;
		comboBoxMinorTickMark.SelectedIndex = (int)Axis.MinorTickMark;
		if((features & AxisFeatures.ReversePlotOrder) != 0)
		{
			checkBoxReversed.Checked = Axis.ReversePlotOrder;
		}
		if((features & AxisFeatures.TickLabelPosition) != 0)
		{
			comboBoxTickLabelPosition.SelectedIndex = (int)Axis.TickLabelPosition;
		}
		if((features & AxisFeatures.TickSpacing) != 0)
		{
			tickMarkSpacingEditor.SetText(Axis.TickMarkSpacing.ToString());
			tickLabelSpacingEditor.SetText(Axis.TickLabelSpacing.ToString());
			// Only the matching radio button is set here. Its group partner is never set directly.
			if(Axis.TickLabelSpacingIsAuto)
			{
    			radioButtonTickLabelSpacingAuto.Checked = true;
			}
			else
			{
    			radioButtonTickLabelSpacingManual.Checked = true;
			}
		}
		if(CanSetCrosses)
		{
			crossesAtEditor.SetText(Axis.CrossesAt.ToString());
			// There is no default case. A value outside these four leaves the crosses radio
			// buttons unchanged.
			switch(Axis.Crosses)
			{
				case AxisCrosses.Automatic: radioButtonCrossesAuto.Checked = true; break;
				case AxisCrosses.Maximum: radioButtonCrossesMax.Checked = true; break;
				case AxisCrosses.Minimum: radioButtonCrossesMin.Checked = true; break;
				case AxisCrosses.Custom: radioButtonCrossesCustom.Checked = true; break;
			}
		}
		if(CanSetAxisBetweenCategories)
		{
			checkBoxCrossBetween.Checked = Axis.AxisBetweenCategories;
		}
		((IEditableValue)tickMarkSpacingEditor).ResetModified();
		((IEditableValue)tickLabelSpacingEditor).ResetModified();
        ((IEditableValue)crossesAtEditor).ResetModified();
	}

	/// <summary>
	/// Each flag compares the sender by reference to one control. The groups are tested in order,
	/// so the first matching group builds and runs its command, and the method returns.
	/// </summary>
	internal override void ApplyChange(object sender)
	{
        var hasAxisChanged = sender == checkBoxHasAxis;
        var majorGridlinesChanged = sender == checkBoxHasMajorGridlines;
        var minorGridlinesChanged = sender == checkBoxHasMinorGridlines;
        var reversedChanged = sender == checkBoxReversed;
        var majorTickMarkChanged = sender == comboBoxMajorTickMark;
        var minorTickMarkChanged = sender == comboBoxMinorTickMark;
        var tickLabelPositionChanged = sender == comboBoxTickLabelPosition;
        var tickMarkSpacingChanged = sender == textBoxTickMarkSpacing;
        var tickLabelSpacingChanged = sender == radioButtonTickLabelSpacingAuto || sender == radioButtonTickLabelSpacingManual || sender == textBoxTickLabelSpacing;
        var crossesChanged = sender == radioButtonCrossesAuto || sender == radioButtonCrossesMax || sender == radioButtonCrossesMin ||
			sender == radioButtonCrossesCustom || sender == textBoxCrosses;
        var crossBetweenChanged = sender == checkBoxCrossBetween;
        // Because the sender is a single control, exactly one setter in this chain runs for an
        // options change.
        if(hasAxisChanged || majorGridlinesChanged || minorGridlinesChanged || reversedChanged || majorTickMarkChanged || minorTickMarkChanged || tickLabelPositionChanged)
        {
			var optionsCommand = new AxisCommands.AxisOptionsCommand(Chart, Axis);
            if(hasAxisChanged) optionsCommand.SetHasAxis(checkBoxHasAxis.Checked);
            else if(majorGridlinesChanged) optionsCommand.SetHasMajorGridlines(checkBoxHasMajorGridlines.Checked);
			else if(minorGridlinesChanged) optionsCommand.SetHasMinorGridlines(checkBoxHasMinorGridlines.Checked);
            else if(reversedChanged) optionsCommand.SetReversePlotOrder(checkBoxReversed.Checked);
            else if(majorTickMarkChanged) optionsCommand.SetMajorTickMark((TickMark)comboBoxMajorTickMark.SelectedIndex);
            else if(minorTickMarkChanged) optionsCommand.SetMinorTickMark((TickMark)comboBoxMinorTickMark.SelectedIndex);
            else if(tickLabelPositionChanged) optionsCommand.SetTickLabelPosition((TickLabelPosition)comboBoxTickLabelPosition.SelectedIndex);
            ExecuteCommand(optionsCommand);
            return ;
        }
		// A radio button sends the label spacing with the current text value. For example,
		// checking Manual with "3" typed sends 3 with auto set to false.
		if(tickMarkSpacingChanged || tickLabelSpacingChanged)
		{
            var spacingCommand = new AxisCommands.TickSpacingCommand(Chart, Axis);
            if(tickMarkSpacingChanged)
            {
                ((IEditableValue)tickMarkSpacingEditor).EndEdit();
    			spacingCommand.SetTickMarkSpacing(tickMarkSpacingEditor.GetInt32());
            }
            if(tickLabelSpacingChanged)
            {
                ((IEditableValue)tickLabelSpacingEditor).EndEdit();
                spacingCommand.SetTickLabelSpacing(tickLabelSpacingEditor.GetInt32(), radioButtonTickLabelSpacingAuto.Checked);
            }
            ExecuteCommand(spacingCommand);
    		// Re-evaluated so the label spacing text box enables or disables to follow the
    		// Auto/Manual choice just applied.
    		UpdateControlStates();
            return ;
		}
		// Any crosses radio button, the crossing value box or the cross-between check box rebuilds
		// the full crosses state from the controls.
		if(crossesChanged || crossBetweenChanged)
		{
			((IEditableValue)crossesAtEditor).EndEdit();
		    // If no radio button is checked, the mode falls through to Custom.
		    AxisCrosses crosses;
		    if(radioButtonCrossesAuto.Checked) crosses = AxisCrosses.Automatic;
			else if(radioButtonCrossesMax.Checked) crosses = AxisCrosses.Maximum;
			else if(radioButtonCrossesMin.Checked) crosses = AxisCrosses.Minimum;
			else crosses = AxisCrosses.Custom;
		    // The typed value is passed even when the mode is not Custom.
		    double crossesAt = crossesAtEditor.GetDouble();
		    var crossesCommand = new AxisCommands.CrossesCommand(Chart, Axis, crosses, crossesAt);
		    // Cross-between is set only when that check box was the sender. Otherwise the command
		    // carries just the mode and value.
		    if(crossBetweenChanged) crossesCommand.SetAxisBetweenCategories(checkBoxCrossBetween.Checked);
			ExecuteCommand(crossesCommand);
			UpdateControlStates();
        }
	}

	#endregion

    #region StatusText
	internal override string StatusText
	{
        get { return "Select or enter category axis options"; }
	}
	#endregion

    #region Axis
	/// <summary>
	/// Returns the stored interface; Adapter gives the same object as AxisAdapter.
	/// </summary>
	private IAxis Axis
	{
		get { return axis; }
	}
	#endregion

    #region Adapter
	/// <summary>
	/// Casting through object compiles for any IAxis, but a non-AxisAdapter axis throws
	/// InvalidCastException at run time.
	/// </summary>
	private AxisAdapter Adapter
	{
		get { return (AxisAdapter)(object)axis; }
	}
	#endregion

    #region Chart
    /// <summary>
    /// This is the same adapter as ChartImplementation, exposed as IChart for the command
    /// constructors.
    /// </summary>
    private IChart Chart
	{
		get { return ChartImplementation; }
	}
	#endregion

	#region ChartImplementation
	private ChartAdapter ChartImplementation
	{
        get { return Adapter.GetChart(); }
	}

	#endregion

	#region IsEditable
    /// <summary>
    /// Asks the host each time it is read, so enabled states follow later changes in editability.
    /// </summary>
    private bool IsEditable
    {
        get { return GetHost().CanEdit(); }
    }
    #endregion

    #region CanSetCrosses
    private bool CanSetCrosses
    {
        get { return Adapter.GetAxisInfo().SupportsCrosses(); }
    }
    #endregion

    #region CanSetAxisBetweenCategories
    /// <summary>
    /// Requires both axis-info support and that the axis returned by GetCrossingAxis(false) is a
    /// value axis. If either check fails, the check box is disabled and LoadValues skips it.
    /// </summary>
    private bool CanSetAxisBetweenCategories
    {
        get
        {
            return Adapter.GetAxisInfo().SupportsCrossBetween()
                && Adapter.GetCrossingAxis(false).IsValueAxis();
        }
    }
    #endregion

    #region UpdateControlStates()
    /// <summary>
    /// Each control gets two inputs: whether its feature is supported, and whether it may be edited
    /// now. The two text boxes are also editable only when Manual or Custom is checked.
    /// </summary>
    private void UpdateControlStates()
    {
        bool enabled = IsEditable;

		var features = ChartPanelUtil.GetAxisFeatures(Axis);
		var reverseSupported = (features & AxisFeatures.ReversePlotOrder) != 0;
		var tickLabelPositionSupported = (features & AxisFeatures.TickLabelPosition) != 0;
		var tickSpacingSupported = (features & AxisFeatures.TickSpacing) != 0;
        var crossesSupported = CanSetCrosses;
        var crossBetweenSupported = CanSetAxisBetweenCategories;

		ChartPanelUtil.SetEnabled(checkBoxReversed, reverseSupported, enabled);
		ChartPanelUtil.SetEnabled(labelTickLabelPosition, tickLabelPositionSupported, enabled);
		ChartPanelUtil.SetEnabled(comboBoxTickLabelPosition, tickLabelPositionSupported, enabled);
		ChartPanelUtil.SetEnabled(lineLabelScale, tickSpacingSupported, enabled);
		ChartPanelUtil.SetEnabled(tableLayoutPanelScale, tickSpacingSupported, enabled);
        ChartPanelUtil.SetEnabled(textBoxTickLabelSpacing, tickSpacingSupported, enabled && radioButtonTickLabelSpacingManual.Checked);
        ChartPanelUtil.SetEnabled(lineLabelCrosses, crossesSupported, enabled);
        ChartPanelUtil.SetEnabled(tableLayoutPanelCrosses, crossesSupported, enabled);
        ChartPanelUtil.SetEnabled(textBoxCrosses, crossesSupported, enabled && radioButtonCrossesCustom.Checked);
        ChartPanelUtil.SetEnabled(checkBoxCrossBetween, crossBetweenSupported, enabled);
    }
    #endregion

    #region OnCheckBoxCheckedChanged(object, EventArgs)
	void OnCheckBoxCheckedChanged(object sender, EventArgs e)
	{
        base.HandleChange(sender);
	}
	#endregion

    #region OnRadioButtonCheckedChanged(object, EventArgs)
	/// <summary>
	/// Switching radio buttons also raises CheckedChanged on the button losing its check.
	/// Forwarding only the checked one means one ApplyChange per switch.
	/// </summary>
	void OnRadioButtonCheckedChanged(object sender, EventArgs e)
	{
		if(((PanelRadioButton)sender).Checked) 
            base.HandleChange(sender);
	}
    #endregion

    #region OnComboBoxSelectedIndexChanged(object, EventArgs)
	void OnComboBoxSelectedIndexChanged(object sender, EventArgs e)
	{
        base.HandleChange(sender);
	}
    #endregion

    #region Dispose(bool)
    /// <summary>
    /// The designer container is disposed only on an explicit dispose, and only when one was
    /// created.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
        if(disposing && components != null)
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }
    #endregion

    #region InitializeComponent()
    /// <summary>
    /// Builds the control tree with the layout panels suspended and resumes them at the end. Only
    /// the check boxes, radio buttons and combo boxes get event handlers here.
    /// </summary>
    private void InitializeComponent()
	{
		tableLayoutPanelMain = new TableLayoutPanel();
		tableLayoutPanelCrosses = new TableLayoutPanel();
		radioButtonCrossesAuto = new PanelRadioButton();
		checkBoxCrossBetween = new PanelCheckBox();
		radioButtonCrossesMin = new PanelRadioButton();
		radioButtonCrossesMax = new PanelRadioButton();
		radioButtonCrossesCustom = new PanelRadioButton();
		textBoxCrosses = new TextBox();
		lineLabelCrosses = new LabelSeparatorControl();
		lineLabelScale = new LabelSeparatorControl();
		lineLabelDisplayOptions = new LabelSeparatorControl();
		tableLayoutPanelDisplayOptions = new TableLayoutPanel();
		tableLayoutPanelOptions = new TableLayoutPanel();
		checkBoxHasAxis = new PanelCheckBox();
		checkBoxHasMajorGridlines = new PanelCheckBox();
		checkBoxReversed = new PanelCheckBox();
		checkBoxHasMinorGridlines = new PanelCheckBox();
		tableLayoutPanelOptions2 = new TableLayoutPanel();
		comboBoxMinorTickMark = new ComboBox();
		comboBoxTickLabelPosition = new ComboBox();
		comboBoxMajorTickMark = new ComboBox();
		labelTickLabelPosition = new Label();
		labelMajorTickMark = new Label();
		labelMinorTickMark = new Label();
		tableLayoutPanelScale = new TableLayoutPanel();
		labelTickMarkSpacing = new Label();
		labelTickLabelSpacing = new Label();
		textBoxTickMarkSpacing = new TextBox();
		tableLayoutPanelTickLabelSpacing = new TableLayoutPanel();
		radioButtonTickLabelSpacingAuto = new PanelRadioButton();
		radioButtonTickLabelSpacingManual = new PanelRadioButton();
		textBoxTickLabelSpacing = new TextBox();
		tableLayoutPanelMain.SuspendLayout();
		tableLayoutPanelCrosses.SuspendLayout();
		tableLayoutPanelDisplayOptions.SuspendLayout();
		tableLayoutPanelOptions.SuspendLayout();
		tableLayoutPanelOptions2.SuspendLayout();
		tableLayoutPanelScale.SuspendLayout();
		tableLayoutPanelTickLabelSpacing.SuspendLayout();
		SuspendLayout();
		// tableLayoutPanelMain
		tableLayoutPanelMain.ColumnCount = 1;
		tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
		tableLayoutPanelMain.Controls.Add(tableLayoutPanelCrosses, 0, 7);
		tableLayoutPanelMain.Controls.Add(lineLabelCrosses, 0, 6);
		tableLayoutPanelMain.Controls.Add(lineLabelScale, 0, 3);
		tableLayoutPanelMain.Controls.Add(lineLabelDisplayOptions, 0, 0);
		tableLayoutPanelMain.Controls.Add(tableLayoutPanelDisplayOptions, 0, 1);
		tableLayoutPanelMain.Controls.Add(tableLayoutPanelScale, 0, 4);
		tableLayoutPanelMain.Dock = DockStyle.Fill;
		tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
		tableLayoutPanelMain.Margin = new Padding(0);
		tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		tableLayoutPanelMain.Padding = new Padding(8, 5, 8, 8);
		tableLayoutPanelMain.RowCount = 8;
		tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 5F));
		tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 5F));
		tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		tableLayoutPanelMain.Size = new System.Drawing.Size(480, 480);
		tableLayoutPanelMain.TabIndex = 0;
		// tableLayoutPanelCrosses
		tableLayoutPanelCrosses.AutoSize = true;
		tableLayoutPanelCrosses.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		tableLayoutPanelCrosses.ColumnCount = 6;
		tableLayoutPanelCrosses.ColumnStyles.Add(new ColumnStyle());
		tableLayoutPanelCrosses.ColumnStyles.Add(new ColumnStyle());
		tableLayoutPanelCrosses.ColumnStyles.Add(new ColumnStyle());
		tableLayoutPanelCrosses.ColumnStyles.Add(new ColumnStyle());
		tableLayoutPanelCrosses.ColumnStyles.Add(new ColumnStyle());
		tableLayoutPanelCrosses.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 40F));
		tableLayoutPanelCrosses.Controls.Add(radioButtonCrossesAuto, 0, 0);
		tableLayoutPanelCrosses.Controls.Add(checkBoxCrossBetween, 0, 1);
		tableLayoutPanelCrosses.Controls.Add(radioButtonCrossesMin, 1, 0);
		tableLayoutPanelCrosses.Controls.Add(radioButtonCrossesMax, 2, 0);
		tableLayoutPanelCrosses.Controls.Add(radioButtonCrossesCustom, 3, 0);
		tableLayoutPanelCrosses.Controls.Add(textBoxCrosses, 4, 0);
		tableLayoutPanelCrosses.Location = new System.Drawing.Point(11, 237);
		tableLayoutPanelCrosses.Name = "tableLayoutPanelCrosses";
		tableLayoutPanelCrosses.RowCount = 2;
		tableLayoutPanelCrosses.RowStyles.Add(new RowStyle());
		tableLayoutPanelCrosses.RowStyles.Add(new RowStyle());
		tableLayoutPanelCrosses.RowStyles.Add(new RowStyle(SizeType.Absolute, 20F));
		tableLayoutPanelCrosses.Size = new System.Drawing.Size(387, 49);
		tableLayoutPanelCrosses.TabIndex = 5;
		// radioButtonCrossesAuto
		radioButtonCrossesAuto.AutoSize = true;
		radioButtonCrossesAuto.Location = new System.Drawing.Point(3, 3);
		radioButtonCrossesAuto.Name = "radioButtonCrossesAuto";
		radioButtonCrossesAuto.Size = new System.Drawing.Size(47, 17);
		radioButtonCrossesAuto.TabIndex = 0;
		radioButtonCrossesAuto.TabStop = true;
		radioButtonCrossesAuto.Text = "Aut&o";
		radioButtonCrossesAuto.UseVisualStyleBackColor = true;
		radioButtonCrossesAuto.CheckedChanged += new EventHandler(OnRadioButtonCheckedChanged);
		// checkBoxCrossBetween
		checkBoxCrossBetween.AutoSize = true;
		tableLayoutPanelCrosses.SetColumnSpan(checkBoxCrossBetween, 5);
		checkBoxCrossBetween.Location = new System.Drawing.Point(3, 29);
		checkBoxCrossBetween.Name = "checkBoxCrossBetween";
		checkBoxCrossBetween.Size = new System.Drawing.Size(180, 17);
		checkBoxCrossBetween.TabIndex = 5;
		checkBoxCrossBetween.Text = "Axis crosses &between categories";
		checkBoxCrossBetween.UseVisualStyleBackColor = true;
		checkBoxCrossBetween.CheckedChanged += new EventHandler(OnCheckBoxCheckedChanged);
		// radioButtonCrossesMin
		radioButtonCrossesMin.AutoSize = true;
		radioButtonCrossesMin.Location = new System.Drawing.Point(56, 3);
		radioButtonCrossesMin.Name = "radioButtonCrossesMin";
		radioButtonCrossesMin.Size = new System.Drawing.Size(66, 17);
		radioButtonCrossesMin.TabIndex = 1;
		radioButtonCrossesMin.TabStop = true;
		radioButtonCrossesMin.Text = "M&inimum";
		radioButtonCrossesMin.UseVisualStyleBackColor = true;
		radioButtonCrossesMin.CheckedChanged += new EventHandler(OnRadioButtonCheckedChanged);
		// radioButtonCrossesMax
		radioButtonCrossesMax.AutoSize = true;
		radioButtonCrossesMax.Location = new System.Drawing.Point(128, 3);
		radioButtonCrossesMax.Name = "radioButtonCrossesMax";
		radioButtonCrossesMax.Size = new System.Drawing.Size(69, 17);
		radioButtonCrossesMax.TabIndex = 2;
		radioButtonCrossesMax.TabStop = true;
		radioButtonCrossesMax.Text = "Ma&ximum";
		radioButtonCrossesMax.UseVisualStyleBackColor = true;
		radioButtonCrossesMax.CheckedChanged += new EventHandler(OnRadioButtonCheckedChanged);
		// radioButtonCrossesCustom
		radioButtonCrossesCustom.AutoSize = true;
		radioButtonCrossesCustom.Location = new System.Drawing.Point(203, 3);
		radioButtonCrossesCustom.Name = "radioButtonCrossesCustom";
		radioButtonCrossesCustom.Size = new System.Drawing.Size(60, 17);
		radioButtonCrossesCustom.TabIndex = 3;
		radioButtonCrossesCustom.TabStop = true;
		radioButtonCrossesCustom.Text = "&Custom";
		radioButtonCrossesCustom.UseVisualStyleBackColor = true;
		radioButtonCrossesCustom.CheckedChanged += new EventHandler(OnRadioButtonCheckedChanged);
		// textBoxCrosses
		textBoxCrosses.Location = new System.Drawing.Point(269, 3);
		textBoxCrosses.Name = "textBoxCrosses";
		textBoxCrosses.Size = new System.Drawing.Size(75, 20);
		textBoxCrosses.TabIndex = 4;
		// lineLabelCrosses
		lineLabelCrosses.Dock = DockStyle.Top;
		lineLabelCrosses.Location = new System.Drawing.Point(11, 216);
		lineLabelCrosses.Name = "lineLabelCrosses";
		lineLabelCrosses.Size = new System.Drawing.Size(458, 15);
		lineLabelCrosses.TabIndex = 4;
		lineLabelCrosses.TabStop = false;
		lineLabelCrosses.Text = "Axis crosses";
		// lineLabelScale
		lineLabelScale.Dock = DockStyle.Top;
		lineLabelScale.Location = new System.Drawing.Point(11, 132);
		lineLabelScale.Name = "lineLabelScale";
		lineLabelScale.Size = new System.Drawing.Size(458, 15);
		lineLabelScale.TabIndex = 2;
		lineLabelScale.TabStop = false;
		lineLabelScale.Text = "Category scale";
		// lineLabelDisplayOptions
		lineLabelDisplayOptions.Dock = DockStyle.Top;
		lineLabelDisplayOptions.Location = new System.Drawing.Point(11, 8);
		lineLabelDisplayOptions.Name = "lineLabelDisplayOptions";
		lineLabelDisplayOptions.Size = new System.Drawing.Size(458, 15);
		lineLabelDisplayOptions.TabIndex = 0;
		lineLabelDisplayOptions.TabStop = false;
		lineLabelDisplayOptions.Text = "Display options";
		// tableLayoutPanelDisplayOptions
		tableLayoutPanelDisplayOptions.AutoSize = true;
		tableLayoutPanelDisplayOptions.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		tableLayoutPanelDisplayOptions.ColumnCount = 2;
		tableLayoutPanelDisplayOptions.ColumnStyles.Add(new ColumnStyle());
		tableLayoutPanelDisplayOptions.ColumnStyles.Add(new ColumnStyle());
		tableLayoutPanelDisplayOptions.Controls.Add(tableLayoutPanelOptions, 0, 0);
		tableLayoutPanelDisplayOptions.Controls.Add(tableLayoutPanelOptions2, 1, 0);
		tableLayoutPanelDisplayOptions.Location = new System.Drawing.Point(8, 26);
		tableLayoutPanelDisplayOptions.Margin = new Padding(0);
		tableLayoutPanelDisplayOptions.Name = "tableLayoutPanelDisplayOptions";
		tableLayoutPanelDisplayOptions.RowCount = 1;
		tableLayoutPanelDisplayOptions.RowStyles.Add(new RowStyle());
		tableLayoutPanelDisplayOptions.Size = new System.Drawing.Size(319, 98);
		tableLayoutPanelDisplayOptions.TabIndex = 1;
		// tableLayoutPanelOptions
		tableLayoutPanelOptions.AutoSize = true;
		tableLayoutPanelOptions.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		tableLayoutPanelOptions.ColumnCount = 1;
		tableLayoutPanelOptions.ColumnStyles.Add(new ColumnStyle());
		tableLayoutPanelOptions.Controls.Add(checkBoxHasAxis, 0, 0);
		tableLayoutPanelOptions.Controls.Add(checkBoxHasMajorGridlines, 0, 1);
		tableLayoutPanelOptions.Controls.Add(checkBoxReversed, 0, 3);
		tableLayoutPanelOptions.Controls.Add(checkBoxHasMinorGridlines, 0, 2);
		tableLayoutPanelOptions.Location = new System.Drawing.Point(3, 3);
		tableLayoutPanelOptions.Name = "tableLayoutPanelOptions";
		tableLayoutPanelOptions.RowCount = 4;
		tableLayoutPanelOptions.RowStyles.Add(new RowStyle());
		tableLayoutPanelOptions.RowStyles.Add(new RowStyle());
		tableLayoutPanelOptions.RowStyles.Add(new RowStyle());
		tableLayoutPanelOptions.RowStyles.Add(new RowStyle());
		tableLayoutPanelOptions.Size = new System.Drawing.Size(100, 92);
		tableLayoutPanelOptions.TabIndex = 0;
		// checkBoxHasAxis
		checkBoxHasAxis.AutoSize = true;
		checkBoxHasAxis.Location = new System.Drawing.Point(3, 3);
		checkBoxHasAxis.Name = "checkBoxHasAxis";
		checkBoxHasAxis.Size = new System.Drawing.Size(74, 17);
		checkBoxHasAxis.TabIndex = 0;
		checkBoxHasAxis.Text = "&Show axis";
		checkBoxHasAxis.UseVisualStyleBackColor = true;
		checkBoxHasAxis.CheckedChanged += new EventHandler(OnCheckBoxCheckedChanged);
		// checkBoxHasMajorGridlines
		checkBoxHasMajorGridlines.AutoSize = true;
		checkBoxHasMajorGridlines.Location = new System.Drawing.Point(3, 26);
		checkBoxHasMajorGridlines.Name = "checkBoxHasMajorGridlines";
		checkBoxHasMajorGridlines.Size = new System.Drawing.Size(93, 17);
		checkBoxHasMajorGridlines.TabIndex = 1;
		checkBoxHasMajorGridlines.Text = "Major gridlin&es";
		checkBoxHasMajorGridlines.UseVisualStyleBackColor = true;
		checkBoxHasMajorGridlines.CheckedChanged += new EventHandler(OnCheckBoxCheckedChanged);
		// checkBoxReversed
		checkBoxReversed.AutoSize = true;
		checkBoxReversed.Location = new System.Drawing.Point(3, 72);
		checkBoxReversed.Name = "checkBoxReversed";
		checkBoxReversed.Size = new System.Drawing.Size(94, 17);
		checkBoxReversed.TabIndex = 3;
		checkBoxReversed.Text = "&Reverse scale";
		checkBoxReversed.UseVisualStyleBackColor = true;
		checkBoxReversed.CheckedChanged += new EventHandler(OnCheckBoxCheckedChanged);
		// checkBoxHasMinorGridlines
		checkBoxHasMinorGridlines.AutoSize = true;
		checkBoxHasMinorGridlines.Location = new System.Drawing.Point(3, 49);
		checkBoxHasMinorGridlines.Name = "checkBoxHasMinorGridlines";
		checkBoxHasMinorGridlines.Size = new System.Drawing.Size(93, 17);
		checkBoxHasMinorGridlines.TabIndex = 2;
		checkBoxHasMinorGridlines.Text = "Minor gri&dlines";
		checkBoxHasMinorGridlines.UseVisualStyleBackColor = true;
		checkBoxHasMinorGridlines.CheckedChanged += new EventHandler(OnCheckBoxCheckedChanged);
		// tableLayoutPanelOptions2
		tableLayoutPanelOptions2.AutoSize = true;
		tableLayoutPanelOptions2.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		tableLayoutPanelOptions2.ColumnCount = 2;
		tableLayoutPanelOptions2.ColumnStyles.Add(new ColumnStyle());
		tableLayoutPanelOptions2.ColumnStyles.Add(new ColumnStyle());
		tableLayoutPanelOptions2.Controls.Add(comboBoxMinorTickMark, 1, 1);
		tableLayoutPanelOptions2.Controls.Add(comboBoxTickLabelPosition, 1, 2);
		tableLayoutPanelOptions2.Controls.Add(comboBoxMajorTickMark, 1, 0);
		tableLayoutPanelOptions2.Controls.Add(labelTickLabelPosition, 0, 2);
		tableLayoutPanelOptions2.Controls.Add(labelMajorTickMark, 0, 0);
		tableLayoutPanelOptions2.Controls.Add(labelMinorTickMark, 0, 1);
		tableLayoutPanelOptions2.Location = new System.Drawing.Point(109, 3);
		tableLayoutPanelOptions2.Name = "tableLayoutPanelOptions2";
		tableLayoutPanelOptions2.RowCount = 3;
		tableLayoutPanelOptions2.RowStyles.Add(new RowStyle());
		tableLayoutPanelOptions2.RowStyles.Add(new RowStyle());
		tableLayoutPanelOptions2.RowStyles.Add(new RowStyle());
		tableLayoutPanelOptions2.Size = new System.Drawing.Size(207, 81);
		tableLayoutPanelOptions2.TabIndex = 1;
		// comboBoxMinorTickMark
		comboBoxMinorTickMark.DropDownStyle = ComboBoxStyle.DropDownList;
		comboBoxMinorTickMark.FormattingEnabled = true;
		comboBoxMinorTickMark.Items.AddRange(new object[]
		{
			"None",
			"Inside",
			"Outside",
			"Cross"
		}
		);
		comboBoxMinorTickMark.Location = new System.Drawing.Point(104, 30);
		comboBoxMinorTickMark.Name = "comboBoxMinorTickMark";
		comboBoxMinorTickMark.Size = new System.Drawing.Size(100, 21);
		comboBoxMinorTickMark.TabIndex = 3;
		comboBoxMinorTickMark.SelectedIndexChanged += new EventHandler(OnComboBoxSelectedIndexChanged);
		// comboBoxTickLabelPosition
		comboBoxTickLabelPosition.DropDownStyle = ComboBoxStyle.DropDownList;
		comboBoxTickLabelPosition.FormattingEnabled = true;
		comboBoxTickLabelPosition.Items.AddRange(new object[]
		{
			"None",
			"Low",
			"High",
			"Next to Axis"
		}
		);
		comboBoxTickLabelPosition.Location = new System.Drawing.Point(104, 57);
		comboBoxTickLabelPosition.Name = "comboBoxTickLabelPosition";
		comboBoxTickLabelPosition.Size = new System.Drawing.Size(100, 21);
		comboBoxTickLabelPosition.TabIndex = 5;
		comboBoxTickLabelPosition.SelectedIndexChanged += new EventHandler(OnComboBoxSelectedIndexChanged);
		// comboBoxMajorTickMark
		comboBoxMajorTickMark.DropDownStyle = ComboBoxStyle.DropDownList;
		comboBoxMajorTickMark.FormattingEnabled = true;
		comboBoxMajorTickMark.Items.AddRange(new object[]
		{
			"None",
			"Inside",
			"Outside",
			"Cross"
		}
		);
		comboBoxMajorTickMark.Location = new System.Drawing.Point(104, 3);
		comboBoxMajorTickMark.Name = "comboBoxMajorTickMark";
		comboBoxMajorTickMark.Size = new System.Drawing.Size(100, 21);
		comboBoxMajorTickMark.TabIndex = 1;
		comboBoxMajorTickMark.SelectedIndexChanged += new EventHandler(OnComboBoxSelectedIndexChanged);
		// labelTickLabelPosition
		labelTickLabelPosition.Anchor = AnchorStyles.Left;
		labelTickLabelPosition.AutoSize = true;
		labelTickLabelPosition.Location = new System.Drawing.Point(3, 61);
		labelTickLabelPosition.Name = "labelTickLabelPosition";
		labelTickLabelPosition.Size = new System.Drawing.Size(95, 13);
		labelTickLabelPosition.TabIndex = 4;
		labelTickLabelPosition.Text = "Tick label &position:";
		// labelMajorTickMark
		labelMajorTickMark.Anchor = AnchorStyles.Left;
		labelMajorTickMark.AutoSize = true;
		labelMajorTickMark.Location = new System.Drawing.Point(3, 7);
		labelMajorTickMark.Name = "labelMajorTickMark";
		labelMajorTickMark.Size = new System.Drawing.Size(87, 13);
		labelMajorTickMark.TabIndex = 0;
		labelMajorTickMark.Text = "Major tic&k marks:";
		// labelMinorTickMark
		labelMinorTickMark.Anchor = AnchorStyles.Left;
		labelMinorTickMark.AutoSize = true;
		labelMinorTickMark.Location = new System.Drawing.Point(3, 34);
		labelMinorTickMark.Name = "labelMinorTickMark";
		labelMinorTickMark.Size = new System.Drawing.Size(87, 13);
		labelMinorTickMark.TabIndex = 2;
		labelMinorTickMark.Text = "Minor tic&k marks:";
		// tableLayoutPanelScale
		tableLayoutPanelScale.AutoSize = true;
		tableLayoutPanelScale.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		tableLayoutPanelScale.ColumnCount = 2;
		tableLayoutPanelScale.ColumnStyles.Add(new ColumnStyle());
		tableLayoutPanelScale.ColumnStyles.Add(new ColumnStyle());
		tableLayoutPanelScale.Controls.Add(labelTickMarkSpacing, 0, 0);
		tableLayoutPanelScale.Controls.Add(labelTickLabelSpacing, 0, 1);
		tableLayoutPanelScale.Controls.Add(textBoxTickMarkSpacing, 1, 0);
		tableLayoutPanelScale.Controls.Add(tableLayoutPanelTickLabelSpacing, 1, 1);
		tableLayoutPanelScale.Location = new System.Drawing.Point(11, 153);
		tableLayoutPanelScale.Name = "tableLayoutPanelScale";
		tableLayoutPanelScale.RowCount = 2;
		tableLayoutPanelScale.RowStyles.Add(new RowStyle());
		tableLayoutPanelScale.RowStyles.Add(new RowStyle());
		tableLayoutPanelScale.Size = new System.Drawing.Size(353, 52);
		tableLayoutPanelScale.TabIndex = 3;
		// labelTickMarkSpacing
		labelTickMarkSpacing.Anchor = AnchorStyles.Left;
		labelTickMarkSpacing.AutoSize = true;
		labelTickMarkSpacing.Location = new System.Drawing.Point(3, 6);
		labelTickMarkSpacing.Name = "labelTickMarkSpacing";
		labelTickMarkSpacing.Size = new System.Drawing.Size(107, 13);
		labelTickMarkSpacing.TabIndex = 0;
		labelTickMarkSpacing.Text = "Tick mark &frequency:";
		// labelTickLabelSpacing
		labelTickLabelSpacing.Anchor = AnchorStyles.Left;
		labelTickLabelSpacing.AutoSize = true;
		labelTickLabelSpacing.Location = new System.Drawing.Point(3, 32);
		labelTickLabelSpacing.Name = "labelTickLabelSpacing";
		labelTickLabelSpacing.Size = new System.Drawing.Size(106, 13);
		labelTickLabelSpacing.TabIndex = 2;
		labelTickLabelSpacing.Text = "Tick label frequency:";
		// textBoxTickMarkSpacing
		textBoxTickMarkSpacing.Location = new System.Drawing.Point(116, 3);
		textBoxTickMarkSpacing.Name = "textBoxTickMarkSpacing";
		textBoxTickMarkSpacing.Size = new System.Drawing.Size(75, 20);
		textBoxTickMarkSpacing.TabIndex = 1;
		// tableLayoutPanelTickLabelSpacing
		tableLayoutPanelTickLabelSpacing.AutoSize = true;
		tableLayoutPanelTickLabelSpacing.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		tableLayoutPanelTickLabelSpacing.ColumnCount = 4;
		tableLayoutPanelTickLabelSpacing.ColumnStyles.Add(new ColumnStyle());
		tableLayoutPanelTickLabelSpacing.ColumnStyles.Add(new ColumnStyle());
		tableLayoutPanelTickLabelSpacing.ColumnStyles.Add(new ColumnStyle());
		tableLayoutPanelTickLabelSpacing.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 40F));
		tableLayoutPanelTickLabelSpacing.Controls.Add(radioButtonTickLabelSpacingAuto, 0, 0);
		tableLayoutPanelTickLabelSpacing.Controls.Add(radioButtonTickLabelSpacingManual, 1, 0);
		tableLayoutPanelTickLabelSpacing.Controls.Add(textBoxTickLabelSpacing, 2, 0);
		tableLayoutPanelTickLabelSpacing.Location = new System.Drawing.Point(113, 26);
		tableLayoutPanelTickLabelSpacing.Margin = new Padding(0);
		tableLayoutPanelTickLabelSpacing.Name = "tableLayoutPanelTickLabelSpacing";
		tableLayoutPanelTickLabelSpacing.RowCount = 1;
		tableLayoutPanelTickLabelSpacing.RowStyles.Add(new RowStyle());
		tableLayoutPanelTickLabelSpacing.Size = new System.Drawing.Size(240, 26);
		tableLayoutPanelTickLabelSpacing.TabIndex = 3;
		// radioButtonTickLabelSpacingAuto
		radioButtonTickLabelSpacingAuto.AutoSize = true;
		radioButtonTickLabelSpacingAuto.Location = new System.Drawing.Point(3, 3);
		radioButtonTickLabelSpacingAuto.Name = "radioButtonTickLabelSpacingAuto";
		radioButtonTickLabelSpacingAuto.Size = new System.Drawing.Size(47, 17);
		radioButtonTickLabelSpacingAuto.TabIndex = 0;
		radioButtonTickLabelSpacingAuto.TabStop = true;
		radioButtonTickLabelSpacingAuto.Text = "&Auto";
		radioButtonTickLabelSpacingAuto.UseVisualStyleBackColor = true;
		radioButtonTickLabelSpacingAuto.CheckedChanged += new EventHandler(OnRadioButtonCheckedChanged);
		// radioButtonTickLabelSpacingManual
		radioButtonTickLabelSpacingManual.AutoSize = true;
		radioButtonTickLabelSpacingManual.Location = new System.Drawing.Point(56, 3);
		radioButtonTickLabelSpacingManual.Name = "radioButtonTickLabelSpacingManual";
		radioButtonTickLabelSpacingManual.Size = new System.Drawing.Size(60, 17);
		radioButtonTickLabelSpacingManual.TabIndex = 1;
		radioButtonTickLabelSpacingManual.TabStop = true;
		radioButtonTickLabelSpacingManual.Text = "&Manual";
		radioButtonTickLabelSpacingManual.UseVisualStyleBackColor = true;
		radioButtonTickLabelSpacingManual.CheckedChanged += new EventHandler(OnRadioButtonCheckedChanged);
		// textBoxTickLabelSpacing
		textBoxTickLabelSpacing.Location = new System.Drawing.Point(122, 3);
		textBoxTickLabelSpacing.Name = "textBoxTickLabelSpacing";
		textBoxTickLabelSpacing.Size = new System.Drawing.Size(75, 20);
		textBoxTickLabelSpacing.TabIndex = 2;
		// PanelChartAxisCategory
		AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
		AutoScaleMode = AutoScaleMode.Font;
		Controls.Add(tableLayoutPanelMain);
		Name = "PanelChartAxisCategory";
		Size = new System.Drawing.Size(480, 480);
		tableLayoutPanelMain.ResumeLayout(false);
		tableLayoutPanelMain.PerformLayout();
		tableLayoutPanelCrosses.ResumeLayout(false);
		tableLayoutPanelCrosses.PerformLayout();
		tableLayoutPanelDisplayOptions.ResumeLayout(false);
		tableLayoutPanelDisplayOptions.PerformLayout();
		tableLayoutPanelOptions.ResumeLayout(false);
		tableLayoutPanelOptions.PerformLayout();
		tableLayoutPanelOptions2.ResumeLayout(false);
		tableLayoutPanelOptions2.PerformLayout();
		tableLayoutPanelScale.ResumeLayout(false);
		tableLayoutPanelScale.PerformLayout();
		tableLayoutPanelTickLabelSpacing.ResumeLayout(false);
		tableLayoutPanelTickLabelSpacing.PerformLayout();
		ResumeLayout(false);
    }
	#endregion
}

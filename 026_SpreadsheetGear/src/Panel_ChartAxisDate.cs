/*
 * Builds a chart panel that shows and edits the scale, display options and crossing point of a
 * date axis. InitializeAxis stores the axis and asks the base class to refresh, and UpdateDisplay
 * then copies the axis state into the controls. The control event handlers pass the changed
 * control to the base class. ControlValueChanged sorts that control into one of three groups
 * (display format, scale, or crossing) and runs one matching axis command. Workbook conversion
 * methods translate between the axis's numeric scale values and the dates shown in the pickers.
 * UpdateControls enables each value input only while its Manual or Custom option is selected.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Charts;
using SpreadsheetGear.Commands;

internal class Panel_ChartAxisDate : ChartAxisPanelBase
{
    /// <summary>
    /// Set only by InitializeAxis. UpdateDisplay, ControlValueChanged and UpdateControls
    /// dereference it through GetAxis and GetChartAxis, so it must be set before any of them runs.
    /// </summary>
    private IAxis m_axis;
    private ComboBox m_comboBoxBase;
    private ComboBox m_comboBoxMajor;
    private ComboBox m_comboBoxMinor;
    private System.ComponentModel.IContainer m_components;
    private DateTimePicker m_dateTimeCrosses;
    private DateTimePicker m_dateTimeMax;
    private TimeDurationEditor m_minorUnitEditor;
    private DateTimePicker m_dateTimeMin;
    private TimeDurationEditor m_majorUnitEditor;
    private DialogRadioButton m_radioButtonBaseAuto;
    private DialogRadioButton m_radioButtonBaseManual;
    private DialogRadioButton m_radioButtonCrossesAuto;
    private DialogRadioButton m_radioButtonCrossesCustom;
    private DialogRadioButton m_radioButtonCrossesMax;
    private DialogRadioButton m_radioButtonCrossesMin;
    private DialogRadioButton m_radioButtonMajorAuto;
    private DialogRadioButton m_radioButtonMajorManual;
    private DialogRadioButton m_radioButtonMaxAuto;
    private DialogRadioButton m_radioButtonMaxManual;
    private DialogRadioButton m_radioButtonMinAuto;
    private DialogRadioButton m_radioButtonMinManual;
    private DialogRadioButton m_radioButtonMinorAuto;
    private DialogRadioButton m_radioButtonMinorManual;
    private DialogCheckBox m_checkBoxCrossBetween;
    private DialogCheckBox m_checkBoxHasAxis;
    private DialogCheckBox m_checkBoxHasMajorGridlines;
    private DialogCheckBox m_checkBoxHasMinorGridlines;
    private DialogCheckBox m_checkBoxReversed;
    private Label m_labelBase;
    private Label m_labelMajor;
    private Label m_labelMajorTickMark;
    private Label m_labelMax;
    private Label m_labelMin;
    private Label m_labelMinor;
    private Label m_labelMinorTickMark;
    private Label m_labelTickLabelPosition;
    private LabelSeparatorControl m_lineLabelCrosses;
    private LabelSeparatorControl m_lineLabelScale;
    private TableLayoutPanel m_tableLayoutPanelBase;
    private TableLayoutPanel m_tableLayoutPanelCrosses;
    private TableLayoutPanel m_tableLayoutPanelDisplayOptions;
    private TableLayoutPanel m_tableLayoutPanelMain;
    private TableLayoutPanel m_tableLayoutPanelMajor;
    private TextBox m_textBoxMajor;
    private TextBox m_textBoxMinor;
    private TableLayoutPanel m_tableLayoutPanelMax;
    private TableLayoutPanel m_tableLayoutPanelMin;
    private TableLayoutPanel m_tableLayoutPanelMinor;
    private TableLayoutPanel m_tableLayoutPanelScale;
    private LabelSeparatorControl m_lineLabelDisplayOptions;
    private TableLayoutPanel m_tableLayoutPanelOptions;
    private TableLayoutPanel m_tableLayoutPanelOptions2;
    private ComboBox m_comboBoxMajorTickMark;
    private ComboBox m_comboBoxMinorTickMark;
    private ComboBox m_comboBoxTickLabelPosition;
    /// <summary>
    /// Parameterless constructor that passes a null controller to the base panel.
    /// </summary>
    public Panel_ChartAxisDate() : this(null)
    {
    }
    internal Panel_ChartAxisDate(BookController bookController) : base(bookController)
    {
        // The controls must exist before anything reads or wires them, so InitializeComponent runs
        // first.
        this.InitializeComponent();
        this.SelectedChartAxisChanged();
        // Wraps the major unit text box in a duration editor starting in days, with the lower and
        // upper bounds passed here. Initialize links it to the major unit combo box, and
        // ControlValueChanged later reads the combo's SelectedIndex as the time unit.
        this.m_majorUnitEditor = this.CreateTimeDurationEditor(this.m_textBoxMajor, DurationUnit.Days, 1.0, 9.99999999E+08);
        this.m_majorUnitEditor.Initialize(this.m_comboBoxMajor);
        this.m_minorUnitEditor = this.CreateTimeDurationEditor(this.m_textBoxMinor, DurationUnit.Days, 1.0, 9.99999999E+08);
        this.m_minorUnitEditor.Initialize(this.m_comboBoxMinor);
    }
    internal override void UpdateEnabledState()
    {
        // Enablement comes from whether the base class reports the command as enabled.
        // UpdateControls then applies that result to each input.
        this.Enabled = this.IsEnabled();
        this.UpdateControls();
    }
    internal void InitializeAxis(IAxis axis)
    {
        this.m_axis = axis;
        // Storing the axis before the refresh matters because the refresh reads the axis through
        // GetAxis.
        base.RefreshDisplay();
    }
    internal override void UpdateDisplay()
    {
        // The flags tell which options apply to this axis. ReversePlotOrder and TickLabelPosition
        // are read only when their flag is set, so a control for an option that does not apply
        // keeps its last value.
        AxisOptionFlags axisOptions = ChartPanelHelpers.GetAxisOptions(this.GetAxis());
        this.m_checkBoxHasAxis.Checked = this.GetChartAxis().HasAxis();
        this.m_checkBoxHasMajorGridlines.Checked = this.GetAxis().HasMajorGridlines;
        this.m_checkBoxHasMinorGridlines.Checked = this.GetAxis().HasMinorGridlines;
        // The enum value is used directly as a combo index, so the combo items must follow the
        // enum order. ControlValueChanged casts the index back the same way.
        this.m_comboBoxMajorTickMark.SelectedIndex = (int) this.GetAxis().MajorTickMark;
        this.m_comboBoxMinorTickMark.SelectedIndex = (int) this.GetAxis().MinorTickMark;
        if ((axisOptions & AxisOptionFlags.ReversePlotOrder) != 0)
        {
            this.m_checkBoxReversed.Checked = this.GetAxis().ReversePlotOrder;
        }
        if ((axisOptions & AxisOptionFlags.TickLabelPosition) != 0)
        {
            this.m_comboBoxTickLabelPosition.SelectedIndex = (int) this.GetAxis().TickLabelPosition;
        }
        this.UpdateDateControls(this.m_dateTimeMin, this.m_radioButtonMinAuto, this.m_radioButtonMinManual, this.GetAxis().MinimumScale, this.GetAxis().MinimumScaleIsAuto);
        this.UpdateDateControls(this.m_dateTimeMax, this.m_radioButtonMaxAuto, this.m_radioButtonMaxManual, this.GetAxis().MaximumScale, this.GetAxis().MaximumScaleIsAuto);
        this.UpdateTimeUnitControls(this.m_majorUnitEditor, this.m_comboBoxMajor, this.m_radioButtonMajorAuto, this.m_radioButtonMajorManual, this.GetAxis().MajorUnitScale, this.GetAxis().MajorUnit, this.GetAxis().MajorUnitIsAuto);
        this.UpdateTimeUnitControls(this.m_minorUnitEditor, this.m_comboBoxMinor, this.m_radioButtonMinorAuto, this.m_radioButtonMinorManual, this.GetAxis().MinorUnitScale, this.GetAxis().MinorUnit, this.GetAxis().MinorUnitIsAuto);
        // The base unit has no amount, so no editor is passed and the 0.0 is never used. Only the
        // unit combo box and the Auto/Manual radio buttons are set.
        this.UpdateTimeUnitControls(null, this.m_comboBoxBase, this.m_radioButtonBaseAuto, this.m_radioButtonBaseManual, this.GetAxis().BaseUnit, 0.0, this.GetAxis().BaseUnitIsAuto);
        // The crossing date is loaded whatever the Crosses mode is, so the picker already holds
        // the stored value when the user switches to Custom.
        this.m_dateTimeCrosses.Value = this.GetWorkbook().NumberToDateTime(this.GetAxis().CrossesAt);
        // Only the radio button that matches the mode is checked. A Crosses value outside these
        // four cases leaves the radio buttons unchanged.
        switch (this.GetAxis().Crosses)
        {
            case AxisCrosses.Automatic:
                this.m_radioButtonCrossesAuto.Checked = true;
                break;

            case AxisCrosses.Maximum:
                this.m_radioButtonCrossesMax.Checked = true;
                break;

            case AxisCrosses.Minimum:
                this.m_radioButtonCrossesMin.Checked = true;
                break;

            case AxisCrosses.Custom:
                this.m_radioButtonCrossesCustom.Checked = true;
                break;
        }
        if (this.CanCrossBetweenCategories())
        {
            this.m_checkBoxCrossBetween.Checked = this.GetAxis().AxisBetweenCategories;
        }
        // The editors refresh last, after UpdateTimeUnitControls has put the axis values into
        // them.
        this.m_majorUnitEditor.UpdateDisplay();
        this.m_minorUnitEditor.UpdateDisplay();
    }
    internal override void ControlValueChanged(object control)
    {
        // Each flag tests whether the sender is one control or one related group of controls. For
        // example, flag10 covers both major unit radio buttons, the major text box and the major
        // combo box.
        bool flag = control == this.m_checkBoxHasAxis;
        bool flag2 = control == this.m_checkBoxHasMajorGridlines;
        bool flag3 = control == this.m_checkBoxHasMinorGridlines;
        bool flag4 = control == this.m_checkBoxReversed;
        bool flag5 = control == this.m_comboBoxMajorTickMark;
        bool flag6 = control == this.m_comboBoxMinorTickMark;
        bool flag7 = control == this.m_comboBoxTickLabelPosition;
        bool flag8 = ((control == this.m_radioButtonMinAuto) || (control == this.m_radioButtonMinManual)) || (control == this.m_dateTimeMin);
        bool flag9 = ((control == this.m_radioButtonMaxAuto) || (control == this.m_radioButtonMaxManual)) || (control == this.m_dateTimeMax);
        bool flag10 = (((control == this.m_radioButtonMajorAuto) || (control == this.m_radioButtonMajorManual)) || (control == this.m_textBoxMajor)) || (control == this.m_comboBoxMajor);
        bool flag11 = (((control == this.m_radioButtonMinorAuto) || (control == this.m_radioButtonMinorManual)) || (control == this.m_textBoxMinor)) || (control == this.m_comboBoxMinor);
        bool flag12 = ((control == this.m_radioButtonBaseManual) || (control == this.m_radioButtonBaseAuto)) || (control == this.m_comboBoxBase);
        bool flag13 = ((((control == this.m_radioButtonCrossesMin) || (control == this.m_radioButtonCrossesMax)) || (control == this.m_radioButtonCrossesCustom)) || (control == this.m_radioButtonCrossesAuto)) || (control == this.m_dateTimeCrosses);
        bool flag14 = control == this.m_checkBoxCrossBetween;
        // Display option changes build one FormatCommand. The else-if chain applies exactly one
        // setter, the one for the control that changed.
        if ((((flag || flag2) || (flag3 || flag4)) || (flag5 || flag6)) || flag7)
        {
            AxisCommands.FormatCommand format = new AxisCommands.FormatCommand(this.GetChart(), this.GetAxis());
            if (flag)
            {
                format.SetHasAxis(this.m_checkBoxHasAxis.Checked);
            }
            else if (flag2)
            {
                format.SetHasMajorGridlines(this.m_checkBoxHasMajorGridlines.Checked);
            }
            else if (flag3)
            {
                format.SetHasMinorGridlines(this.m_checkBoxHasMinorGridlines.Checked);
            }
            else if (flag4)
            {
                format.SetReversePlotOrder(this.m_checkBoxReversed.Checked);
            }
            else if (flag5)
            {
                format.SetMajorTickMark((SpreadsheetGear.Charts.TickMark) this.m_comboBoxMajorTickMark.SelectedIndex);
            }
            else if (flag6)
            {
                format.SetMinorTickMark((SpreadsheetGear.Charts.TickMark) this.m_comboBoxMinorTickMark.SelectedIndex);
            }
            else if (flag7)
            {
                format.SetTickLabelPosition((SpreadsheetGear.Charts.TickLabelPosition) this.m_comboBoxTickLabelPosition.SelectedIndex);
            }
            this.ExecuteCommand(format);
        }
        else if (((((flag8 || flag9) || flag10) || flag11) || flag12))
        {
            // Scale changes build one ScaleCommand. Each setter passes the current value together
            // with the Auto state of its radio button, so switching to Auto still sends the value
            // that is in the picker or editor.
            AxisCommands.ScaleCommand scale = new AxisCommands.ScaleCommand(this.GetChart(), this.GetAxis());
            if (flag8)
            {
                scale.SetMinimumScale(this.GetWorkbook().DateTimeToNumber(this.m_dateTimeMin.Value), this.m_radioButtonMinAuto.Checked);
            }
            if (flag9)
            {
                scale.SetMaximumScale(this.GetWorkbook().DateTimeToNumber(this.m_dateTimeMax.Value), this.m_radioButtonMaxAuto.Checked);
            }
            if (flag10)
            {
                // The editor's text is applied before its Value is read, so the command gets what
                // the user typed and not an older value.
                this.m_majorUnitEditor.ApplyControlToCollection();
                scale.SetMajorUnit((SpreadsheetGear.Charts.TimeUnit) this.m_comboBoxMajor.SelectedIndex, this.m_majorUnitEditor.Value, this.m_radioButtonMajorAuto.Checked);
            }
            if (flag11)
            {
                this.m_minorUnitEditor.ApplyControlToCollection();
                scale.SetMinorUnit((SpreadsheetGear.Charts.TimeUnit) this.m_comboBoxMinor.SelectedIndex, this.m_minorUnitEditor.Value, this.m_radioButtonMinorAuto.Checked);
            }
            if (flag12)
            {
                scale.SetBaseUnit((SpreadsheetGear.Charts.TimeUnit) this.m_comboBoxBase.SelectedIndex, this.m_radioButtonBaseAuto.Checked);
            }
            this.ExecuteCommand(scale);
            // A change between Auto and Manual changes which inputs are enabled, so enablement is
            // recomputed after the command runs.
            this.UpdateControls();
        }
        else if (flag13 || flag14)
        {
            // The mode is worked out from the radio buttons in order. When none of Auto, Maximum
            // or Minimum is checked, the mode becomes Custom.
            AxisCrosses automatic;
            if (this.m_radioButtonCrossesAuto.Checked)
            {
                automatic = AxisCrosses.Automatic;
            }
            else if (this.m_radioButtonCrossesMax.Checked)
            {
                automatic = AxisCrosses.Maximum;
            }
            else if (this.m_radioButtonCrossesMin.Checked)
            {
                automatic = AxisCrosses.Minimum;
            }
            else
            {
                automatic = AxisCrosses.Custom;
            }
            // The picker's date is always sent along with the mode, even when the mode is not
            // Custom.
            double value = this.GetWorkbook().DateTimeToNumber(this.m_dateTimeCrosses.Value);
            AxisCommands.CrossesCommand at = new AxisCommands.CrossesCommand(this.GetChart(), this.GetAxis(), automatic, value);
            // A change to the between-categories checkbox also goes through CrossesCommand, which
            // resends the current mode and date along with the checkbox value.
            if (flag14)
            {
                at.SetAxisBetweenCategories(this.m_checkBoxCrossBetween.Checked);
            }
            this.ExecuteCommand(at);
            this.UpdateControls();
        }
    }
    internal override string HelpText
    {
        get
        {
            return "Select or enter date axis options";
        }
    }
    private IAxis GetAxis()
    {
        return this.m_axis;
    }
    private AxisAdapter GetChartAxis()
    {
        // This cast needs the axis given to InitializeAxis to be an AxisAdapter. Any other IAxis
        // implementation makes it throw InvalidCastException.
        return (AxisAdapter) this.m_axis;
    }
    private IChart GetChart()
    {
        // The chart model is returned as IChart, the type the axis command constructors take.
        return this.GetChartModel();
    }
    private ChartModel GetChartModel()
    {
        return this.GetChartAxis().GetChartModel();
    }
    private bool IsEnabled()
    {
        return this.IsCommandEnabled();
    }
    private bool CanCrossBetweenCategories()
    {
        // True only when this axis belongs to a category axis group and the other axis, looked up
        // with false, is a value axis. UpdateDisplay and UpdateControls both use this test to
        // decide whether the between-categories checkbox applies.
        return this.GetChartAxis().GetAxes().IsCategory() && this.GetChartAxis().GetOtherAxis(false).IsValue();
    }
    private WorkbookModel GetWorkbook()
    {
        return this.GetChartModel().GetWorkbook();
    }
    private void UpdateControls()
    {
        bool enabled = this.IsEnabled();
        AxisOptionFlags flag = ChartPanelHelpers.GetAxisOptions(this.GetAxis());
        bool flag3 = (flag & AxisOptionFlags.ReversePlotOrder) != 0;
        bool flag4 = (flag & AxisOptionFlags.TickLabelPosition) != 0;
        bool flag5 = this.CanCrossBetweenCategories();
        // For each call, the second argument says whether the option applies to this axis and the
        // third says whether the control is enabled.
        ChartPanelHelpers.SetControlState(this.m_checkBoxReversed, flag3, enabled);
        ChartPanelHelpers.SetControlState(this.m_labelTickLabelPosition, flag4, enabled);
        ChartPanelHelpers.SetControlState(this.m_comboBoxTickLabelPosition, flag4, enabled);
        // Each value input is enabled only when its Manual or Custom option is checked and the
        // panel itself is enabled.
        ChartPanelHelpers.SetControlState(this.m_dateTimeMin, true, this.m_radioButtonMinManual.Checked && enabled);
        ChartPanelHelpers.SetControlState(this.m_dateTimeMax, true, this.m_radioButtonMaxManual.Checked && enabled);
        ChartPanelHelpers.SetControlState(this.m_textBoxMajor, true, this.m_radioButtonMajorManual.Checked && enabled);
        ChartPanelHelpers.SetControlState(this.m_comboBoxMajor, true, this.m_radioButtonMajorManual.Checked && enabled);
        ChartPanelHelpers.SetControlState(this.m_textBoxMinor, true, this.m_radioButtonMinorManual.Checked && enabled);
        ChartPanelHelpers.SetControlState(this.m_comboBoxMinor, true, this.m_radioButtonMinorManual.Checked && enabled);
        ChartPanelHelpers.SetControlState(this.m_comboBoxBase, true, this.m_radioButtonBaseManual.Checked && enabled);
        ChartPanelHelpers.SetControlState(this.m_dateTimeCrosses, true, this.m_radioButtonCrossesCustom.Checked && enabled);
        ChartPanelHelpers.SetControlState(this.m_checkBoxCrossBetween, flag5, enabled);
    }
    private void UpdateDateControls(DateTimePicker dateTimePicker, DialogRadioButton radioButtonAuto, DialogRadioButton radioButtonManual, double value, bool valueIsAuto)
    {
        // The stored number is turned into a date through the workbook. The matching radio button
        // is then checked, which raises its CheckedChanged event.
        dateTimePicker.Value = this.GetWorkbook().NumberToDateTime(value);
        if (valueIsAuto)
        {
            radioButtonAuto.Checked = true;
        }
        else
        {
            radioButtonManual.Checked = true;
        }
    }
    private void UpdateTimeUnitControls(TimeDurationEditor timeUnitEditor, ComboBox comboBoxTimeUnit, DialogRadioButton radioButtonAuto, DialogRadioButton radioButtonManual, SpreadsheetGear.Charts.TimeUnit value, double dblValue, bool valueIsAuto)
    {
        if (timeUnitEditor != null)
        {
            // The number is turned into text with the current culture before the editor gets it. A
            // null editor, used for the base unit, skips this step.
            timeUnitEditor.UpdateControlValue(dblValue.ToString());
        }
        // The unit enum value is used as the combo index, so the combo items must stay in the same
        // order as the TimeUnit values.
        comboBoxTimeUnit.SelectedIndex = (int) value;
        if (valueIsAuto)
        {
            radioButtonAuto.Checked = true;
        }
        else
        {
            radioButtonManual.Checked = true;
        }
    }
    private void CheckBox__Changed(object sender, EventArgs e)
    {
        base.OnControlValueChanged(sender);
    }
    private void RadioButton__Changed(object sender, EventArgs e)
    {
        // A change in a radio group raises CheckedChanged on both the button being cleared and the
        // button being checked. Passing on only the checked one means one command runs per change
        // instead of two.
        if (((DialogRadioButton) sender).Checked)
        {
            base.OnControlValueChanged(sender);
        }
    }
    private void ComboBox__Changed(object sender, EventArgs e)
    {
        base.OnControlValueChanged(sender);
    }
    private void DateTime__Changed(object sender, EventArgs e)
    {
        base.OnControlValueChanged(sender);
    }
    protected override void Dispose(bool disposing)
    {
        // Disposes the component container when it exists and disposal is explicit, then lets the
        // base class dispose the controls.
        if (disposing && (this.m_components != null))
        {
            this.m_components.Dispose();
        }
        base.Dispose(disposing);
    }
    /// <summary>
    /// Creates every control, places it in nested table layouts and wires its change event to one
    /// of the four handlers. The main table holds display options in rows 0 and 1, date scale in
    /// rows 3 and 4, and axis crosses in rows 6 and 7, with fixed spacer rows between the groups.
    /// Layout stays suspended until every control is added.
    /// </summary>
    private void InitializeComponent()
    {
        this.m_tableLayoutPanelMain = new TableLayoutPanel();
        this.m_tableLayoutPanelCrosses = new TableLayoutPanel();
        this.m_radioButtonCrossesAuto = new DialogRadioButton();
        this.m_checkBoxCrossBetween = new DialogCheckBox();
        this.m_radioButtonCrossesMin = new DialogRadioButton();
        this.m_radioButtonCrossesMax = new DialogRadioButton();
        this.m_radioButtonCrossesCustom = new DialogRadioButton();
        this.m_dateTimeCrosses = new DateTimePicker();
        this.m_lineLabelCrosses = new LabelSeparatorControl();
        this.m_tableLayoutPanelScale = new TableLayoutPanel();
        this.m_labelBase = new Label();
        this.m_labelMajor = new Label();
        this.m_labelMax = new Label();
        this.m_labelMin = new Label();
        this.m_labelMinor = new Label();
        this.m_tableLayoutPanelMin = new TableLayoutPanel();
        this.m_radioButtonMinAuto = new DialogRadioButton();
        this.m_radioButtonMinManual = new DialogRadioButton();
        this.m_dateTimeMin = new DateTimePicker();
        this.m_tableLayoutPanelMax = new TableLayoutPanel();
        this.m_radioButtonMaxAuto = new DialogRadioButton();
        this.m_radioButtonMaxManual = new DialogRadioButton();
        this.m_dateTimeMax = new DateTimePicker();
        this.m_tableLayoutPanelMajor = new TableLayoutPanel();
        this.m_radioButtonMajorAuto = new DialogRadioButton();
        this.m_radioButtonMajorManual = new DialogRadioButton();
        this.m_textBoxMajor = new TextBox();
        this.m_comboBoxMajor = new ComboBox();
        this.m_tableLayoutPanelMinor = new TableLayoutPanel();
        this.m_textBoxMinor = new TextBox();
        this.m_radioButtonMinorManual = new DialogRadioButton();
        this.m_radioButtonMinorAuto = new DialogRadioButton();
        this.m_comboBoxMinor = new ComboBox();
        this.m_tableLayoutPanelBase = new TableLayoutPanel();
        this.m_radioButtonBaseManual = new DialogRadioButton();
        this.m_radioButtonBaseAuto = new DialogRadioButton();
        this.m_comboBoxBase = new ComboBox();
        this.m_lineLabelScale = new LabelSeparatorControl();
        this.m_lineLabelDisplayOptions = new LabelSeparatorControl();
        this.m_tableLayoutPanelDisplayOptions = new TableLayoutPanel();
        this.m_tableLayoutPanelOptions = new TableLayoutPanel();
        this.m_checkBoxHasAxis = new DialogCheckBox();
        this.m_checkBoxHasMajorGridlines = new DialogCheckBox();
        this.m_checkBoxReversed = new DialogCheckBox();
        this.m_checkBoxHasMinorGridlines = new DialogCheckBox();
        this.m_tableLayoutPanelOptions2 = new TableLayoutPanel();
        this.m_comboBoxMinorTickMark = new ComboBox();
        this.m_comboBoxTickLabelPosition = new ComboBox();
        this.m_comboBoxMajorTickMark = new ComboBox();
        this.m_labelTickLabelPosition = new Label();
        this.m_labelMajorTickMark = new Label();
        this.m_labelMinorTickMark = new Label();
        this.m_tableLayoutPanelMain.SuspendLayout();
        this.m_tableLayoutPanelCrosses.SuspendLayout();
        this.m_tableLayoutPanelScale.SuspendLayout();
        this.m_tableLayoutPanelMin.SuspendLayout();
        this.m_tableLayoutPanelMax.SuspendLayout();
        this.m_tableLayoutPanelMajor.SuspendLayout();
        this.m_tableLayoutPanelMinor.SuspendLayout();
        this.m_tableLayoutPanelBase.SuspendLayout();
        this.m_tableLayoutPanelDisplayOptions.SuspendLayout();
        this.m_tableLayoutPanelOptions.SuspendLayout();
        this.m_tableLayoutPanelOptions2.SuspendLayout();
        base.SuspendLayout();
        this.m_tableLayoutPanelMain.ColumnCount = 1;
        this.m_tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
        this.m_tableLayoutPanelMain.Controls.Add(this.m_tableLayoutPanelCrosses, 0, 7);
        this.m_tableLayoutPanelMain.Controls.Add(this.m_lineLabelCrosses, 0, 6);
        this.m_tableLayoutPanelMain.Controls.Add(this.m_tableLayoutPanelScale, 0, 4);
        this.m_tableLayoutPanelMain.Controls.Add(this.m_lineLabelScale, 0, 3);
        this.m_tableLayoutPanelMain.Controls.Add(this.m_lineLabelDisplayOptions, 0, 0);
        this.m_tableLayoutPanelMain.Controls.Add(this.m_tableLayoutPanelDisplayOptions, 0, 1);
        this.m_tableLayoutPanelMain.Dock = DockStyle.Fill;
        this.m_tableLayoutPanelMain.Location = new Point(0, 0);
        this.m_tableLayoutPanelMain.Margin = new Padding(0);
        this.m_tableLayoutPanelMain.Name = "tableLayoutPanelMain";
        this.m_tableLayoutPanelMain.Padding = new Padding(8, 5, 8, 8);
        this.m_tableLayoutPanelMain.RowCount = 8;
        this.m_tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 5f));
        this.m_tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 5f));
        this.m_tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelMain.Size = new Size(480, 480);
        this.m_tableLayoutPanelMain.TabIndex = 0;
        this.m_tableLayoutPanelCrosses.AutoSize = true;
        this.m_tableLayoutPanelCrosses.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        this.m_tableLayoutPanelCrosses.ColumnCount = 6;
        this.m_tableLayoutPanelCrosses.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelCrosses.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelCrosses.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelCrosses.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelCrosses.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelCrosses.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 40f));
        this.m_tableLayoutPanelCrosses.Controls.Add(this.m_radioButtonCrossesAuto, 0, 0);
        this.m_tableLayoutPanelCrosses.Controls.Add(this.m_checkBoxCrossBetween, 0, 1);
        this.m_tableLayoutPanelCrosses.Controls.Add(this.m_radioButtonCrossesMin, 1, 0);
        this.m_tableLayoutPanelCrosses.Controls.Add(this.m_radioButtonCrossesMax, 2, 0);
        this.m_tableLayoutPanelCrosses.Controls.Add(this.m_radioButtonCrossesCustom, 3, 0);
        this.m_tableLayoutPanelCrosses.Controls.Add(this.m_dateTimeCrosses, 4, 0);
        this.m_tableLayoutPanelCrosses.Location = new Point(11, 300);
        this.m_tableLayoutPanelCrosses.Name = "tableLayoutPanelCrosses";
        this.m_tableLayoutPanelCrosses.RowCount = 2;
        this.m_tableLayoutPanelCrosses.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelCrosses.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelCrosses.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
        this.m_tableLayoutPanelCrosses.Size = new Size(409, 46);
        this.m_tableLayoutPanelCrosses.TabIndex = 6;
        this.m_radioButtonCrossesAuto.AutoSize = true;
        this.m_radioButtonCrossesAuto.Location = new Point(3, 3);
        this.m_radioButtonCrossesAuto.Name = "radioButtonCrossesAuto";
        this.m_radioButtonCrossesAuto.Size = new Size(0x2f, 0x11);
        this.m_radioButtonCrossesAuto.TabIndex = 0;
        this.m_radioButtonCrossesAuto.TabStop = true;
        this.m_radioButtonCrossesAuto.Text = "Aut&o";
        this.m_radioButtonCrossesAuto.UseVisualStyleBackColor = true;
        this.m_radioButtonCrossesAuto.CheckedChanged += new EventHandler(this.RadioButton__Changed);
        this.m_checkBoxCrossBetween.AutoSize = true;
        this.m_tableLayoutPanelCrosses.SetColumnSpan(this.m_checkBoxCrossBetween, 5);
        this.m_checkBoxCrossBetween.Location = new Point(3, 0x1a);
        this.m_checkBoxCrossBetween.Name = "checkBoxCrossBetween";
        this.m_checkBoxCrossBetween.Size = new Size(180, 0x11);
        this.m_checkBoxCrossBetween.TabIndex = 5;
        this.m_checkBoxCrossBetween.Text = "Axis crosses &between categories";
        this.m_checkBoxCrossBetween.UseVisualStyleBackColor = true;
        this.m_checkBoxCrossBetween.CheckedChanged += new EventHandler(this.CheckBox__Changed);
        this.m_radioButtonCrossesMin.AutoSize = true;
        this.m_radioButtonCrossesMin.Location = new Point(0x38, 3);
        this.m_radioButtonCrossesMin.Name = "radioButtonCrossesMin";
        this.m_radioButtonCrossesMin.Size = new Size(0x42, 0x11);
        this.m_radioButtonCrossesMin.TabIndex = 1;
        this.m_radioButtonCrossesMin.TabStop = true;
        this.m_radioButtonCrossesMin.Text = "M&inimum";
        this.m_radioButtonCrossesMin.UseVisualStyleBackColor = true;
        this.m_radioButtonCrossesMin.CheckedChanged += new EventHandler(this.RadioButton__Changed);
        this.m_radioButtonCrossesMax.AutoSize = true;
        this.m_radioButtonCrossesMax.Location = new Point(0x80, 3);
        this.m_radioButtonCrossesMax.Name = "radioButtonCrossesMax";
        this.m_radioButtonCrossesMax.Size = new Size(0x45, 0x11);
        this.m_radioButtonCrossesMax.TabIndex = 2;
        this.m_radioButtonCrossesMax.TabStop = true;
        this.m_radioButtonCrossesMax.Text = "Ma&ximum";
        this.m_radioButtonCrossesMax.UseVisualStyleBackColor = true;
        this.m_radioButtonCrossesMax.CheckedChanged += new EventHandler(this.RadioButton__Changed);
        this.m_radioButtonCrossesCustom.AutoSize = true;
        this.m_radioButtonCrossesCustom.Location = new Point(0xcb, 3);
        this.m_radioButtonCrossesCustom.Name = "radioButtonCrossesCustom";
        this.m_radioButtonCrossesCustom.Size = new Size(60, 0x11);
        this.m_radioButtonCrossesCustom.TabIndex = 3;
        this.m_radioButtonCrossesCustom.TabStop = true;
        this.m_radioButtonCrossesCustom.Text = "&Custom";
        this.m_radioButtonCrossesCustom.UseVisualStyleBackColor = true;
        this.m_radioButtonCrossesCustom.CheckedChanged += new EventHandler(this.RadioButton__Changed);
        this.m_dateTimeCrosses.CustomFormat = "";
        this.m_dateTimeCrosses.Format = DateTimePickerFormat.Short;
        this.m_dateTimeCrosses.Location = new Point(0x10d, 0);
        this.m_dateTimeCrosses.Margin = new Padding(3, 0, 0, 0);
        this.m_dateTimeCrosses.MinDate = new DateTime(0x76c, 1, 1, 0, 0, 0, 0);
        this.m_dateTimeCrosses.Name = "dateTimeCrosses";
        this.m_dateTimeCrosses.Size = new Size(100, 20);
        this.m_dateTimeCrosses.TabIndex = 6;
        this.m_dateTimeCrosses.Value = new DateTime(0x76c, 1, 1, 0, 0, 0, 0);
        this.m_dateTimeCrosses.ValueChanged += new EventHandler(this.DateTime__Changed);
        this.m_lineLabelCrosses.Dock = DockStyle.Top;
        this.m_lineLabelCrosses.Location = new Point(11, 0x117);
        this.m_lineLabelCrosses.Name = "lineLabelCrosses";
        this.m_lineLabelCrosses.Size = new Size(0x1ca, 15);
        this.m_lineLabelCrosses.TabIndex = 5;
        this.m_lineLabelCrosses.TabStop = false;
        this.m_lineLabelCrosses.Text = "Axis crosses";
        this.m_tableLayoutPanelScale.AutoSize = true;
        this.m_tableLayoutPanelScale.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        this.m_tableLayoutPanelScale.ColumnCount = 2;
        this.m_tableLayoutPanelScale.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelScale.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelScale.Controls.Add(this.m_labelBase, 0, 4);
        this.m_tableLayoutPanelScale.Controls.Add(this.m_labelMajor, 0, 2);
        this.m_tableLayoutPanelScale.Controls.Add(this.m_labelMax, 0, 1);
        this.m_tableLayoutPanelScale.Controls.Add(this.m_labelMin, 0, 0);
        this.m_tableLayoutPanelScale.Controls.Add(this.m_labelMinor, 0, 3);
        this.m_tableLayoutPanelScale.Controls.Add(this.m_tableLayoutPanelMin, 1, 0);
        this.m_tableLayoutPanelScale.Controls.Add(this.m_tableLayoutPanelMax, 1, 1);
        this.m_tableLayoutPanelScale.Controls.Add(this.m_tableLayoutPanelMajor, 1, 2);
        this.m_tableLayoutPanelScale.Controls.Add(this.m_tableLayoutPanelMinor, 1, 3);
        this.m_tableLayoutPanelScale.Controls.Add(this.m_tableLayoutPanelBase, 1, 4);
        this.m_tableLayoutPanelScale.Location = new Point(11, 0x99);
        this.m_tableLayoutPanelScale.Name = "tableLayoutPanelScale";
        this.m_tableLayoutPanelScale.RowCount = 5;
        this.m_tableLayoutPanelScale.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelScale.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelScale.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelScale.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelScale.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelScale.Size = new Size(0x177, 0x73);
        this.m_tableLayoutPanelScale.TabIndex = 4;
        this.m_labelBase.Anchor = AnchorStyles.Left;
        this.m_labelBase.AutoSize = true;
        this.m_labelBase.Location = new Point(3, 0x61);
        this.m_labelBase.Name = "labelBase";
        this.m_labelBase.Size = new Size(0x36, 13);
        this.m_labelBase.TabIndex = 8;
        this.m_labelBase.Text = "Base unit:";
        this.m_labelMajor.Anchor = AnchorStyles.Left;
        this.m_labelMajor.AutoSize = true;
        this.m_labelMajor.Location = new Point(3, 0x33);
        this.m_labelMajor.Name = "labelMajor";
        this.m_labelMajor.Size = new Size(0x38, 13);
        this.m_labelMajor.TabIndex = 4;
        this.m_labelMajor.Text = "Major unit:";
        this.m_labelMax.Anchor = AnchorStyles.Left;
        this.m_labelMax.AutoSize = true;
        this.m_labelMax.Location = new Point(3, 0x1c);
        this.m_labelMax.Name = "labelMax";
        this.m_labelMax.Size = new Size(0x36, 13);
        this.m_labelMax.TabIndex = 2;
        this.m_labelMax.Text = "Maximum:";
        this.m_labelMin.Anchor = AnchorStyles.Left;
        this.m_labelMin.AutoSize = true;
        this.m_labelMin.Location = new Point(3, 5);
        this.m_labelMin.Name = "labelMin";
        this.m_labelMin.Size = new Size(0x33, 13);
        this.m_labelMin.TabIndex = 0;
        this.m_labelMin.Text = "Minimum:";
        this.m_labelMinor.Anchor = AnchorStyles.Left;
        this.m_labelMinor.AutoSize = true;
        this.m_labelMinor.Location = new Point(3, 0x4a);
        this.m_labelMinor.Name = "labelMinor";
        this.m_labelMinor.Size = new Size(0x38, 13);
        this.m_labelMinor.TabIndex = 6;
        this.m_labelMinor.Text = "Minor unit:";
        this.m_tableLayoutPanelMin.AutoSize = true;
        this.m_tableLayoutPanelMin.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        this.m_tableLayoutPanelMin.ColumnCount = 4;
        this.m_tableLayoutPanelMin.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelMin.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelMin.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelMin.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 40f));
        this.m_tableLayoutPanelMin.Controls.Add(this.m_radioButtonMinAuto, 0, 0);
        this.m_tableLayoutPanelMin.Controls.Add(this.m_radioButtonMinManual, 1, 0);
        this.m_tableLayoutPanelMin.Controls.Add(this.m_dateTimeMin, 2, 0);
        this.m_tableLayoutPanelMin.Location = new Point(0x3e, 0);
        this.m_tableLayoutPanelMin.Margin = new Padding(0);
        this.m_tableLayoutPanelMin.Name = "tableLayoutPanelMin";
        this.m_tableLayoutPanelMin.RowCount = 1;
        this.m_tableLayoutPanelMin.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelMin.Size = new Size(0x106, 0x17);
        this.m_tableLayoutPanelMin.TabIndex = 1;
        this.m_radioButtonMinAuto.AutoSize = true;
        this.m_radioButtonMinAuto.Location = new Point(3, 3);
        this.m_radioButtonMinAuto.Name = "radioButtonMinAuto";
        this.m_radioButtonMinAuto.Size = new Size(0x2f, 0x11);
        this.m_radioButtonMinAuto.TabIndex = 0;
        this.m_radioButtonMinAuto.TabStop = true;
        this.m_radioButtonMinAuto.Text = "&Auto";
        this.m_radioButtonMinAuto.UseVisualStyleBackColor = true;
        this.m_radioButtonMinAuto.CheckedChanged += new EventHandler(this.RadioButton__Changed);
        this.m_radioButtonMinManual.AutoSize = true;
        this.m_radioButtonMinManual.Location = new Point(0x38, 3);
        this.m_radioButtonMinManual.Name = "radioButtonMinManual";
        this.m_radioButtonMinManual.Size = new Size(60, 0x11);
        this.m_radioButtonMinManual.TabIndex = 1;
        this.m_radioButtonMinManual.TabStop = true;
        this.m_radioButtonMinManual.Text = "&Manual";
        this.m_radioButtonMinManual.UseVisualStyleBackColor = true;
        this.m_radioButtonMinManual.CheckedChanged += new EventHandler(this.RadioButton__Changed);
        this.m_dateTimeMin.CustomFormat = "";
        this.m_dateTimeMin.Format = DateTimePickerFormat.Short;
        this.m_dateTimeMin.Location = new Point(0x7a, 0);
        this.m_dateTimeMin.Margin = new Padding(3, 0, 0, 0);
        this.m_dateTimeMin.MinDate = new DateTime(0x76c, 1, 1, 0, 0, 0, 0);
        this.m_dateTimeMin.Name = "dateTimeMin";
        this.m_dateTimeMin.Size = new Size(100, 20);
        this.m_dateTimeMin.TabIndex = 2;
        this.m_dateTimeMin.Value = new DateTime(0x76c, 1, 1, 0, 0, 0, 0);
        this.m_dateTimeMin.ValueChanged += new EventHandler(this.DateTime__Changed);
        this.m_tableLayoutPanelMax.AutoSize = true;
        this.m_tableLayoutPanelMax.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        this.m_tableLayoutPanelMax.ColumnCount = 4;
        this.m_tableLayoutPanelMax.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelMax.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelMax.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelMax.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 40f));
        this.m_tableLayoutPanelMax.Controls.Add(this.m_radioButtonMaxAuto, 0, 0);
        this.m_tableLayoutPanelMax.Controls.Add(this.m_radioButtonMaxManual, 1, 0);
        this.m_tableLayoutPanelMax.Controls.Add(this.m_dateTimeMax, 2, 0);
        this.m_tableLayoutPanelMax.Location = new Point(0x3e, 0x17);
        this.m_tableLayoutPanelMax.Margin = new Padding(0);
        this.m_tableLayoutPanelMax.Name = "tableLayoutPanelMax";
        this.m_tableLayoutPanelMax.RowCount = 1;
        this.m_tableLayoutPanelMax.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelMax.Size = new Size(0x106, 0x17);
        this.m_tableLayoutPanelMax.TabIndex = 3;
        this.m_radioButtonMaxAuto.AutoSize = true;
        this.m_radioButtonMaxAuto.Location = new Point(3, 3);
        this.m_radioButtonMaxAuto.Name = "radioButtonMaxAuto";
        this.m_radioButtonMaxAuto.Size = new Size(0x2f, 0x11);
        this.m_radioButtonMaxAuto.TabIndex = 0;
        this.m_radioButtonMaxAuto.TabStop = true;
        this.m_radioButtonMaxAuto.Text = "A&uto";
        this.m_radioButtonMaxAuto.UseVisualStyleBackColor = true;
        this.m_radioButtonMaxAuto.CheckedChanged += new EventHandler(this.RadioButton__Changed);
        this.m_radioButtonMaxManual.AutoSize = true;
        this.m_radioButtonMaxManual.Location = new Point(0x38, 3);
        this.m_radioButtonMaxManual.Name = "radioButtonMaxManual";
        this.m_radioButtonMaxManual.Size = new Size(60, 0x11);
        this.m_radioButtonMaxManual.TabIndex = 1;
        this.m_radioButtonMaxManual.TabStop = true;
        this.m_radioButtonMaxManual.Text = "Ma&nual";
        this.m_radioButtonMaxManual.UseVisualStyleBackColor = true;
        this.m_radioButtonMaxManual.CheckedChanged += new EventHandler(this.RadioButton__Changed);
        this.m_dateTimeMax.Format = DateTimePickerFormat.Short;
        this.m_dateTimeMax.Location = new Point(0x7a, 0);
        this.m_dateTimeMax.Margin = new Padding(3, 0, 0, 0);
        this.m_dateTimeMax.MinDate = new DateTime(0x76c, 1, 1, 0, 0, 0, 0);
        this.m_dateTimeMax.Name = "dateTimeMax";
        this.m_dateTimeMax.Size = new Size(100, 20);
        this.m_dateTimeMax.TabIndex = 2;
        this.m_dateTimeMax.Value = new DateTime(0x76c, 1, 1, 0, 0, 0, 0);
        this.m_dateTimeMax.ValueChanged += new EventHandler(this.DateTime__Changed);
        this.m_tableLayoutPanelMajor.AutoSize = true;
        this.m_tableLayoutPanelMajor.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        this.m_tableLayoutPanelMajor.ColumnCount = 6;
        this.m_tableLayoutPanelMajor.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelMajor.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelMajor.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelMajor.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 5f));
        this.m_tableLayoutPanelMajor.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelMajor.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 40f));
        this.m_tableLayoutPanelMajor.Controls.Add(this.m_radioButtonMajorAuto, 0, 0);
        this.m_tableLayoutPanelMajor.Controls.Add(this.m_radioButtonMajorManual, 1, 0);
        this.m_tableLayoutPanelMajor.Controls.Add(this.m_textBoxMajor, 2, 0);
        this.m_tableLayoutPanelMajor.Controls.Add(this.m_comboBoxMajor, 4, 0);
        this.m_tableLayoutPanelMajor.Location = new Point(0x3e, 0x2e);
        this.m_tableLayoutPanelMajor.Margin = new Padding(0);
        this.m_tableLayoutPanelMajor.Name = "tableLayoutPanelMajor";
        this.m_tableLayoutPanelMajor.RowCount = 1;
        this.m_tableLayoutPanelMajor.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelMajor.Size = new Size(0x139, 0x17);
        this.m_tableLayoutPanelMajor.TabIndex = 5;
        this.m_radioButtonMajorAuto.AutoSize = true;
        this.m_radioButtonMajorAuto.Location = new Point(3, 3);
        this.m_radioButtonMajorAuto.Name = "radioButtonMajorAuto";
        this.m_radioButtonMajorAuto.Size = new Size(0x2f, 0x11);
        this.m_radioButtonMajorAuto.TabIndex = 0;
        this.m_radioButtonMajorAuto.TabStop = true;
        this.m_radioButtonMajorAuto.Text = "Au&to";
        this.m_radioButtonMajorAuto.UseVisualStyleBackColor = true;
        this.m_radioButtonMajorAuto.CheckedChanged += new EventHandler(this.RadioButton__Changed);
        this.m_radioButtonMajorManual.AutoSize = true;
        this.m_radioButtonMajorManual.Location = new Point(0x38, 3);
        this.m_radioButtonMajorManual.Name = "radioButtonMajorManual";
        this.m_radioButtonMajorManual.Size = new Size(60, 0x11);
        this.m_radioButtonMajorManual.TabIndex = 1;
        this.m_radioButtonMajorManual.TabStop = true;
        this.m_radioButtonMajorManual.Text = "Man&ual";
        this.m_radioButtonMajorManual.UseVisualStyleBackColor = true;
        this.m_radioButtonMajorManual.CheckedChanged += new EventHandler(this.RadioButton__Changed);
        this.m_textBoxMajor.Location = new Point(0x7a, 0);
        this.m_textBoxMajor.Margin = new Padding(3, 0, 0, 0);
        this.m_textBoxMajor.Name = "textBoxMajor";
        this.m_textBoxMajor.Size = new Size(0x4b, 20);
        this.m_textBoxMajor.TabIndex = 2;
        this.m_comboBoxMajor.DropDownStyle = ComboBoxStyle.DropDownList;
        this.m_comboBoxMajor.FormattingEnabled = true;
        this.m_comboBoxMajor.Items.AddRange(new object[] { "Days", "Months", "Years" });
        this.m_comboBoxMajor.Location = new Point(0xcd, 0);
        this.m_comboBoxMajor.Margin = new Padding(3, 0, 0, 0);
        this.m_comboBoxMajor.Name = "comboBoxMajor";
        this.m_comboBoxMajor.Size = new Size(0x44, 0x15);
        this.m_comboBoxMajor.TabIndex = 3;
        this.m_comboBoxMajor.SelectedIndexChanged += new EventHandler(this.ComboBox__Changed);
        this.m_tableLayoutPanelMinor.AutoSize = true;
        this.m_tableLayoutPanelMinor.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        this.m_tableLayoutPanelMinor.ColumnCount = 6;
        this.m_tableLayoutPanelMinor.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelMinor.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelMinor.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelMinor.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 5f));
        this.m_tableLayoutPanelMinor.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelMinor.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 40f));
        this.m_tableLayoutPanelMinor.Controls.Add(this.m_textBoxMinor, 2, 0);
        this.m_tableLayoutPanelMinor.Controls.Add(this.m_radioButtonMinorManual, 1, 0);
        this.m_tableLayoutPanelMinor.Controls.Add(this.m_radioButtonMinorAuto, 0, 0);
        this.m_tableLayoutPanelMinor.Controls.Add(this.m_comboBoxMinor, 4, 0);
        this.m_tableLayoutPanelMinor.Location = new Point(0x3e, 0x45);
        this.m_tableLayoutPanelMinor.Margin = new Padding(0);
        this.m_tableLayoutPanelMinor.Name = "tableLayoutPanelMinor";
        this.m_tableLayoutPanelMinor.RowCount = 1;
        this.m_tableLayoutPanelMinor.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelMinor.Size = new Size(0x139, 0x17);
        this.m_tableLayoutPanelMinor.TabIndex = 7;
        this.m_textBoxMinor.Location = new Point(0x7a, 0);
        this.m_textBoxMinor.Margin = new Padding(3, 0, 0, 0);
        this.m_textBoxMinor.Name = "textBoxMinor";
        this.m_textBoxMinor.Size = new Size(0x4b, 20);
        this.m_textBoxMinor.TabIndex = 2;
        this.m_radioButtonMinorManual.AutoSize = true;
        this.m_radioButtonMinorManual.Location = new Point(0x38, 3);
        this.m_radioButtonMinorManual.Name = "radioButtonMinorManual";
        this.m_radioButtonMinorManual.Size = new Size(60, 0x11);
        this.m_radioButtonMinorManual.TabIndex = 1;
        this.m_radioButtonMinorManual.TabStop = true;
        this.m_radioButtonMinorManual.Text = "Man&ual";
        this.m_radioButtonMinorManual.UseVisualStyleBackColor = true;
        this.m_radioButtonMinorManual.CheckedChanged += new EventHandler(this.RadioButton__Changed);
        this.m_radioButtonMinorAuto.AutoSize = true;
        this.m_radioButtonMinorAuto.Location = new Point(3, 3);
        this.m_radioButtonMinorAuto.Name = "radioButtonMinorAuto";
        this.m_radioButtonMinorAuto.Size = new Size(0x2f, 0x11);
        this.m_radioButtonMinorAuto.TabIndex = 0;
        this.m_radioButtonMinorAuto.TabStop = true;
        this.m_radioButtonMinorAuto.Text = "Aut&o";
        this.m_radioButtonMinorAuto.UseVisualStyleBackColor = true;
        this.m_radioButtonMinorAuto.CheckedChanged += new EventHandler(this.RadioButton__Changed);
        this.m_comboBoxMinor.DropDownStyle = ComboBoxStyle.DropDownList;
        this.m_comboBoxMinor.FormattingEnabled = true;
        this.m_comboBoxMinor.Items.AddRange(new object[] { "Days", "Months", "Years" });
        this.m_comboBoxMinor.Location = new Point(0xcd, 0);
        this.m_comboBoxMinor.Margin = new Padding(3, 0, 0, 0);
        this.m_comboBoxMinor.Name = "comboBoxMinor";
        this.m_comboBoxMinor.Size = new Size(0x44, 0x15);
        this.m_comboBoxMinor.TabIndex = 3;
        this.m_comboBoxMinor.SelectedIndexChanged += new EventHandler(this.ComboBox__Changed);
        this.m_tableLayoutPanelBase.AutoSize = true;
        this.m_tableLayoutPanelBase.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        this.m_tableLayoutPanelBase.ColumnCount = 4;
        this.m_tableLayoutPanelBase.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelBase.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelBase.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelBase.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 40f));
        this.m_tableLayoutPanelBase.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20f));
        this.m_tableLayoutPanelBase.Controls.Add(this.m_radioButtonBaseManual, 1, 0);
        this.m_tableLayoutPanelBase.Controls.Add(this.m_radioButtonBaseAuto, 0, 0);
        this.m_tableLayoutPanelBase.Controls.Add(this.m_comboBoxBase, 2, 0);
        this.m_tableLayoutPanelBase.Location = new Point(0x3e, 0x5c);
        this.m_tableLayoutPanelBase.Margin = new Padding(0);
        this.m_tableLayoutPanelBase.Name = "tableLayoutPanelBase";
        this.m_tableLayoutPanelBase.RowCount = 1;
        this.m_tableLayoutPanelBase.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelBase.Size = new Size(230, 0x17);
        this.m_tableLayoutPanelBase.TabIndex = 9;
        this.m_radioButtonBaseManual.AutoSize = true;
        this.m_radioButtonBaseManual.Location = new Point(0x38, 3);
        this.m_radioButtonBaseManual.Name = "radioButtonBaseManual";
        this.m_radioButtonBaseManual.Size = new Size(60, 0x11);
        this.m_radioButtonBaseManual.TabIndex = 1;
        this.m_radioButtonBaseManual.TabStop = true;
        this.m_radioButtonBaseManual.Text = "Man&ual";
        this.m_radioButtonBaseManual.UseVisualStyleBackColor = true;
        this.m_radioButtonBaseManual.CheckedChanged += new EventHandler(this.RadioButton__Changed);
        this.m_radioButtonBaseAuto.AutoSize = true;
        this.m_radioButtonBaseAuto.Location = new Point(3, 3);
        this.m_radioButtonBaseAuto.Name = "radioButtonBaseAuto";
        this.m_radioButtonBaseAuto.Size = new Size(0x2f, 0x11);
        this.m_radioButtonBaseAuto.TabIndex = 0;
        this.m_radioButtonBaseAuto.TabStop = true;
        this.m_radioButtonBaseAuto.Text = "Aut&o";
        this.m_radioButtonBaseAuto.UseVisualStyleBackColor = true;
        this.m_radioButtonBaseAuto.CheckedChanged += new EventHandler(this.RadioButton__Changed);
        this.m_comboBoxBase.DropDownStyle = ComboBoxStyle.DropDownList;
        this.m_comboBoxBase.FormattingEnabled = true;
        this.m_comboBoxBase.Items.AddRange(new object[] { "Days", "Months", "Years" });
        this.m_comboBoxBase.Location = new Point(0x7a, 0);
        this.m_comboBoxBase.Margin = new Padding(3, 0, 0, 0);
        this.m_comboBoxBase.Name = "comboBoxBase";
        this.m_comboBoxBase.Size = new Size(0x44, 0x15);
        this.m_comboBoxBase.TabIndex = 3;
        this.m_comboBoxBase.SelectedIndexChanged += new EventHandler(this.ComboBox__Changed);
        this.m_lineLabelScale.Dock = DockStyle.Top;
        this.m_lineLabelScale.Location = new Point(11, 0x84);
        this.m_lineLabelScale.Name = "lineLabelScale";
        this.m_lineLabelScale.Size = new Size(0x1ca, 15);
        this.m_lineLabelScale.TabIndex = 3;
        this.m_lineLabelScale.TabStop = false;
        this.m_lineLabelScale.Text = "Date scale";
        this.m_lineLabelDisplayOptions.Dock = DockStyle.Top;
        this.m_lineLabelDisplayOptions.Location = new Point(11, 8);
        this.m_lineLabelDisplayOptions.Name = "lineLabelDisplayOptions";
        this.m_lineLabelDisplayOptions.Size = new Size(0x1ca, 15);
        this.m_lineLabelDisplayOptions.TabIndex = 0;
        this.m_lineLabelDisplayOptions.TabStop = false;
        this.m_lineLabelDisplayOptions.Text = "Display options";
        this.m_tableLayoutPanelDisplayOptions.AutoSize = true;
        this.m_tableLayoutPanelDisplayOptions.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        this.m_tableLayoutPanelDisplayOptions.ColumnCount = 2;
        this.m_tableLayoutPanelDisplayOptions.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelDisplayOptions.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelDisplayOptions.Controls.Add(this.m_tableLayoutPanelOptions, 0, 0);
        this.m_tableLayoutPanelDisplayOptions.Controls.Add(this.m_tableLayoutPanelOptions2, 1, 0);
        this.m_tableLayoutPanelDisplayOptions.Location = new Point(8, 0x1a);
        this.m_tableLayoutPanelDisplayOptions.Margin = new Padding(0);
        this.m_tableLayoutPanelDisplayOptions.Name = "tableLayoutPanelDisplayOptions";
        this.m_tableLayoutPanelDisplayOptions.RowCount = 1;
        this.m_tableLayoutPanelDisplayOptions.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelDisplayOptions.Size = new Size(0x13f, 0x62);
        this.m_tableLayoutPanelDisplayOptions.TabIndex = 1;
        this.m_tableLayoutPanelOptions.AutoSize = true;
        this.m_tableLayoutPanelOptions.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        this.m_tableLayoutPanelOptions.ColumnCount = 1;
        this.m_tableLayoutPanelOptions.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelOptions.Controls.Add(this.m_checkBoxHasAxis, 0, 0);
        this.m_tableLayoutPanelOptions.Controls.Add(this.m_checkBoxHasMajorGridlines, 0, 1);
        this.m_tableLayoutPanelOptions.Controls.Add(this.m_checkBoxReversed, 0, 3);
        this.m_tableLayoutPanelOptions.Controls.Add(this.m_checkBoxHasMinorGridlines, 0, 2);
        this.m_tableLayoutPanelOptions.Location = new Point(3, 3);
        this.m_tableLayoutPanelOptions.Name = "tableLayoutPanelOptions";
        this.m_tableLayoutPanelOptions.RowCount = 4;
        this.m_tableLayoutPanelOptions.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelOptions.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelOptions.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelOptions.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelOptions.Size = new Size(100, 0x5c);
        this.m_tableLayoutPanelOptions.TabIndex = 0;
        this.m_checkBoxHasAxis.AutoSize = true;
        this.m_checkBoxHasAxis.Location = new Point(3, 3);
        this.m_checkBoxHasAxis.Name = "checkBoxHasAxis";
        this.m_checkBoxHasAxis.Size = new Size(0x4a, 0x11);
        this.m_checkBoxHasAxis.TabIndex = 0;
        this.m_checkBoxHasAxis.Text = "&Show axis";
        this.m_checkBoxHasAxis.UseVisualStyleBackColor = true;
        this.m_checkBoxHasAxis.CheckedChanged += new EventHandler(this.CheckBox__Changed);
        this.m_checkBoxHasMajorGridlines.AutoSize = true;
        this.m_checkBoxHasMajorGridlines.Location = new Point(3, 0x1a);
        this.m_checkBoxHasMajorGridlines.Name = "checkBoxHasMajorGridlines";
        this.m_checkBoxHasMajorGridlines.Size = new Size(0x5d, 0x11);
        this.m_checkBoxHasMajorGridlines.TabIndex = 1;
        this.m_checkBoxHasMajorGridlines.Text = "Major gridlin&es";
        this.m_checkBoxHasMajorGridlines.UseVisualStyleBackColor = true;
        this.m_checkBoxHasMajorGridlines.CheckedChanged += new EventHandler(this.CheckBox__Changed);
        this.m_checkBoxReversed.AutoSize = true;
        this.m_checkBoxReversed.Location = new Point(3, 0x48);
        this.m_checkBoxReversed.Name = "checkBoxReversed";
        this.m_checkBoxReversed.Size = new Size(0x5e, 0x11);
        this.m_checkBoxReversed.TabIndex = 3;
        this.m_checkBoxReversed.Text = "&Reverse scale";
        this.m_checkBoxReversed.UseVisualStyleBackColor = true;
        this.m_checkBoxReversed.CheckedChanged += new EventHandler(this.CheckBox__Changed);
        this.m_checkBoxHasMinorGridlines.AutoSize = true;
        this.m_checkBoxHasMinorGridlines.Location = new Point(3, 0x31);
        this.m_checkBoxHasMinorGridlines.Name = "checkBoxHasMinorGridlines";
        this.m_checkBoxHasMinorGridlines.Size = new Size(0x5d, 0x11);
        this.m_checkBoxHasMinorGridlines.TabIndex = 2;
        this.m_checkBoxHasMinorGridlines.Text = "Minor gri&dlines";
        this.m_checkBoxHasMinorGridlines.UseVisualStyleBackColor = true;
        this.m_checkBoxHasMinorGridlines.CheckedChanged += new EventHandler(this.CheckBox__Changed);
        this.m_tableLayoutPanelOptions2.AutoSize = true;
        this.m_tableLayoutPanelOptions2.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        this.m_tableLayoutPanelOptions2.ColumnCount = 2;
        this.m_tableLayoutPanelOptions2.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelOptions2.ColumnStyles.Add(new ColumnStyle());
        this.m_tableLayoutPanelOptions2.Controls.Add(this.m_comboBoxMinorTickMark, 1, 1);
        this.m_tableLayoutPanelOptions2.Controls.Add(this.m_comboBoxTickLabelPosition, 1, 2);
        this.m_tableLayoutPanelOptions2.Controls.Add(this.m_comboBoxMajorTickMark, 1, 0);
        this.m_tableLayoutPanelOptions2.Controls.Add(this.m_labelTickLabelPosition, 0, 2);
        this.m_tableLayoutPanelOptions2.Controls.Add(this.m_labelMajorTickMark, 0, 0);
        this.m_tableLayoutPanelOptions2.Controls.Add(this.m_labelMinorTickMark, 0, 1);
        this.m_tableLayoutPanelOptions2.Location = new Point(0x6d, 3);
        this.m_tableLayoutPanelOptions2.Name = "tableLayoutPanelOptions2";
        this.m_tableLayoutPanelOptions2.RowCount = 3;
        this.m_tableLayoutPanelOptions2.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelOptions2.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelOptions2.RowStyles.Add(new RowStyle());
        this.m_tableLayoutPanelOptions2.Size = new Size(0xcf, 0x51);
        this.m_tableLayoutPanelOptions2.TabIndex = 1;
        this.m_comboBoxMinorTickMark.DropDownStyle = ComboBoxStyle.DropDownList;
        this.m_comboBoxMinorTickMark.FormattingEnabled = true;
        this.m_comboBoxMinorTickMark.Items.AddRange(new object[] { "None", "Inside", "Outside", "Cross" });
        this.m_comboBoxMinorTickMark.Location = new Point(0x68, 30);
        this.m_comboBoxMinorTickMark.Name = "comboBoxMinorTickMark";
        this.m_comboBoxMinorTickMark.Size = new Size(100, 0x15);
        this.m_comboBoxMinorTickMark.TabIndex = 3;
        this.m_comboBoxMinorTickMark.SelectedIndexChanged += new EventHandler(this.ComboBox__Changed);
        this.m_comboBoxTickLabelPosition.DropDownStyle = ComboBoxStyle.DropDownList;
        this.m_comboBoxTickLabelPosition.FormattingEnabled = true;
        this.m_comboBoxTickLabelPosition.Items.AddRange(new object[] { "None", "Low", "High", "Next to Axis" });
        this.m_comboBoxTickLabelPosition.Location = new Point(0x68, 0x39);
        this.m_comboBoxTickLabelPosition.Name = "comboBoxTickLabelPosition";
        this.m_comboBoxTickLabelPosition.Size = new Size(100, 0x15);
        this.m_comboBoxTickLabelPosition.TabIndex = 5;
        this.m_comboBoxTickLabelPosition.SelectedIndexChanged += new EventHandler(this.ComboBox__Changed);
        this.m_comboBoxMajorTickMark.DropDownStyle = ComboBoxStyle.DropDownList;
        this.m_comboBoxMajorTickMark.FormattingEnabled = true;
        this.m_comboBoxMajorTickMark.Items.AddRange(new object[] { "None", "Inside", "Outside", "Cross" });
        this.m_comboBoxMajorTickMark.Location = new Point(0x68, 3);
        this.m_comboBoxMajorTickMark.Name = "comboBoxMajorTickMark";
        this.m_comboBoxMajorTickMark.Size = new Size(100, 0x15);
        this.m_comboBoxMajorTickMark.TabIndex = 1;
        this.m_comboBoxMajorTickMark.SelectedIndexChanged += new EventHandler(this.ComboBox__Changed);
        this.m_labelTickLabelPosition.Anchor = AnchorStyles.Left;
        this.m_labelTickLabelPosition.AutoSize = true;
        this.m_labelTickLabelPosition.Location = new Point(3, 0x3d);
        this.m_labelTickLabelPosition.Name = "labelTickLabelPosition";
        this.m_labelTickLabelPosition.Size = new Size(0x5f, 13);
        this.m_labelTickLabelPosition.TabIndex = 4;
        this.m_labelTickLabelPosition.Text = "Tick label &position:";
        this.m_labelMajorTickMark.Anchor = AnchorStyles.Left;
        this.m_labelMajorTickMark.AutoSize = true;
        this.m_labelMajorTickMark.Location = new Point(3, 7);
        this.m_labelMajorTickMark.Name = "labelMajorTickMark";
        this.m_labelMajorTickMark.Size = new Size(0x57, 13);
        this.m_labelMajorTickMark.TabIndex = 0;
        this.m_labelMajorTickMark.Text = "Major tic&k marks:";
        this.m_labelMinorTickMark.Anchor = AnchorStyles.Left;
        this.m_labelMinorTickMark.AutoSize = true;
        this.m_labelMinorTickMark.Location = new Point(3, 0x22);
        this.m_labelMinorTickMark.Name = "labelMinorTickMark";
        this.m_labelMinorTickMark.Size = new Size(0x57, 13);
        this.m_labelMinorTickMark.TabIndex = 2;
        this.m_labelMinorTickMark.Text = "Minor tic&k marks:";
        base.AutoScaleDimensions = new SizeF(6f, 13f);
        base.AutoScaleMode = AutoScaleMode.Font;
        base.Controls.Add(this.m_tableLayoutPanelMain);
        base.Name = "PanelChartAxisDate";
        base.Size = new Size(480, 480);
        this.m_tableLayoutPanelMain.ResumeLayout(false);
        this.m_tableLayoutPanelMain.PerformLayout();
        this.m_tableLayoutPanelCrosses.ResumeLayout(false);
        this.m_tableLayoutPanelCrosses.PerformLayout();
        this.m_tableLayoutPanelScale.ResumeLayout(false);
        this.m_tableLayoutPanelScale.PerformLayout();
        this.m_tableLayoutPanelMin.ResumeLayout(false);
        this.m_tableLayoutPanelMin.PerformLayout();
        this.m_tableLayoutPanelMax.ResumeLayout(false);
        this.m_tableLayoutPanelMax.PerformLayout();
        this.m_tableLayoutPanelMajor.ResumeLayout(false);
        this.m_tableLayoutPanelMajor.PerformLayout();
        this.m_tableLayoutPanelMinor.ResumeLayout(false);
        this.m_tableLayoutPanelMinor.PerformLayout();
        this.m_tableLayoutPanelBase.ResumeLayout(false);
        this.m_tableLayoutPanelBase.PerformLayout();
        this.m_tableLayoutPanelDisplayOptions.ResumeLayout(false);
        this.m_tableLayoutPanelDisplayOptions.PerformLayout();
        this.m_tableLayoutPanelOptions.ResumeLayout(false);
        this.m_tableLayoutPanelOptions.PerformLayout();
        this.m_tableLayoutPanelOptions2.ResumeLayout(false);
        this.m_tableLayoutPanelOptions2.PerformLayout();
        base.ResumeLayout(false);
    }
}

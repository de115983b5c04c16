/*
 * A WinForms panel that edits the error bars of one chart series in one direction. SetSeries
 * stores the series and direction and reloads. LoadValues then reads the current settings from the
 * series into the radio buttons, the cap check box and the text boxes. Control changes are
 * reported through RaiseValueChanged, and OnValueChanged decides whether to apply them at once.
 * Apply, used both there and by ApplyChanges, turns the control state into one SetSeriesErrorBars
 * command and runs it through the base panel.
 */
using System;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

internal class PanelChartSeriesErrorBars : FormatPanelBase
{
	/// <summary>
	/// The series being edited. GetSeriesImpl casts it to SeriesImpl, so any other ISeries
	/// implementation fails with an InvalidCastException when the panel loads.
	/// </summary>
	private SpreadsheetGear.Charts.ISeries series;

	/// <summary>
	/// Passed to GetErrorBars and to the command, so each panel instance reads and writes a single
	/// error bar direction.
	/// </summary>
	private SpreadsheetGear.Charts.ErrorBarDirection direction;

	private DialogRadioButton radioButtonFixedValue;

	private TextBox textBoxFixedValue;

	private DialogRadioButton radioButtonPercent;

	private TextBox textBoxPercent;

	private DialogRadioButton radioButtonStDev;

	private TextBox textBoxStDev;

	private DialogRadioButton radioButtonStError;

	private DialogRadioButton radioButtonNone;

	private DialogRadioButton radioButtonPlus;

	private DialogRadioButton radioButtonMinus;

	private DialogRadioButton radioButtonBoth;

	private DialogCheckBox checkBoxShowCap;

	private DialogRadioButton radioButtonCustom;

	private TextBox textBoxCustomPlus;

	private TextBox textBoxCustomMinus;

	private Label labelCustomPlus;

	private Label labelCustomMinus;

	private System.ComponentModel.IContainer components;

	private TableLayoutPanel tableLayoutPanelMain;

	private LabelSeparatorControl lineLabelErrorValue;

	private LabelSeparatorControl lineLabelDisplayOptions;

	private TableLayoutPanel tableLayoutPanelDisplayOptions;

	private TableLayoutPanel tableLayoutPanelErrorValue;

	/// <summary>
	/// Numeric helpers that wrap the fixed, percent and standard-deviation boxes. Apply reads them
	/// through CheckInput, HasValue and GetValue.
	/// </summary>
	private NumericTextBoxHelper fixedValueHelper;

	private NumericTextBoxHelper percentHelper;

	private NumericTextBoxHelper stdDevHelper;

	/// <summary>
	/// Reference helpers for the custom ranges. They are marked optional, so an empty box is
	/// allowed; Apply then falls back to "={1}".
	/// </summary>
	private ReferenceTextBoxHelper customPlusHelper;

	private ReferenceTextBoxHelper customMinusHelper;

	public PanelChartSeriesErrorBars()
		: this((PanelHost)null)
	{
	}

	/// <summary>
	/// InitializeComponent must run first, because the helpers wrap text boxes that it creates.
	/// </summary>
	internal PanelChartSeriesErrorBars(PanelHost A_0)
		: base(A_0)
	{
		this.InitializeComponent();
		this.InitializePanel();
		this.fixedValueHelper = this.CreateNumericHelper(this.textBoxFixedValue, NumberKind.Double, 0.0, 0.0);
		this.percentHelper = this.CreateNumericHelper(this.textBoxPercent, NumberKind.Double, 0.0, 0.0);
		this.stdDevHelper = this.CreateNumericHelper(this.textBoxStDev, NumberKind.Double, 0.0, 0.0);
		this.customPlusHelper = base.CreateReferenceHelper(this.textBoxCustomPlus, true);
		this.customPlusHelper.SetOptional(true);
		this.customMinusHelper = base.CreateReferenceHelper(this.textBoxCustomMinus, true);
		this.customMinusHelper.SetOptional(true);
	}

	/// <summary>
	/// Disables the whole panel when the host context is not editable, then recomputes which child
	/// controls are enabled.
	/// </summary>
	internal override void RefreshEnabled()
	{
		this.Enabled = this.CanEdit();
		this.UpdateControls();
	}

	/// <summary>
	/// Must be called before any load, because LoadValues dereferences the stored series.
	/// </summary>
	internal void SetSeries(SpreadsheetGear.Charts.ISeries A_0, SpreadsheetGear.Charts.ErrorBarDirection A_1)
	{
		this.series = A_0;
		this.direction = A_1;
		base.Reload();
	}

	internal override void LoadValues()
	{
		SpreadsheetGear.Charts.ErrorBarInclude includeValue;
		SpreadsheetGear.Charts.ErrorBarType kind;
		SpreadsheetGear.Charts.EndStyleCap endStyleCap;
		double num;
		string value;
		string value2;
		// One call returns every setting. num only matters for the fixed, percent and
		// standard-deviation types, and value and value2 only for custom.
		this.GetSeriesImpl().GetErrorBars(this.direction, out includeValue, out kind, out endStyleCap, out num, out value, out value2);
		switch (includeValue)
		{
		case SpreadsheetGear.Charts.ErrorBarInclude.None:
			this.radioButtonNone.Checked = true;
			break;
		case SpreadsheetGear.Charts.ErrorBarInclude.PlusValues:
			this.radioButtonPlus.Checked = true;
			break;
		case SpreadsheetGear.Charts.ErrorBarInclude.MinusValues:
			this.radioButtonMinus.Checked = true;
			break;
		case SpreadsheetGear.Charts.ErrorBarInclude.Both:
			this.radioButtonBoth.Checked = true;
			break;
		}
		this.checkBoxShowCap.Checked = endStyleCap == SpreadsheetGear.Charts.EndStyleCap.Cap;
		// Both custom boxes default to empty, so they are cleared whenever the loaded type is not
		// custom. A null custom reference is also shown as empty.
		string text = "";
		string text2 = "";
		switch (kind)
		{
		case SpreadsheetGear.Charts.ErrorBarType.FixedValue:
			this.radioButtonFixedValue.Checked = true;
			// ToString uses the current culture, so the text matches what the numeric helper
			// parses in that culture.
			this.fixedValueHelper.SetText(num.ToString());
			break;
		case SpreadsheetGear.Charts.ErrorBarType.Percent:
			this.radioButtonPercent.Checked = true;
			this.percentHelper.SetText(num.ToString());
			break;
		case SpreadsheetGear.Charts.ErrorBarType.StandardDeviation:
			this.radioButtonStDev.Checked = true;
			this.stdDevHelper.SetText(num.ToString());
			break;
		case SpreadsheetGear.Charts.ErrorBarType.StandardError:
			this.radioButtonStError.Checked = true;
			break;
		case SpreadsheetGear.Charts.ErrorBarType.Custom:
			this.radioButtonCustom.Checked = true;
			if (value != null)
			{
				text = value;
			}
			if (value2 != null)
			{
				text2 = value2;
			}
			break;
		}
		this.customPlusHelper.SetText(text);
		this.customMinusHelper.SetText(text2);
		// Resets the helpers' modified state after SetText, so values filled in from the series
		// start out unmodified.
		this.fixedValueHelper.ResetModified();
		this.percentHelper.ResetModified();
		this.stdDevHelper.ResetModified();
		this.customPlusHelper.ResetModified();
		this.customMinusHelper.ResetModified();
	}

	/// <summary>
	/// For non-custom types every change is applied at once. For custom, edits in the two reference
	/// boxes return early without applying. Other changes run CheckInput on the reference box that
	/// is enabled: plus for Plus or Both, minus for Minus. With None nothing needs a reference, so
	/// the change is applied directly.
	/// </summary>
	internal override void OnValueChanged(object A_0)
	{
		if (this.GetErrorBarType() == SpreadsheetGear.Charts.ErrorBarType.Custom)
		{
			if (A_0 == this.textBoxCustomPlus || A_0 == this.textBoxCustomMinus)
			{
				return;
			}
			switch (this.GetInclude())
			{
			case SpreadsheetGear.Charts.ErrorBarInclude.PlusValues:
			case SpreadsheetGear.Charts.ErrorBarInclude.Both:
				this.customPlusHelper.CheckInput();
				break;
			case SpreadsheetGear.Charts.ErrorBarInclude.None:
				this.Apply(false);
				break;
			case SpreadsheetGear.Charts.ErrorBarInclude.MinusValues:
				this.customMinusHelper.CheckInput();
				break;
			}
		}
		else
		{
			this.Apply(false);
		}
		this.UpdateControls();
	}

	/// <summary>
	/// Any exception from building or running the command is turned into a false result.
	/// </summary>
	internal override bool ApplyChanges(object A_0)
	{
		bool result;
		try
		{
			result = this.Apply(true);
			return result;
		}
		catch (Exception)
		{
			result = false;
			return result;
		}
	}

	[SpecialName]
	internal override string GetDescription()
	{
		return "Select or enter series error bar options";
	}

	[SpecialName]
	private bool CanEdit()
	{
		return base.GetHostContext().IsEditable();
	}

	[SpecialName]
	private SpreadsheetGear.Charts.IChart GetChart()
	{
		return this.GetChartContext().Chart;
	}

	[SpecialName]
	private SeriesChartContext GetChartContext()
	{
		return this.GetSeriesImpl().GetContext();
	}

	/// <summary>
	/// Both counts as including the minus side, so Minus and Both each return true.
	/// </summary>
	[SpecialName]
	private bool IncludesMinus()
	{
		SpreadsheetGear.Charts.ErrorBarInclude errorBarInclude = this.GetInclude();
		if (errorBarInclude == SpreadsheetGear.Charts.ErrorBarInclude.MinusValues || errorBarInclude == SpreadsheetGear.Charts.ErrorBarInclude.Both)
		{
			return true;
		}
		return false;
	}

	[SpecialName]
	private bool IncludesPlus()
	{
		SpreadsheetGear.Charts.ErrorBarInclude errorBarInclude = this.GetInclude();
		if (errorBarInclude == SpreadsheetGear.Charts.ErrorBarInclude.PlusValues || errorBarInclude == SpreadsheetGear.Charts.ErrorBarInclude.Both)
		{
			return true;
		}
		return false;
	}

	[SpecialName]
	private SpreadsheetGear.Charts.EndStyleCap GetEndStyle()
	{
		if (!this.checkBoxShowCap.Checked)
		{
			return SpreadsheetGear.Charts.EndStyleCap.NoCap;
		}
		return SpreadsheetGear.Charts.EndStyleCap.Cap;
	}

	/// <summary>
	/// Checked in order Both, Plus, Minus; if none of these is checked, the result is None.
	/// </summary>
	[SpecialName]
	private SpreadsheetGear.Charts.ErrorBarInclude GetInclude()
	{
		if (this.radioButtonBoth.Checked)
		{
			return SpreadsheetGear.Charts.ErrorBarInclude.Both;
		}
		if (this.radioButtonPlus.Checked)
		{
			return SpreadsheetGear.Charts.ErrorBarInclude.PlusValues;
		}
		if (this.radioButtonMinus.Checked)
		{
			return SpreadsheetGear.Charts.ErrorBarInclude.MinusValues;
		}
		return SpreadsheetGear.Charts.ErrorBarInclude.None;
	}

	/// <summary>
	/// FixedValue is the fallback, including the case where no type button is checked.
	/// </summary>
	[SpecialName]
	private SpreadsheetGear.Charts.ErrorBarType GetErrorBarType()
	{
		if (this.radioButtonPercent.Checked)
		{
			return SpreadsheetGear.Charts.ErrorBarType.Percent;
		}
		if (this.radioButtonStDev.Checked)
		{
			return SpreadsheetGear.Charts.ErrorBarType.StandardDeviation;
		}
		if (this.radioButtonStError.Checked)
		{
			return SpreadsheetGear.Charts.ErrorBarType.StandardError;
		}
		if (this.radioButtonCustom.Checked)
		{
			return SpreadsheetGear.Charts.ErrorBarType.Custom;
		}
		return SpreadsheetGear.Charts.ErrorBarType.FixedValue;
	}

	[SpecialName]
	private SpreadsheetGear.Charts.ISeries GetSeries()
	{
		return this.series;
	}

	/// <summary>
	/// Throws InvalidCastException if the series is not a SeriesImpl.
	/// </summary>
	[SpecialName]
	private SeriesImpl GetSeriesImpl()
	{
		return (SeriesImpl)this.series;
	}

	/// <summary>
	/// Every option control is disabled when editing is not allowed or None is selected. A text box
	/// is enabled only while its own type is checked. Example: Custom with Minus selected enables
	/// only the minus label and box, while Custom with Both enables both pairs.
	/// </summary>
	private void UpdateControls()
	{
		bool flag = this.CanEdit() && !this.radioButtonNone.Checked;
		this.checkBoxShowCap.Enabled = flag;
		this.radioButtonFixedValue.Enabled = flag;
		this.radioButtonPercent.Enabled = flag;
		this.radioButtonStDev.Enabled = flag;
		this.radioButtonStError.Enabled = flag;
		this.radioButtonCustom.Enabled = flag;
		bool enabled;
		bool enabled2;
		this.textBoxFixedValue.Enabled = this.radioButtonFixedValue.Checked & flag;
		this.textBoxPercent.Enabled = this.radioButtonPercent.Checked & flag;
		this.textBoxStDev.Enabled = this.radioButtonStDev.Checked & flag;
		enabled = (this.radioButtonCustom.Checked && this.IncludesPlus()) & flag;
		this.labelCustomPlus.Enabled = enabled;
		this.textBoxCustomPlus.Enabled = this.labelCustomPlus.Enabled;
		enabled2 = (this.radioButtonCustom.Checked && this.IncludesMinus()) & flag;
		this.labelCustomMinus.Enabled = enabled2;
		this.textBoxCustomMinus.Enabled = this.labelCustomMinus.Enabled;
	}

	/// <summary>
	/// A_0 true is the path from ApplyChanges, which turns off exception display on the command.
	/// With None, the amount stays 0.0 and the references stay null, but the type and cap still
	/// come from the controls. Empty inputs get defaults: fixed 1.0, percent 5.0, standard
	/// deviation 1.0, custom "={1}". For example, Percent with an empty box sends Percent and 5.0.
	/// </summary>
	private bool Apply(bool A_0)
	{
		SpreadsheetGear.Charts.ErrorBarInclude errorBarInclude = this.GetInclude();
		SpreadsheetGear.Charts.ErrorBarType errorBarType = this.GetErrorBarType();
		SpreadsheetGear.Charts.EndStyleCap endStyleCap = this.GetEndStyle();
		double arg_ = 0.0;
		string text = null;
		string text2 = null;
		if (errorBarInclude != SpreadsheetGear.Charts.ErrorBarInclude.None)
		{
			switch (errorBarType)
			{
			// GetErrorBarType returns only five values, so this branch is reached only for
			// FixedValue.
			default:
				errorBarType = SpreadsheetGear.Charts.ErrorBarType.FixedValue;
				this.fixedValueHelper.CheckInput();
				arg_ = ((!this.fixedValueHelper.HasValue()) ? 1.0 : this.fixedValueHelper.GetValue());
				break;
			case SpreadsheetGear.Charts.ErrorBarType.Percent:
				errorBarType = SpreadsheetGear.Charts.ErrorBarType.Percent;
				this.percentHelper.CheckInput();
				arg_ = ((!this.percentHelper.HasValue()) ? 5.0 : this.percentHelper.GetValue());
				break;
			case SpreadsheetGear.Charts.ErrorBarType.StandardDeviation:
				errorBarType = SpreadsheetGear.Charts.ErrorBarType.StandardDeviation;
				this.stdDevHelper.CheckInput();
				arg_ = ((!this.stdDevHelper.HasValue()) ? 1.0 : this.stdDevHelper.GetValue());
				break;
			case SpreadsheetGear.Charts.ErrorBarType.StandardError:
				errorBarType = SpreadsheetGear.Charts.ErrorBarType.StandardError;
				break;
			case SpreadsheetGear.Charts.ErrorBarType.Custom:
				errorBarType = SpreadsheetGear.Charts.ErrorBarType.Custom;
				// A reference is sent only for each side that is shown; the other side stays null.
				if (this.IncludesPlus())
				{
					text = this.customPlusHelper.GetText();
					if (string.IsNullOrEmpty(text))
					{
						text = "={1}";
					}
				}
				if (this.IncludesMinus())
				{
					text2 = this.customMinusHelper.GetText();
					if (string.IsNullOrEmpty(text2))
					{
						text2 = "={1}";
					}
				}
				break;
			}
		}
		// All settings go in one command, so include, type, cap, amount and both references change
		// together. ExecuteCommand's result becomes Apply's result.
		SpreadsheetGear.Commands.Command command = new ChartCommands.SetSeriesErrorBars(this.GetChart(), this.GetSeries(), this.direction, errorBarInclude, errorBarType, endStyleCap, arg_, text, text2);
		if (A_0)
		{
			command.DisplayException = false;
		}
		return base.ExecuteCommand(command);
	}

	/// <summary>
	/// Raised for both checking and unchecking, since either state changes the cap style.
	/// </summary>
	private void checkBoxShowCap_CheckedChanged(object A_0, EventArgs A_1)
	{
		this.RaiseValueChanged(A_0);
	}

	/// <summary>
	/// Switching buttons in a group raises CheckedChanged on both the old and the new button. Only
	/// the newly checked one reports, so each switch gives one value change.
	/// </summary>
	private void radioButton_CheckedChanged(object A_0, EventArgs A_1)
	{
		if (((DialogRadioButton)A_0).Checked)
		{
			this.RaiseValueChanged(A_0);
		}
	}

	/// <summary>
	/// Disposes the designer container only when disposing is true, then lets the base class
	/// dispose the controls.
	/// </summary>
	protected override void Dispose(bool disposing)
	{
		if (disposing && this.components != null)
		{
			this.components.Dispose();
		}
		base.Dispose(disposing);
	}

	/// <summary>
	/// Builds the layout: a five-row main table holds the display-options section (include buttons
	/// and the cap box) and the error-value section (type buttons with their boxes and the custom
	/// plus/minus rows). Each radio button and the check box are wired to the handlers above.
	/// Layout is suspended while controls are added and resumed at the end.
	/// </summary>
	private void InitializeComponent()
	{
		this.tableLayoutPanelMain = new TableLayoutPanel();
		this.lineLabelErrorValue = new LabelSeparatorControl();
		this.lineLabelDisplayOptions = new LabelSeparatorControl();
		this.tableLayoutPanelDisplayOptions = new TableLayoutPanel();
		this.radioButtonNone = new DialogRadioButton();
		this.radioButtonPlus = new DialogRadioButton();
		this.radioButtonMinus = new DialogRadioButton();
		this.radioButtonBoth = new DialogRadioButton();
		this.checkBoxShowCap = new DialogCheckBox();
		this.tableLayoutPanelErrorValue = new TableLayoutPanel();
		this.textBoxStDev = new TextBox();
		this.radioButtonStError = new DialogRadioButton();
		this.radioButtonStDev = new DialogRadioButton();
		this.textBoxPercent = new TextBox();
		this.radioButtonPercent = new DialogRadioButton();
		this.textBoxFixedValue = new TextBox();
		this.radioButtonFixedValue = new DialogRadioButton();
		this.radioButtonCustom = new DialogRadioButton();
		this.textBoxCustomPlus = new TextBox();
		this.labelCustomPlus = new Label();
		this.labelCustomMinus = new Label();
		this.textBoxCustomMinus = new TextBox();
		this.tableLayoutPanelMain.SuspendLayout();
		this.tableLayoutPanelDisplayOptions.SuspendLayout();
		this.tableLayoutPanelErrorValue.SuspendLayout();
		this.SuspendLayout();
		this.tableLayoutPanelMain.ColumnCount = 1;
		this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelErrorValue, 0, 3);
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelDisplayOptions, 0, 0);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelDisplayOptions, 0, 1);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelErrorValue, 0, 4);
		this.tableLayoutPanelMain.Dock = DockStyle.Fill;
		this.tableLayoutPanelMain.Location = new Point(0, 0);
		this.tableLayoutPanelMain.Margin = new Padding(0);
		this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		this.tableLayoutPanelMain.Padding = new Padding(8, 5, 8, 8);
		this.tableLayoutPanelMain.RowCount = 5;
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
		this.tableLayoutPanelMain.Size = new Size(480, 480);
		this.tableLayoutPanelMain.TabIndex = 0;
		this.lineLabelErrorValue.Dock = DockStyle.Top;
		this.lineLabelErrorValue.Location = new Point(11, 167);
		this.lineLabelErrorValue.Name = "lineLabelErrorValue";
		this.lineLabelErrorValue.Size = new Size(458, 15);
		this.lineLabelErrorValue.TabIndex = 2;
		this.lineLabelErrorValue.TabStop = false;
		this.lineLabelErrorValue.Text = "Error value";
		this.lineLabelDisplayOptions.Dock = DockStyle.Top;
		this.lineLabelDisplayOptions.Location = new Point(11, 8);
		this.lineLabelDisplayOptions.Name = "lineLabelDisplayOptions";
		this.lineLabelDisplayOptions.Size = new Size(458, 15);
		this.lineLabelDisplayOptions.TabIndex = 0;
		this.lineLabelDisplayOptions.TabStop = false;
		this.lineLabelDisplayOptions.Text = "Display options";
		this.tableLayoutPanelDisplayOptions.AutoSize = true;
		this.tableLayoutPanelDisplayOptions.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelDisplayOptions.ColumnCount = 1;
		this.tableLayoutPanelDisplayOptions.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelDisplayOptions.Controls.Add(this.radioButtonNone, 0, 0);
		this.tableLayoutPanelDisplayOptions.Controls.Add(this.radioButtonPlus, 0, 1);
		this.tableLayoutPanelDisplayOptions.Controls.Add(this.radioButtonMinus, 0, 2);
		this.tableLayoutPanelDisplayOptions.Controls.Add(this.radioButtonBoth, 0, 3);
		this.tableLayoutPanelDisplayOptions.Controls.Add(this.checkBoxShowCap, 0, 5);
		this.tableLayoutPanelDisplayOptions.Location = new Point(11, 29);
		this.tableLayoutPanelDisplayOptions.Name = "tableLayoutPanelDisplayOptions";
		this.tableLayoutPanelDisplayOptions.RowCount = 6;
		this.tableLayoutPanelDisplayOptions.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelDisplayOptions.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelDisplayOptions.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelDisplayOptions.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelDisplayOptions.RowStyles.Add(new RowStyle(SizeType.Absolute, 7f));
		this.tableLayoutPanelDisplayOptions.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelDisplayOptions.Size = new Size(180, 122);
		this.tableLayoutPanelDisplayOptions.TabIndex = 1;
		this.radioButtonNone.AutoSize = true;
		this.radioButtonNone.Location = new Point(3, 3);
		this.radioButtonNone.Name = "radioButtonNone";
		this.radioButtonNone.Size = new Size(51, 17);
		this.radioButtonNone.TabIndex = 0;
		this.radioButtonNone.TabStop = true;
		this.radioButtonNone.Text = "&None";
		this.radioButtonNone.UseVisualStyleBackColor = true;
		this.radioButtonNone.CheckedChanged += new EventHandler(this.radioButton_CheckedChanged);
		this.radioButtonPlus.AutoSize = true;
		this.radioButtonPlus.Location = new Point(3, 26);
		this.radioButtonPlus.Name = "radioButtonPlus";
		this.radioButtonPlus.Size = new Size(45, 17);
		this.radioButtonPlus.TabIndex = 1;
		this.radioButtonPlus.TabStop = true;
		this.radioButtonPlus.Text = "P&lus";
		this.radioButtonPlus.UseVisualStyleBackColor = true;
		this.radioButtonPlus.CheckedChanged += new EventHandler(this.radioButton_CheckedChanged);
		this.radioButtonMinus.AutoSize = true;
		this.radioButtonMinus.Location = new Point(3, 49);
		this.radioButtonMinus.Name = "radioButtonMinus";
		this.radioButtonMinus.Size = new Size(53, 17);
		this.radioButtonMinus.TabIndex = 2;
		this.radioButtonMinus.TabStop = true;
		this.radioButtonMinus.Text = "&Minus";
		this.radioButtonMinus.UseVisualStyleBackColor = true;
		this.radioButtonMinus.CheckedChanged += new EventHandler(this.radioButton_CheckedChanged);
		this.radioButtonBoth.AutoSize = true;
		this.radioButtonBoth.Location = new Point(3, 72);
		this.radioButtonBoth.Name = "radioButtonBoth";
		this.radioButtonBoth.Size = new Size(47, 17);
		this.radioButtonBoth.TabIndex = 3;
		this.radioButtonBoth.TabStop = true;
		this.radioButtonBoth.Text = "&Both";
		this.radioButtonBoth.UseVisualStyleBackColor = true;
		this.radioButtonBoth.CheckedChanged += new EventHandler(this.radioButton_CheckedChanged);
		this.checkBoxShowCap.AutoSize = true;
		this.checkBoxShowCap.Location = new Point(3, 102);
		this.checkBoxShowCap.Name = "checkBoxShowCap";
		this.checkBoxShowCap.Size = new Size(174, 17);
		this.checkBoxShowCap.TabIndex = 4;
		this.checkBoxShowCap.Text = "S&how caps on end of error bars";
		this.checkBoxShowCap.UseVisualStyleBackColor = true;
		this.checkBoxShowCap.CheckedChanged += new EventHandler(this.checkBoxShowCap_CheckedChanged);
		this.tableLayoutPanelErrorValue.AutoSize = true;
		this.tableLayoutPanelErrorValue.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelErrorValue.ColumnCount = 4;
		this.tableLayoutPanelErrorValue.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelErrorValue.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelErrorValue.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
		this.tableLayoutPanelErrorValue.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 40f));
		this.tableLayoutPanelErrorValue.Controls.Add(this.textBoxStDev, 2, 2);
		this.tableLayoutPanelErrorValue.Controls.Add(this.radioButtonStError, 0, 3);
		this.tableLayoutPanelErrorValue.Controls.Add(this.radioButtonStDev, 0, 2);
		this.tableLayoutPanelErrorValue.Controls.Add(this.textBoxPercent, 2, 1);
		this.tableLayoutPanelErrorValue.Controls.Add(this.radioButtonPercent, 0, 1);
		this.tableLayoutPanelErrorValue.Controls.Add(this.textBoxFixedValue, 2, 0);
		this.tableLayoutPanelErrorValue.Controls.Add(this.radioButtonFixedValue, 0, 0);
		this.tableLayoutPanelErrorValue.Controls.Add(this.radioButtonCustom, 0, 5);
		this.tableLayoutPanelErrorValue.Controls.Add(this.textBoxCustomPlus, 2, 5);
		this.tableLayoutPanelErrorValue.Controls.Add(this.labelCustomPlus, 1, 5);
		this.tableLayoutPanelErrorValue.Controls.Add(this.labelCustomMinus, 1, 6);
		this.tableLayoutPanelErrorValue.Controls.Add(this.textBoxCustomMinus, 2, 6);
		this.tableLayoutPanelErrorValue.Dock = DockStyle.Fill;
		this.tableLayoutPanelErrorValue.Location = new Point(11, 188);
		this.tableLayoutPanelErrorValue.Name = "tableLayoutPanelErrorValue";
		this.tableLayoutPanelErrorValue.RowCount = 8;
		this.tableLayoutPanelErrorValue.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelErrorValue.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelErrorValue.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelErrorValue.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelErrorValue.RowStyles.Add(new RowStyle(SizeType.Absolute, 7f));
		this.tableLayoutPanelErrorValue.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelErrorValue.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelErrorValue.RowStyles.Add(new RowStyle(SizeType.Percent, 100f));
		this.tableLayoutPanelErrorValue.Size = new Size(458, 281);
		this.tableLayoutPanelErrorValue.TabIndex = 3;
		this.textBoxStDev.Location = new Point(137, 46);
		this.textBoxStDev.Margin = new Padding(3, 0, 0, 0);
		this.textBoxStDev.Name = "textBoxStDev";
		this.textBoxStDev.Size = new Size(74, 20);
		this.textBoxStDev.TabIndex = 5;
		this.radioButtonStError.AutoSize = true;
		this.tableLayoutPanelErrorValue.SetColumnSpan(this.radioButtonStError, 2);
		this.radioButtonStError.Location = new Point(3, 72);
		this.radioButtonStError.Name = "radioButtonStError";
		this.radioButtonStError.Size = new Size(92, 17);
		this.radioButtonStError.TabIndex = 6;
		this.radioButtonStError.TabStop = true;
		this.radioButtonStError.Text = "Standard &error";
		this.radioButtonStError.UseVisualStyleBackColor = true;
		this.radioButtonStError.CheckedChanged += new EventHandler(this.radioButton_CheckedChanged);
		this.radioButtonStDev.AutoSize = true;
		this.tableLayoutPanelErrorValue.SetColumnSpan(this.radioButtonStDev, 2);
		this.radioButtonStDev.Location = new Point(3, 49);
		this.radioButtonStDev.Name = "radioButtonStDev";
		this.radioButtonStDev.Size = new Size(128, 17);
		this.radioButtonStDev.TabIndex = 4;
		this.radioButtonStDev.TabStop = true;
		this.radioButtonStDev.Text = "&Standard deviation(s):";
		this.radioButtonStDev.UseVisualStyleBackColor = true;
		this.radioButtonStDev.CheckedChanged += new EventHandler(this.radioButton_CheckedChanged);
		this.textBoxPercent.Location = new Point(137, 23);
		this.textBoxPercent.Margin = new Padding(3, 0, 0, 0);
		this.textBoxPercent.Name = "textBoxPercent";
		this.textBoxPercent.Size = new Size(74, 20);
		this.textBoxPercent.TabIndex = 3;
		this.radioButtonPercent.AutoSize = true;
		this.tableLayoutPanelErrorValue.SetColumnSpan(this.radioButtonPercent, 2);
		this.radioButtonPercent.Location = new Point(3, 26);
		this.radioButtonPercent.Name = "radioButtonPercent";
		this.radioButtonPercent.Size = new Size(65, 17);
		this.radioButtonPercent.TabIndex = 2;
		this.radioButtonPercent.TabStop = true;
		this.radioButtonPercent.Text = "&Percent:";
		this.radioButtonPercent.UseVisualStyleBackColor = true;
		this.radioButtonPercent.CheckedChanged += new EventHandler(this.radioButton_CheckedChanged);
		this.textBoxFixedValue.Location = new Point(137, 0);
		this.textBoxFixedValue.Margin = new Padding(3, 0, 0, 0);
		this.textBoxFixedValue.Name = "textBoxFixedValue";
		this.textBoxFixedValue.Size = new Size(74, 20);
		this.textBoxFixedValue.TabIndex = 1;
		this.radioButtonFixedValue.AutoSize = true;
		this.tableLayoutPanelErrorValue.SetColumnSpan(this.radioButtonFixedValue, 2);
		this.radioButtonFixedValue.Location = new Point(3, 3);
		this.radioButtonFixedValue.Name = "radioButtonFixedValue";
		this.radioButtonFixedValue.Size = new Size(53, 17);
		this.radioButtonFixedValue.TabIndex = 0;
		this.radioButtonFixedValue.TabStop = true;
		this.radioButtonFixedValue.Text = "&Fixed:";
		this.radioButtonFixedValue.UseVisualStyleBackColor = true;
		this.radioButtonFixedValue.CheckedChanged += new EventHandler(this.radioButton_CheckedChanged);
		this.radioButtonCustom.AutoSize = true;
		this.radioButtonCustom.Location = new Point(3, 102);
		this.radioButtonCustom.Name = "radioButtonCustom";
		this.radioButtonCustom.Size = new Size(60, 17);
		this.radioButtonCustom.TabIndex = 7;
		this.radioButtonCustom.TabStop = true;
		this.radioButtonCustom.Text = "&Custom";
		this.radioButtonCustom.UseVisualStyleBackColor = true;
		this.radioButtonCustom.CheckedChanged += new EventHandler(this.radioButton_CheckedChanged);
		this.textBoxCustomPlus.Dock = DockStyle.Fill;
		this.textBoxCustomPlus.Location = new Point(137, 99);
		this.textBoxCustomPlus.Margin = new Padding(3, 0, 0, 0);
		this.textBoxCustomPlus.Name = "textBoxCustomPlus";
		this.textBoxCustomPlus.Size = new Size(281, 20);
		this.textBoxCustomPlus.TabIndex = 9;
		this.labelCustomPlus.Anchor = AnchorStyles.Left;
		this.labelCustomPlus.AutoSize = true;
		this.labelCustomPlus.Location = new Point(90, 104);
		this.labelCustomPlus.Margin = new Padding(24, 0, 3, 0);
		this.labelCustomPlus.Name = "labelCustomPlus";
		this.labelCustomPlus.Size = new Size(30, 13);
		this.labelCustomPlus.TabIndex = 8;
		this.labelCustomPlus.Text = "Pl&us:";
		this.labelCustomMinus.Anchor = AnchorStyles.Left;
		this.labelCustomMinus.AutoSize = true;
		this.labelCustomMinus.Location = new Point(90, 125);
		this.labelCustomMinus.Margin = new Padding(24, 0, 3, 0);
		this.labelCustomMinus.Name = "labelCustomMinus";
		this.labelCustomMinus.Size = new Size(38, 13);
		this.labelCustomMinus.TabIndex = 10;
		this.labelCustomMinus.Text = "M&inus:";
		this.textBoxCustomMinus.Dock = DockStyle.Fill;
		this.textBoxCustomMinus.Location = new Point(137, 122);
		this.textBoxCustomMinus.Margin = new Padding(3, 0, 0, 0);
		this.textBoxCustomMinus.Name = "textBoxCustomMinus";
		this.textBoxCustomMinus.Size = new Size(281, 20);
		this.textBoxCustomMinus.TabIndex = 11;
		base.AutoScaleDimensions = new SizeF(6f, 13f);
		base.AutoScaleMode = AutoScaleMode.Font;
		base.Controls.Add(this.tableLayoutPanelMain);
		base.Name = "PanelChartSeriesErrorBars";
		base.Size = new Size(480, 480);
		this.tableLayoutPanelMain.ResumeLayout(false);
		this.tableLayoutPanelMain.PerformLayout();
		this.tableLayoutPanelDisplayOptions.ResumeLayout(false);
		this.tableLayoutPanelDisplayOptions.PerformLayout();
		this.tableLayoutPanelErrorValue.ResumeLayout(false);
		this.tableLayoutPanelErrorValue.PerformLayout();
		this.ResumeLayout(false);
	}
}

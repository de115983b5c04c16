/*
 * A WinForms panel that edits one chart trendline: its type, polynomial order, moving-average
 * period, forward and backward forecast, name, intercept, and whether the equation and r-squared
 * value are shown. The trendline is assigned through 訧(ITrendline). 佅 copies its values into the
 * controls. 偌 turns the control that changed into a TrendlineChangeCommand and passes it to
 * base.訧. UpdateControlStates then enables only the controls that apply to the current trendline
 * type, and only while the chart is editable.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Charts;
using 鋋;

internal class 槻 : 䨢
{
    /// <summary>
    /// The trendline being edited. It stays null until 訧(ITrendline) sets it, and 佅, 偌 and
    /// UpdateControlStates all dereference it.
    /// </summary>
    private ITrendline trendline;

    /// <summary>
    /// The input wrappers below are built in the constructor, one per editable control. They carry
    /// the text in and out of their controls.
    /// </summary>
    private 셎 orderInput;

    private 셎 periodInput;

    private 셎 forwardInput;

    private 셎 backwardInput;

    private 셎 interceptInput;

    private 쁇 nameInput;

    private IContainer components;

    private TableLayoutPanel tableLayoutPanelMain;

    private LabelSeparatorControl lineLabelTrendlineType;

    private TableLayoutPanel tableLayoutPanelTrendlineType;

    private 왍 radioButtonExponential;

    private 왍 radioButtonLinear;

    private 왍 radioButtonLogarithmic;

    private 왍 radioButtonPower;

    private 왍 radioButtonPolynomial;

    private 왍 radioButtonMovingAverage;

    private Label labelOrder;

    private Label labelPeriod;

    private NumericUpDown numericUpDownOrder;

    private NumericUpDown numericUpDownPeriod;

    private LabelSeparatorControl lineLabelForecast;

    private TableLayoutPanel tableLayoutPanelForecast;

    private Label labelForward;

    private TextBox textBoxForward;

    private Label labelBackward;

    private TextBox textBoxBackward;

    private LabelSeparatorControl lineLabelOptions;

    private TableLayoutPanel tableLayoutPanelOptions;

    private Label labelIntercept;

    private Label labelName;

    private TableLayoutPanel tableLayoutPanelName;

    private 왍 radioButtonNameAuto;

    private 왍 radioButtonNameManual;

    private TextBox textBoxName;

    private TableLayoutPanel tableLayoutPanelIntercept;

    private 왍 radioButtonInterceptAuto;

    private 왍 radioButtonInterceptManual;

    private TextBox textBoxIntercept;

    private 앆 checkBoxDisplayEquation;

    private 앆 checkBoxDisplayRSquared;

    private TableLayoutPanel tableLayoutPanelDisplay;

    /// <summary>
    /// Parameterless constructor; it passes a null owner to the base.
    /// </summary>
    public 槻()
        : this(null)
    {
    }

    internal 槻(絜 owner)
        : base(owner)
    {
        InitializeComponent();
        // This call resolves to this class's empty override.
        䴷();
        // The 2 to 6 bounds match the Minimum and Maximum the designer gives numericUpDownOrder.
        orderInput = 訧(numericUpDownOrder, 쀣.轊, 2.0, 6.0);
        periodInput = 訧(numericUpDownPeriod, 쀣.轊, 2.0, 255.0);
        forwardInput = 訧(textBoxForward, 쀣.蹃, 0.0, 0.0);
        // The upper bound is double.MaxValue, so backward is limited only from below here; 剚 can
        // narrow it later.
        backwardInput = 訧(textBoxBackward, 쀣.謮, 0.0, 1.7976931348623157E+308);
        nameInput = 訧(textBoxName, true);
        ((밫)nameInput).訧(true);
        interceptInput = 訧(textBoxIntercept, 쀣.訧, 0.0, 0.0);
    }

    /// <summary>
    /// Only the period spinner and the backward box receive an extra bound, taken from the
    /// trendline implementation. Any other control leaves limits untouched.
    /// </summary>
    internal override void 剚(object control, 썜 limits)
    {
        if (control == numericUpDownPeriod)
        {
            // This is the same value UpdateControlStates puts into numericUpDownPeriod.Maximum, so
            // the two limits agree.
            limits.謮((double)GetTrendlineImpl().鉟());
        }
        else if (control == textBoxBackward)
        {
            limits.謮(GetTrendlineImpl().鍦());
        }
    }

    internal override void 举()
    {
        // The panel as a whole follows editability first; UpdateControlStates then refines each
        // control.
        Enabled = IsEditable();
        UpdateControlStates();
    }

    internal void 訧(ITrendline trendline)
    {
        // The field is set before the base call runs, so code reached from it reads the new
        // trendline.
        this.trendline = trendline;
        base.周();
    }

    internal override void 佅()
    {
        // A type outside these six cases leaves every type radio button as it was.
        switch (trendline.Type)
        {
        case TrendlineType.Linear:
            radioButtonLinear.Checked = true;
            break;
        case TrendlineType.Polynomial:
            radioButtonPolynomial.Checked = true;
            break;
        case TrendlineType.Exponential:
            radioButtonExponential.Checked = true;
            break;
        case TrendlineType.Logarithmic:
            radioButtonLogarithmic.Checked = true;
            break;
        case TrendlineType.Power:
            radioButtonPower.Checked = true;
            break;
        case TrendlineType.MovingAverage:
            radioButtonMovingAverage.Checked = true;
            break;
        }
        if (trendline.NameIsAuto)
        {
            radioButtonNameAuto.Checked = true;
        }
        else
        {
            radioButtonNameManual.Checked = true;
        }
        if (trendline.InterceptIsAuto)
        {
            radioButtonInterceptAuto.Checked = true;
        }
        else
        {
            radioButtonInterceptManual.Checked = true;
        }
        checkBoxDisplayEquation.Checked = trendline.DisplayEquation;
        checkBoxDisplayRSquared.Checked = trendline.DisplayRSquared;
        // Numbers reach the inputs as ToString text, which is formatted in the current culture.
        orderInput.訧(trendline.Order.ToString());
        periodInput.訧(trendline.Period.ToString());
        forwardInput.訧(trendline.Forward.ToString());
        backwardInput.訧(trendline.Backward.ToString());
        interceptInput.訧(trendline.Intercept.ToString());
        nameInput.訧(trendline.Name);
        ((밫)orderInput).谵();
        ((밫)periodInput).谵();
        ((밫)forwardInput).谵();
        ((밫)backwardInput).谵();
        ((밫)interceptInput).訧();
        nameInput.谵();
    }

    internal override void 偌(object source)
    {
        // The command is created on every call. If the source matches no branch, it is still
        // handed to base.訧 with nothing set on it.
        TrendlineChangeCommand command = new TrendlineChangeCommand(GetChart(), trendline);
        if (source == radioButtonExponential || source == radioButtonLinear || source == radioButtonLogarithmic || source == radioButtonMovingAverage || source == radioButtonPolynomial || source == radioButtonPower)
        {
            TrendlineType type;
            // The checked button is read rather than the source. The checks run in a fixed order,
            // and Power is the fallback when none of the first five is checked.
            if (radioButtonExponential.Checked)
            {
                type = TrendlineType.Exponential;
            }
            else if (radioButtonLinear.Checked)
            {
                type = TrendlineType.Linear;
            }
            else if (radioButtonLogarithmic.Checked)
            {
                type = TrendlineType.Logarithmic;
            }
            else if (radioButtonMovingAverage.Checked)
            {
                type = TrendlineType.MovingAverage;
            }
            else if (radioButtonPolynomial.Checked)
            {
                type = TrendlineType.Polynomial;
            }
            else
            {
                type = TrendlineType.Power;
            }
            command.訧(type);
        }
        else if (source == numericUpDownOrder)
        {
            command.謮(orderInput.訧());
        }
        else if (source == numericUpDownPeriod)
        {
            command.訧(periodInput.訧());
        }
        else if (source == textBoxForward)
        {
            command.訧(forwardInput.謮());
        }
        else if (source == textBoxBackward)
        {
            command.謮(backwardInput.謮());
        }
        else if (source == radioButtonNameAuto || source == radioButtonNameManual || source == textBoxName)
        {
            bool nameIsAuto = radioButtonNameAuto.Checked;
            // Auto naming sends an empty string together with true; the text box is read only in
            // manual mode.
            string name = (nameIsAuto ? "" : nameInput.蹃());
            command.訧(name, nameIsAuto);
        }
        else if (source == radioButtonInterceptAuto || source == radioButtonInterceptManual || source == textBoxIntercept)
        {
            bool interceptIsAuto = radioButtonInterceptAuto.Checked;
            // Auto intercept sends 0.0, so whatever is typed in the box is ignored.
            double intercept = (interceptIsAuto ? 0.0 : interceptInput.謮());
            command.訧(intercept, interceptIsAuto);
        }
        else if (source == checkBoxDisplayEquation)
        {
            command.謮(checkBoxDisplayEquation.Checked);
        }
        else if (source == checkBoxDisplayRSquared)
        {
            command.訧(checkBoxDisplayRSquared.Checked);
        }
        base.訧(command);
        // Enablement is refreshed after every change, because a new type can switch the order,
        // period, forecast, intercept and display controls on or off.
        UpdateControlStates();
    }

    internal override bool 兓(object source)
    {
        // Every source is accepted.
        return true;
    }

    internal override string 䰰()
    {
        return "Select trendline options";
    }

    private IChart GetChart()
    {
        return 鍦().㜔();
    }

    private bool IsEditable()
    {
        return 鍦().__n9a54c132703f5643de42fa2c();
    }

    private 燫.蹃 GetTrendlineImpl()
    {
        // The cast goes through object and throws InvalidCastException if the trendline is not a
        // 燫.蹃.
        return (燫.蹃)(object)trendline;
    }

    /// <summary>
    /// Example: with MovingAverage, only the period, name and type controls stay on, while
    /// forecast, intercept and display turn off. Logarithmic and Power match no case, so only
    /// forecast, name and display apply. If IsEditable is false, every control here is disabled.
    /// </summary>
    private void UpdateControlStates()
    {
        bool enabled = IsEditable();
        bool orderApplies = false;
        bool periodApplies = false;
        bool forecastApplies = true;
        bool nameApplies = true;
        bool interceptApplies = false;
        bool displayApplies = true;
        switch (trendline.Type)
        {
        case TrendlineType.Exponential:
            interceptApplies = true;
            break;
        case TrendlineType.Linear:
            interceptApplies = true;
            break;
        case TrendlineType.MovingAverage:
            periodApplies = true;
            forecastApplies = (displayApplies = false);
            break;
        case TrendlineType.Polynomial:
            orderApplies = true;
            interceptApplies = true;
            break;
        }
        bool orderEnabled = enabled && orderApplies;
        bool periodEnabled = enabled && periodApplies;
        bool forecastEnabled = enabled && forecastApplies;
        bool nameEnabled = enabled && nameApplies;
        bool interceptEnabled = enabled && interceptApplies;
        bool displayEnabled = enabled && displayApplies;
        labelOrder.Enabled = (numericUpDownOrder.Enabled = orderEnabled);
        labelPeriod.Enabled = (numericUpDownPeriod.Enabled = periodEnabled);
        // Maximum changes only while period applies. NumericUpDown lowers its Value when a new
        // Maximum falls below it.
        if (periodEnabled)
        {
            numericUpDownPeriod.Maximum = (decimal)GetTrendlineImpl().鉟();
        }
        labelForward.Enabled = (textBoxForward.Enabled = forecastEnabled);
        labelBackward.Enabled = (textBoxBackward.Enabled = forecastEnabled);
        labelName.Enabled = (radioButtonNameAuto.Enabled = (radioButtonNameManual.Enabled = nameEnabled));
        // The name box also requires Manual to be chosen. Both radio buttons remain usable so the
        // user can switch modes.
        textBoxName.Enabled = nameEnabled && radioButtonNameManual.Checked;
        labelIntercept.Enabled = (radioButtonInterceptAuto.Enabled = (radioButtonInterceptManual.Enabled = interceptEnabled));
        textBoxIntercept.Enabled = interceptEnabled && radioButtonInterceptManual.Checked;
        checkBoxDisplayEquation.Enabled = (checkBoxDisplayRSquared.Enabled = displayEnabled);
    }

    private void OnCheckBoxCheckedChanged(object sender, EventArgs e)
    {
        // Both checking and unchecking are forwarded.
        base.訧(sender);
    }

    private void OnRadioButtonCheckedChanged(object sender, EventArgs e)
    {
        // Checking one radio button also unchecks its partner, and both raise CheckedChanged. Only
        // the newly checked button is forwarded, so each choice produces one change.
        if (((왍)sender).Checked)
        {
            base.訧(sender);
        }
    }

    protected override void 䴷()
    {
    }

    protected override void Dispose(bool disposing)
    {
        // The components container exists only when designer components were added to it.
        if (disposing && components != null)
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    /// <summary>
    /// Designer layout. The main table stacks the type header, type options, a 5-pixel spacer, the
    /// forecast header and fields, another spacer, then the options header and options table. In
    /// this method only the radio buttons and check boxes get CheckedChanged handlers; the spinners
    /// and text boxes get none.
    /// </summary>
    private void InitializeComponent()
    {
        tableLayoutPanelMain = new TableLayoutPanel();
        tableLayoutPanelOptions = new TableLayoutPanel();
        labelIntercept = new Label();
        labelName = new Label();
        tableLayoutPanelName = new TableLayoutPanel();
        radioButtonNameAuto = new 왍();
        radioButtonNameManual = new 왍();
        textBoxName = new TextBox();
        tableLayoutPanelIntercept = new TableLayoutPanel();
        radioButtonInterceptAuto = new 왍();
        radioButtonInterceptManual = new 왍();
        textBoxIntercept = new TextBox();
        tableLayoutPanelDisplay = new TableLayoutPanel();
        checkBoxDisplayEquation = new 앆();
        checkBoxDisplayRSquared = new 앆();
        lineLabelTrendlineType = new LabelSeparatorControl();
        tableLayoutPanelTrendlineType = new TableLayoutPanel();
        radioButtonExponential = new 왍();
        radioButtonLinear = new 왍();
        radioButtonLogarithmic = new 왍();
        radioButtonPower = new 왍();
        radioButtonPolynomial = new 왍();
        radioButtonMovingAverage = new 왍();
        labelOrder = new Label();
        labelPeriod = new Label();
        numericUpDownOrder = new NumericUpDown();
        numericUpDownPeriod = new NumericUpDown();
        lineLabelForecast = new LabelSeparatorControl();
        tableLayoutPanelForecast = new TableLayoutPanel();
        labelForward = new Label();
        textBoxForward = new TextBox();
        labelBackward = new Label();
        textBoxBackward = new TextBox();
        lineLabelOptions = new LabelSeparatorControl();
        tableLayoutPanelMain.SuspendLayout();
        tableLayoutPanelOptions.SuspendLayout();
        tableLayoutPanelName.SuspendLayout();
        tableLayoutPanelIntercept.SuspendLayout();
        tableLayoutPanelDisplay.SuspendLayout();
        tableLayoutPanelTrendlineType.SuspendLayout();
        ((ISupportInitialize)numericUpDownOrder).BeginInit();
        ((ISupportInitialize)numericUpDownPeriod).BeginInit();
        tableLayoutPanelForecast.SuspendLayout();
        SuspendLayout();
        tableLayoutPanelMain.ColumnCount = 1;
        tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
        tableLayoutPanelMain.Controls.Add(tableLayoutPanelOptions, 0, 7);
        tableLayoutPanelMain.Controls.Add(lineLabelTrendlineType, 0, 0);
        tableLayoutPanelMain.Controls.Add(tableLayoutPanelTrendlineType, 0, 1);
        tableLayoutPanelMain.Controls.Add(lineLabelForecast, 0, 3);
        tableLayoutPanelMain.Controls.Add(tableLayoutPanelForecast, 0, 4);
        tableLayoutPanelMain.Controls.Add(lineLabelOptions, 0, 6);
        tableLayoutPanelMain.Dock = DockStyle.Fill;
        tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
        tableLayoutPanelMain.Margin = new Padding(0);
        tableLayoutPanelMain.Name = "tableLayoutPanelMain";
        tableLayoutPanelMain.Padding = new Padding(8, 5, 8, 8);
        tableLayoutPanelMain.RowCount = 8;
        tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 5f));
        tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 5f));
        tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        tableLayoutPanelMain.Size = new System.Drawing.Size(480, 480);
        tableLayoutPanelMain.TabIndex = 0;
        tableLayoutPanelOptions.AutoSize = true;
        tableLayoutPanelOptions.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        tableLayoutPanelOptions.ColumnCount = 2;
        tableLayoutPanelOptions.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelOptions.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelOptions.Controls.Add(labelIntercept, 0, 1);
        tableLayoutPanelOptions.Controls.Add(labelName, 0, 0);
        tableLayoutPanelOptions.Controls.Add(tableLayoutPanelName, 1, 0);
        tableLayoutPanelOptions.Controls.Add(tableLayoutPanelIntercept, 1, 1);
        tableLayoutPanelOptions.Controls.Add(tableLayoutPanelDisplay, 0, 3);
        tableLayoutPanelOptions.Location = new System.Drawing.Point(11, 260);
        tableLayoutPanelOptions.Name = "tableLayoutPanelOptions";
        tableLayoutPanelOptions.RowCount = 4;
        tableLayoutPanelOptions.RowStyles.Add(new RowStyle());
        tableLayoutPanelOptions.RowStyles.Add(new RowStyle());
        tableLayoutPanelOptions.RowStyles.Add(new RowStyle(SizeType.Absolute, 6f));
        tableLayoutPanelOptions.RowStyles.Add(new RowStyle());
        tableLayoutPanelOptions.Size = new System.Drawing.Size(400, 81);
        tableLayoutPanelOptions.TabIndex = 5;
        labelIntercept.Anchor = AnchorStyles.Left;
        labelIntercept.AutoSize = true;
        labelIntercept.Location = new System.Drawing.Point(3, 28);
        labelIntercept.Name = "labelIntercept";
        labelIntercept.Size = new System.Drawing.Size(52, 13);
        labelIntercept.TabIndex = 2;
        labelIntercept.Text = "Intercept:";
        labelName.Anchor = AnchorStyles.Left;
        labelName.AutoSize = true;
        labelName.Location = new System.Drawing.Point(3, 5);
        labelName.Name = "labelName";
        labelName.Size = new System.Drawing.Size(38, 13);
        labelName.TabIndex = 0;
        labelName.Text = "Name:";
        tableLayoutPanelName.AutoSize = true;
        tableLayoutPanelName.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        tableLayoutPanelName.ColumnCount = 4;
        tableLayoutPanelName.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelName.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelName.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelName.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 40f));
        tableLayoutPanelName.Controls.Add(radioButtonNameAuto, 0, 0);
        tableLayoutPanelName.Controls.Add(radioButtonNameManual, 1, 0);
        tableLayoutPanelName.Controls.Add(textBoxName, 2, 0);
        tableLayoutPanelName.Location = new System.Drawing.Point(58, 0);
        tableLayoutPanelName.Margin = new Padding(0);
        tableLayoutPanelName.Name = "tableLayoutPanelName";
        tableLayoutPanelName.RowCount = 1;
        tableLayoutPanelName.RowStyles.Add(new RowStyle());
        tableLayoutPanelName.Size = new System.Drawing.Size(342, 23);
        tableLayoutPanelName.TabIndex = 1;
        radioButtonNameAuto.AutoSize = true;
        radioButtonNameAuto.Location = new System.Drawing.Point(3, 3);
        radioButtonNameAuto.Name = "radioButtonNameAuto";
        radioButtonNameAuto.Size = new System.Drawing.Size(47, 17);
        radioButtonNameAuto.TabIndex = 0;
        radioButtonNameAuto.TabStop = true;
        radioButtonNameAuto.Text = "A&uto";
        radioButtonNameAuto.UseVisualStyleBackColor = true;
        radioButtonNameAuto.CheckedChanged += new System.EventHandler(OnRadioButtonCheckedChanged);
        radioButtonNameManual.AutoSize = true;
        radioButtonNameManual.Location = new System.Drawing.Point(56, 3);
        radioButtonNameManual.Name = "radioButtonNameManual";
        radioButtonNameManual.Size = new System.Drawing.Size(60, 17);
        radioButtonNameManual.TabIndex = 1;
        radioButtonNameManual.TabStop = true;
        radioButtonNameManual.Text = "Ma&nual";
        radioButtonNameManual.UseVisualStyleBackColor = true;
        radioButtonNameManual.CheckedChanged += new System.EventHandler(OnRadioButtonCheckedChanged);
        textBoxName.Location = new System.Drawing.Point(122, 0);
        textBoxName.Margin = new Padding(3, 0, 0, 0);
        textBoxName.Name = "textBoxName";
        textBoxName.Size = new System.Drawing.Size(180, 20);
        textBoxName.TabIndex = 2;
        tableLayoutPanelIntercept.AutoSize = true;
        tableLayoutPanelIntercept.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        tableLayoutPanelIntercept.ColumnCount = 4;
        tableLayoutPanelIntercept.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelIntercept.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelIntercept.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelIntercept.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 40f));
        tableLayoutPanelIntercept.Controls.Add(radioButtonInterceptAuto, 0, 0);
        tableLayoutPanelIntercept.Controls.Add(radioButtonInterceptManual, 1, 0);
        tableLayoutPanelIntercept.Controls.Add(textBoxIntercept, 2, 0);
        tableLayoutPanelIntercept.Location = new System.Drawing.Point(58, 23);
        tableLayoutPanelIntercept.Margin = new Padding(0);
        tableLayoutPanelIntercept.Name = "tableLayoutPanelIntercept";
        tableLayoutPanelIntercept.RowCount = 1;
        tableLayoutPanelIntercept.RowStyles.Add(new RowStyle());
        tableLayoutPanelIntercept.Size = new System.Drawing.Size(222, 23);
        tableLayoutPanelIntercept.TabIndex = 3;
        radioButtonInterceptAuto.AutoSize = true;
        radioButtonInterceptAuto.Location = new System.Drawing.Point(3, 3);
        radioButtonInterceptAuto.Name = "radioButtonInterceptAuto";
        radioButtonInterceptAuto.Size = new System.Drawing.Size(47, 17);
        radioButtonInterceptAuto.TabIndex = 0;
        radioButtonInterceptAuto.TabStop = true;
        radioButtonInterceptAuto.Text = "Au&to";
        radioButtonInterceptAuto.UseVisualStyleBackColor = true;
        radioButtonInterceptAuto.CheckedChanged += new System.EventHandler(OnRadioButtonCheckedChanged);
        radioButtonInterceptManual.AutoSize = true;
        radioButtonInterceptManual.Location = new System.Drawing.Point(56, 3);
        radioButtonInterceptManual.Name = "radioButtonInterceptManual";
        radioButtonInterceptManual.Size = new System.Drawing.Size(60, 17);
        radioButtonInterceptManual.TabIndex = 1;
        radioButtonInterceptManual.TabStop = true;
        radioButtonInterceptManual.Text = "M&anual";
        radioButtonInterceptManual.UseVisualStyleBackColor = true;
        radioButtonInterceptManual.CheckedChanged += new System.EventHandler(OnRadioButtonCheckedChanged);
        textBoxIntercept.Location = new System.Drawing.Point(122, 0);
        textBoxIntercept.Margin = new Padding(3, 0, 0, 0);
        textBoxIntercept.Name = "textBoxIntercept";
        textBoxIntercept.Size = new System.Drawing.Size(60, 20);
        textBoxIntercept.TabIndex = 2;
        tableLayoutPanelDisplay.AutoSize = true;
        tableLayoutPanelDisplay.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        tableLayoutPanelDisplay.ColumnCount = 2;
        tableLayoutPanelOptions.SetColumnSpan(tableLayoutPanelDisplay, 2);
        tableLayoutPanelDisplay.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelDisplay.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelDisplay.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20f));
        tableLayoutPanelDisplay.Controls.Add(checkBoxDisplayEquation, 0, 0);
        tableLayoutPanelDisplay.Controls.Add(checkBoxDisplayRSquared, 1, 0);
        tableLayoutPanelDisplay.Location = new System.Drawing.Point(3, 55);
        tableLayoutPanelDisplay.Name = "tableLayoutPanelDisplay";
        tableLayoutPanelDisplay.RowCount = 1;
        tableLayoutPanelDisplay.RowStyles.Add(new RowStyle());
        tableLayoutPanelDisplay.Size = new System.Drawing.Size(252, 23);
        tableLayoutPanelDisplay.TabIndex = 4;
        checkBoxDisplayEquation.AutoSize = true;
        checkBoxDisplayEquation.Location = new System.Drawing.Point(3, 3);
        checkBoxDisplayEquation.Name = "checkBoxDisplayEquation";
        checkBoxDisplayEquation.Size = new System.Drawing.Size(104, 17);
        checkBoxDisplayEquation.TabIndex = 0;
        checkBoxDisplayEquation.Text = "Display &equation";
        checkBoxDisplayEquation.UseVisualStyleBackColor = true;
        checkBoxDisplayEquation.CheckedChanged += new System.EventHandler(OnCheckBoxCheckedChanged);
        checkBoxDisplayRSquared.AutoSize = true;
        checkBoxDisplayRSquared.Location = new System.Drawing.Point(113, 3);
        checkBoxDisplayRSquared.Name = "checkBoxDisplayRSquared";
        checkBoxDisplayRSquared.Size = new System.Drawing.Size(136, 17);
        checkBoxDisplayRSquared.TabIndex = 1;
        checkBoxDisplayRSquared.Text = "Display &r-squared value";
        checkBoxDisplayRSquared.UseVisualStyleBackColor = true;
        checkBoxDisplayRSquared.CheckedChanged += new System.EventHandler(OnCheckBoxCheckedChanged);
        lineLabelTrendlineType.Dock = DockStyle.Top;
        lineLabelTrendlineType.Location = new System.Drawing.Point(11, 8);
        lineLabelTrendlineType.Name = "lineLabelTrendlineType";
        lineLabelTrendlineType.Size = new System.Drawing.Size(458, 15);
        lineLabelTrendlineType.TabIndex = 0;
        lineLabelTrendlineType.TabStop = false;
        lineLabelTrendlineType.Text = "Trendline type";
        tableLayoutPanelTrendlineType.AutoSize = true;
        tableLayoutPanelTrendlineType.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        tableLayoutPanelTrendlineType.ColumnCount = 5;
        tableLayoutPanelTrendlineType.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelTrendlineType.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 10f));
        tableLayoutPanelTrendlineType.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelTrendlineType.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelTrendlineType.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20f));
        tableLayoutPanelTrendlineType.Controls.Add(radioButtonExponential, 0, 0);
        tableLayoutPanelTrendlineType.Controls.Add(radioButtonLinear, 0, 1);
        tableLayoutPanelTrendlineType.Controls.Add(radioButtonLogarithmic, 0, 2);
        tableLayoutPanelTrendlineType.Controls.Add(radioButtonPower, 0, 3);
        tableLayoutPanelTrendlineType.Controls.Add(radioButtonPolynomial, 0, 4);
        tableLayoutPanelTrendlineType.Controls.Add(radioButtonMovingAverage, 0, 5);
        tableLayoutPanelTrendlineType.Controls.Add(labelOrder, 2, 4);
        tableLayoutPanelTrendlineType.Controls.Add(labelPeriod, 2, 5);
        tableLayoutPanelTrendlineType.Controls.Add(numericUpDownOrder, 3, 4);
        tableLayoutPanelTrendlineType.Controls.Add(numericUpDownPeriod, 3, 5);
        tableLayoutPanelTrendlineType.Location = new System.Drawing.Point(11, 29);
        tableLayoutPanelTrendlineType.Name = "tableLayoutPanelTrendlineType";
        tableLayoutPanelTrendlineType.RowCount = 6;
        tableLayoutPanelTrendlineType.RowStyles.Add(new RowStyle());
        tableLayoutPanelTrendlineType.RowStyles.Add(new RowStyle());
        tableLayoutPanelTrendlineType.RowStyles.Add(new RowStyle());
        tableLayoutPanelTrendlineType.RowStyles.Add(new RowStyle());
        tableLayoutPanelTrendlineType.RowStyles.Add(new RowStyle());
        tableLayoutPanelTrendlineType.RowStyles.Add(new RowStyle());
        tableLayoutPanelTrendlineType.Size = new System.Drawing.Size(251, 141);
        tableLayoutPanelTrendlineType.TabIndex = 1;
        radioButtonExponential.AutoSize = true;
        radioButtonExponential.Location = new System.Drawing.Point(3, 3);
        radioButtonExponential.Name = "radioButtonExponential";
        radioButtonExponential.Size = new System.Drawing.Size(80, 17);
        radioButtonExponential.TabIndex = 0;
        radioButtonExponential.TabStop = true;
        radioButtonExponential.Text = "E&xponential";
        radioButtonExponential.UseVisualStyleBackColor = true;
        radioButtonExponential.CheckedChanged += new System.EventHandler(OnRadioButtonCheckedChanged);
        radioButtonLinear.AutoSize = true;
        radioButtonLinear.Location = new System.Drawing.Point(3, 26);
        radioButtonLinear.Name = "radioButtonLinear";
        radioButtonLinear.Size = new System.Drawing.Size(54, 17);
        radioButtonLinear.TabIndex = 1;
        radioButtonLinear.TabStop = true;
        radioButtonLinear.Text = "&Linear";
        radioButtonLinear.UseVisualStyleBackColor = true;
        radioButtonLinear.CheckedChanged += new System.EventHandler(OnRadioButtonCheckedChanged);
        radioButtonLogarithmic.AutoSize = true;
        radioButtonLogarithmic.Location = new System.Drawing.Point(3, 49);
        radioButtonLogarithmic.Name = "radioButtonLogarithmic";
        radioButtonLogarithmic.Size = new System.Drawing.Size(79, 17);
        radioButtonLogarithmic.TabIndex = 2;
        radioButtonLogarithmic.TabStop = true;
        radioButtonLogarithmic.Text = "L&ogarithmic";
        radioButtonLogarithmic.UseVisualStyleBackColor = true;
        radioButtonLogarithmic.CheckedChanged += new System.EventHandler(OnRadioButtonCheckedChanged);
        radioButtonPower.AutoSize = true;
        radioButtonPower.Location = new System.Drawing.Point(3, 72);
        radioButtonPower.Name = "radioButtonPower";
        radioButtonPower.Size = new System.Drawing.Size(55, 17);
        radioButtonPower.TabIndex = 3;
        radioButtonPower.TabStop = true;
        radioButtonPower.Text = "Po&wer";
        radioButtonPower.UseVisualStyleBackColor = true;
        radioButtonPower.CheckedChanged += new System.EventHandler(OnRadioButtonCheckedChanged);
        radioButtonPolynomial.AutoSize = true;
        radioButtonPolynomial.Location = new System.Drawing.Point(3, 95);
        radioButtonPolynomial.Margin = new Padding(3, 3, 3, 0);
        radioButtonPolynomial.Name = "radioButtonPolynomial";
        radioButtonPolynomial.Size = new System.Drawing.Size(75, 17);
        radioButtonPolynomial.TabIndex = 4;
        radioButtonPolynomial.TabStop = true;
        radioButtonPolynomial.Text = "&Polynomial";
        radioButtonPolynomial.UseVisualStyleBackColor = true;
        radioButtonPolynomial.CheckedChanged += new System.EventHandler(OnRadioButtonCheckedChanged);
        radioButtonMovingAverage.AutoSize = true;
        radioButtonMovingAverage.Location = new System.Drawing.Point(3, 118);
        radioButtonMovingAverage.Name = "radioButtonMovingAverage";
        radioButtonMovingAverage.Size = new System.Drawing.Size(103, 17);
        radioButtonMovingAverage.TabIndex = 7;
        radioButtonMovingAverage.TabStop = true;
        radioButtonMovingAverage.Text = "&Moving Average";
        radioButtonMovingAverage.UseVisualStyleBackColor = true;
        radioButtonMovingAverage.CheckedChanged += new System.EventHandler(OnRadioButtonCheckedChanged);
        labelOrder.Anchor = AnchorStyles.Left;
        labelOrder.AutoSize = true;
        labelOrder.Location = new System.Drawing.Point(122, 97);
        labelOrder.Name = "labelOrder";
        labelOrder.Size = new System.Drawing.Size(36, 13);
        labelOrder.TabIndex = 5;
        labelOrder.Text = "Or&der:";
        labelPeriod.Anchor = AnchorStyles.Left;
        labelPeriod.AutoSize = true;
        labelPeriod.Location = new System.Drawing.Point(122, 121);
        labelPeriod.Name = "labelPeriod";
        labelPeriod.Size = new System.Drawing.Size(40, 13);
        labelPeriod.TabIndex = 8;
        labelPeriod.Text = "P&eriod:";
        numericUpDownOrder.Anchor = AnchorStyles.Left;
        numericUpDownOrder.Location = new System.Drawing.Point(168, 95);
        numericUpDownOrder.Margin = new Padding(3, 3, 3, 0);
        numericUpDownOrder.Maximum = new decimal(new int[4] { 6, 0, 0, 0 });
        numericUpDownOrder.Minimum = new decimal(new int[4] { 2, 0, 0, 0 });
        numericUpDownOrder.Name = "numericUpDownOrder";
        numericUpDownOrder.Size = new System.Drawing.Size(60, 20);
        numericUpDownOrder.TabIndex = 6;
        numericUpDownOrder.Value = new decimal(new int[4] { 2, 0, 0, 0 });
        numericUpDownPeriod.Anchor = AnchorStyles.Left;
        numericUpDownPeriod.Location = new System.Drawing.Point(168, 118);
        numericUpDownPeriod.Maximum = new decimal(new int[4] { 255, 0, 0, 0 });
        numericUpDownPeriod.Minimum = new decimal(new int[4] { 2, 0, 0, 0 });
        numericUpDownPeriod.Name = "numericUpDownPeriod";
        numericUpDownPeriod.Size = new System.Drawing.Size(60, 20);
        numericUpDownPeriod.TabIndex = 9;
        numericUpDownPeriod.Value = new decimal(new int[4] { 2, 0, 0, 0 });
        lineLabelForecast.Dock = DockStyle.Top;
        lineLabelForecast.Location = new System.Drawing.Point(11, 181);
        lineLabelForecast.Name = "lineLabelForecast";
        lineLabelForecast.Size = new System.Drawing.Size(458, 15);
        lineLabelForecast.TabIndex = 2;
        lineLabelForecast.Text = "Forecast";
        tableLayoutPanelForecast.AutoSize = true;
        tableLayoutPanelForecast.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        tableLayoutPanelForecast.ColumnCount = 6;
        tableLayoutPanelForecast.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelForecast.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelForecast.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 15f));
        tableLayoutPanelForecast.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelForecast.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelForecast.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20f));
        tableLayoutPanelForecast.Controls.Add(labelForward, 0, 0);
        tableLayoutPanelForecast.Controls.Add(textBoxForward, 1, 0);
        tableLayoutPanelForecast.Controls.Add(labelBackward, 3, 0);
        tableLayoutPanelForecast.Controls.Add(textBoxBackward, 4, 0);
        tableLayoutPanelForecast.Location = new System.Drawing.Point(11, 202);
        tableLayoutPanelForecast.Name = "tableLayoutPanelForecast";
        tableLayoutPanelForecast.RowCount = 1;
        tableLayoutPanelForecast.RowStyles.Add(new RowStyle());
        tableLayoutPanelForecast.Size = new System.Drawing.Size(282, 26);
        tableLayoutPanelForecast.TabIndex = 3;
        labelForward.Anchor = AnchorStyles.Left;
        labelForward.AutoSize = true;
        labelForward.Location = new System.Drawing.Point(3, 6);
        labelForward.Name = "labelForward";
        labelForward.Size = new System.Drawing.Size(48, 13);
        labelForward.TabIndex = 0;
        labelForward.Text = "&Forward:";
        textBoxForward.Location = new System.Drawing.Point(57, 3);
        textBoxForward.Name = "textBoxForward";
        textBoxForward.Size = new System.Drawing.Size(60, 20);
        textBoxForward.TabIndex = 1;
        labelBackward.Anchor = AnchorStyles.Left;
        labelBackward.AutoSize = true;
        labelBackward.Location = new System.Drawing.Point(138, 6);
        labelBackward.Name = "labelBackward";
        labelBackward.Size = new System.Drawing.Size(55, 13);
        labelBackward.TabIndex = 2;
        labelBackward.Text = "&Backward";
        textBoxBackward.Location = new System.Drawing.Point(199, 3);
        textBoxBackward.Name = "textBoxBackward";
        textBoxBackward.Size = new System.Drawing.Size(60, 20);
        textBoxBackward.TabIndex = 3;
        lineLabelOptions.Dock = DockStyle.Top;
        lineLabelOptions.Location = new System.Drawing.Point(11, 239);
        lineLabelOptions.Name = "lineLabelOptions";
        lineLabelOptions.Size = new System.Drawing.Size(458, 15);
        lineLabelOptions.TabIndex = 4;
        lineLabelOptions.Text = "Options";
        AutoScaleDimensions = new System.Drawing.SizeF(6f, 13f);
        AutoScaleMode = AutoScaleMode.Font;
        Controls.Add(tableLayoutPanelMain);
        Name = "PanelChartTrendline";
        Size = new System.Drawing.Size(480, 480);
        tableLayoutPanelMain.ResumeLayout(false);
        tableLayoutPanelMain.PerformLayout();
        tableLayoutPanelOptions.ResumeLayout(false);
        tableLayoutPanelOptions.PerformLayout();
        tableLayoutPanelName.ResumeLayout(false);
        tableLayoutPanelName.PerformLayout();
        tableLayoutPanelIntercept.ResumeLayout(false);
        tableLayoutPanelIntercept.PerformLayout();
        tableLayoutPanelDisplay.ResumeLayout(false);
        tableLayoutPanelDisplay.PerformLayout();
        tableLayoutPanelTrendlineType.ResumeLayout(false);
        tableLayoutPanelTrendlineType.PerformLayout();
        ((ISupportInitialize)numericUpDownOrder).EndInit();
        ((ISupportInitialize)numericUpDownPeriod).EndInit();
        tableLayoutPanelForecast.ResumeLayout(false);
        tableLayoutPanelForecast.PerformLayout();
        ResumeLayout(false);
    }
}

/*
 * Shows the series-level and chart-group options for one chart series as stacked groups of
 * WinForms controls. SetSeries stores the series and calls RefreshControls. LoadControls asks
 * ChartPanelHelper.GetChartOptions which option flags apply, copies the current values from the
 * series, its chart group and its chart into the controls, and then lets UpdateVisibility show
 * only the groups whose flags are set. Control events pass the changed control to
 * OnControlChanged. ApplyControlChange turns a control into a command and runs it with
 * ExecuteCommand. The chart group and chart are derived from the series on every access, so a
 * series must be set before loading or applying.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SpreadsheetGear.Charts;
using SpreadsheetGear.Commands;

/// <summary>
/// Overrides UpdateEnabledState, LoadControls, ApplyControlChange, Description and LocalizeControls
/// from ChartPanelBase, so the base class drives when these run.
/// </summary>
internal class PanelChartSeries : ChartPanelBase
{
    /// <summary>
    /// The series being edited; SeriesImplementation, ChartContext, ChartGroup and Chart all start
    /// from it, so it must be a non-null ChartSeriesImpl before LoadControls or ApplyControlChange
    /// run.
    /// </summary>
    private ISeries series;
    private IContainer components;
    private TableLayoutPanel tableLayoutPanelMain;
    private TableLayoutPanel tableLayoutPanelAxisGroupOptions;
    /// <summary>
    /// The primary and secondary buttons share tableLayoutPanelAxisGroupOptions, so checking one
    /// unchecks the other.
    /// </summary>
    private OptionRadioButton radioButtonAxisGroupSecondary;
    private OptionRadioButton radioButtonAxisGroupPrimary;
    private TableLayoutPanel tableLayoutPanelAxisGroup;
    private LabelSeparatorControl lineLabelAxisGroup;
    private TableLayoutPanel tableLayoutPanelOverlap;
    private LabelSeparatorControl lineLabelOverlap;
    private TrackBar trackBarOverlap;
    private TableLayoutPanel tableLayoutPanelGapWidth;
    private LabelSeparatorControl lineLabelGapWidth;
    private TrackBar trackBarGapWidth;
    private TableLayoutPanel tableLayoutPanelGapDepth;
    private LabelSeparatorControl lineLabelGapDepth;
    private TrackBar trackBarGapDepth;
    private TableLayoutPanel tableLayoutPanelFirstSliceAngle;
    private LabelSeparatorControl lineLabelFirstSliceAngle;
    private TrackBar trackBarFirstSliceAngle;
    private TableLayoutPanel tableLayoutPanelExplosion;
    private LabelSeparatorControl lineLabelExplosion;
    private TrackBar trackBarExplosion;
    private TableLayoutPanel tableLayoutPanelDoughnutHoleSize;
    private LabelSeparatorControl lineLabelDoughnutHoleSize;
    private TrackBar trackBarDoughnutHoleSize;
    private TableLayoutPanel tableLayoutPanelBubbleOptions;
    private LabelSeparatorControl lineLabelBubbleScale;
    private TrackBar trackBarBubbleScale;
    private LabelSeparatorControl lineLabelBubbleSize;
    private TableLayoutPanel tableLayoutPanelBubbleSize;
    private OptionRadioButton radioButtonBubbleSizeWidth;
    private OptionRadioButton radioButtonBubbleSizeArea;
    private OptionCheckBox checkBoxBubbleShowNegative;
    private TableLayoutPanel tableLayoutPanelStock;
    private TableLayoutPanel tableLayoutPanelStockOptions;
    private LabelSeparatorControl lineLabelStock;
    private OptionCheckBox checkBoxHighLowLines;
    private OptionCheckBox checkBoxUpDownBars;
    private OptionCheckBox checkBoxDropLines;
    private TableLayoutPanel tableLayoutPanelEffects;
    private TableLayoutPanel tableLayoutPanelEffectsOptions;
    private OptionCheckBox checkBoxSmooth;
    private LabelSeparatorControl lineLabelEffects;
    private OptionCheckBox checkBoxVaryByCategories;
    private TableLayoutPanel tableLayoutPanelRadar;
    private TableLayoutPanel tableLayoutPanelRadarOptions;
    private OptionCheckBox checkBoxRadarAxisLabels;
    private LabelSeparatorControl lineLabelRadar;
    private TableLayoutPanel tableLayoutPanelBoxWhisker;
    private TableLayoutPanel tableLayoutPanelBoxWhiskerOptions;
    private OptionCheckBox checkBoxMeanMarkers;
    private OptionCheckBox checkBoxMeanLine;
    private OptionCheckBox checkBoxOutlierPoints;
    private OptionCheckBox checkBoxInnerPoints;
    private LabelSeparatorControl lineLabelQuartileOptions;

    /// <summary>
    /// Chains to the owner constructor with a null owner.
    /// </summary>
    public PanelChartSeries()
        : this(null)
    {
    }

    internal PanelChartSeries(ChartPanelOwner owner)
        : base(owner)
    {
        // InitializeComponent must run first because it creates the track bars that
        // ConfigureTrackBar then sets up; their ranges are set only here, not in the layout code.
        InitializeComponent();
        LocalizeControls();
        ConfigureTrackBar(trackBarOverlap,   -100, 100);
        ConfigureTrackBar(trackBarGapWidth,   0, 500);
        ConfigureTrackBar(trackBarGapDepth,   0, 500);
        ConfigureTrackBar(trackBarFirstSliceAngle, 0, 360);
        ConfigureTrackBar(trackBarExplosion,     0, 400);
        ConfigureTrackBar(trackBarDoughnutHoleSize,   10, 90);
        ConfigureTrackBar(trackBarBubbleScale,    0, 300);
    }

    internal override void UpdateEnabledState()
    {
        // Enabling or disabling the panel also enables or disables every child control.
        Enabled = IsEditable;
    }

    internal void SetSeries(ISeries value)
    {
        series = value;
        RefreshControls();
    }

    /// <summary>
    /// Each value is loaded only when its flag is set in the masks from GetChartOptions; controls
    /// whose flag is clear keep their earlier values and are hidden by UpdateVisibility at the end.
    /// </summary>
    internal override void LoadControls()
    {
        ChartOption other;
        ChartSeriesOption option;
        bool hasAxisGroup;
        ChartPanelHelper.GetChartOptions(series, out other, out option, out hasAxisGroup);
        if (hasAxisGroup)
        {
            // An AxisGroup other than Primary or Secondary leaves both radio buttons as they were.
            switch (series.AxisGroup)
            {
                case AxisGroup.Primary:
                    radioButtonAxisGroupPrimary.Checked = true;
                    break;
                case AxisGroup.Secondary:
                    radioButtonAxisGroupSecondary.Checked = true;
                    break;
            }
        }
        else
        {
            // Without an axis group, the primary button is checked as the default.
            radioButtonAxisGroupPrimary.Checked = true;
        }
        var chart = Chart;
        var chartGroup = ChartGroup;
        if ((other & ChartOption.BubbleSize) != 0)
        {
            switch (chartGroup.SizeRepresents)
            {
                case SizeRepresents.Area:
                    radioButtonBubbleSizeArea.Checked = true;
                    break;
                case SizeRepresents.Width:
                    radioButtonBubbleSizeWidth.Checked = true;
                    break;
            }
            this.checkBoxBubbleShowNegative.Checked = chartGroup.ShowNegativeBubbles;
            // The (int) casts truncate toward zero, so a scale of 150.9 shows as 150.
            trackBarBubbleScale.Value = (int)chartGroup.BubbleScale;
        }

        if ((other & ChartOption.DropLines) != 0)
        {
            this.checkBoxDropLines.Checked = chartGroup.HasDropLines;
        }
        if ((other & ChartOption.HiLowLines) != 0)
        {
            this.checkBoxHighLowLines.Checked = chartGroup.HasHiLoLines;
        }
        if ((other & ChartOption.UpDownBars) != 0)
        {
            this.checkBoxUpDownBars.Checked = chartGroup.HasUpDownBars;
        }
        if ((other & ChartOption.CategoryLabels) != 0)
        {
            this.checkBoxRadarAxisLabels.Checked = chartGroup.HasRadarAxisLabels;
        }
        if ((other & ChartOption.VaryByCategories) != 0)
        {
            this.checkBoxVaryByCategories.Checked = chartGroup.VaryByCategories;
        }
        if ((option & ChartSeriesOption.Smooth) != 0)
        {
            this.checkBoxSmooth.Checked = series.Smooth;
        }
        if ((other & ChartOption.Overlap) != 0)
        {
            trackBarOverlap.Value = (int)chartGroup.Overlap;
        }
        if ((other & ChartOption.GapWidth) != 0)
        {
            trackBarGapWidth.Value = (int)chartGroup.GapWidth;
        }
        if ((other & ChartOption.GapDepth) != 0)
        {
            // Gap depth is read from the chart itself, unlike the neighbouring settings, which
            // come from the chart group.
            trackBarGapDepth.Value = (int)chart.GapDepth;
        }
        if ((other & ChartOption.FirstSliceAngle) != 0)
        {
            trackBarFirstSliceAngle.Value = (int)chartGroup.FirstSliceAngle;
        }
        if ((option & ChartSeriesOption.Explosion) != 0)
        {
            // TrackBar.Value throws if set outside Minimum..Maximum, so the explosion is capped at
            // 400: 450 shows as 400, and 120.6 shows as 120.
            trackBarExplosion.Value = (int)Math.Min(series.Explosion, (double)trackBarExplosion.Maximum);
        }
        if ((other & ChartOption.HoleSize) != 0)
        {
            // Raised to the minimum of 10 for the same reason: a hole size of 5 shows as 10.
            trackBarDoughnutHoleSize.Value = (int)Math.Max(chartGroup.DoughnutHoleSize, (double)trackBarDoughnutHoleSize.Minimum);
        }
        // Visibility is decided last, from the same two masks.
        UpdateVisibility(other, option);
    }

    /// <summary>
    /// Each branch builds a fresh command, sets one property from the control's current state and
    /// calls ExecuteCommand; a sender matching no branch does nothing.
    /// </summary>
    internal override void ApplyControlChange(object sender)
    {
        if (sender == radioButtonAxisGroupPrimary || sender == radioButtonAxisGroupSecondary)
        {
            AxisGroup axisGroup;
            // Only the primary button is tested, so any state where it is unchecked means
            // Secondary.
            if (radioButtonAxisGroupPrimary.Checked)
            {
                axisGroup = AxisGroup.Primary;
            }
            else
            {
                axisGroup = AxisGroup.Secondary;
            }
            var command = new ChangeSeriesAxisGroupCommand(Chart, series, axisGroup);
            // If the axis-group command does not succeed, RefreshControls reloads the controls so
            // the radio buttons match the series again; the other branches ignore the result.
            if (!ExecuteCommand(command))
            {
                RefreshControls();
            }
        }
        else if (sender == trackBarOverlap)
        {
            var command2 = new ChartGroupOptionsCommand(ChartGroup);
            command2.SetOverlap((double)trackBarOverlap.Value);
            ExecuteCommand(command2);
        }
        else if (sender == trackBarGapWidth)
        {
            var command3 = new ChartGroupOptionsCommand(ChartGroup);
            command3.SetGapWidth((double)trackBarGapWidth.Value);
            ExecuteCommand(command3);
        }
        else if (sender == trackBarGapDepth)
        {
            // LoadControls reads gap depth from Chart, but it is written here through a
            // ChartGroupOptionsCommand.
            var command4 = new ChartGroupOptionsCommand(ChartGroup);
            command4.SetGapDepth((double)trackBarGapDepth.Value);
            ExecuteCommand(command4);
        }
        else if (sender == trackBarFirstSliceAngle)
        {
            var command5 = new ChartGroupOptionsCommand(ChartGroup);
            command5.SetFirstSliceAngle((double)trackBarFirstSliceAngle.Value);
            ExecuteCommand(command5);
        }
        else if (sender == trackBarExplosion)
        {
            // Explosion and smoothing belong to the series, so they go through SeriesValueCommand
            // instead of the chart group command.
            var command6 = new SeriesValueCommand(Chart, series);
            command6.SetExplosion((double)trackBarExplosion.Value);
            ExecuteCommand(command6);
        }
        else if (sender == trackBarDoughnutHoleSize)
        {
            var command7 = new ChartGroupOptionsCommand(ChartGroup);
            command7.SetDoughnutHoleSize((double)trackBarDoughnutHoleSize.Value);
            ExecuteCommand(command7);
        }
        else if (sender == checkBoxDropLines)
        {
            var command8 = new ChartGroupOptionsCommand(ChartGroup);
            command8.SetHasDropLines(this.checkBoxDropLines.Checked);
            ExecuteCommand(command8);
        }
        else if (sender == checkBoxHighLowLines)
        {
            var command9 = new ChartGroupOptionsCommand(ChartGroup);
            command9.SetHasHiLoLines(this.checkBoxHighLowLines.Checked);
            ExecuteCommand(command9);
        }
        else if (sender == checkBoxUpDownBars)
        {
            var command10 = new ChartGroupOptionsCommand(ChartGroup);
            command10.SetHasUpDownBars(this.checkBoxUpDownBars.Checked);
            ExecuteCommand(command10);
        }
        else if (sender == checkBoxRadarAxisLabels)
        {
            var command11 = new ChartGroupOptionsCommand(ChartGroup);
            command11.SetHasRadarAxisLabels(this.checkBoxRadarAxisLabels.Checked);
            ExecuteCommand(command11);
        }
        else if (sender == checkBoxVaryByCategories)
        {
            var command12 = new ChartGroupOptionsCommand(ChartGroup);
            command12.SetVaryByCategories(this.checkBoxVaryByCategories.Checked);
            ExecuteCommand(command12);
        }
        else if (sender == checkBoxBubbleShowNegative)
        {
            var command13 = new ChartGroupOptionsCommand(ChartGroup);
            command13.SetShowNegativeBubbles(this.checkBoxBubbleShowNegative.Checked);
            ExecuteCommand(command13);
        }
        else if (sender == radioButtonBubbleSizeArea || sender == radioButtonBubbleSizeWidth)
        {
            SizeRepresents value;
            // Area is chosen when its button is checked, otherwise Width.
            if (radioButtonBubbleSizeArea.Checked)
            {
                value = SizeRepresents.Area;
            }
            else
            {
                value = SizeRepresents.Width;
            }
            var command14 = new ChartGroupOptionsCommand(ChartGroup);
            command14.SetSizeRepresents(value);
            ExecuteCommand(command14);
        }
        else if (sender == trackBarBubbleScale)
        {
            var command15 = new ChartGroupOptionsCommand(ChartGroup);
            command15.SetBubbleScale((double)trackBarBubbleScale.Value);
            ExecuteCommand(command15);
        }
        else if (sender == checkBoxSmooth)
        {
            var command16 = new SeriesValueCommand(Chart, series);
            command16.SetSmooth(this.checkBoxSmooth.Checked);
            ExecuteCommand(command16);
        }
    }

    internal override string Description
    {
        // Caption text for this panel.
        get { return "Select series options"; }
    }

    /// <summary>
    /// These properties are recomputed from series on every access; nothing is cached.
    /// </summary>
    private IChart Chart
    {
        get { return ChartGroup.Chart; }
    }

    private bool IsEditable
    {
        get { return GetChartOwner().CanEdit(); }
    }

    private IChartGroup ChartGroup
    {
        // The SeriesChartContext is returned directly as the IChartGroup, so the context is the
        // object that the group commands change.
        get { return ChartContext; }
    }

    private SeriesChartContext ChartContext
    {
        get { return SeriesImplementation.GetChartContext(); }
    }

    private ChartSeriesImpl SeriesImplementation
    {
        // The cast throws InvalidCastException for any other ISeries implementation; with a null
        // series it yields null, and the GetChartContext call above then throws
        // NullReferenceException.
        get { return (ChartSeriesImpl)series; }
    }

    /// <summary>
    /// The span goes through ColorComparisonHelper.Abs and is divided by 20 with integer division,
    /// so 0..500 gives a tick and page step of 25, -100..100 gives 10, and 10..90 gives 4; arrow
    /// keys move by 1.
    /// </summary>
    private void ConfigureTrackBar(TrackBar trackBar, int minimum, int maximum)
    {
        trackBar.Minimum = minimum;
        trackBar.Maximum = maximum;
        int num = ColorComparisonHelper.Abs(maximum - minimum) / 20;
        trackBar.TickFrequency = num;
        trackBar.LargeChange = num;
        trackBar.SmallChange = 1;
    }

    private void UpdateVisibility(ChartOption options, ChartSeriesOption seriesOptions)
    {
        // Layout is suspended so the main table is laid out once, after all the groups change.
        tableLayoutPanelMain.SuspendLayout();
        bool controlEnabled = IsEditable;
        bool showOverlap = (options & ChartOption.Overlap) != 0;
        bool showGapWidth = (options & ChartOption.GapWidth) != 0;
        bool showGapDepth = (options & ChartOption.GapDepth) != 0;
        bool showFirstSliceAngle = (options & ChartOption.FirstSliceAngle) != 0;
        bool showExplosion = (seriesOptions & ChartSeriesOption.Explosion) != 0;
        bool showHoleSize = (options & ChartOption.HoleSize) != 0;
        bool showBubble = (options & ChartOption.BubbleSize) != 0;
        bool showRadar = (options & ChartOption.CategoryLabels) != 0;
        bool showDropLines = (options & ChartOption.DropLines) != 0;
        bool showHiLowLines = (options & ChartOption.HiLowLines) != 0;
        bool showUpDownBars = (options & ChartOption.UpDownBars) != 0;
        // Vary-by-categories needs both the option flag and the context's AllowsVaryByCategories
        // check.
        bool showVaryByCategories = (options & ChartOption.VaryByCategories) != 0 && ChartContext.AllowsVaryByCategories();
        bool showSmooth = (seriesOptions & ChartSeriesOption.Smooth) != 0;
        ChartPanelHelper.SetControlState(tableLayoutPanelOverlap, showOverlap, controlEnabled);
        ChartPanelHelper.SetControlState(tableLayoutPanelGapWidth, showGapWidth, controlEnabled);
        ChartPanelHelper.SetControlState(this.tableLayoutPanelGapDepth, showGapDepth, controlEnabled);
        ChartPanelHelper.SetControlState(tableLayoutPanelFirstSliceAngle, showFirstSliceAngle, controlEnabled);
        ChartPanelHelper.SetControlState(tableLayoutPanelExplosion, showExplosion, controlEnabled);
        ChartPanelHelper.SetControlState(this.tableLayoutPanelDoughnutHoleSize, showHoleSize, controlEnabled);
        ChartPanelHelper.SetControlState(this.tableLayoutPanelBubbleOptions, showBubble, controlEnabled);
        ChartPanelHelper.SetControlState(this.tableLayoutPanelRadar, showRadar, controlEnabled);
        // The stock group is visible when any of its three items applies, and each check box
        // inside is then shown or hidden on its own; the effects group works the same way with its
        // two check boxes.
        ChartPanelHelper.SetControlState(this.tableLayoutPanelStock, showDropLines | showHiLowLines | showUpDownBars, controlEnabled);
        ChartPanelHelper.SetControlState(this.checkBoxDropLines, showDropLines, controlEnabled);
        ChartPanelHelper.SetControlState(this.checkBoxHighLowLines, showHiLowLines, controlEnabled);
        ChartPanelHelper.SetControlState(this.checkBoxUpDownBars, showUpDownBars, controlEnabled);
        ChartPanelHelper.SetControlState(this.tableLayoutPanelEffects, showSmooth | showVaryByCategories, controlEnabled);
        ChartPanelHelper.SetControlState(this.checkBoxSmooth, showSmooth, controlEnabled);
        ChartPanelHelper.SetControlState(this.checkBoxVaryByCategories, showVaryByCategories, controlEnabled);
        // Both flags are false, so the statistics group is always hidden.
        bool controlVisible = false;
        bool showStatistics = false;
        ChartPanelHelper.SetControlState(this.tableLayoutPanelBoxWhisker, controlVisible | showStatistics, controlEnabled);
        tableLayoutPanelMain.ResumeLayout();
    }

    private void checkBox_CheckedChanged(object sender, EventArgs e)
    {
        // ApplyControlChange later finds the control by reference comparison with the fields.
        OnControlChanged(sender);
    }

    private void radioButton_CheckedChanged(object sender, EventArgs e)
    {
        // Changing a radio pair raises CheckedChanged on the button being cleared and on the one
        // being checked; reacting only to the checked one sends one change per selection.
        if (((OptionRadioButton)sender).Checked)
        {
            OnControlChanged(sender);
        }
    }

    private void trackBar_ValueChanged(object sender, EventArgs e)
    {
        OnControlChanged(sender);
    }

    protected override void LocalizeControls()
    {
    }

    protected override void Dispose(bool disposing)
    {
        // Components are disposed only on an explicit Dispose, not from a finalizer; base.Dispose
        // then releases the child controls.
        if (disposing && components != null)
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    /// <summary>
    /// Builds the control tree: the main table has twelve auto-sized rows, holding in order axis
    /// group, overlap, gap width, gap depth, first slice angle, explosion, doughnut hole size,
    /// bubble, radar, stock, effects and statistics. Every check box is wired to
    /// checkBox_CheckedChanged, every radio button to radioButton_CheckedChanged and every track
    /// bar to trackBar_ValueChanged. Track bar ranges are left to the constructor.
    /// </summary>
    private void InitializeComponent()
    {
        this.tableLayoutPanelMain = new TableLayoutPanel();
        this.tableLayoutPanelBoxWhisker = new TableLayoutPanel();
        this.tableLayoutPanelBoxWhiskerOptions = new TableLayoutPanel();
        this.checkBoxMeanMarkers = new OptionCheckBox();
        this.checkBoxMeanLine = new OptionCheckBox();
        this.checkBoxOutlierPoints = new OptionCheckBox();
        this.checkBoxInnerPoints = new OptionCheckBox();
        this.lineLabelQuartileOptions = new LabelSeparatorControl();
        this.tableLayoutPanelRadar = new TableLayoutPanel();
        this.tableLayoutPanelRadarOptions = new TableLayoutPanel();
        this.checkBoxRadarAxisLabels = new OptionCheckBox();
        this.lineLabelRadar = new LabelSeparatorControl();
        this.tableLayoutPanelEffects = new TableLayoutPanel();
        this.tableLayoutPanelEffectsOptions = new TableLayoutPanel();
        this.checkBoxSmooth = new OptionCheckBox();
        this.checkBoxVaryByCategories = new OptionCheckBox();
        this.lineLabelEffects = new LabelSeparatorControl();
        this.tableLayoutPanelStock = new TableLayoutPanel();
        this.tableLayoutPanelStockOptions = new TableLayoutPanel();
        this.checkBoxUpDownBars = new OptionCheckBox();
        this.checkBoxHighLowLines = new OptionCheckBox();
        this.checkBoxDropLines = new OptionCheckBox();
        this.lineLabelStock = new LabelSeparatorControl();
        this.tableLayoutPanelBubbleOptions = new TableLayoutPanel();
        this.tableLayoutPanelBubbleSize = new TableLayoutPanel();
        this.radioButtonBubbleSizeWidth = new OptionRadioButton();
        this.radioButtonBubbleSizeArea = new OptionRadioButton();
        this.checkBoxBubbleShowNegative = new OptionCheckBox();
        this.lineLabelBubbleScale = new LabelSeparatorControl();
        this.trackBarBubbleScale = new TrackBar();
        this.lineLabelBubbleSize = new LabelSeparatorControl();
        this.tableLayoutPanelDoughnutHoleSize = new TableLayoutPanel();
        this.lineLabelDoughnutHoleSize = new LabelSeparatorControl();
        this.trackBarDoughnutHoleSize = new TrackBar();
        this.tableLayoutPanelExplosion = new TableLayoutPanel();
        this.lineLabelExplosion = new LabelSeparatorControl();
        this.trackBarExplosion = new TrackBar();
        this.tableLayoutPanelFirstSliceAngle = new TableLayoutPanel();
        this.lineLabelFirstSliceAngle = new LabelSeparatorControl();
        this.trackBarFirstSliceAngle = new TrackBar();
        this.tableLayoutPanelGapDepth = new TableLayoutPanel();
        this.lineLabelGapDepth = new LabelSeparatorControl();
        this.trackBarGapDepth = new TrackBar();
        this.tableLayoutPanelGapWidth = new TableLayoutPanel();
        this.lineLabelGapWidth = new LabelSeparatorControl();
        this.trackBarGapWidth = new TrackBar();
        this.tableLayoutPanelAxisGroup = new TableLayoutPanel();
        this.tableLayoutPanelAxisGroupOptions = new TableLayoutPanel();
        this.radioButtonAxisGroupSecondary = new OptionRadioButton();
        this.radioButtonAxisGroupPrimary = new OptionRadioButton();
        this.lineLabelAxisGroup = new LabelSeparatorControl();
        this.tableLayoutPanelOverlap = new TableLayoutPanel();
        this.lineLabelOverlap = new LabelSeparatorControl();
        this.trackBarOverlap = new TrackBar();
        this.tableLayoutPanelMain.SuspendLayout();
        this.tableLayoutPanelBoxWhisker.SuspendLayout();
        this.tableLayoutPanelBoxWhiskerOptions.SuspendLayout();
        this.tableLayoutPanelRadar.SuspendLayout();
        this.tableLayoutPanelRadarOptions.SuspendLayout();
        this.tableLayoutPanelEffects.SuspendLayout();
        this.tableLayoutPanelEffectsOptions.SuspendLayout();
        this.tableLayoutPanelStock.SuspendLayout();
        this.tableLayoutPanelStockOptions.SuspendLayout();
        this.tableLayoutPanelBubbleOptions.SuspendLayout();
        this.tableLayoutPanelBubbleSize.SuspendLayout();
        ((ISupportInitialize)this.trackBarBubbleScale).BeginInit();
        this.tableLayoutPanelDoughnutHoleSize.SuspendLayout();
        ((ISupportInitialize)this.trackBarDoughnutHoleSize).BeginInit();
        this.tableLayoutPanelExplosion.SuspendLayout();
        ((ISupportInitialize)this.trackBarExplosion).BeginInit();
        this.tableLayoutPanelFirstSliceAngle.SuspendLayout();
        ((ISupportInitialize)this.trackBarFirstSliceAngle).BeginInit();
        this.tableLayoutPanelGapDepth.SuspendLayout();
        ((ISupportInitialize)this.trackBarGapDepth).BeginInit();
        this.tableLayoutPanelGapWidth.SuspendLayout();
        ((ISupportInitialize)this.trackBarGapWidth).BeginInit();
        this.tableLayoutPanelAxisGroup.SuspendLayout();
        this.tableLayoutPanelAxisGroupOptions.SuspendLayout();
        this.tableLayoutPanelOverlap.SuspendLayout();
        ((ISupportInitialize)this.trackBarOverlap).BeginInit();
        this.SuspendLayout();
        // 
        // tableLayoutPanelMain
        // 
        this.tableLayoutPanelMain.ColumnCount = 1;
        this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
        this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelBoxWhisker, 0, 11);
        this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelRadar, 0, 8);
        this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelEffects, 0, 10);
        this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelStock, 0, 9);
        this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelBubbleOptions, 0, 7);
        this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelDoughnutHoleSize, 0, 6);
        this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelExplosion, 0, 5);
        this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelFirstSliceAngle, 0, 4);
        this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelGapDepth, 0, 3);
        this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelGapWidth, 0, 2);
        this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelAxisGroup, 0, 0);
        this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelOverlap, 0, 1);
        this.tableLayoutPanelMain.Dock = DockStyle.Fill;
        this.tableLayoutPanelMain.Location = new Point(0, 0);
        this.tableLayoutPanelMain.Margin = new Padding(0);
        this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
        this.tableLayoutPanelMain.Padding = new Padding(8, 5, 8, 8);
        this.tableLayoutPanelMain.RowCount = 12;
        for (int row = 0; row < 12; row++)
        {
            this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        }
        this.tableLayoutPanelMain.Size = new Size(480, 936);
        this.tableLayoutPanelMain.TabIndex = 0;
        // 
        // tableLayoutPanelBoxWhisker
        // 
        this.tableLayoutPanelBoxWhisker.AutoSize = true;
        this.tableLayoutPanelBoxWhisker.ColumnCount = 1;
        this.tableLayoutPanelBoxWhisker.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
        this.tableLayoutPanelBoxWhisker.Controls.Add(this.tableLayoutPanelBoxWhiskerOptions, 0, 1);
        this.tableLayoutPanelBoxWhisker.Controls.Add(this.lineLabelQuartileOptions, 0, 0);
        this.tableLayoutPanelBoxWhisker.Dock = DockStyle.Fill;
        this.tableLayoutPanelBoxWhisker.Location = new Point(8, 855);
        this.tableLayoutPanelBoxWhisker.Margin = new Padding(0);
        this.tableLayoutPanelBoxWhisker.Name = "tableLayoutPanelBoxWhisker";
        this.tableLayoutPanelBoxWhisker.RowCount = 3;
        this.tableLayoutPanelBoxWhisker.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelBoxWhisker.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelBoxWhisker.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
        this.tableLayoutPanelBoxWhisker.Size = new Size(464, 73);
        this.tableLayoutPanelBoxWhisker.TabIndex = 11;
        // 
        // tableLayoutPanelBoxWhiskerOptions
        // 
        this.tableLayoutPanelBoxWhiskerOptions.AutoSize = true;
        this.tableLayoutPanelBoxWhiskerOptions.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        this.tableLayoutPanelBoxWhiskerOptions.ColumnCount = 4;
        this.tableLayoutPanelBoxWhiskerOptions.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelBoxWhiskerOptions.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelBoxWhiskerOptions.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelBoxWhiskerOptions.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelBoxWhiskerOptions.Controls.Add(this.checkBoxMeanMarkers, 2, 0);
        this.tableLayoutPanelBoxWhiskerOptions.Controls.Add(this.checkBoxMeanLine, 3, 0);
        this.tableLayoutPanelBoxWhiskerOptions.Controls.Add(this.checkBoxOutlierPoints, 1, 0);
        this.tableLayoutPanelBoxWhiskerOptions.Controls.Add(this.checkBoxInnerPoints, 0, 0);
        this.tableLayoutPanelBoxWhiskerOptions.Location = new Point(3, 24);
        this.tableLayoutPanelBoxWhiskerOptions.Name = "tableLayoutPanelBoxWhiskerOptions";
        this.tableLayoutPanelBoxWhiskerOptions.RowCount = 1;
        this.tableLayoutPanelBoxWhiskerOptions.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelBoxWhiskerOptions.Size = new Size(385, 23);
        this.tableLayoutPanelBoxWhiskerOptions.TabIndex = 1;
        // 
        // checkBoxMeanMarkers
        // 
        this.checkBoxMeanMarkers.AutoSize = true;
        this.checkBoxMeanMarkers.Location = new Point(197, 3);
        this.checkBoxMeanMarkers.Margin = new Padding(3, 3, 10, 3);
        this.checkBoxMeanMarkers.Name = "checkBoxMeanMarkers";
        this.checkBoxMeanMarkers.Size = new Size(93, 17);
        this.checkBoxMeanMarkers.TabIndex = 3;
        this.checkBoxMeanMarkers.Text = "&Mean markers";
        this.checkBoxMeanMarkers.UseVisualStyleBackColor = true;
        this.checkBoxMeanMarkers.CheckedChanged += new EventHandler(this.checkBox_CheckedChanged);
        // 
        // checkBoxMeanLine
        // 
        this.checkBoxMeanLine.AutoSize = true;
        this.checkBoxMeanLine.Location = new Point(303, 3);
        this.checkBoxMeanLine.Margin = new Padding(3, 3, 10, 3);
        this.checkBoxMeanLine.Name = "checkBoxMeanLine";
        this.checkBoxMeanLine.Size = new Size(72, 17);
        this.checkBoxMeanLine.TabIndex = 2;
        this.checkBoxMeanLine.Text = "Mean &line";
        this.checkBoxMeanLine.UseVisualStyleBackColor = true;
        this.checkBoxMeanLine.CheckedChanged += new EventHandler(this.checkBox_CheckedChanged);
        // 
        // checkBoxOutlierPoints
        // 
        this.checkBoxOutlierPoints.AutoSize = true;
        this.checkBoxOutlierPoints.Location = new Point(97, 3);
        this.checkBoxOutlierPoints.Margin = new Padding(3, 3, 10, 3);
        this.checkBoxOutlierPoints.Name = "checkBoxOutlierPoints";
        this.checkBoxOutlierPoints.Size = new Size(87, 17);
        this.checkBoxOutlierPoints.TabIndex = 1;
        this.checkBoxOutlierPoints.Text = "&Outlier points";
        this.checkBoxOutlierPoints.UseVisualStyleBackColor = true;
        this.checkBoxOutlierPoints.CheckedChanged += new EventHandler(this.checkBox_CheckedChanged);
        // 
        // checkBoxInnerPoints
        // 
        this.checkBoxInnerPoints.AutoSize = true;
        this.checkBoxInnerPoints.Location = new Point(3, 3);
        this.checkBoxInnerPoints.Margin = new Padding(3, 3, 10, 3);
        this.checkBoxInnerPoints.Name = "checkBoxInnerPoints";
        this.checkBoxInnerPoints.Size = new Size(81, 17);
        this.checkBoxInnerPoints.TabIndex = 0;
        this.checkBoxInnerPoints.Text = "I&nner points";
        this.checkBoxInnerPoints.UseVisualStyleBackColor = true;
        this.checkBoxInnerPoints.CheckedChanged += new EventHandler(this.checkBox_CheckedChanged);
        // 
        // lineLabelQuartileOptions
        // 
        this.lineLabelQuartileOptions.Dock = DockStyle.Top;
        this.lineLabelQuartileOptions.Location = new Point(3, 3);
        this.lineLabelQuartileOptions.Name = "lineLabelQuartileOptions";
        this.lineLabelQuartileOptions.Size = new Size(458, 15);
        this.lineLabelQuartileOptions.TabIndex = 0;
        this.lineLabelQuartileOptions.TabStop = false;
        this.lineLabelQuartileOptions.Text = "Statistics options";
        // 
        // tableLayoutPanelRadar
        // 
        this.tableLayoutPanelRadar.AutoSize = true;
        this.tableLayoutPanelRadar.ColumnCount = 1;
        this.tableLayoutPanelRadar.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
        this.tableLayoutPanelRadar.Controls.Add(this.tableLayoutPanelRadarOptions, 0, 1);
        this.tableLayoutPanelRadar.Controls.Add(this.lineLabelRadar, 0, 0);
        this.tableLayoutPanelRadar.Dock = DockStyle.Fill;
        this.tableLayoutPanelRadar.Location = new Point(8, 675);
        this.tableLayoutPanelRadar.Margin = new Padding(0);
        this.tableLayoutPanelRadar.Name = "tableLayoutPanelRadar";
        this.tableLayoutPanelRadar.RowCount = 3;
        this.tableLayoutPanelRadar.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelRadar.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelRadar.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
        this.tableLayoutPanelRadar.Size = new Size(464, 60);
        this.tableLayoutPanelRadar.TabIndex = 8;
        // 
        // tableLayoutPanelRadarOptions
        // 
        this.tableLayoutPanelRadarOptions.AutoSize = true;
        this.tableLayoutPanelRadarOptions.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        this.tableLayoutPanelRadarOptions.ColumnCount = 3;
        this.tableLayoutPanelRadarOptions.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelRadarOptions.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelRadarOptions.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelRadarOptions.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20f));
        this.tableLayoutPanelRadarOptions.Controls.Add(this.checkBoxRadarAxisLabels, 0, 0);
        this.tableLayoutPanelRadarOptions.Location = new Point(3, 24);
        this.tableLayoutPanelRadarOptions.Name = "tableLayoutPanelRadarOptions";
        this.tableLayoutPanelRadarOptions.RowCount = 1;
        this.tableLayoutPanelRadarOptions.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelRadarOptions.Size = new Size(132, 23);
        this.tableLayoutPanelRadarOptions.TabIndex = 0;
        // 
        // checkBoxRadarAxisLabels
        // 
        this.checkBoxRadarAxisLabels.AutoSize = true;
        this.checkBoxRadarAxisLabels.Location = new Point(3, 3);
        this.checkBoxRadarAxisLabels.Margin = new Padding(3, 3, 10, 3);
        this.checkBoxRadarAxisLabels.Name = "checkBoxRadarAxisLabels";
        this.checkBoxRadarAxisLabels.Size = new Size(119, 17);
        this.checkBoxRadarAxisLabels.TabIndex = 0;
        this.checkBoxRadarAxisLabels.Text = "&Category axis labels";
        this.checkBoxRadarAxisLabels.UseVisualStyleBackColor = true;
        this.checkBoxRadarAxisLabels.CheckedChanged += new EventHandler(this.checkBox_CheckedChanged);
        // 
        // lineLabelRadar
        // 
        this.lineLabelRadar.Dock = DockStyle.Top;
        this.lineLabelRadar.Location = new Point(3, 3);
        this.lineLabelRadar.Name = "lineLabelRadar";
        this.lineLabelRadar.Size = new Size(458, 15);
        this.lineLabelRadar.TabIndex = 1;
        this.lineLabelRadar.TabStop = false;
        this.lineLabelRadar.Text = "Radar options";
        // 
        // tableLayoutPanelEffects
        // 
        this.tableLayoutPanelEffects.AutoSize = true;
        this.tableLayoutPanelEffects.ColumnCount = 1;
        this.tableLayoutPanelEffects.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
        this.tableLayoutPanelEffects.Controls.Add(this.tableLayoutPanelEffectsOptions, 0, 1);
        this.tableLayoutPanelEffects.Controls.Add(this.lineLabelEffects, 0, 0);
        this.tableLayoutPanelEffects.Dock = DockStyle.Fill;
        this.tableLayoutPanelEffects.Location = new Point(8, 795);
        this.tableLayoutPanelEffects.Margin = new Padding(0);
        this.tableLayoutPanelEffects.Name = "tableLayoutPanelEffects";
        this.tableLayoutPanelEffects.RowCount = 3;
        this.tableLayoutPanelEffects.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelEffects.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelEffects.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
        this.tableLayoutPanelEffects.Size = new Size(464, 60);
        this.tableLayoutPanelEffects.TabIndex = 10;
        // 
        // tableLayoutPanelEffectsOptions
        // 
        this.tableLayoutPanelEffectsOptions.AutoSize = true;
        this.tableLayoutPanelEffectsOptions.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        this.tableLayoutPanelEffectsOptions.ColumnCount = 2;
        this.tableLayoutPanelEffectsOptions.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelEffectsOptions.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelEffectsOptions.Controls.Add(this.checkBoxSmooth, 0, 0);
        this.tableLayoutPanelEffectsOptions.Controls.Add(this.checkBoxVaryByCategories, 1, 0);
        this.tableLayoutPanelEffectsOptions.Location = new Point(3, 24);
        this.tableLayoutPanelEffectsOptions.Name = "tableLayoutPanelEffectsOptions";
        this.tableLayoutPanelEffectsOptions.RowCount = 1;
        this.tableLayoutPanelEffectsOptions.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelEffectsOptions.Size = new Size(254, 23);
        this.tableLayoutPanelEffectsOptions.TabIndex = 1;
        // 
        // checkBoxSmooth
        // 
        this.checkBoxSmooth.AutoSize = true;
        this.checkBoxSmooth.Location = new Point(3, 3);
        this.checkBoxSmooth.Margin = new Padding(3, 3, 10, 3);
        this.checkBoxSmooth.Name = "checkBoxSmooth";
        this.checkBoxSmooth.Size = new Size(86, 17);
        this.checkBoxSmooth.TabIndex = 0;
        this.checkBoxSmooth.Text = "S&mooth lines";
        this.checkBoxSmooth.UseVisualStyleBackColor = true;
        this.checkBoxSmooth.CheckedChanged += new EventHandler(this.checkBox_CheckedChanged);
        // 
        // checkBoxVaryByCategories
        // 
        this.checkBoxVaryByCategories.AutoSize = true;
        this.checkBoxVaryByCategories.Location = new Point(102, 3);
        this.checkBoxVaryByCategories.Margin = new Padding(3, 3, 10, 3);
        this.checkBoxVaryByCategories.Name = "checkBoxVaryByCategories";
        this.checkBoxVaryByCategories.Size = new Size(142, 17);
        this.checkBoxVaryByCategories.TabIndex = 1;
        this.checkBoxVaryByCategories.Text = "&Vary colors by data point";
        this.checkBoxVaryByCategories.UseVisualStyleBackColor = true;
        this.checkBoxVaryByCategories.CheckedChanged += new EventHandler(this.checkBox_CheckedChanged);
        // 
        // lineLabelEffects
        // 
        this.lineLabelEffects.Dock = DockStyle.Top;
        this.lineLabelEffects.Location = new Point(3, 3);
        this.lineLabelEffects.Name = "lineLabelEffects";
        this.lineLabelEffects.Size = new Size(458, 15);
        this.lineLabelEffects.TabIndex = 0;
        this.lineLabelEffects.TabStop = false;
        this.lineLabelEffects.Text = "Effects";
        // 
        // tableLayoutPanelStock
        // 
        this.tableLayoutPanelStock.AutoSize = true;
        this.tableLayoutPanelStock.ColumnCount = 1;
        this.tableLayoutPanelStock.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
        this.tableLayoutPanelStock.Controls.Add(this.tableLayoutPanelStockOptions, 0, 1);
        this.tableLayoutPanelStock.Controls.Add(this.lineLabelStock, 0, 0);
        this.tableLayoutPanelStock.Dock = DockStyle.Fill;
        this.tableLayoutPanelStock.Location = new Point(8, 735);
        this.tableLayoutPanelStock.Margin = new Padding(0);
        this.tableLayoutPanelStock.Name = "tableLayoutPanelStock";
        this.tableLayoutPanelStock.RowCount = 3;
        this.tableLayoutPanelStock.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelStock.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelStock.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
        this.tableLayoutPanelStock.Size = new Size(464, 60);
        this.tableLayoutPanelStock.TabIndex = 9;
        // 
        // tableLayoutPanelStockOptions
        // 
        this.tableLayoutPanelStockOptions.AutoSize = true;
        this.tableLayoutPanelStockOptions.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        this.tableLayoutPanelStockOptions.ColumnCount = 3;
        this.tableLayoutPanelStockOptions.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelStockOptions.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelStockOptions.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelStockOptions.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20f));
        this.tableLayoutPanelStockOptions.Controls.Add(this.checkBoxUpDownBars, 2, 0);
        this.tableLayoutPanelStockOptions.Controls.Add(this.checkBoxHighLowLines, 1, 0);
        this.tableLayoutPanelStockOptions.Controls.Add(this.checkBoxDropLines, 0, 0);
        this.tableLayoutPanelStockOptions.Location = new Point(3, 24);
        this.tableLayoutPanelStockOptions.Name = "tableLayoutPanelStockOptions";
        this.tableLayoutPanelStockOptions.RowCount = 1;
        this.tableLayoutPanelStockOptions.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelStockOptions.Size = new Size(295, 23);
        this.tableLayoutPanelStockOptions.TabIndex = 1;
        // 
        // checkBoxUpDownBars
        // 
        this.checkBoxUpDownBars.AutoSize = true;
        this.checkBoxUpDownBars.Location = new Point(193, 3);
        this.checkBoxUpDownBars.Margin = new Padding(3, 3, 10, 3);
        this.checkBoxUpDownBars.Name = "checkBoxUpDownBars";
        this.checkBoxUpDownBars.Size = new Size(92, 17);
        this.checkBoxUpDownBars.TabIndex = 2;
        this.checkBoxUpDownBars.Text = "&Up-down bars";
        this.checkBoxUpDownBars.UseVisualStyleBackColor = true;
        this.checkBoxUpDownBars.CheckedChanged += new EventHandler(this.checkBox_CheckedChanged);
        // 
        // checkBoxHighLowLines
        // 
        this.checkBoxHighLowLines.AutoSize = true;
        this.checkBoxHighLowLines.Location = new Point(89, 3);
        this.checkBoxHighLowLines.Margin = new Padding(3, 3, 10, 3);
        this.checkBoxHighLowLines.Name = "checkBoxHighLowLines";
        this.checkBoxHighLowLines.Size = new Size(91, 17);
        this.checkBoxHighLowLines.TabIndex = 1;
        this.checkBoxHighLowLines.Text = "&High-low lines";
        this.checkBoxHighLowLines.UseVisualStyleBackColor = true;
        this.checkBoxHighLowLines.CheckedChanged += new EventHandler(this.checkBox_CheckedChanged);
        // 
        // checkBoxDropLines
        // 
        this.checkBoxDropLines.AutoSize = true;
        this.checkBoxDropLines.Location = new Point(3, 3);
        this.checkBoxDropLines.Margin = new Padding(3, 3, 10, 3);
        this.checkBoxDropLines.Name = "checkBoxDropLines";
        this.checkBoxDropLines.Size = new Size(73, 17);
        this.checkBoxDropLines.TabIndex = 0;
        this.checkBoxDropLines.Text = "&Drop lines";
        this.checkBoxDropLines.UseVisualStyleBackColor = true;
        this.checkBoxDropLines.CheckedChanged += new EventHandler(this.checkBox_CheckedChanged);
        // 
        // lineLabelStock
        // 
        this.lineLabelStock.Dock = DockStyle.Top;
        this.lineLabelStock.Location = new Point(3, 3);
        this.lineLabelStock.Name = "lineLabelStock";
        this.lineLabelStock.Size = new Size(458, 15);
        this.lineLabelStock.TabIndex = 0;
        this.lineLabelStock.TabStop = false;
        this.lineLabelStock.Text = "Stock options";
        // 
        // tableLayoutPanelBubbleOptions
        // 
        this.tableLayoutPanelBubbleOptions.AutoSize = true;
        this.tableLayoutPanelBubbleOptions.ColumnCount = 1;
        this.tableLayoutPanelBubbleOptions.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
        this.tableLayoutPanelBubbleOptions.Controls.Add(this.tableLayoutPanelBubbleSize, 0, 1);
        this.tableLayoutPanelBubbleOptions.Controls.Add(this.lineLabelBubbleScale, 0, 3);
        this.tableLayoutPanelBubbleOptions.Controls.Add(this.trackBarBubbleScale, 0, 4);
        this.tableLayoutPanelBubbleOptions.Controls.Add(this.lineLabelBubbleSize, 0, 0);
        this.tableLayoutPanelBubbleOptions.Dock = DockStyle.Fill;
        this.tableLayoutPanelBubbleOptions.Location = new Point(8, 520);
        this.tableLayoutPanelBubbleOptions.Margin = new Padding(0);
        this.tableLayoutPanelBubbleOptions.Name = "tableLayoutPanelBubbleOptions";
        this.tableLayoutPanelBubbleOptions.RowCount = 5;
        this.tableLayoutPanelBubbleOptions.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelBubbleOptions.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelBubbleOptions.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
        this.tableLayoutPanelBubbleOptions.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelBubbleOptions.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelBubbleOptions.Size = new Size(464, 155);
        this.tableLayoutPanelBubbleOptions.TabIndex = 7;
        // 
        // tableLayoutPanelBubbleSize
        // 
        this.tableLayoutPanelBubbleSize.AutoSize = true;
        this.tableLayoutPanelBubbleSize.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        this.tableLayoutPanelBubbleSize.ColumnCount = 3;
        this.tableLayoutPanelBubbleSize.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelBubbleSize.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 10f));
        this.tableLayoutPanelBubbleSize.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelBubbleSize.Controls.Add(this.radioButtonBubbleSizeWidth, 0, 1);
        this.tableLayoutPanelBubbleSize.Controls.Add(this.radioButtonBubbleSizeArea, 0, 0);
        this.tableLayoutPanelBubbleSize.Controls.Add(this.checkBoxBubbleShowNegative, 2, 0);
        this.tableLayoutPanelBubbleSize.Location = new Point(3, 24);
        this.tableLayoutPanelBubbleSize.Name = "tableLayoutPanelBubbleSize";
        this.tableLayoutPanelBubbleSize.RowCount = 2;
        this.tableLayoutPanelBubbleSize.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelBubbleSize.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelBubbleSize.Size = new Size(293, 46);
        this.tableLayoutPanelBubbleSize.TabIndex = 1;
        // 
        // radioButtonBubbleSizeWidth
        // 
        this.radioButtonBubbleSizeWidth.AutoSize = true;
        this.radioButtonBubbleSizeWidth.Location = new Point(3, 26);
        this.radioButtonBubbleSizeWidth.Name = "radioButtonBubbleSizeWidth";
        this.radioButtonBubbleSizeWidth.Size = new Size(105, 17);
        this.radioButtonBubbleSizeWidth.TabIndex = 1;
        this.radioButtonBubbleSizeWidth.TabStop = true;
        this.radioButtonBubbleSizeWidth.Text = "&Width of bubbles";
        this.radioButtonBubbleSizeWidth.UseVisualStyleBackColor = true;
        this.radioButtonBubbleSizeWidth.CheckedChanged += new EventHandler(this.radioButton_CheckedChanged);
        // 
        // radioButtonBubbleSizeArea
        // 
        this.radioButtonBubbleSizeArea.AutoSize = true;
        this.radioButtonBubbleSizeArea.Location = new Point(3, 3);
        this.radioButtonBubbleSizeArea.Name = "radioButtonBubbleSizeArea";
        this.radioButtonBubbleSizeArea.Size = new Size(99, 17);
        this.radioButtonBubbleSizeArea.TabIndex = 0;
        this.radioButtonBubbleSizeArea.TabStop = true;
        this.radioButtonBubbleSizeArea.Text = "&Area of bubbles";
        this.radioButtonBubbleSizeArea.UseVisualStyleBackColor = true;
        this.radioButtonBubbleSizeArea.CheckedChanged += new EventHandler(this.radioButton_CheckedChanged);
        // 
        // checkBoxBubbleShowNegative
        // 
        this.checkBoxBubbleShowNegative.AutoSize = true;
        this.checkBoxBubbleShowNegative.Location = new Point(124, 3);
        this.checkBoxBubbleShowNegative.Name = "checkBoxBubbleShowNegative";
        this.checkBoxBubbleShowNegative.Size = new Size(166, 17);
        this.checkBoxBubbleShowNegative.TabIndex = 2;
        this.checkBoxBubbleShowNegative.Text = "Show &negative bubble values";
        this.checkBoxBubbleShowNegative.UseVisualStyleBackColor = true;
        this.checkBoxBubbleShowNegative.CheckedChanged += new EventHandler(this.checkBox_CheckedChanged);
        // 
        // lineLabelBubbleScale
        // 
        this.lineLabelBubbleScale.Dock = DockStyle.Top;
        this.lineLabelBubbleScale.Location = new Point(3, 86);
        this.lineLabelBubbleScale.Name = "lineLabelBubbleScale";
        this.lineLabelBubbleScale.Size = new Size(458, 15);
        this.lineLabelBubbleScale.TabIndex = 2;
        this.lineLabelBubbleScale.TabStop = false;
        this.lineLabelBubbleScale.Text = "Bubble scale";
        // 
        // trackBarBubbleScale
        // 
        this.trackBarBubbleScale.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
        this.trackBarBubbleScale.Location = new Point(3, 107);
        this.trackBarBubbleScale.Name = "trackBarBubbleScale";
        this.trackBarBubbleScale.Size = new Size(458, 45);
        this.trackBarBubbleScale.TabIndex = 3;
        this.trackBarBubbleScale.ValueChanged += new EventHandler(this.trackBar_ValueChanged);
        // 
        // lineLabelBubbleSize
        // 
        this.lineLabelBubbleSize.Dock = DockStyle.Top;
        this.lineLabelBubbleSize.Location = new Point(3, 3);
        this.lineLabelBubbleSize.Name = "lineLabelBubbleSize";
        this.lineLabelBubbleSize.Size = new Size(458, 15);
        this.lineLabelBubbleSize.TabIndex = 0;
        this.lineLabelBubbleSize.TabStop = false;
        this.lineLabelBubbleSize.Text = "Bubble size";
        // 
        // tableLayoutPanelDoughnutHoleSize
        // 
        this.tableLayoutPanelDoughnutHoleSize.AutoSize = true;
        this.tableLayoutPanelDoughnutHoleSize.ColumnCount = 1;
        this.tableLayoutPanelDoughnutHoleSize.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
        this.tableLayoutPanelDoughnutHoleSize.Controls.Add(this.lineLabelDoughnutHoleSize, 0, 0);
        this.tableLayoutPanelDoughnutHoleSize.Controls.Add(this.trackBarDoughnutHoleSize, 0, 1);
        this.tableLayoutPanelDoughnutHoleSize.Dock = DockStyle.Fill;
        this.tableLayoutPanelDoughnutHoleSize.Location = new Point(8, 448);
        this.tableLayoutPanelDoughnutHoleSize.Margin = new Padding(0);
        this.tableLayoutPanelDoughnutHoleSize.Name = "tableLayoutPanelDoughnutHoleSize";
        this.tableLayoutPanelDoughnutHoleSize.RowCount = 2;
        this.tableLayoutPanelDoughnutHoleSize.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelDoughnutHoleSize.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelDoughnutHoleSize.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
        this.tableLayoutPanelDoughnutHoleSize.Size = new Size(464, 72);
        this.tableLayoutPanelDoughnutHoleSize.TabIndex = 6;
        // 
        // lineLabelDoughnutHoleSize
        // 
        this.lineLabelDoughnutHoleSize.Dock = DockStyle.Top;
        this.lineLabelDoughnutHoleSize.Location = new Point(3, 3);
        this.lineLabelDoughnutHoleSize.Name = "lineLabelDoughnutHoleSize";
        this.lineLabelDoughnutHoleSize.Size = new Size(458, 15);
        this.lineLabelDoughnutHoleSize.TabIndex = 0;
        this.lineLabelDoughnutHoleSize.TabStop = false;
        this.lineLabelDoughnutHoleSize.Text = "Doughnut hole size";
        // 
        // trackBarDoughnutHoleSize
        // 
        this.trackBarDoughnutHoleSize.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
        this.trackBarDoughnutHoleSize.Location = new Point(3, 24);
        this.trackBarDoughnutHoleSize.Name = "trackBarDoughnutHoleSize";
        this.trackBarDoughnutHoleSize.Size = new Size(458, 45);
        this.trackBarDoughnutHoleSize.TabIndex = 1;
        this.trackBarDoughnutHoleSize.ValueChanged += new EventHandler(this.trackBar_ValueChanged);
        // 
        // tableLayoutPanelExplosion
        // 
        this.tableLayoutPanelExplosion.AutoSize = true;
        this.tableLayoutPanelExplosion.ColumnCount = 1;
        this.tableLayoutPanelExplosion.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
        this.tableLayoutPanelExplosion.Controls.Add(this.lineLabelExplosion, 0, 0);
        this.tableLayoutPanelExplosion.Controls.Add(this.trackBarExplosion, 0, 1);
        this.tableLayoutPanelExplosion.Dock = DockStyle.Fill;
        this.tableLayoutPanelExplosion.Location = new Point(8, 376);
        this.tableLayoutPanelExplosion.Margin = new Padding(0);
        this.tableLayoutPanelExplosion.Name = "tableLayoutPanelExplosion";
        this.tableLayoutPanelExplosion.RowCount = 2;
        this.tableLayoutPanelExplosion.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelExplosion.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelExplosion.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
        this.tableLayoutPanelExplosion.Size = new Size(464, 72);
        this.tableLayoutPanelExplosion.TabIndex = 5;
        // 
        // lineLabelExplosion
        // 
        this.lineLabelExplosion.Dock = DockStyle.Top;
        this.lineLabelExplosion.Location = new Point(3, 3);
        this.lineLabelExplosion.Name = "lineLabelExplosion";
        this.lineLabelExplosion.Size = new Size(458, 15);
        this.lineLabelExplosion.TabIndex = 0;
        this.lineLabelExplosion.TabStop = false;
        this.lineLabelExplosion.Text = "Explosion";
        // 
        // trackBarExplosion
        // 
        this.trackBarExplosion.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
        this.trackBarExplosion.Location = new Point(3, 24);
        this.trackBarExplosion.Name = "trackBarExplosion";
        this.trackBarExplosion.Size = new Size(458, 45);
        this.trackBarExplosion.TabIndex = 1;
        this.trackBarExplosion.ValueChanged += new EventHandler(this.trackBar_ValueChanged);
        // 
        // tableLayoutPanelFirstSliceAngle
        // 
        this.tableLayoutPanelFirstSliceAngle.AutoSize = true;
        this.tableLayoutPanelFirstSliceAngle.ColumnCount = 1;
        this.tableLayoutPanelFirstSliceAngle.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
        this.tableLayoutPanelFirstSliceAngle.Controls.Add(this.lineLabelFirstSliceAngle, 0, 0);
        this.tableLayoutPanelFirstSliceAngle.Controls.Add(this.trackBarFirstSliceAngle, 0, 1);
        this.tableLayoutPanelFirstSliceAngle.Dock = DockStyle.Fill;
        this.tableLayoutPanelFirstSliceAngle.Location = new Point(8, 304);
        this.tableLayoutPanelFirstSliceAngle.Margin = new Padding(0);
        this.tableLayoutPanelFirstSliceAngle.Name = "tableLayoutPanelFirstSliceAngle";
        this.tableLayoutPanelFirstSliceAngle.RowCount = 2;
        this.tableLayoutPanelFirstSliceAngle.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelFirstSliceAngle.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelFirstSliceAngle.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
        this.tableLayoutPanelFirstSliceAngle.Size = new Size(464, 72);
        this.tableLayoutPanelFirstSliceAngle.TabIndex = 4;
        // 
        // lineLabelFirstSliceAngle
        // 
        this.lineLabelFirstSliceAngle.Dock = DockStyle.Top;
        this.lineLabelFirstSliceAngle.Location = new Point(3, 3);
        this.lineLabelFirstSliceAngle.Name = "lineLabelFirstSliceAngle";
        this.lineLabelFirstSliceAngle.Size = new Size(458, 15);
        this.lineLabelFirstSliceAngle.TabIndex = 0;
        this.lineLabelFirstSliceAngle.TabStop = false;
        this.lineLabelFirstSliceAngle.Text = "First slice angle";
        // 
        // trackBarFirstSliceAngle
        // 
        this.trackBarFirstSliceAngle.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
        this.trackBarFirstSliceAngle.Location = new Point(3, 24);
        this.trackBarFirstSliceAngle.Name = "trackBarFirstSliceAngle";
        this.trackBarFirstSliceAngle.Size = new Size(458, 45);
        this.trackBarFirstSliceAngle.TabIndex = 1;
        this.trackBarFirstSliceAngle.ValueChanged += new EventHandler(this.trackBar_ValueChanged);
        // 
        // tableLayoutPanelGapDepth
        // 
        this.tableLayoutPanelGapDepth.AutoSize = true;
        this.tableLayoutPanelGapDepth.ColumnCount = 1;
        this.tableLayoutPanelGapDepth.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
        this.tableLayoutPanelGapDepth.Controls.Add(this.lineLabelGapDepth, 0, 0);
        this.tableLayoutPanelGapDepth.Controls.Add(this.trackBarGapDepth, 0, 1);
        this.tableLayoutPanelGapDepth.Dock = DockStyle.Fill;
        this.tableLayoutPanelGapDepth.Location = new Point(8, 232);
        this.tableLayoutPanelGapDepth.Margin = new Padding(0);
        this.tableLayoutPanelGapDepth.Name = "tableLayoutPanelGapDepth";
        this.tableLayoutPanelGapDepth.RowCount = 2;
        this.tableLayoutPanelGapDepth.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelGapDepth.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelGapDepth.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
        this.tableLayoutPanelGapDepth.Size = new Size(464, 72);
        this.tableLayoutPanelGapDepth.TabIndex = 3;
        // 
        // lineLabelGapDepth
        // 
        this.lineLabelGapDepth.Dock = DockStyle.Top;
        this.lineLabelGapDepth.Location = new Point(3, 3);
        this.lineLabelGapDepth.Name = "lineLabelGapDepth";
        this.lineLabelGapDepth.Size = new Size(458, 15);
        this.lineLabelGapDepth.TabIndex = 0;
        this.lineLabelGapDepth.TabStop = false;
        this.lineLabelGapDepth.Text = "Gap depth";
        // 
        // trackBarGapDepth
        // 
        this.trackBarGapDepth.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
        this.trackBarGapDepth.Location = new Point(3, 24);
        this.trackBarGapDepth.Name = "trackBarGapDepth";
        this.trackBarGapDepth.Size = new Size(458, 45);
        this.trackBarGapDepth.TabIndex = 1;
        this.trackBarGapDepth.ValueChanged += new EventHandler(this.trackBar_ValueChanged);
        // 
        // tableLayoutPanelGapWidth
        // 
        this.tableLayoutPanelGapWidth.AutoSize = true;
        this.tableLayoutPanelGapWidth.ColumnCount = 1;
        this.tableLayoutPanelGapWidth.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
        this.tableLayoutPanelGapWidth.Controls.Add(this.lineLabelGapWidth, 0, 0);
        this.tableLayoutPanelGapWidth.Controls.Add(this.trackBarGapWidth, 0, 1);
        this.tableLayoutPanelGapWidth.Dock = DockStyle.Fill;
        this.tableLayoutPanelGapWidth.Location = new Point(8, 160);
        this.tableLayoutPanelGapWidth.Margin = new Padding(0);
        this.tableLayoutPanelGapWidth.Name = "tableLayoutPanelGapWidth";
        this.tableLayoutPanelGapWidth.RowCount = 2;
        this.tableLayoutPanelGapWidth.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelGapWidth.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelGapWidth.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
        this.tableLayoutPanelGapWidth.Size = new Size(464, 72);
        this.tableLayoutPanelGapWidth.TabIndex = 2;
        // 
        // lineLabelGapWidth
        // 
        this.lineLabelGapWidth.Dock = DockStyle.Top;
        this.lineLabelGapWidth.Location = new Point(3, 3);
        this.lineLabelGapWidth.Name = "lineLabelGapWidth";
        this.lineLabelGapWidth.Size = new Size(458, 15);
        this.lineLabelGapWidth.TabIndex = 0;
        this.lineLabelGapWidth.TabStop = false;
        this.lineLabelGapWidth.Text = "Gap width";
        // 
        // trackBarGapWidth
        // 
        this.trackBarGapWidth.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
        this.trackBarGapWidth.Location = new Point(3, 24);
        this.trackBarGapWidth.Name = "trackBarGapWidth";
        this.trackBarGapWidth.Size = new Size(458, 45);
        this.trackBarGapWidth.TabIndex = 1;
        this.trackBarGapWidth.ValueChanged += new EventHandler(this.trackBar_ValueChanged);
        // 
        // tableLayoutPanelAxisGroup
        // 
        this.tableLayoutPanelAxisGroup.AutoSize = true;
        this.tableLayoutPanelAxisGroup.ColumnCount = 1;
        this.tableLayoutPanelAxisGroup.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
        this.tableLayoutPanelAxisGroup.Controls.Add(this.tableLayoutPanelAxisGroupOptions, 0, 1);
        this.tableLayoutPanelAxisGroup.Controls.Add(this.lineLabelAxisGroup, 0, 0);
        this.tableLayoutPanelAxisGroup.Dock = DockStyle.Fill;
        this.tableLayoutPanelAxisGroup.Location = new Point(8, 5);
        this.tableLayoutPanelAxisGroup.Margin = new Padding(0);
        this.tableLayoutPanelAxisGroup.Name = "tableLayoutPanelAxisGroup";
        this.tableLayoutPanelAxisGroup.RowCount = 3;
        this.tableLayoutPanelAxisGroup.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelAxisGroup.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelAxisGroup.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
        this.tableLayoutPanelAxisGroup.Size = new Size(464, 83);
        this.tableLayoutPanelAxisGroup.TabIndex = 0;
        // 
        // tableLayoutPanelAxisGroupOptions
        // 
        this.tableLayoutPanelAxisGroupOptions.AutoSize = true;
        this.tableLayoutPanelAxisGroupOptions.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        this.tableLayoutPanelAxisGroupOptions.ColumnCount = 1;
        this.tableLayoutPanelAxisGroupOptions.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelAxisGroupOptions.Controls.Add(this.radioButtonAxisGroupSecondary, 0, 1);
        this.tableLayoutPanelAxisGroupOptions.Controls.Add(this.radioButtonAxisGroupPrimary, 0, 0);
        this.tableLayoutPanelAxisGroupOptions.Location = new Point(3, 24);
        this.tableLayoutPanelAxisGroupOptions.Name = "tableLayoutPanelAxisGroupOptions";
        this.tableLayoutPanelAxisGroupOptions.RowCount = 2;
        this.tableLayoutPanelAxisGroupOptions.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelAxisGroupOptions.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelAxisGroupOptions.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
        this.tableLayoutPanelAxisGroupOptions.Size = new Size(103, 46);
        this.tableLayoutPanelAxisGroupOptions.TabIndex = 1;
        // 
        // radioButtonAxisGroupSecondary
        // 
        this.radioButtonAxisGroupSecondary.AutoSize = true;
        this.radioButtonAxisGroupSecondary.Location = new Point(3, 26);
        this.radioButtonAxisGroupSecondary.Name = "radioButtonAxisGroupSecondary";
        this.radioButtonAxisGroupSecondary.Size = new Size(97, 17);
        this.radioButtonAxisGroupSecondary.TabIndex = 1;
        this.radioButtonAxisGroupSecondary.TabStop = true;
        this.radioButtonAxisGroupSecondary.Text = "&Secondary axis";
        this.radioButtonAxisGroupSecondary.UseVisualStyleBackColor = true;
        this.radioButtonAxisGroupSecondary.CheckedChanged += new EventHandler(this.radioButton_CheckedChanged);
        // 
        // radioButtonAxisGroupPrimary
        // 
        this.radioButtonAxisGroupPrimary.AutoSize = true;
        this.radioButtonAxisGroupPrimary.Location = new Point(3, 3);
        this.radioButtonAxisGroupPrimary.Name = "radioButtonAxisGroupPrimary";
        this.radioButtonAxisGroupPrimary.Size = new Size(80, 17);
        this.radioButtonAxisGroupPrimary.TabIndex = 0;
        this.radioButtonAxisGroupPrimary.TabStop = true;
        this.radioButtonAxisGroupPrimary.Text = "&Primary axis";
        this.radioButtonAxisGroupPrimary.UseVisualStyleBackColor = true;
        this.radioButtonAxisGroupPrimary.CheckedChanged += new EventHandler(this.radioButton_CheckedChanged);
        // 
        // lineLabelAxisGroup
        // 
        this.lineLabelAxisGroup.Dock = DockStyle.Top;
        this.lineLabelAxisGroup.Location = new Point(3, 3);
        this.lineLabelAxisGroup.Name = "lineLabelAxisGroup";
        this.lineLabelAxisGroup.Size = new Size(458, 15);
        this.lineLabelAxisGroup.TabIndex = 0;
        this.lineLabelAxisGroup.TabStop = false;
        this.lineLabelAxisGroup.Text = "Axis group";
        // 
        // tableLayoutPanelOverlap
        // 
        this.tableLayoutPanelOverlap.AutoSize = true;
        this.tableLayoutPanelOverlap.ColumnCount = 1;
        this.tableLayoutPanelOverlap.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
        this.tableLayoutPanelOverlap.Controls.Add(this.lineLabelOverlap, 0, 0);
        this.tableLayoutPanelOverlap.Controls.Add(this.trackBarOverlap, 0, 1);
        this.tableLayoutPanelOverlap.Dock = DockStyle.Fill;
        this.tableLayoutPanelOverlap.Location = new Point(8, 88);
        this.tableLayoutPanelOverlap.Margin = new Padding(0);
        this.tableLayoutPanelOverlap.Name = "tableLayoutPanelOverlap";
        this.tableLayoutPanelOverlap.RowCount = 2;
        this.tableLayoutPanelOverlap.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelOverlap.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelOverlap.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
        this.tableLayoutPanelOverlap.Size = new Size(464, 72);
        this.tableLayoutPanelOverlap.TabIndex = 1;
        // 
        // lineLabelOverlap
        // 
        this.lineLabelOverlap.Dock = DockStyle.Top;
        this.lineLabelOverlap.Location = new Point(3, 3);
        this.lineLabelOverlap.Name = "lineLabelOverlap";
        this.lineLabelOverlap.Size = new Size(458, 15);
        this.lineLabelOverlap.TabIndex = 0;
        this.lineLabelOverlap.TabStop = false;
        this.lineLabelOverlap.Text = "Overlap";
        // 
        // trackBarOverlap
        // 
        this.trackBarOverlap.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
        this.trackBarOverlap.Location = new Point(3, 24);
        this.trackBarOverlap.Name = "trackBarOverlap";
        this.trackBarOverlap.Size = new Size(458, 45);
        this.trackBarOverlap.TabIndex = 1;
        this.trackBarOverlap.ValueChanged += new EventHandler(this.trackBar_ValueChanged);
        // 
        // PanelChartSeries
        // 
        this.AutoScaleDimensions = new SizeF(6f, 13f);
        this.AutoScaleMode = AutoScaleMode.Font;
        this.Controls.Add(this.tableLayoutPanelMain);
        this.Name = "PanelChartSeries";
        this.Size = new Size(480, 936);
        this.tableLayoutPanelMain.ResumeLayout(false);
        this.tableLayoutPanelMain.PerformLayout();
        this.tableLayoutPanelBoxWhisker.ResumeLayout(false);
        this.tableLayoutPanelBoxWhisker.PerformLayout();
        this.tableLayoutPanelBoxWhiskerOptions.ResumeLayout(false);
        this.tableLayoutPanelBoxWhiskerOptions.PerformLayout();
        this.tableLayoutPanelRadar.ResumeLayout(false);
        this.tableLayoutPanelRadar.PerformLayout();
        this.tableLayoutPanelRadarOptions.ResumeLayout(false);
        this.tableLayoutPanelRadarOptions.PerformLayout();
        this.tableLayoutPanelEffects.ResumeLayout(false);
        this.tableLayoutPanelEffects.PerformLayout();
        this.tableLayoutPanelEffectsOptions.ResumeLayout(false);
        this.tableLayoutPanelEffectsOptions.PerformLayout();
        this.tableLayoutPanelStock.ResumeLayout(false);
        this.tableLayoutPanelStock.PerformLayout();
        this.tableLayoutPanelStockOptions.ResumeLayout(false);
        this.tableLayoutPanelStockOptions.PerformLayout();
        this.tableLayoutPanelBubbleOptions.ResumeLayout(false);
        this.tableLayoutPanelBubbleOptions.PerformLayout();
        this.tableLayoutPanelBubbleSize.ResumeLayout(false);
        this.tableLayoutPanelBubbleSize.PerformLayout();
        ((ISupportInitialize)this.trackBarBubbleScale).EndInit();
        this.tableLayoutPanelDoughnutHoleSize.ResumeLayout(false);
        this.tableLayoutPanelDoughnutHoleSize.PerformLayout();
        ((ISupportInitialize)this.trackBarDoughnutHoleSize).EndInit();
        this.tableLayoutPanelExplosion.ResumeLayout(false);
        this.tableLayoutPanelExplosion.PerformLayout();
        ((ISupportInitialize)this.trackBarExplosion).EndInit();
        this.tableLayoutPanelFirstSliceAngle.ResumeLayout(false);
        this.tableLayoutPanelFirstSliceAngle.PerformLayout();
        ((ISupportInitialize)this.trackBarFirstSliceAngle).EndInit();
        this.tableLayoutPanelGapDepth.ResumeLayout(false);
        this.tableLayoutPanelGapDepth.PerformLayout();
        ((ISupportInitialize)this.trackBarGapDepth).EndInit();
        this.tableLayoutPanelGapWidth.ResumeLayout(false);
        this.tableLayoutPanelGapWidth.PerformLayout();
        ((ISupportInitialize)this.trackBarGapWidth).EndInit();
        this.tableLayoutPanelAxisGroup.ResumeLayout(false);
        this.tableLayoutPanelAxisGroup.PerformLayout();
        this.tableLayoutPanelAxisGroupOptions.ResumeLayout(false);
        this.tableLayoutPanelAxisGroupOptions.PerformLayout();
        this.tableLayoutPanelOverlap.ResumeLayout(false);
        this.tableLayoutPanelOverlap.PerformLayout();
        ((ISupportInitialize)this.trackBarOverlap).EndInit();
        this.ResumeLayout(false);
    }
}

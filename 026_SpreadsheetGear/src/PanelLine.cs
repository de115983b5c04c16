/// <summary>
/// Edits the line format of the shapes behind its SplPanel: no line, solid or automatic, plus
/// colour, dash, transparency, weight and both arrowheads. LoadControls pulls the shared line data
/// from the panel, picks a radio button, fills the solid-option pickers, and then updates the
/// layout and the picker preview colours. ApplyChange receives the control that changed as its
/// source. It builds an update-line command for the selected option, flags the property owned by
/// that control, and runs the command. The automatic weight and the arrowhead-enabled state read
/// during loading are kept in fields and reused later by ApplyChange and UpdateSolidOptions.
/// </summary>
internal class PanelLine : PanelBase {
    /// <summary>
    /// Wraps numericUpDownSolidWeight as a value in points. LoadControls writes text into it, and
    /// ApplyChange reads the weight back through GetValue.
    /// </summary>
    private SpllrBoxPanel weightHandler;
    /// <summary>
    /// Weight reported by OnLineFormatCommonData. ApplyChange applies it when Solid is chosen, so
    /// switching to Solid uses this weight rather than the spinner value.
    /// </summary>
    private double automaticWeight;
    /// <summary>
    /// Written on every LoadControls and false before the first one. UpdateSolidOptions enables or
    /// disables the four arrowhead labels and the four arrowhead pickers from it.
    /// </summary>
    private bool arrowheadsEnabled;
    private System.ComponentModel.IContainer components;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanelMain;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanelLineType;
    private SplRadioBox radioButtonLineNoLine;
    private SplRadioBox radioButtonLineSolid;
    private SplRadioBox radioButtonLineAuto;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanelSolid;
    private System.Windows.Forms.TrackBar trackBarSolidTransparency;
    private System.Windows.Forms.Label labelSolidTransparency;
    private System.Windows.Forms.Label labelSolidColor;
    private LabelSeparatorControl lineLabelSolidOptions;
    private ColorPicker colorPickerSolid;
    private System.Windows.Forms.Label labelSolidWeight;
    private System.Windows.Forms.NumericUpDown numericUpDownSolidWeight;
    private DashStylePicker dashStylePicker;
    private System.Windows.Forms.Label labelDashStyle;
    private System.Windows.Forms.Label labelEndArrowheadSize;
    private System.Windows.Forms.Label labelBeginArrowheadArrowType;
    private System.Windows.Forms.Label labelBeginArrowheadSize;
    private System.Windows.Forms.Label labelEndArrowheadType;
    private ArrowheadStylePickerDropDown beginArrowheadStylePicker;
    private ArrowheadStylePickerDropDown endArrowheadStylePicker;
    private ArrowheadSizePickerDropDown beginArrowheadSizePicker;
    private ArrowheadSizePickerDropDown endArrowheadSizePicker;

    /// <summary>
    /// Passes a null SplPanel to the internal constructor; SetSource can supply a source later.
    /// </summary>
    public PanelLine() : this((SplPanel)null) {
    }

    /// <summary>
    /// Constructor for internal use</summary>
    internal PanelLine(SplPanel panel) : base(panel) {
        // InitializeComponent must run first, because the following lines configure
        // colorPickerSolid and numericUpDownSolidWeight, which it creates.
        InitializeComponent();
        this.InitializeAsMicrosoftStyle();
        colorPickerSolid.SetShowIsTransparent(false);
        colorPickerSolid.SetShowIsNone(false);
        // Registers the weight spinner with the base panel as a points value and keeps the
        // returned handler for loading and reading the weight.
        weightHandler = AddNumericUpDownHandler(numericUpDownSolidWeight, NumericUnit.Points, 0d, 0d);
    }

    /// <summary>
    /// Updates the enabled property.</summary>
    internal override void UpdateWithoutEcho() {
        // Only the enabled state follows whether the SplPanel reports a sheet; the control
        // contents are not reloaded here.
        this.Enabled = this.splPanel.XLHaveSheet();
    }

    /// <summary>
    /// Replaces the panel's source with a line-format source and hides the Automatic option when
    /// NotConnectors returns false. It then refreshes the panel against the new source.
    /// </summary>
    internal void SetSource(ArrowheadTables.LineFormatSource source) {
        this.splPanel = source;
        this.radioButtonLineAuto.Visible = source.NotConnectors();
        base.RefreshPanel();
    }

    /// <summary>
    /// Property to get active worksheet.</summary>
    private SpreadsheetGear.IWorksheet ActiveWorksheet {
        // Returns null when the workbook view has no active worksheet; the arrowhead pickers
        // receive this value through SetWorksheet.
        get {
            if (this.GetWorkbookView().HasActiveWorksheet()) {
                return this.GetWorkbookView().GetActiveWorksheet();
            }
            return null;
        }
    }

    internal override void LoadControls() {
        // Neither remains when there are no shapes or the shapes share no common line data. In
        // that case SetState gets false for both the match and the enabled arguments on all three
        // radios.
        LineOption lineOption = LineOption.Neither;
        bool enabled;
        if (this.splPanel.XLHaveShapes()) {
            SpreadsheetGear.Shapes.ILineFormat lineFormat;
            bool isAutomatic;
            bool haveCommonData;
            // The out arguments write automaticWeight and arrowheadsEnabled straight into the
            // fields, so both change on every load, even when haveCommonData comes back false.
            this.splPanel.OnLineFormatCommonData(out lineFormat, out this.automaticWeight, out isAutomatic, out haveCommonData, out this.arrowheadsEnabled);
            if (haveCommonData) {
                // Automatic takes precedence over Visible. Only a non-automatic line is split into
                // Solid or NoLine by lineFormat.Visible.
                if (isAutomatic) {
                    lineOption = LineOption.Auto;
                } else {
                    if (lineFormat.Visible) {
                        lineOption = LineOption.Solid;
                        SpreadsheetGear.Shapes.IColorFormat foreColor = lineFormat.ForeColor;
                        // The colour is read through the ColorFormatImpl cast. SchemeColorDefined
                        // then decides whether it is loaded as a scheme colour or as transparent.
                        ShapeColor color = ((ColorFormatImpl)foreColor).GetColorValue();
                        bool schemeColorDefined = foreColor.SchemeColorDefined;
                        SpreadsheetGear.Shapes.LineDashStyle dashStyle = lineFormat.DashStyle;
                        // visible, arrowheadStyleDefined and arrowheadSizeDefined are fixed at
                        // true, so on this path the dash and arrowhead pickers are always set,
                        // never cleared. Transparency and weight follow their own Defined flags.
                        bool visible = true;
                        double transparency = lineFormat.Transparency;
                        bool transparencyDefined = lineFormat.TransparencyDefined;
                        double weight = lineFormat.Weight;
                        bool weightDefined = lineFormat.WeightDefined;
                        this.LoadColorPickerWithColor(colorPickerSolid, color, schemeColorDefined);
                        this.LoadDashStylePickerWithLineDashStyle(dashStylePicker, dashStyle, visible);
                        bool arrowheadStyleDefined = true;
                        this.LoadArrowheadStylePickerWithArrowheadStyle(this.beginArrowheadStylePicker, lineFormat.BeginArrowheadStyle, arrowheadStyleDefined);
                        this.LoadArrowheadStylePickerWithArrowheadStyle(this.endArrowheadStylePicker, lineFormat.EndArrowheadStyle, arrowheadStyleDefined);
                        bool arrowheadSizeDefined = true;
                        this.LoadArrowheadSizePickerWithArrowheadLengthAndWidth(this.beginArrowheadSizePicker, lineFormat.BeginArrowheadStyle, lineFormat.BeginArrowheadLength, lineFormat.BeginArrowheadWidth, arrowheadSizeDefined);
                        this.LoadArrowheadSizePickerWithArrowheadLengthAndWidth(this.endArrowheadSizePicker, lineFormat.EndArrowheadStyle, lineFormat.EndArrowheadLength, lineFormat.EndArrowheadWidth, arrowheadSizeDefined);
                        this.LoadTrackBarWithFloat(trackBarSolidTransparency, transparency, transparencyDefined);
                        this.LoadNumericUpDownWithFloat(this.weightHandler, weight, weightDefined);
                        ((IControlHandler)this.weightHandler).SyncValue();
                    }
                    else {
                        lineOption = LineOption.NoLine;
                    }
                }
            }
        }
        // enabled is false only for Neither, so any definite option leaves all three radios
        // usable.
        enabled = lineOption != LineOption.Neither;
        RadioButtonHelper.SetState(this.radioButtonLineNoLine, lineOption == LineOption.NoLine, enabled);
        RadioButtonHelper.SetState(this.radioButtonLineSolid, lineOption == LineOption.Solid, enabled);
        RadioButtonHelper.SetState(this.radioButtonLineAuto, lineOption == LineOption.Auto, enabled);
        // The order matters here. UpdateSolidOptions reads SelectedLineOption from the radios just
        // set, and UpdatePickerColors reads the colour and arrowhead style selections loaded
        // above.
        this.UpdateSolidOptions();
        this.UpdatePickerColors();
    }

    internal override void ApplyChange(object source) {
        // Nothing happens without shapes. ExecuteCommand_LineSettings returns both the command and
        // its line updater, and the updater is configured for the selected option before the
        // command runs.
        if (this.splPanel.XLHaveShapes()) {
            SpreadsheetGear.Commands.Command command;
            ArrowheadTables.SpllrCmdUpdateLine spllrCmdUpdateLine;
            this.splPanel.ExecuteCommand_LineSettings(out command, out spllrCmdUpdateLine);
            LineOption lineOption = this.SelectedLineOption;
            switch (lineOption) {
                case LineOption.NoLine:
                    spllrCmdUpdateLine.FormatAsInvisible();
                    break;
                case LineOption.Auto:
                    spllrCmdUpdateLine.FormatAsAutomatic();
                    break;
                case LineOption.Solid:
                    SpllrUpdateLineFlags spllrUpdateLineFlags = SpllrUpdateLineFlags.None;
                    ShapeColor color = this.colorPickerSolid.GetSelectedColor();
                    SpreadsheetGear.Shapes.LineDashStyle lineDashStyle = this.dashStylePicker.GetDashStyle();
                    // The track bar range 0..100 maps to 0.0..1.0; for example, 35 gives 0.35.
                    // LoadTrackBarWithFloat does the reverse.
                    double transparency = this.trackBarSolidTransparency.Value / 100.0;
                    double weight = this.weightHandler.GetValue();
                    SpreadsheetGear.Shapes.ArrowheadStyle beginStyle = this.beginArrowheadStylePicker.GetArrowheadStyle();
                    SpreadsheetGear.Shapes.ArrowheadStyle endStyle = this.endArrowheadStylePicker.GetArrowheadStyle();
                    ArrowheadSize beginSize = this.beginArrowheadSizePicker.GetArrowheadSize();
                    ArrowheadSize endSize = this.endArrowheadSizePicker.GetArrowheadSize();
                    // Choosing Solid resets transparency to 0 and weight to automaticWeight and
                    // flags both. Colour and dash are flagged only when their pickers are
                    // indeterminate. Radios reach this branch only when becoming checked, because
                    // their shared handler ignores unchecking.
                    if (source == this.radioButtonLineSolid) {
                        transparency = 0.0;
                        weight = this.automaticWeight;
                        spllrUpdateLineFlags |= SpllrUpdateLineFlags.Transparency | SpllrUpdateLineFlags.Weight;
                        if (((IItemSelector<ColorMenuItem>)this.colorPickerSolid).IsIndeterminate()) {
                            spllrUpdateLineFlags |= SpllrUpdateLineFlags.Color;
                        }
                        if (this.dashStylePicker.IsIndeterminate()) {
                            spllrUpdateLineFlags |= SpllrUpdateLineFlags.DashStyle;
                        }
                    }
                    else if (source == this.colorPickerSolid) {
                        spllrUpdateLineFlags |= SpllrUpdateLineFlags.Color;
                    }
                    else if (source == this.dashStylePicker) {
                        spllrUpdateLineFlags |= SpllrUpdateLineFlags.DashStyle;
                    }
                    else if (source == this.trackBarSolidTransparency) {
                        spllrUpdateLineFlags |= SpllrUpdateLineFlags.Transparency;
                    }
                    else if (source == this.numericUpDownSolidWeight) {
                        spllrUpdateLineFlags |= SpllrUpdateLineFlags.Weight;
                    }
                    else if (source == this.beginArrowheadStylePicker) {
                        spllrUpdateLineFlags |= SpllrUpdateLineFlags.BeginArrowheadStyle;
                    }
                    else if (source == this.beginArrowheadSizePicker) {
                        spllrUpdateLineFlags |= SpllrUpdateLineFlags.BeginArrowheadSize;
                    }
                    else if (source == this.endArrowheadStylePicker) {
                        spllrUpdateLineFlags |= SpllrUpdateLineFlags.EndArrowheadStyle;
                    }
                    else if (source == this.endArrowheadSizePicker) {
                        spllrUpdateLineFlags |= SpllrUpdateLineFlags.EndArrowheadSize;
                    }
                    // FormatAsVisible receives every current value together with the flags.
                    // FormatWithArrowheads always receives all four arrowhead settings, not only
                    // the one that changed.
                    spllrCmdUpdateLine.FormatAsVisible(spllrUpdateLineFlags, color, lineDashStyle, transparency, weight);
                    spllrCmdUpdateLine.FormatWithArrowheads(beginStyle, beginSize, endStyle, endSize);
                    break;
            }
            // A false result from TryExecuteCommand leads to RefreshPanel instead of leaving the
            // edited control values in place.
            if (!base.TryExecuteCommand(command)) {
                this.RefreshPanel();
            }
        }
    }

    /// <summary>
    /// Get a user friendly title.</summary>
    internal override string Title {
        get {
            return "Select line options";
        }
    }

    private LineOption SelectedLineOption {
        get {
            // Radios are tested in the order NoLine, Solid, Auto. Neither means none is checked,
            // which LoadControls produces when there is no common data.
            if (this.radioButtonLineNoLine.Checked) {
                return LineOption.NoLine;
            }
            if (this.radioButtonLineSolid.Checked) {
                return LineOption.Solid;
            }
            if (this.radioButtonLineAuto.Checked) {
                return LineOption.Auto;
            }
            return LineOption.Neither;
        }
    }

    /// <summary>
    /// Updates the solid options and arrowhead controls.</summary>
    private void UpdateSolidOptions() {
        // Layout of the main table is suspended while visibility and enabled states change, so it
        // is recalculated once at ResumeLayout. The solid-options table is shown only for Solid.
        this.tableLayoutPanelMain.SuspendLayout();
        this.tableLayoutPanelSolid.Visible = (this.SelectedLineOption == LineOption.Solid);
        // All eight arrowhead labels and pickers follow arrowheadsEnabled from the last load,
        // whatever line option is selected.
        this.labelEndArrowheadSize.Enabled = this.arrowheadsEnabled;
        this.labelEndArrowheadType.Enabled = this.arrowheadsEnabled;
        this.labelBeginArrowheadArrowType.Enabled = this.arrowheadsEnabled;
        this.labelBeginArrowheadSize.Enabled = this.arrowheadsEnabled;
        this.beginArrowheadStylePicker.Enabled = this.arrowheadsEnabled;
        this.beginArrowheadSizePicker.Enabled = this.arrowheadsEnabled;
        this.endArrowheadStylePicker.Enabled = this.arrowheadsEnabled;
        this.endArrowheadSizePicker.Enabled = this.arrowheadsEnabled;
        this.tableLayoutPanelMain.ResumeLayout();
    }

    private void LoadColorPickerWithColor(ColorPicker picker, ShapeColor color, bool colorDefined) {
        // The picker's selection state is initialised against the current workbook before a colour
        // goes in. A false colorDefined loads the state as transparent instead.
        ColorPickerColorSelectionState xLSetCurrentSelectionState = picker.XLSetCurrentSelectionState();
        xLSetCurrentSelectionState.Init((WorkbookImpl)this.GetWorkbookView().GetWorkbook(), true);
        if (colorDefined) {
            xLSetCurrentSelectionState.SetSchemeColor(color);
        }
        else {
            xLSetCurrentSelectionState.SetIsTransparent();
        }
    }

    private void LoadDashStylePickerWithLineDashStyle(DashStylePicker picker, SpreadsheetGear.Shapes.LineDashStyle dashStyle, bool defined) {
        // Clears the picker when the style is not defined, although LoadControls always passes
        // true.
        if (defined) {
            picker.SetDashStyle(dashStyle);
        }
        else {
            picker.ClearSelection();
        }
    }

    private void LoadArrowheadStylePickerWithArrowheadStyle(ArrowheadStylePickerDropDown picker, SpreadsheetGear.Shapes.ArrowheadStyle style, bool defined) {
        // The active worksheet, possibly null, is given to the picker before its style is set or
        // cleared.
        picker.SetWorksheet(this.ActiveWorksheet);
        if (defined) {
            picker.SetArrowheadStyle(style);
        } else {
            picker.ClearSelection();
        }
    }

    private void LoadArrowheadSizePickerWithArrowheadLengthAndWidth(ArrowheadSizePickerDropDown picker, SpreadsheetGear.Shapes.ArrowheadStyle style, SpreadsheetGear.Shapes.ArrowheadLength length, SpreadsheetGear.Shapes.ArrowheadWidth width, bool defined) {
        picker.SetWorksheet(this.ActiveWorksheet);
        // Length and width combine into one ArrowheadSize index: num = length + (width − 1) × 3.
        // For example, length 2 and width 3 give 2 + 2 × 3 = 8, and width 1 leaves num equal to
        // length. The index is used only when defined is true.
        int num = (int)length;
        num += ((int)width - 1) * 3;
        if (defined) {
            picker.SetArrowheadSize((ArrowheadSize)num);
        } else {
            picker.ClearSelection();
        }
    }

    private void LoadTrackBarWithFloat(System.Windows.Forms.TrackBar trackBar, double value, bool defined) {
        if (defined) {
            // The value is scaled by 100 and truncated; for example, 0.257 gives 25. An undefined
            // transparency shows the midpoint, 50.
            trackBar.Value = (int)(value * 100.0);
        } else {
            trackBar.Value = 50;
        }
    }

    private void LoadNumericUpDownWithFloat(SpllrBoxPanel handler, double value, bool defined) {
        if (defined) {
            // Weight text comes from value.ToString(), which formats with the current culture. An
            // undefined weight shows an empty box.
            handler.SetText(value.ToString());
        } else {
            handler.SetText("");
        }
    }

    /// <summary>
    /// Update the other controls.</summary>
    private void UpdatePickerColors() {
        WorkbookImpl workbook = (WorkbookImpl)this.GetWorkbookView().GetWorkbook();
        // Uses WindowText when there is no workbook or the picker yields an empty colour.
        // Otherwise the alpha is forced to 255, so the previews draw opaque.
        SpreadsheetGear.Color color = ((workbook == null) ? SpreadsheetGear.Colors.Empty : colorPickerSolid.XLGetCurrentSelectionState().GetColor(workbook, true));
        if (color.IsEmpty) {
            color = SpreadsheetGear.SystemColors.WindowText;
        } else {
            color = SpreadsheetGear.Color.FromArgb(255, color);
        }
        // The dash picker takes a System.Drawing.Color rebuilt from R, G and B, while the four
        // arrowhead pickers take the SpreadsheetGear colour directly.
        this.dashStylePicker.SetLineColor(System.Drawing.Color.FromArgb(255, color.R, color.G, color.B));
        this.beginArrowheadSizePicker.SetLineColor(color);
        this.endArrowheadSizePicker.SetLineColor(color);
        this.beginArrowheadStylePicker.SetLineColor(color);
        this.endArrowheadStylePicker.SetLineColor(color);
        // Each size picker is given the style selected in its matching style picker, so its
        // choices draw with that arrowhead. With no selection, the size picker is left unchanged.
        if (((IItemSelector<ArrowheadStyleItem>)this.beginArrowheadStylePicker).GetSelectedItem() != null) {
            this.beginArrowheadSizePicker.SetArrowheadStyle(((IItemSelector<ArrowheadStyleItem>)this.beginArrowheadStylePicker).GetSelectedItem().GetArrowheadStyle());
        }
        if (((IItemSelector<ArrowheadStyleItem>)this.endArrowheadStylePicker).GetSelectedItem() != null) {
            this.endArrowheadSizePicker.SetArrowheadStyle(((IItemSelector<ArrowheadStyleItem>)this.endArrowheadStylePicker).GetSelectedItem().GetArrowheadStyle());
        }
    }

    private void radioButtonLineSolid_CheckedChanged(object sender, System.EventArgs e) {
        // This handler is shared by all three line-type radios. Only the radio becoming checked is
        // forwarded, so the one being unchecked does not raise a second change.
        if (((SplRadioBox)sender).Checked) {
            base.OnControlChanged(sender);
        }
    }

    private void trackBarSolidTransparency_ValueChanged(object sender, System.EventArgs e) {
        base.OnControlChanged(sender);
    }

    private void picker_SelectedIndexChanged(object sender, System.EventArgs e) {
        // This handler is shared by the colour picker, the dash picker and all four arrowhead
        // pickers through AddSelectionChangedHandler.
        base.OnControlChanged(sender);
    }

    protected override void InitializeAsMicrosoftStyle() {
    }

    /// <summary>
    /// Dispose on panel.</summary>
    protected override void Dispose(bool disposing) {
        // components is disposed only on an explicit dispose and only when it exists; base.Dispose
        // runs in every case.
        if (disposing && components != null) {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    /// <summary>
    /// Initialize designer items.</summary>
    private void InitializeComponent() {
        this.tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
        this.tableLayoutPanelLineType = new System.Windows.Forms.TableLayoutPanel();
        this.radioButtonLineNoLine = new SplRadioBox();
        this.radioButtonLineSolid = new SplRadioBox();
        this.radioButtonLineAuto = new SplRadioBox();
        this.tableLayoutPanelSolid = new System.Windows.Forms.TableLayoutPanel();
        this.labelEndArrowheadSize = new System.Windows.Forms.Label();
        this.trackBarSolidTransparency = new System.Windows.Forms.TrackBar();
        this.labelSolidTransparency = new System.Windows.Forms.Label();
        this.labelSolidColor = new System.Windows.Forms.Label();
        this.lineLabelSolidOptions = new LabelSeparatorControl();
        this.colorPickerSolid = new ColorPicker();
        this.labelSolidWeight = new System.Windows.Forms.Label();
        this.numericUpDownSolidWeight = new System.Windows.Forms.NumericUpDown();
        this.dashStylePicker = new DashStylePicker();
        this.labelDashStyle = new System.Windows.Forms.Label();
        this.labelBeginArrowheadArrowType = new System.Windows.Forms.Label();
        this.labelBeginArrowheadSize = new System.Windows.Forms.Label();
        this.labelEndArrowheadType = new System.Windows.Forms.Label();
        this.beginArrowheadStylePicker = new ArrowheadStylePickerDropDown();
        this.endArrowheadStylePicker = new ArrowheadStylePickerDropDown();
        this.beginArrowheadSizePicker = new ArrowheadSizePickerDropDown();
        this.endArrowheadSizePicker = new ArrowheadSizePickerDropDown();
        this.tableLayoutPanelMain.SuspendLayout();
        this.tableLayoutPanelLineType.SuspendLayout();
        this.tableLayoutPanelSolid.SuspendLayout();
        ((System.ComponentModel.ISupportInitialize)(this.trackBarSolidTransparency)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.numericUpDownSolidWeight)).BeginInit();
        this.SuspendLayout();
        // 
        // tableLayoutPanelMain
        // 
        this.tableLayoutPanelMain.ColumnCount = 2;
        this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
        this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelLineType, 0, 0);
        this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelSolid, 1, 0);
        this.tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Fill;
        this.tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
        this.tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0);
        this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
        this.tableLayoutPanelMain.Padding = new System.Windows.Forms.Padding(8, 5, 8, 8);
        this.tableLayoutPanelMain.RowCount = 1;
        this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelMain.Size = new System.Drawing.Size(480, 480);
        this.tableLayoutPanelMain.TabIndex = 0;
        // 
        // tableLayoutPanelLineType
        // 
        this.tableLayoutPanelLineType.AutoSize = true;
        this.tableLayoutPanelLineType.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
        this.tableLayoutPanelLineType.ColumnCount = 1;
        this.tableLayoutPanelLineType.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.tableLayoutPanelLineType.Controls.Add(this.radioButtonLineNoLine, 0, 0);
        this.tableLayoutPanelLineType.Controls.Add(this.radioButtonLineSolid, 0, 1);
        this.tableLayoutPanelLineType.Controls.Add(this.radioButtonLineAuto, 0, 2);
        this.tableLayoutPanelLineType.Location = new System.Drawing.Point(11, 8);
        this.tableLayoutPanelLineType.Name = "tableLayoutPanelLineType";
        this.tableLayoutPanelLineType.RowCount = 3;
        this.tableLayoutPanelLineType.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelLineType.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelLineType.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelLineType.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
        this.tableLayoutPanelLineType.Size = new System.Drawing.Size(78, 69);
        this.tableLayoutPanelLineType.TabIndex = 0;
        // 
        // radioButtonLineNoLine
        // 
        this.radioButtonLineNoLine.AutoSize = true;
        this.radioButtonLineNoLine.Location = new System.Drawing.Point(3, 3);
        this.radioButtonLineNoLine.Name = "radioButtonLineNoLine";
        this.radioButtonLineNoLine.Size = new System.Drawing.Size(51, 17);
        this.radioButtonLineNoLine.TabIndex = 0;
        this.radioButtonLineNoLine.TabStop = true;
        this.radioButtonLineNoLine.Text = "&None";
        this.radioButtonLineNoLine.UseVisualStyleBackColor = true;
        this.radioButtonLineNoLine.CheckedChanged += new System.EventHandler(this.radioButtonLineSolid_CheckedChanged);
        // 
        // radioButtonLineSolid
        // 
        this.radioButtonLineSolid.AutoSize = true;
        this.radioButtonLineSolid.Location = new System.Drawing.Point(3, 26);
        this.radioButtonLineSolid.Name = "radioButtonLineSolid";
        this.radioButtonLineSolid.Size = new System.Drawing.Size(48, 17);
        this.radioButtonLineSolid.TabIndex = 1;
        this.radioButtonLineSolid.TabStop = true;
        this.radioButtonLineSolid.Text = "&Solid";
        this.radioButtonLineSolid.UseVisualStyleBackColor = true;
        this.radioButtonLineSolid.CheckedChanged += new System.EventHandler(this.radioButtonLineSolid_CheckedChanged);
        // 
        // radioButtonLineAuto
        // 
        this.radioButtonLineAuto.AutoSize = true;
        this.radioButtonLineAuto.Location = new System.Drawing.Point(3, 49);
        this.radioButtonLineAuto.Name = "radioButtonLineAuto";
        this.radioButtonLineAuto.Size = new System.Drawing.Size(72, 17);
        this.radioButtonLineAuto.TabIndex = 2;
        this.radioButtonLineAuto.TabStop = true;
        this.radioButtonLineAuto.Text = "A&utomatic";
        this.radioButtonLineAuto.UseVisualStyleBackColor = true;
        this.radioButtonLineAuto.CheckedChanged += new System.EventHandler(this.radioButtonLineSolid_CheckedChanged);
        // 
        // tableLayoutPanelSolid
        // 
        this.tableLayoutPanelSolid.ColumnCount = 4;
        this.tableLayoutPanelSolid.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.tableLayoutPanelSolid.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 8F));
        this.tableLayoutPanelSolid.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.tableLayoutPanelSolid.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
        this.tableLayoutPanelSolid.Controls.Add(this.labelEndArrowheadSize, 0, 15);
        this.tableLayoutPanelSolid.Controls.Add(this.trackBarSolidTransparency, 2, 4);
        this.tableLayoutPanelSolid.Controls.Add(this.labelSolidTransparency, 0, 4);
        this.tableLayoutPanelSolid.Controls.Add(this.labelSolidColor, 0, 2);
        this.tableLayoutPanelSolid.Controls.Add(this.lineLabelSolidOptions, 0, 0);
        this.tableLayoutPanelSolid.Controls.Add(this.colorPickerSolid, 2, 2);
        this.tableLayoutPanelSolid.Controls.Add(this.labelSolidWeight, 0, 7);
        this.tableLayoutPanelSolid.Controls.Add(this.numericUpDownSolidWeight, 2, 7);
        this.tableLayoutPanelSolid.Controls.Add(this.dashStylePicker, 2, 5);
        this.tableLayoutPanelSolid.Controls.Add(this.labelDashStyle, 0, 5);
        this.tableLayoutPanelSolid.Controls.Add(this.labelBeginArrowheadArrowType, 0, 9);
        this.tableLayoutPanelSolid.Controls.Add(this.labelBeginArrowheadSize, 0, 11);
        this.tableLayoutPanelSolid.Controls.Add(this.labelEndArrowheadType, 0, 13);
        this.tableLayoutPanelSolid.Controls.Add(this.beginArrowheadStylePicker, 2, 9);
        this.tableLayoutPanelSolid.Controls.Add(this.endArrowheadStylePicker, 2, 13);
        this.tableLayoutPanelSolid.Controls.Add(this.beginArrowheadSizePicker, 2, 11);
        this.tableLayoutPanelSolid.Controls.Add(this.endArrowheadSizePicker, 2, 15);
        this.tableLayoutPanelSolid.Dock = System.Windows.Forms.DockStyle.Fill;
        this.tableLayoutPanelSolid.Location = new System.Drawing.Point(95, 8);
        this.tableLayoutPanelSolid.Name = "tableLayoutPanelSolid";
        this.tableLayoutPanelSolid.RowCount = 17;
        this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
        this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
        this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
        this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
        this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
        this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
        this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
        this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
        this.tableLayoutPanelSolid.Size = new System.Drawing.Size(374, 461);
        this.tableLayoutPanelSolid.TabIndex = 1;
        // 
        // labelEndArrowheadSize
        // 
        this.labelEndArrowheadSize.Anchor = System.Windows.Forms.AnchorStyles.Left;
        this.labelEndArrowheadSize.AutoSize = true;
        this.labelEndArrowheadSize.Location = new System.Drawing.Point(3, 297);
        this.labelEndArrowheadSize.Name = "labelEndArrowheadSize";
        this.labelEndArrowheadSize.Size = new System.Drawing.Size(80, 13);
        this.labelEndArrowheadSize.TabIndex = 15;
        this.labelEndArrowheadSize.Text = "End Arrow si&ze:";
        // 
        // trackBarSolidTransparency
        // 
        this.trackBarSolidTransparency.Location = new System.Drawing.Point(107, 66);
        this.trackBarSolidTransparency.Maximum = 100;
        this.trackBarSolidTransparency.Name = "trackBarSolidTransparency";
        this.trackBarSolidTransparency.Size = new System.Drawing.Size(160, 45);
        this.trackBarSolidTransparency.TabIndex = 4;
        this.trackBarSolidTransparency.TickFrequency = 10;
        this.trackBarSolidTransparency.ValueChanged += new System.EventHandler(this.trackBarSolidTransparency_ValueChanged);
        // 
        // labelSolidTransparency
        // 
        this.labelSolidTransparency.AutoSize = true;
        this.labelSolidTransparency.Location = new System.Drawing.Point(3, 71);
        this.labelSolidTransparency.Margin = new System.Windows.Forms.Padding(3, 8, 0, 0);
        this.labelSolidTransparency.Name = "labelSolidTransparency";
        this.labelSolidTransparency.Size = new System.Drawing.Size(75, 13);
        this.labelSolidTransparency.TabIndex = 3;
        this.labelSolidTransparency.Text = "&Transparency:";
        // 
        // labelSolidColor
        // 
        this.labelSolidColor.Anchor = System.Windows.Forms.AnchorStyles.Left;
        this.labelSolidColor.AutoSize = true;
        this.labelSolidColor.Location = new System.Drawing.Point(3, 33);
        this.labelSolidColor.Name = "labelSolidColor";
        this.labelSolidColor.Size = new System.Drawing.Size(34, 13);
        this.labelSolidColor.TabIndex = 1;
        this.labelSolidColor.Text = "&Color:";
        // 
        // lineLabelSolidOptions
        // 
        this.tableLayoutPanelSolid.SetColumnSpan(this.lineLabelSolidOptions, 4);
        this.lineLabelSolidOptions.Dock = System.Windows.Forms.DockStyle.Top;
        this.lineLabelSolidOptions.Location = new System.Drawing.Point(3, 3);
        this.lineLabelSolidOptions.Name = "lineLabelSolidOptions";
        this.lineLabelSolidOptions.Size = new System.Drawing.Size(368, 15);
        this.lineLabelSolidOptions.TabIndex = 0;
        this.lineLabelSolidOptions.Text = "Line options";
        // 
        // colorPickerSolid
        // 
        this.colorPickerSolid.Dock = System.Windows.Forms.DockStyle.Fill;
        this.colorPickerSolid.Location = new System.Drawing.Point(107, 29);
        this.colorPickerSolid.Name = "colorPickerSolid";
        this.colorPickerSolid.Size = new System.Drawing.Size(160, 21);
        this.colorPickerSolid.TabIndex = 2;
        this.colorPickerSolid.Text = "colorPickerSolid";
        this.colorPickerSolid.AddSelectionChangedHandler(new System.EventHandler(this.picker_SelectedIndexChanged));
        // 
        // labelSolidWeight
        // 
        this.labelSolidWeight.Anchor = System.Windows.Forms.AnchorStyles.Left;
        this.labelSolidWeight.AutoSize = true;
        this.labelSolidWeight.Location = new System.Drawing.Point(3, 152);
        this.labelSolidWeight.Name = "labelSolidWeight";
        this.labelSolidWeight.Size = new System.Drawing.Size(44, 13);
        this.labelSolidWeight.TabIndex = 7;
        this.labelSolidWeight.Text = "&Weight:";
        // 
        // numericUpDownSolidWeight
        // 
        this.numericUpDownSolidWeight.DecimalPlaces = 2;
        this.numericUpDownSolidWeight.Increment = new decimal(new int[] {
            25,
            0,
            0,
            131072});
        this.numericUpDownSolidWeight.Location = new System.Drawing.Point(107, 149);
        this.numericUpDownSolidWeight.Maximum = new decimal(new int[] {
            1584,
            0,
            0,
            0});
        this.numericUpDownSolidWeight.Name = "numericUpDownSolidWeight";
        this.numericUpDownSolidWeight.Size = new System.Drawing.Size(60, 20);
        this.numericUpDownSolidWeight.TabIndex = 8;
        // 
        // dashStylePicker
        // 
        this.dashStylePicker.Location = new System.Drawing.Point(107, 117);
        this.dashStylePicker.Name = "dashStylePicker";
        this.dashStylePicker.Size = new System.Drawing.Size(120, 21);
        this.dashStylePicker.TabIndex = 6;
        this.dashStylePicker.Text = "dashStylePicker";
        this.dashStylePicker.AddSelectionChangedHandler(new System.EventHandler(this.picker_SelectedIndexChanged));
        // 
        // labelDashStyle
        // 
        this.labelDashStyle.Anchor = System.Windows.Forms.AnchorStyles.Left;
        this.labelDashStyle.AutoSize = true;
        this.labelDashStyle.Location = new System.Drawing.Point(3, 121);
        this.labelDashStyle.Name = "labelDashStyle";
        this.labelDashStyle.Size = new System.Drawing.Size(59, 13);
        this.labelDashStyle.TabIndex = 5;
        this.labelDashStyle.Text = "&Dash style:";
        // 
        // labelBeginArrowheadArrowType
        // 
        this.labelBeginArrowheadArrowType.Anchor = System.Windows.Forms.AnchorStyles.Left;
        this.labelBeginArrowheadArrowType.AutoSize = true;
        this.labelBeginArrowheadArrowType.Location = new System.Drawing.Point(3, 186);
        this.labelBeginArrowheadArrowType.Name = "labelBeginArrowheadArrowType";
        this.labelBeginArrowheadArrowType.Size = new System.Drawing.Size(90, 13);
        this.labelBeginArrowheadArrowType.TabIndex = 9;
        this.labelBeginArrowheadArrowType.Text = "&Begin Arrow type:";
        // 
        // labelBeginArrowheadSize
        // 
        this.labelBeginArrowheadSize.Anchor = System.Windows.Forms.AnchorStyles.Left;
        this.labelBeginArrowheadSize.AutoSize = true;
        this.labelBeginArrowheadSize.Location = new System.Drawing.Point(3, 223);
        this.labelBeginArrowheadSize.Name = "labelBeginArrowheadSize";
        this.labelBeginArrowheadSize.Size = new System.Drawing.Size(88, 13);
        this.labelBeginArrowheadSize.TabIndex = 11;
        this.labelBeginArrowheadSize.Text = "Begin &Arrow size:";
        // 
        // labelEndArrowheadType
        // 
        this.labelEndArrowheadType.Anchor = System.Windows.Forms.AnchorStyles.Left;
        this.labelEndArrowheadType.AutoSize = true;
        this.labelEndArrowheadType.Location = new System.Drawing.Point(3, 260);
        this.labelEndArrowheadType.Name = "labelEndArrowheadType";
        this.labelEndArrowheadType.Size = new System.Drawing.Size(82, 13);
        this.labelEndArrowheadType.TabIndex = 13;
        this.labelEndArrowheadType.Text = "&End Arrow type:";
        // 
        // beginArrowheadStylePicker
        // 
        this.beginArrowheadStylePicker.Location = new System.Drawing.Point(107, 180);
        this.beginArrowheadStylePicker.Name = "beginArrowheadStylePicker";
        this.beginArrowheadStylePicker.Size = new System.Drawing.Size(60, 26);
        this.beginArrowheadStylePicker.TabIndex = 10;
        this.beginArrowheadStylePicker.Text = "arrowheadStylePickerDropDown1";
        this.beginArrowheadStylePicker.AddSelectionChangedHandler(new System.EventHandler(this.picker_SelectedIndexChanged));
        // 
        // endArrowheadStylePicker
        // 
        this.endArrowheadStylePicker.Location = new System.Drawing.Point(107, 254);
        this.endArrowheadStylePicker.Name = "endArrowheadStylePicker";
        this.endArrowheadStylePicker.Size = new System.Drawing.Size(60, 26);
        this.endArrowheadStylePicker.TabIndex = 14;
        this.endArrowheadStylePicker.Text = "arrowheadStylePickerDropDown1";
        this.endArrowheadStylePicker.AddSelectionChangedHandler(new System.EventHandler(this.picker_SelectedIndexChanged));
        // 
        // beginArrowheadSizePicker
        // 
        this.beginArrowheadSizePicker.Location = new System.Drawing.Point(107, 217);
        this.beginArrowheadSizePicker.Name = "beginArrowheadSizePicker";
        this.beginArrowheadSizePicker.Size = new System.Drawing.Size(60, 26);
        this.beginArrowheadSizePicker.TabIndex = 12;
        this.beginArrowheadSizePicker.Text = "arrowheadSizePickerDropDown1";
        this.beginArrowheadSizePicker.AddSelectionChangedHandler(new System.EventHandler(this.picker_SelectedIndexChanged));
        // 
        // endArrowheadSizePicker
        // 
        this.endArrowheadSizePicker.Location = new System.Drawing.Point(107, 291);
        this.endArrowheadSizePicker.Name = "endArrowheadSizePicker";
        this.endArrowheadSizePicker.Size = new System.Drawing.Size(60, 26);
        this.endArrowheadSizePicker.TabIndex = 16;
        this.endArrowheadSizePicker.Text = "arrowheadSizePickerDropDown1";
        this.endArrowheadSizePicker.AddSelectionChangedHandler(new System.EventHandler(this.picker_SelectedIndexChanged));
        // 
        // PanelLine
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.Controls.Add(this.tableLayoutPanelMain);
        this.Name = "PanelLine";
        this.Size = new System.Drawing.Size(480, 480);
        this.tableLayoutPanelMain.ResumeLayout(false);
        this.tableLayoutPanelMain.PerformLayout();
        this.tableLayoutPanelLineType.ResumeLayout(false);
        this.tableLayoutPanelLineType.PerformLayout();
        this.tableLayoutPanelSolid.ResumeLayout(false);
        this.tableLayoutPanelSolid.PerformLayout();
        ((System.ComponentModel.ISupportInitialize)(this.trackBarSolidTransparency)).EndInit();
        ((System.ComponentModel.ISupportInitialize)(this.numericUpDownSolidWeight)).EndInit();
        this.ResumeLayout(false);
    }
}

/// <summary>
/// Shows and edits one chart sheet's zoom, hidden state, protection and tab color inside an options
/// dialog. SetChartSheet stores the sheet and reloads. RefreshControls copies the sheet's window
/// info, visibility, protection and tab color into the controls. The Workbook, WindowInfo and
/// IsProtected properties read through the stored sheet on every call, so a sheet must be set
/// before refreshing or applying. Control events go to the base OnControlChanged, and ApplyChange
/// picks a branch by the sender control. It writes zoom settings straight to the window info and
/// sends visibility, protection and tab color changes as commands through ExecuteCommand.
/// </summary>
internal class ChartSheetPanel : OptionsPanel {
    private SpreadsheetGear.IChartSheet chartSheet;
    /// <summary>
    /// Wraps numericUpDownZoom as a percent input limited to 10–400; every zoom that ApplyChange
    /// writes comes from its GetValue.
    /// </summary>
    private NumericInputHelper zoomInput;
    private System.ComponentModel.IContainer components;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanelMain;
    private OptionCheckBox checkBoxProtectContents;
    private OptionCheckBox checkBoxHidden;
    private LabelSeparatorControl lineLabelProtection;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanelProtection;
    private LabelSeparatorControl lineLabelTabOptions;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanelTabColor;
    private System.Windows.Forms.Label labelTabColor;
    private ThemeColorPickerDropDown colorPickerDropDownTabs;
    private LabelSeparatorControl lineLabelWindowOptions;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanelWindowOptions;
    private System.Windows.Forms.NumericUpDown numericUpDownZoom;
    private OptionRadioButton radioButtonZoomCustom;
    private OptionRadioButton radioButtonZoom50;
    private OptionRadioButton radioButtonZoom75;
    private OptionRadioButton radioButtonZoom100;
    private OptionRadioButton radioButtonZoom200;
    private System.Windows.Forms.Label labelZoom;
    private OptionRadioButton radioButtonZoomToFit;

    public ChartSheetPanel() : this((OptionsDialog)null) {
    }

    internal ChartSheetPanel(OptionsDialog owner) : base(owner) {
        InitializeComponent();
        this.OnComponentsInitialized();
        // Must run after InitializeComponent because numericUpDownZoom has to exist; the 10 and
        // 400 limits match the Minimum and Maximum set on the control in InitializeComponent.
        zoomInput = CreateNumericInput(this.numericUpDownZoom, NumericFormat.Percent, 10.0, 400.0);
    }

    internal override void UpdateEnabledState() {
        base.UpdateEnabledState();
        if (this.Enabled) {
            // The hide box is disabled whenever the workbook structure is protected; the other
            // controls keep the state set by the base method.
            checkBoxHidden.Enabled = !Workbook.ProtectStructure;
        }
    }

    internal void SetChartSheet(SpreadsheetGear.IChartSheet sheet) {
        chartSheet = sheet;
        base.Reload();
    }

    internal override void RefreshControls() {
        checkBoxHidden.Checked = chartSheet.Visible == SpreadsheetGear.SheetVisibility.Hidden;
        checkBoxProtectContents.Checked = IsProtected;
        // The picker is bound to the workbook on each refresh and offers no empty-color choice.
        colorPickerDropDownTabs.SetWorkbook((WorkbookImpl)(object)Workbook, false);
        colorPickerDropDownTabs.SetAllowNoColor(false);
        colorPickerDropDownTabs.SetColor(((TabImpl)(object)chartSheet.Tab).GetColor());
        // In zoom-to-fit mode the stored zoom still goes into the number box, so unchecking
        // zoom-to-fit later writes that value back.
        if (WindowInfo.ZoomToFit) {
            radioButtonZoomToFit.Checked = true;
            zoomInput.SetText(WindowInfo.Zoom.ToString());
        } else {
            // A zoom equal to a preset selects that button; any other value, e.g. 150, selects
            // Custom and puts "150" in the number box.
            switch (WindowInfo.Zoom) {
            case 200:
                this.radioButtonZoom200.Checked = true;
                break;
            case 100:
                radioButtonZoom100.Checked = true;
                break;
            case 75:
                radioButtonZoom75.Checked = true;
                break;
            case 50:
                radioButtonZoom50.Checked = true;
                break;
            default:
                radioButtonZoomCustom.Checked = true;
                zoomInput.SetText(WindowInfo.Zoom.ToString());
                break;
            }
        }

        ((InputValidator)zoomInput).UpdateState();
    }

    internal override void ApplyChange(object sender) {
        // Unchecking zoom-to-fit turns it off and writes the zoom currently in numericUpDownZoom.
        // Later zoom changes are written when numericUpDownZoom reports a value.
        if (sender == radioButtonZoomToFit) {
            if (radioButtonZoomToFit.Checked) {
                WindowInfo.ZoomToFit = true;
            } else {
                WindowInfo.ZoomToFit = false;
                WindowInfo.Zoom = zoomInput.GetValue();
            }
            return;
        }

        if (sender == this.numericUpDownZoom) {
            WindowInfo.Zoom = zoomInput.GetValue();
            return;
        }

        if (sender == checkBoxHidden) {
            SpreadsheetGear.SheetVisibility visibility = checkBoxHidden.Checked ? SpreadsheetGear.SheetVisibility.Hidden : SpreadsheetGear.SheetVisibility.Visible;
            ChartSheetCommands.SetVisibilityCommand command = new ChartSheetCommands.SetVisibilityCommand(chartSheet, visibility);
            // When the command fails, the box is set back from the sheet's actual visibility so it
            // never shows a state the sheet doesn't have.
            if (!base.ExecuteCommand((SpreadsheetGear.Commands.Command)command)) {
                checkBoxHidden.Checked = chartSheet.Visible == SpreadsheetGear.SheetVisibility.Hidden;
            }
            return;
        }

        if (sender == checkBoxProtectContents) {
            // Nothing happens when the box already matches the sheet, so the reset at the end of
            // this branch issues no further command.
            if (IsProtected != checkBoxProtectContents.Checked) {
                ChartSheetCommands.ProtectCommand protectCommand = null;
                if (checkBoxProtectContents.Checked) {
                    // Protecting asks for a password and options first. If the dialog gives no
                    // result or returns false, no command runs and the box is reset below.
                    ActivationState state = ActivationState.Create(chartSheet, (string)null, false, false, false, true);
                    string password;
                    SheetProtectionOptions options;
                    RENNOTIA.Windows.Forms.SheetProtectionDialog dialog = base.GetDialogService().CreateDialog(this, typeof(RENNOTIA.Windows.Forms.SheetProtectionDialog), state) as RENNOTIA.Windows.Forms.SheetProtectionDialog;
                    if (dialog != null && dialog.GetChartSheetInfo(out password, out options)) {
                        protectCommand = new ChartSheetCommands.ProtectCommand(chartSheet);
                        protectCommand.SetProtection(password, options, this);
                    }
                } else {
                    // Unprotecting needs no dialog: protection is cleared with a null password and
                    // no options.
                    protectCommand = new ChartSheetCommands.ProtectCommand(chartSheet);
                    protectCommand.SetProtection((string)null, SheetProtectionOptions.None, this);
                }
                if (protectCommand != null) {
                    base.ExecuteCommand((SpreadsheetGear.Commands.Command)protectCommand);
                }
                // Resyncing from the sheet covers a cancelled dialog and a failed command alike.
                checkBoxProtectContents.Checked = IsProtected;
            }
            return;
        }

        if (sender == colorPickerDropDownTabs) {
            // No command runs unless the picker has a selection.
            if (((PickerDropDown<ColorValue>)colorPickerDropDownTabs).HasSelection()) {
                ChartSheetCommands.SetTabColorCommand tabColorCommand = new ChartSheetCommands.SetTabColorCommand(chartSheet, colorPickerDropDownTabs.GetColor());
                base.ExecuteCommand((SpreadsheetGear.Commands.Command)tabColorCommand);
            }
            return;
        }
    }

    internal override string StatusText {
        get {
            return "Select chart sheet options";
        }
    }

    /// <summary>
    /// A checked preset button only copies its percent into numericUpDownZoom, and Custom only
    /// focuses it; neither reaches OnControlChanged, so the zoom is written from zoomInput.
    /// Unchecked buttons, zoom-to-fit and both check boxes fall through to OnControlChanged.
    /// </summary>
    private void OnOptionCheckedChanged(object sender, System.EventArgs e) {
        if (sender == this.radioButtonZoom200 && this.radioButtonZoom200.Checked) {
            this.numericUpDownZoom.Value = new decimal(200);
            return;
        }

        if (sender == radioButtonZoom100 && radioButtonZoom100.Checked) {
            this.numericUpDownZoom.Value = new decimal(100);
            return;
        }

        if (sender == radioButtonZoom75 && radioButtonZoom75.Checked) {
            this.numericUpDownZoom.Value = new decimal(75);
            return;
        }

        if (sender == radioButtonZoom50 && radioButtonZoom50.Checked) {
            this.numericUpDownZoom.Value = new decimal(50);
            return;
        }

        if (sender == radioButtonZoomCustom && radioButtonZoomCustom.Checked) {
            this.numericUpDownZoom.Focus();
            return;
        }

        base.OnControlChanged(sender);
    }

    private void OnTabColorChanged(object sender, System.EventArgs e) {
        base.OnControlChanged(sender);
    }

    /// <summary>
    /// Either contents or drawing-object protection counts, so the protect box shows checked when
    /// only one of them is on.
    /// </summary>
    private bool IsProtected {
        get {
            return chartSheet.ProtectContents || chartSheet.ProtectDrawingObjects;
        }
    }

    private SpreadsheetGear.IWorkbook Workbook {
        get {
            return chartSheet.Workbook;
        }
    }

    private SpreadsheetGear.IChartSheetWindowInfo WindowInfo {
        get {
            return chartSheet.WindowInfo;
        }
    }

    protected override void OnComponentsInitialized() {
    }

    protected override void Dispose(bool disposing) {
        if (disposing && components != null) {
            components.Dispose();
        }

        base.Dispose(disposing);
    }

    /// <summary>
    /// Lays out three sections in tableLayoutPanelMain: zoom buttons stacked in column 1 with the
    /// number box beside Custom, protection, and tab color. Radio buttons and check boxes share
    /// OnOptionCheckedChanged; the picker reports through OnTabColorChanged.
    /// </summary>
    private void InitializeComponent() {
        tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
        tableLayoutPanelWindowOptions = new System.Windows.Forms.TableLayoutPanel();
        this.numericUpDownZoom = new System.Windows.Forms.NumericUpDown();
        radioButtonZoomCustom = new OptionRadioButton();
        radioButtonZoom50 = new OptionRadioButton();
        radioButtonZoom75 = new OptionRadioButton();
        radioButtonZoom100 = new OptionRadioButton();
        this.radioButtonZoom200 = new OptionRadioButton();
        labelZoom = new System.Windows.Forms.Label();
        lineLabelWindowOptions = new LabelSeparatorControl();
        lineLabelProtection = new LabelSeparatorControl();
        this.tableLayoutPanelProtection = new System.Windows.Forms.TableLayoutPanel();
        checkBoxHidden = new OptionCheckBox();
        checkBoxProtectContents = new OptionCheckBox();
        lineLabelTabOptions = new LabelSeparatorControl();
        tableLayoutPanelTabColor = new System.Windows.Forms.TableLayoutPanel();
        labelTabColor = new System.Windows.Forms.Label();
        colorPickerDropDownTabs = new ThemeColorPickerDropDown();
        radioButtonZoomToFit = new OptionRadioButton();
        tableLayoutPanelMain.SuspendLayout();
        tableLayoutPanelWindowOptions.SuspendLayout();
        ((System.ComponentModel.ISupportInitialize)this.numericUpDownZoom).BeginInit();
        this.tableLayoutPanelProtection.SuspendLayout();
        tableLayoutPanelTabColor.SuspendLayout();
        this.SuspendLayout();
        tableLayoutPanelMain.ColumnCount = 1;
        tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100f));
        tableLayoutPanelMain.Controls.Add(tableLayoutPanelWindowOptions, 0, 1);
        tableLayoutPanelMain.Controls.Add(lineLabelWindowOptions, 0, 0);
        tableLayoutPanelMain.Controls.Add(lineLabelProtection, 0, 3);
        tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelProtection, 0, 4);
        tableLayoutPanelMain.Controls.Add(lineLabelTabOptions, 0, 6);
        tableLayoutPanelMain.Controls.Add(tableLayoutPanelTabColor, 0, 7);
        tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Fill;
        tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
        tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0);
        tableLayoutPanelMain.Name = "tableLayoutPanelMain";
        tableLayoutPanelMain.Padding = new System.Windows.Forms.Padding(8, 5, 8, 8);
        tableLayoutPanelMain.RowCount = 8;
        tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10f));
        tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10f));
        tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20f));
        tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20f));
        tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20f));
        tableLayoutPanelMain.Size = new System.Drawing.Size(480, 480);
        tableLayoutPanelMain.TabIndex = 0;
        tableLayoutPanelWindowOptions.AutoSize = true;
        tableLayoutPanelWindowOptions.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
        tableLayoutPanelWindowOptions.ColumnCount = 3;
        tableLayoutPanelWindowOptions.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        tableLayoutPanelWindowOptions.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        tableLayoutPanelWindowOptions.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        tableLayoutPanelWindowOptions.Controls.Add(radioButtonZoomToFit, 1, 4);
        tableLayoutPanelWindowOptions.Controls.Add(this.numericUpDownZoom, 2, 5);
        tableLayoutPanelWindowOptions.Controls.Add(radioButtonZoomCustom, 1, 5);
        tableLayoutPanelWindowOptions.Controls.Add(radioButtonZoom50, 1, 3);
        tableLayoutPanelWindowOptions.Controls.Add(radioButtonZoom75, 1, 2);
        tableLayoutPanelWindowOptions.Controls.Add(radioButtonZoom100, 1, 1);
        tableLayoutPanelWindowOptions.Controls.Add(this.radioButtonZoom200, 1, 0);
        tableLayoutPanelWindowOptions.Controls.Add(labelZoom, 0, 0);
        tableLayoutPanelWindowOptions.Location = new System.Drawing.Point(11, 29);
        tableLayoutPanelWindowOptions.Name = "tableLayoutPanelWindowOptions";
        tableLayoutPanelWindowOptions.RowCount = 6;
        tableLayoutPanelWindowOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
        tableLayoutPanelWindowOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
        tableLayoutPanelWindowOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
        tableLayoutPanelWindowOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
        tableLayoutPanelWindowOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
        tableLayoutPanelWindowOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
        tableLayoutPanelWindowOptions.Size = new System.Drawing.Size(168, 141);
        tableLayoutPanelWindowOptions.TabIndex = 1;
        this.numericUpDownZoom.Increment = new decimal(new int[] { 5, 0, 0, 0 });
        this.numericUpDownZoom.Location = new System.Drawing.Point(115, 118);
        this.numericUpDownZoom.Maximum = new decimal(new int[] { 400, 0, 0, 0 });
        this.numericUpDownZoom.Minimum = new decimal(new int[] { 10, 0, 0, 0 });
        this.numericUpDownZoom.Name = "numericUpDownZoom";
        this.numericUpDownZoom.Size = new System.Drawing.Size(50, 20);
        this.numericUpDownZoom.TabIndex = 7;
        this.numericUpDownZoom.Value = new decimal(new int[] { 10, 0, 0, 0 });
        radioButtonZoomCustom.AutoSize = true;
        radioButtonZoomCustom.Location = new System.Drawing.Point(46, 118);
        radioButtonZoomCustom.Name = "radioButtonZoomCustom";
        radioButtonZoomCustom.Size = new System.Drawing.Size(63, 17);
        radioButtonZoomCustom.TabIndex = 6;
        radioButtonZoomCustom.TabStop = true;
        radioButtonZoomCustom.Text = "C&ustom:";
        radioButtonZoomCustom.UseVisualStyleBackColor = true;
        radioButtonZoomCustom.CheckedChanged += new System.EventHandler(OnOptionCheckedChanged);
        radioButtonZoom50.AutoSize = true;
        radioButtonZoom50.Location = new System.Drawing.Point(46, 72);
        radioButtonZoom50.Name = "radioButtonZoom50";
        radioButtonZoom50.Size = new System.Drawing.Size(45, 17);
        radioButtonZoom50.TabIndex = 4;
        radioButtonZoom50.TabStop = true;
        radioButtonZoom50.Text = "&50%";
        radioButtonZoom50.UseVisualStyleBackColor = true;
        radioButtonZoom50.CheckedChanged += new System.EventHandler(OnOptionCheckedChanged);
        radioButtonZoom75.AutoSize = true;
        radioButtonZoom75.Location = new System.Drawing.Point(46, 49);
        radioButtonZoom75.Name = "radioButtonZoom75";
        radioButtonZoom75.Size = new System.Drawing.Size(45, 17);
        radioButtonZoom75.TabIndex = 3;
        radioButtonZoom75.TabStop = true;
        radioButtonZoom75.Text = "&75%";
        radioButtonZoom75.UseVisualStyleBackColor = true;
        radioButtonZoom75.CheckedChanged += new System.EventHandler(OnOptionCheckedChanged);
        radioButtonZoom100.AutoSize = true;
        radioButtonZoom100.Location = new System.Drawing.Point(46, 26);
        radioButtonZoom100.Name = "radioButtonZoom100";
        radioButtonZoom100.Size = new System.Drawing.Size(51, 17);
        radioButtonZoom100.TabIndex = 2;
        radioButtonZoom100.TabStop = true;
        radioButtonZoom100.Text = "&100%";
        radioButtonZoom100.UseVisualStyleBackColor = true;
        radioButtonZoom100.CheckedChanged += new System.EventHandler(OnOptionCheckedChanged);
        this.radioButtonZoom200.AutoSize = true;
        this.radioButtonZoom200.Location = new System.Drawing.Point(46, 3);
        this.radioButtonZoom200.Name = "radioButtonZoom200";
        this.radioButtonZoom200.Size = new System.Drawing.Size(51, 17);
        this.radioButtonZoom200.TabIndex = 1;
        this.radioButtonZoom200.TabStop = true;
        this.radioButtonZoom200.Text = "20&0%";
        this.radioButtonZoom200.UseVisualStyleBackColor = true;
        this.radioButtonZoom200.CheckedChanged += new System.EventHandler(OnOptionCheckedChanged);
        labelZoom.Anchor = System.Windows.Forms.AnchorStyles.Left;
        labelZoom.AutoSize = true;
        labelZoom.Location = new System.Drawing.Point(3, 5);
        labelZoom.Name = "labelZoom";
        labelZoom.Size = new System.Drawing.Size(37, 13);
        labelZoom.TabIndex = 0;
        labelZoom.Text = "&Zoom:";
        lineLabelWindowOptions.Dock = System.Windows.Forms.DockStyle.Top;
        lineLabelWindowOptions.Location = new System.Drawing.Point(11, 8);
        lineLabelWindowOptions.Name = "lineLabelWindowOptions";
        lineLabelWindowOptions.Size = new System.Drawing.Size(458, 15);
        lineLabelWindowOptions.TabIndex = 0;
        lineLabelWindowOptions.TabStop = false;
        lineLabelWindowOptions.Text = "Window options";
        lineLabelProtection.Dock = System.Windows.Forms.DockStyle.Top;
        lineLabelProtection.Location = new System.Drawing.Point(11, 186);
        lineLabelProtection.Name = "lineLabelProtection";
        lineLabelProtection.Size = new System.Drawing.Size(458, 15);
        lineLabelProtection.TabIndex = 2;
        lineLabelProtection.TabStop = false;
        lineLabelProtection.Text = "Protection";
        this.tableLayoutPanelProtection.AutoSize = true;
        this.tableLayoutPanelProtection.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
        this.tableLayoutPanelProtection.ColumnCount = 2;
        this.tableLayoutPanelProtection.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.tableLayoutPanelProtection.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.tableLayoutPanelProtection.Controls.Add(checkBoxHidden, 0, 0);
        this.tableLayoutPanelProtection.Controls.Add(checkBoxProtectContents, 0, 0);
        this.tableLayoutPanelProtection.Location = new System.Drawing.Point(11, 207);
        this.tableLayoutPanelProtection.Name = "tableLayoutPanelProtection";
        this.tableLayoutPanelProtection.RowCount = 1;
        this.tableLayoutPanelProtection.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelProtection.Size = new System.Drawing.Size(232, 23);
        this.tableLayoutPanelProtection.TabIndex = 3;
        checkBoxHidden.AutoSize = true;
        checkBoxHidden.Location = new System.Drawing.Point(125, 3);
        checkBoxHidden.Name = "checkBoxHidden";
        checkBoxHidden.Size = new System.Drawing.Size(104, 17);
        checkBoxHidden.TabIndex = 1;
        checkBoxHidden.Text = "H&ide chart sheet";
        checkBoxHidden.UseVisualStyleBackColor = true;
        checkBoxHidden.CheckedChanged += new System.EventHandler(OnOptionCheckedChanged);
        checkBoxProtectContents.AutoSize = true;
        checkBoxProtectContents.Location = new System.Drawing.Point(3, 3);
        checkBoxProtectContents.Name = "checkBoxProtectContents";
        checkBoxProtectContents.Size = new System.Drawing.Size(116, 17);
        checkBoxProtectContents.TabIndex = 0;
        checkBoxProtectContents.Text = "Pro&tect chart sheet";
        checkBoxProtectContents.UseVisualStyleBackColor = true;
        checkBoxProtectContents.CheckedChanged += new System.EventHandler(OnOptionCheckedChanged);
        lineLabelTabOptions.Dock = System.Windows.Forms.DockStyle.Top;
        lineLabelTabOptions.Location = new System.Drawing.Point(11, 246);
        lineLabelTabOptions.Name = "lineLabelTabOptions";
        lineLabelTabOptions.Size = new System.Drawing.Size(458, 15);
        lineLabelTabOptions.TabIndex = 4;
        lineLabelTabOptions.TabStop = false;
        lineLabelTabOptions.Text = "Tab options";
        tableLayoutPanelTabColor.AutoSize = true;
        tableLayoutPanelTabColor.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
        tableLayoutPanelTabColor.ColumnCount = 2;
        tableLayoutPanelTabColor.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        tableLayoutPanelTabColor.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        tableLayoutPanelTabColor.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20f));
        tableLayoutPanelTabColor.Controls.Add(labelTabColor, 0, 0);
        tableLayoutPanelTabColor.Controls.Add(colorPickerDropDownTabs, 1, 0);
        tableLayoutPanelTabColor.Location = new System.Drawing.Point(11, 267);
        tableLayoutPanelTabColor.Name = "tableLayoutPanelTabColor";
        tableLayoutPanelTabColor.RowCount = 1;
        tableLayoutPanelTabColor.RowStyles.Add(new System.Windows.Forms.RowStyle());
        tableLayoutPanelTabColor.Size = new System.Drawing.Size(222, 27);
        tableLayoutPanelTabColor.TabIndex = 5;
        labelTabColor.Anchor = System.Windows.Forms.AnchorStyles.Left;
        labelTabColor.AutoSize = true;
        labelTabColor.Location = new System.Drawing.Point(3, 7);
        labelTabColor.Name = "labelTabColor";
        labelTabColor.Size = new System.Drawing.Size(55, 13);
        labelTabColor.TabIndex = 0;
        labelTabColor.Text = "T&ab color:";
        colorPickerDropDownTabs.Location = new System.Drawing.Point(64, 3);
        colorPickerDropDownTabs.Name = "colorPickerDropDownTabs";
        colorPickerDropDownTabs.Size = new System.Drawing.Size(155, 21);
        colorPickerDropDownTabs.TabIndex = 1;
        colorPickerDropDownTabs.Text = "themeColorPickerDropDown1";
        colorPickerDropDownTabs.AddSelectionChanged(new System.EventHandler(OnTabColorChanged));
        radioButtonZoomToFit.AutoSize = true;
        tableLayoutPanelWindowOptions.SetColumnSpan(radioButtonZoomToFit, 2);
        radioButtonZoomToFit.Location = new System.Drawing.Point(46, 95);
        radioButtonZoomToFit.Name = "radioButtonZoomToFit";
        radioButtonZoomToFit.Size = new System.Drawing.Size(75, 17);
        radioButtonZoomToFit.TabIndex = 5;
        radioButtonZoomToFit.TabStop = true;
        radioButtonZoomToFit.Text = "&Zoom to fit";
        radioButtonZoomToFit.UseVisualStyleBackColor = true;
        radioButtonZoomToFit.CheckedChanged += new System.EventHandler(OnOptionCheckedChanged);
        this.AutoScaleDimensions = new System.Drawing.SizeF(6f, 13f);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.Controls.Add(tableLayoutPanelMain);
        this.Name = "PanelChartSheet";
        this.Size = new System.Drawing.Size(480, 480);
        tableLayoutPanelMain.ResumeLayout(false);
        tableLayoutPanelMain.PerformLayout();
        tableLayoutPanelWindowOptions.ResumeLayout(false);
        tableLayoutPanelWindowOptions.PerformLayout();
        ((System.ComponentModel.ISupportInitialize)this.numericUpDownZoom).EndInit();
        this.tableLayoutPanelProtection.ResumeLayout(false);
        this.tableLayoutPanelProtection.PerformLayout();
        tableLayoutPanelTabColor.ResumeLayout(false);
        tableLayoutPanelTabColor.PerformLayout();
        this.ResumeLayout(false);
    }
}

/// <summary>
/// Shows and edits the title of the chart obtained from GetChartContext: its text and whether it
/// takes part in automatic layout. RefreshControls fills the text box and check box only when a
/// chart is selected and has a title. ApplyChange sends the text only when Apply is pressed, while
/// the check box sends a command on each change. Every property re-reads the chart from the
/// context, so the panel keeps no chart of its own.
/// </summary>
internal class ChartTitlePanel : OptionsPanel {
    private System.ComponentModel.IContainer components;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanelMain;
    private System.Windows.Forms.Label labelText;
    private System.Windows.Forms.TextBox textBoxText;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanelButtons;
    private System.Windows.Forms.Button buttonApply;
    private OptionCheckBox checkBoxIncludeInLayout;

    public ChartTitlePanel() : this((OptionsDialog)null) {
    }

    internal ChartTitlePanel(OptionsDialog owner) : base(owner) {
        InitializeComponent();
        this.OnComponentsInitialized();
    }

    internal override void UpdateEnabledState() {
        // The base method isn't called: editability alone decides Enabled, and the layout box also
        // needs a selected chart with a title.
        this.Enabled = CanEdit;
        if (this.Enabled) {
            checkBoxIncludeInLayout.Enabled = HasEditableTitle;
        }
    }

    internal override void RefreshControls() {
        string text = "";
        bool includeInLayout = false;
        // With no selected chart or no title, the controls are cleared to empty text and an
        // unchecked box.
        if (HasEditableTitle) {
            text = TitleModel.GetText();
            includeInLayout = ChartTitle.IncludeInLayout;
        }
        textBoxText.Text = text;
        checkBoxIncludeInLayout.Checked = includeInLayout;
    }

    internal override void ApplyChange(object sender) {
        // The text is sent only on Apply; typing in the multiline box issues no command.
        if (sender == buttonApply) {
            string text = textBoxText.Text;
            ChartCommands.SetTitleTextCommand textCommand = new ChartCommands.SetTitleTextCommand(Chart, text);
            ExecuteCommand((SpreadsheetGear.Commands.Command)textCommand);
            return;
        }

        if (sender == checkBoxIncludeInLayout) {
            bool includeInLayout = checkBoxIncludeInLayout.Checked;
            ChartCommands.SetTitleIncludeInLayoutCommand layoutCommand = new ChartCommands.SetTitleIncludeInLayoutCommand(Chart, includeInLayout);
            ExecuteCommand((SpreadsheetGear.Commands.Command)layoutCommand);
            return;
        }
    }

    internal override string StatusText {
        get {
            return "Select or enter chart title options";
        }
    }

    private SpreadsheetGear.Charts.IChart Chart {
        get {
            return GetChartContext().GetChart();
        }
    }

    private SpreadsheetGear.Charts.IChartTitle ChartTitle {
        get {
            return Chart.ChartTitle;
        }
    }

    private ChartElements.TitleElement TitleModel {
        get {
            // Casts the public title to TitleElement so its text can be read through GetText.
            return (ChartElements.TitleElement)(object)ChartTitle;
        }
    }

    private bool CanEdit {
        get {
            return GetChartContext().CanEdit();
        }
    }

    private bool IsChartAvailable {
        get {
            return GetChartContext().IsChartSelected();
        }
    }

    private bool HasEditableTitle {
        get {
            // IsChartAvailable is checked first, so Chart.HasTitle is read only when a chart is
            // selected.
            return IsChartAvailable && Chart.HasTitle;
        }
    }

    private void OnApplyClick(object sender, System.EventArgs e) {
        OnControlChanged(sender);
    }

    private void OnIncludeInLayoutChanged(object sender, System.EventArgs e) {
        OnControlChanged(sender);
    }

    protected override void Dispose(bool disposing) {
        if (disposing && components != null) {
            components.Dispose();
        }

        base.Dispose(disposing);
    }

    private void InitializeComponent() {
        tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
        checkBoxIncludeInLayout = new OptionCheckBox();
        tableLayoutPanelButtons = new System.Windows.Forms.TableLayoutPanel();
        buttonApply = new System.Windows.Forms.Button();
        labelText = new System.Windows.Forms.Label();
        textBoxText = new System.Windows.Forms.TextBox();
        tableLayoutPanelMain.SuspendLayout();
        tableLayoutPanelButtons.SuspendLayout();
        this.SuspendLayout();
        tableLayoutPanelMain.ColumnCount = 1;
        tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100f));
        tableLayoutPanelMain.Controls.Add(checkBoxIncludeInLayout, 0, 4);
        tableLayoutPanelMain.Controls.Add(tableLayoutPanelButtons, 0, 2);
        tableLayoutPanelMain.Controls.Add(labelText, 0, 0);
        tableLayoutPanelMain.Controls.Add(textBoxText, 0, 1);
        tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Fill;
        tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
        tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0);
        tableLayoutPanelMain.Name = "tableLayoutPanelMain";
        tableLayoutPanelMain.Padding = new System.Windows.Forms.Padding(8);
        tableLayoutPanelMain.RowCount = 5;
        tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5f));
        tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        tableLayoutPanelMain.Size = new System.Drawing.Size(480, 480);
        tableLayoutPanelMain.TabIndex = 0;
        checkBoxIncludeInLayout.AutoSize = true;
        checkBoxIncludeInLayout.Location = new System.Drawing.Point(11, 164);
        checkBoxIncludeInLayout.Name = "checkBoxIncludeInLayout";
        checkBoxIncludeInLayout.Size = new System.Drawing.Size(243, 17);
        checkBoxIncludeInLayout.TabIndex = 3;
        checkBoxIncludeInLayout.Text = "&Include the chart title in automatic chart layout";
        checkBoxIncludeInLayout.UseVisualStyleBackColor = true;
        checkBoxIncludeInLayout.CheckedChanged += new System.EventHandler(OnIncludeInLayoutChanged);
        tableLayoutPanelButtons.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right;
        tableLayoutPanelButtons.AutoSize = true;
        tableLayoutPanelButtons.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
        tableLayoutPanelButtons.ColumnCount = 1;
        tableLayoutPanelButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        tableLayoutPanelButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20f));
        tableLayoutPanelButtons.Controls.Add(buttonApply, 0, 0);
        tableLayoutPanelButtons.Location = new System.Drawing.Point(391, 124);
        tableLayoutPanelButtons.Name = "tableLayoutPanelButtons";
        tableLayoutPanelButtons.RowCount = 1;
        tableLayoutPanelButtons.RowStyles.Add(new System.Windows.Forms.RowStyle());
        tableLayoutPanelButtons.Size = new System.Drawing.Size(78, 29);
        tableLayoutPanelButtons.TabIndex = 2;
        buttonApply.AutoSize = true;
        buttonApply.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
        buttonApply.Location = new System.Drawing.Point(3, 3);
        buttonApply.Margin = new System.Windows.Forms.Padding(3, 3, 0, 3);
        buttonApply.MinimumSize = new System.Drawing.Size(75, 0);
        buttonApply.Name = "buttonApply";
        buttonApply.Size = new System.Drawing.Size(75, 23);
        buttonApply.TabIndex = 0;
        buttonApply.Text = "&Apply";
        buttonApply.UseVisualStyleBackColor = true;
        buttonApply.Click += new System.EventHandler(OnApplyClick);
        labelText.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
        labelText.AutoSize = true;
        labelText.Location = new System.Drawing.Point(11, 8);
        labelText.Name = "labelText";
        labelText.Size = new System.Drawing.Size(458, 13);
        labelText.TabIndex = 0;
        labelText.Text = "&Text:";
        textBoxText.AcceptsReturn = true;
        textBoxText.Dock = System.Windows.Forms.DockStyle.Fill;
        textBoxText.Location = new System.Drawing.Point(11, 24);
        textBoxText.Multiline = true;
        textBoxText.Name = "textBoxText";
        textBoxText.Size = new System.Drawing.Size(458, 94);
        textBoxText.TabIndex = 1;
        this.AutoScaleDimensions = new System.Drawing.SizeF(6f, 13f);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.Controls.Add(tableLayoutPanelMain);
        this.Name = "PanelChartTitle";
        this.Size = new System.Drawing.Size(480, 480);
        tableLayoutPanelMain.ResumeLayout(false);
        tableLayoutPanelMain.PerformLayout();
        tableLayoutPanelButtons.ResumeLayout(false);
        tableLayoutPanelButtons.PerformLayout();
        this.ResumeLayout(false);
    }
}

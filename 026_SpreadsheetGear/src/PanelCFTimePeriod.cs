/*
 * Edits a date-based format condition by choosing a time period from a drop-down list. LoadValues
 * selects the condition's DateOperator by display name. A change in the list calls CreateCommand,
 * which switches the condition's type to TimePeriod with the parsed period, and the controls are
 * reloaded when ExecuteCommand returns false.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Commands;
using SpreadsheetGear.Windows.Forms;

internal class PanelCFTimePeriod : PanelCF
{
    private AddFormatConditionDialog dialog;
    private IContainer components;
    private TableLayoutPanel tableLayoutPanelMain;
    private Label labelTimePeriods;
    private ComboBox comboBoxTimePeriods;

    public PanelCFTimePeriod() : this(null)
    {
    }

    internal PanelCFTimePeriod(AddFormatConditionDialog dialog) : base(dialog == null ? null : dialog.GetOwnerContext())
    {
        this.dialog = dialog;
        this.InitializeComponent();
        this.InitializePanel();
        // Display names of TimePeriodsList fill the list; LoadValues selects and GetTimePeriod
        // parses these same names, so the two must stay in step.
        Helpers.FillList(this.comboBoxTimePeriods, Helpers.GetDisplayNames(Helpers.TimePeriodsList));
        this.AdjustDropDown(this.comboBoxTimePeriods, Helpers.TimePeriodsList.Length);
    }

    internal override void UpdatePanel()
    {
        this.Enabled = base.GetContext().CanEditConditions();
        if (this.Enabled)
        {
            this.UpdateLayout();
        }
    }

    internal override void LoadValues()
    {
        Helpers.SelectItem(this.comboBoxTimePeriods, Helpers.GetDisplayName(this.GetFormatCondition().DateOperator), true);
    }

    internal override void ApplyChange(object source)
    {
        Command command = null;
        // Any other source leaves command null.
        if (source == this.comboBoxTimePeriods)
        {
            command = this.CreateCommand();
        }
        if (!this.ExecuteCommand(command))
        {
            this.ReloadValues();
        }
    }

    internal Command CreateCommand()
    {
        ChangeConditionTypeCommand command = new ChangeConditionTypeCommand(base.GetContext().GetWorkbookView(), this.GetFormatCondition(), FormatConditionType.TimePeriod);
        command.SetDateOperator(this.GetTimePeriod());
        return command;
    }

    private IFormatCondition GetFormatCondition()
    {
        return this.dialog.GetFormatCondition();
    }

    private TimePeriods GetTimePeriod()
    {
        // Parses the shown item text back to a TimePeriods value; with a DropDownList the text is
        // one of the filled names.
        return Helpers.ParseTimePeriod(this.comboBoxTimePeriods.Text);
    }

    private void UpdateLayout()
    {
    }

    private void comboBoxTimePeriods_SelectedIndexChanged(object sender, EventArgs e)
    {
        this.OnValueChanged(sender);
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing && this.components != null)
        {
            this.components.Dispose();
        }
        base.Dispose(disposing);
    }

    /// <summary>
    /// Single full-width column with the label in row 1 and the list in row 2, below a 10-pixel
    /// spacer.
    /// </summary>
    private void InitializeComponent()
    {
        this.tableLayoutPanelMain = new TableLayoutPanel();
        this.labelTimePeriods = new Label();
        this.comboBoxTimePeriods = new ComboBox();
        this.tableLayoutPanelMain.SuspendLayout();
        base.SuspendLayout();
        this.tableLayoutPanelMain.AutoSize = true;
        this.tableLayoutPanelMain.ColumnCount = 1;
        this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
        this.tableLayoutPanelMain.Controls.Add(this.labelTimePeriods, 0, 1);
        this.tableLayoutPanelMain.Controls.Add(this.comboBoxTimePeriods, 0, 2);
        this.tableLayoutPanelMain.Dock = DockStyle.Top;
        this.tableLayoutPanelMain.Location = new Point(0, 0);
        this.tableLayoutPanelMain.Margin = new Padding(0);
        this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
        this.tableLayoutPanelMain.RowCount = 3;
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
        this.tableLayoutPanelMain.Size = new Size(480, 50);
        this.tableLayoutPanelMain.TabIndex = 0;
        this.labelTimePeriods.Anchor = AnchorStyles.Left;
        this.labelTimePeriods.AutoSize = true;
        this.labelTimePeriods.Location = new Point(3, 10);
        this.labelTimePeriods.Name = "labelTimePeriods";
        this.labelTimePeriods.Size = new Size(56, 13);
        this.labelTimePeriods.TabIndex = 0;
        this.labelTimePeriods.Text = "&Occurring:";
        this.comboBoxTimePeriods.DropDownStyle = ComboBoxStyle.DropDownList;
        this.comboBoxTimePeriods.FormattingEnabled = true;
        this.comboBoxTimePeriods.Location = new Point(3, 26);
        this.comboBoxTimePeriods.Name = "comboBoxTimePeriods";
        this.comboBoxTimePeriods.Size = new Size(124, 21);
        this.comboBoxTimePeriods.TabIndex = 1;
        this.comboBoxTimePeriods.SelectedIndexChanged += new EventHandler(this.comboBoxTimePeriods_SelectedIndexChanged);
        base.AutoScaleDimensions = new SizeF(6f, 13f);
        base.AutoScaleMode = AutoScaleMode.Font;
        base.AutoSize = true;
        base.Controls.Add(this.tableLayoutPanelMain);
        base.Margin = new Padding(0);
        base.Name = "PanelCFTimePeriod";
        base.Size = new Size(480, 480);
        this.tableLayoutPanelMain.ResumeLayout(false);
        this.tableLayoutPanelMain.PerformLayout();
        base.ResumeLayout(false);
        base.PerformLayout();
    }
}

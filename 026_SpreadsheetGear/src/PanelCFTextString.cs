/*
 * Edits a text-match format condition: an operator picked from a drop-down list and the text to
 * compare against. LoadValues selects the operator by its display name and fills the text editor.
 * Any change to either control rebuilds the whole condition through CreateCommand, which switches
 * the condition's type to TextString and carries both values. When ExecuteCommand returns false
 * the controls are reloaded.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Commands;
using SpreadsheetGear.Windows.Forms;

internal class PanelCFTextString : PanelCF
{
    private AddFormatConditionDialog dialog;
    private TextEditor comparisonTextEditor;
    private IContainer components;
    private TableLayoutPanel tableLayoutPanelMain;
    private Label labelContainsOperator;
    private TextBox textBoxComparisonText;
    private Label labelComparisonText;
    private ComboBox comboBoxContainsOperator;

    public PanelCFTextString() : this(null)
    {
    }

    internal PanelCFTextString(AddFormatConditionDialog dialog) : base(dialog == null ? null : dialog.GetOwnerContext())
    {
        this.dialog = dialog;
        this.InitializeComponent();
        this.InitializePanel();
        // The list holds display names of ContainsOperatorList, the same names LoadValues selects
        // and GetContainsOperator parses back.
        Helpers.FillList(this.comboBoxContainsOperator, Helpers.GetDisplayNames(Helpers.ContainsOperatorList));
        this.AdjustDropDown(this.comboBoxContainsOperator, Helpers.ContainsOperatorList.Length);
        this.comparisonTextEditor = this.CreateTextEditor(this.textBoxComparisonText, this.labelComparisonText, true);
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
        Helpers.SelectItem(this.comboBoxContainsOperator, Helpers.GetDisplayName(this.GetFormatCondition().TextOperator), true);
        Helpers.SetText(this.comparisonTextEditor, this.GetFormatCondition().Text);
    }

    internal override void ApplyChange(object source)
    {
        Command command = null;
        if (source == this.comboBoxContainsOperator || source == this.textBoxComparisonText)
        {
            command = this.CreateCommand();
        }
        if (!this.ExecuteCommand(command))
        {
            this.ReloadValues();
        }
    }

    internal override bool ValidateInput(object source)
    {
        // Returns false only for an empty comparison text box; every other source passes.
        return !(source == this.textBoxComparisonText) || !string.IsNullOrEmpty(this.textBoxComparisonText.Text);
    }

    internal Command CreateCommand()
    {
        ChangeConditionTypeCommand command = new ChangeConditionTypeCommand(base.GetContext().GetWorkbookView(), this.GetFormatCondition(), FormatConditionType.TextString);
        command.SetTextOperator(this.GetContainsOperator());
        // An empty text box leaves the text unset on the command, so only the operator is sent.
        if (!string.IsNullOrEmpty(this.textBoxComparisonText.Text))
        {
            command.SetText(this.textBoxComparisonText.Text);
        }
        return command;
    }

    private IFormatCondition GetFormatCondition()
    {
        return this.dialog.GetFormatCondition();
    }

    private ContainsOperator GetContainsOperator()
    {
        // The combo is a DropDownList, so its text is one of the display names filled in the
        // constructor.
        return Helpers.ParseContainsOperator(this.comboBoxContainsOperator.Text);
    }

    private void UpdateLayout()
    {
    }

    private void comboBoxContainsOperator_SelectedIndexChanged(object sender, EventArgs e)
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
    /// One full-width column: operator label in row 1, operator list in row 2, a 10-pixel spacer in
    /// row 3, text label in row 4 and text box in row 5.
    /// </summary>
    private void InitializeComponent()
    {
        this.tableLayoutPanelMain = new TableLayoutPanel();
        this.labelContainsOperator = new Label();
        this.textBoxComparisonText = new TextBox();
        this.labelComparisonText = new Label();
        this.comboBoxContainsOperator = new ComboBox();
        this.tableLayoutPanelMain.SuspendLayout();
        base.SuspendLayout();
        this.tableLayoutPanelMain.AutoSize = true;
        this.tableLayoutPanelMain.ColumnCount = 1;
        this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
        this.tableLayoutPanelMain.Controls.Add(this.labelContainsOperator, 0, 1);
        this.tableLayoutPanelMain.Controls.Add(this.textBoxComparisonText, 0, 5);
        this.tableLayoutPanelMain.Controls.Add(this.labelComparisonText, 0, 4);
        this.tableLayoutPanelMain.Controls.Add(this.comboBoxContainsOperator, 0, 2);
        this.tableLayoutPanelMain.Dock = DockStyle.Top;
        this.tableLayoutPanelMain.Location = new Point(0, 0);
        this.tableLayoutPanelMain.Margin = new Padding(0);
        this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
        this.tableLayoutPanelMain.RowCount = 6;
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
        this.tableLayoutPanelMain.Size = new Size(480, 99);
        this.tableLayoutPanelMain.TabIndex = 0;
        this.labelContainsOperator.Anchor = AnchorStyles.Left;
        this.labelContainsOperator.AutoSize = true;
        this.labelContainsOperator.Location = new Point(3, 10);
        this.labelContainsOperator.Name = "labelContainsOperator";
        this.labelContainsOperator.Size = new Size(51, 13);
        this.labelContainsOperator.TabIndex = 0;
        this.labelContainsOperator.Text = "&Operator:";
        this.textBoxComparisonText.Dock = DockStyle.Fill;
        this.textBoxComparisonText.Location = new Point(3, 76);
        this.textBoxComparisonText.Name = "textBoxComparisonText";
        this.textBoxComparisonText.Size = new Size(474, 20);
        this.textBoxComparisonText.TabIndex = 3;
        this.labelComparisonText.AutoSize = true;
        this.labelComparisonText.Location = new Point(3, 60);
        this.labelComparisonText.Name = "labelComparisonText";
        this.labelComparisonText.Size = new Size(31, 13);
        this.labelComparisonText.TabIndex = 2;
        this.labelComparisonText.Text = "&Text:";
        this.comboBoxContainsOperator.DropDownStyle = ComboBoxStyle.DropDownList;
        this.comboBoxContainsOperator.FormattingEnabled = true;
        this.comboBoxContainsOperator.Location = new Point(3, 26);
        this.comboBoxContainsOperator.Name = "comboBoxContainsOperator";
        this.comboBoxContainsOperator.Size = new Size(124, 21);
        this.comboBoxContainsOperator.TabIndex = 1;
        this.comboBoxContainsOperator.SelectedIndexChanged += new EventHandler(this.comboBoxContainsOperator_SelectedIndexChanged);
        base.AutoScaleDimensions = new SizeF(6f, 13f);
        base.AutoScaleMode = AutoScaleMode.Font;
        base.AutoSize = true;
        base.Controls.Add(this.tableLayoutPanelMain);
        base.Margin = new Padding(0);
        base.Name = "PanelCFTextString";
        base.Size = new Size(480, 480);
        this.tableLayoutPanelMain.ResumeLayout(false);
        this.tableLayoutPanelMain.PerformLayout();
        base.ResumeLayout(false);
        base.PerformLayout();
    }
}

/*
 * Edits a rank-based format condition: top or bottom, the rank number, and whether that rank is a
 * percent. LoadValues copies the condition's Top10 settings into the controls. ApplyChange sends a
 * Top10Command with the current rank plus whichever setting changed, and reloads the controls when
 * ExecuteCommand returns false. AdjustNumberRange sets the rank's allowed range from the Percent
 * checkbox.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Commands;
using SpreadsheetGear.Windows.Forms;

internal class PanelCFTop10 : PanelCF
{
    private AddFormatConditionDialog dialog;
    private NumberEditor rankEditor;
    private IContainer components;
    private TableLayoutPanel tableLayoutPanelMain;
    private TextBox textBoxRank;
    private DialogCheckBox checkBoxPercent;
    private ComboBox comboBoxTopBottom;
    private Label labelTopBottom;

    public PanelCFTop10() : this(null)
    {
    }

    internal PanelCFTop10(AddFormatConditionDialog dialog) : base(dialog == null ? null : dialog.GetOwnerContext())
    {
        this.dialog = dialog;
        this.InitializeComponent();
        this.InitializePanel();
        Helpers.FillList(this.comboBoxTopBottom, Helpers.GetDisplayNames(Helpers.TopBottomList));
        this.AdjustDropDown(this.comboBoxTopBottom, Helpers.TopBottomList.Length);
        this.rankEditor = this.CreateNumberEditor(this.textBoxRank, Direction.Up, 0.0, 0.0);
        this.rankEditor.SetLabel(this.labelTopBottom);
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
        Helpers.SelectItem(this.comboBoxTopBottom, Helpers.GetDisplayName(this.GetTop10().TopBottom), true);
        // Rank is shown as its ToString text; ApplyChange reads it back through the number
        // editor's GetValue.
        Helpers.SetText(this.rankEditor, this.GetTop10().Rank.ToString());
        Helpers.SetChecked(this.checkBoxPercent, this.GetTop10().Percent, true, true);
    }

    internal override void ApplyChange(object source)
    {
        Command command = null;
        if (source == this.comboBoxTopBottom || source == this.textBoxRank || source == this.checkBoxPercent)
        {
            // An invalid rank stops here with no command and no reload, so the controls keep what
            // the user typed.
            if (!this.rankEditor.IsValid())
            {
                return;
            }
            Top10Command top10Command = new Top10Command(base.GetContext().GetWorkbookView(), this.GetFormatCondition());
            if (source == this.comboBoxTopBottom)
            {
                top10Command.SetTopBottom(this.GetTopBottom());
            }
            else if (source == this.checkBoxPercent)
            {
                top10Command.SetPercent(this.checkBoxPercent.Checked);
            }
            // The rank is set on every change, so a Top/Bottom or Percent change also carries the
            // current rank; a rank-box change sets only the rank.
            top10Command.SetRank(this.rankEditor.GetValue());
            command = top10Command;
        }
        if (!this.ExecuteCommand(command))
        {
            this.ReloadValues();
        }
    }

    internal override void AdjustNumberRange(object source, NumberRangeEventArgs e)
    {
        Direction direction = e.GetDirection();
        double minimum = e.GetMinimum();
        double maximum = e.GetMaximum();
        // For the rank box the event's range is replaced: Percent unchecked gives 1 to 1000,
        // checked gives 1 to 100. Other sources, and the direction, keep the event's values.
        if (source == this.textBoxRank)
        {
            minimum = 1.0;
            maximum = ((!this.checkBoxPercent.Checked) ? 1000.0 : 100.0);
        }
        e.SetDirection(direction);
        e.SetMinimum(minimum);
        e.SetMaximum(maximum);
    }

    internal Command CreateCommand()
    {
        // Only switches the type to Top10; rank, top/bottom and percent are not set here.
        return new ChangeConditionTypeCommand(base.GetContext().GetWorkbookView(), this.GetFormatCondition(), FormatConditionType.Top10);
    }

    private IFormatCondition GetFormatCondition()
    {
        return this.dialog.GetFormatCondition();
    }

    private TopBottom GetTopBottom()
    {
        // Parses the shown text of the list, which holds display names of TopBottomList.
        return Helpers.ParseTopBottom(this.comboBoxTopBottom.Text);
    }

    private ITop10 GetTop10()
    {
        return this.GetFormatCondition().Top10;
    }

    private void UpdateLayout()
    {
    }

    private void checkBoxPercent_CheckStateChanged(object sender, EventArgs e)
    {
        this.OnValueChanged(sender);
    }

    private void comboBoxTopBottom_SelectedIndexChanged(object sender, EventArgs e)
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
    /// Three columns: the label in row 1, then the top/bottom list, rank box and Percent checkbox
    /// side by side in row 2.
    /// </summary>
    private void InitializeComponent()
    {
        this.tableLayoutPanelMain = new TableLayoutPanel();
        this.textBoxRank = new TextBox();
        this.checkBoxPercent = new DialogCheckBox();
        this.comboBoxTopBottom = new ComboBox();
        this.labelTopBottom = new Label();
        this.tableLayoutPanelMain.SuspendLayout();
        base.SuspendLayout();
        this.tableLayoutPanelMain.AutoSize = true;
        this.tableLayoutPanelMain.ColumnCount = 3;
        this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle());
        this.tableLayoutPanelMain.Controls.Add(this.textBoxRank, 1, 2);
        this.tableLayoutPanelMain.Controls.Add(this.checkBoxPercent, 2, 2);
        this.tableLayoutPanelMain.Controls.Add(this.comboBoxTopBottom, 0, 2);
        this.tableLayoutPanelMain.Controls.Add(this.labelTopBottom, 0, 1);
        this.tableLayoutPanelMain.Dock = DockStyle.Top;
        this.tableLayoutPanelMain.Location = new Point(0, 0);
        this.tableLayoutPanelMain.Margin = new Padding(0);
        this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
        this.tableLayoutPanelMain.RowCount = 3;
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        this.tableLayoutPanelMain.Size = new Size(480, 50);
        this.tableLayoutPanelMain.TabIndex = 0;
        this.textBoxRank.Dock = DockStyle.Fill;
        this.textBoxRank.Location = new Point(140, 26);
        this.textBoxRank.Margin = new Padding(10, 3, 3, 3);
        this.textBoxRank.Name = "textBoxRank";
        this.textBoxRank.Size = new Size(108, 20);
        this.textBoxRank.TabIndex = 2;
        this.checkBoxPercent.AutoSize = true;
        this.checkBoxPercent.Location = new Point(261, 28);
        this.checkBoxPercent.Margin = new Padding(10, 5, 3, 3);
        this.checkBoxPercent.Name = "checkBoxPercent";
        this.checkBoxPercent.Size = new Size(63, 17);
        this.checkBoxPercent.TabIndex = 3;
        this.checkBoxPercent.Text = "Percent";
        this.checkBoxPercent.UseVisualStyleBackColor = true;
        this.checkBoxPercent.CheckStateChanged += new EventHandler(this.checkBoxPercent_CheckStateChanged);
        this.comboBoxTopBottom.DropDownStyle = ComboBoxStyle.DropDownList;
        this.comboBoxTopBottom.FormattingEnabled = true;
        this.comboBoxTopBottom.Location = new Point(3, 26);
        this.comboBoxTopBottom.Name = "comboBoxTopBottom";
        this.comboBoxTopBottom.Size = new Size(124, 21);
        this.comboBoxTopBottom.TabIndex = 1;
        this.comboBoxTopBottom.SelectedIndexChanged += new EventHandler(this.comboBoxTopBottom_SelectedIndexChanged);
        this.labelTopBottom.Anchor = AnchorStyles.Left;
        this.labelTopBottom.AutoSize = true;
        this.labelTopBottom.Location = new Point(3, 10);
        this.labelTopBottom.Name = "labelTopBottom";
        this.labelTopBottom.Size = new Size(80, 13);
        this.labelTopBottom.TabIndex = 0;
        this.labelTopBottom.Text = "&Format by rank:";
        base.AutoScaleDimensions = new SizeF(6f, 13f);
        base.AutoScaleMode = AutoScaleMode.Font;
        base.AutoSize = true;
        base.Controls.Add(this.tableLayoutPanelMain);
        base.Margin = new Padding(0);
        base.Name = "PanelCFTop10";
        base.Size = new Size(480, 480);
        this.tableLayoutPanelMain.ResumeLayout(false);
        this.tableLayoutPanelMain.PerformLayout();
        base.ResumeLayout(false);
        base.PerformLayout();
    }
}

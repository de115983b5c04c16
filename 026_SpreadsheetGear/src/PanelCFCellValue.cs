/*
 * Edits a cell-value conditional format through an operator combo and one or two value boxes.
 * Clear loads the operator and formulas from the current format condition. A change to any of the
 * three controls builds a ChangeConditionTypeCommand of type CellValue from all of their current
 * values. EnableFormulas shows the second value box only for Between and NotBetween.
 */
using System;
using System.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Commands;

internal class PanelCFCellValue : PanelBase
{
	IPanelCF panelCF;

	TextValidator textValidatorFormula1;

	TextValidator textValidatorFormula2;

	System.ComponentModel.IContainer components;

	System.Windows.Forms.TableLayoutPanel tableLayoutPanelMain;
	System.Windows.Forms.Label labelOperator;
	System.Windows.Forms.TextBox textBoxFormula1;
	System.Windows.Forms.Label labelFormula2;
	System.Windows.Forms.TextBox textBoxFormula2;
	System.Windows.Forms.Label labelFormula1;
	System.Windows.Forms.ComboBox comboBoxOperator;

	public PanelCFCellValue() : this(null) { }

	internal PanelCFCellValue(IPanelCF panelCF) : base(panelCF == null ? null : panelCF.Parent)
	{
		this.panelCF = panelCF;
		InitializeComponent();
		this.InitializeToolTip();

		UICommon.AddItemsToComboBox(comboBoxOperator, UICommon.GetDescriptions(UICommon.FormatConditionOperatorList));
		SetComboBoxWidth(comboBoxOperator, UICommon.FormatConditionOperatorList.Length);

		// Each validator is tied to its text box and label; the second pair is hidden for
		// single-value operators.
		this.textValidatorFormula1 = AddValidator(textBoxFormula1, labelFormula1, true);
		this.textValidatorFormula2 = AddValidator(textBoxFormula2, this.labelFormula2, true);
	}

	#region Overrides

	internal override void Activate()
	{
		this.Enabled = this.Ownner.CanApplyFormat();

		if (this.Enabled)
			this.EnableFormulas();
	}

	internal override void Clear()
	{
		UICommon.SelectComboItemFromTag(this.comboBoxOperator, UICommon.GetDescription(this.FormatCondition.Operator), true);
		UICommon.UpdateValidator(this.textValidatorFormula1, this.FormatCondition.Formula1);

		// Formula2 is loaded only for the two range operators; otherwise the second validator
		// keeps whatever text it held before.
		FormatConditionOperator op = this.FormatCondition.Operator;
		switch (op)
		{
			case FormatConditionOperator.Between:
			case FormatConditionOperator.NotBetween:
				UICommon.UpdateValidator(this.textValidatorFormula2, this.FormatCondition.Formula2);
				break;
		}
	}

	internal override void OnChanged(object sender)
	{
		Command command = null;
		// The whole command is rebuilt from every input, not just the control that changed. Any
		// other sender leaves command null before Modify.
		if (sender == this.comboBoxOperator || sender == this.textBoxFormula1 || sender == this.textBoxFormula2)
			command = CreateFormatConditionCommand();

		if (!this.Modify(command))
			this.UpdatePanel();
	}

	internal override bool DoValidation(object sender)
	{
		// No input is rejected here, including empty formulas.
		return true;
	}

	#endregion


	#region Internal Properties

	/// <summary>
	/// Formula1 is always copied. Formula2 is copied only for Between and NotBetween, so with any
	/// other operator, text left in the hidden second box is not sent.
	/// </summary>
	internal Command CreateFormatConditionCommand()
	{
		ChangeConditionTypeCommand command = new ChangeConditionTypeCommand(this.Ownner.GetFormatConditionsCommand(), this.FormatCondition, FormatConditionType.CellValue);
		command.Operator = this.NewOperator;
		command.Formula1 = this.textBoxFormula1.Text;

		FormatConditionOperator op = command.Operator;
		switch (op)
		{
			case FormatConditionOperator.Between:
			case FormatConditionOperator.NotBetween:
				command.Formula2 = this.textBoxFormula2.Text;
				break;
		}

		return command;
	}

	#endregion


	#region Private Properties

	IFormatCondition FormatCondition
	{
		get
		{
			return panelCF.FormatCondition;
		}
	}

	/// <summary>
	/// Parsed from the combo's current text with UICommon.GetEnum.
	/// </summary>
	FormatConditionOperator NewOperator
	{
		get
		{
			return UICommon.GetEnum(comboBoxOperator.Text);
		}
	}

	#endregion


	#region Event Handling

	void EnableFormulas()
	{
		this.tableLayoutPanelMain.SuspendLayout();

		// Driven by the combo rather than the stored condition, so the layout follows the user's
		// choice at once. Range operators show the "Value 1" and "Value 2" labels. Other operators
		// show a single "Value" label and hide rows 7 and 8.
		FormatConditionOperator op = this.NewOperator;
		switch (op)
		{
			case FormatConditionOperator.Between:
			case FormatConditionOperator.NotBetween:
				this.labelFormula1.Text = "&Value 1:";
				this.labelFormula2.Text = "Va&lue 2:";
				this.labelFormula2.Visible = true;
				this.textBoxFormula2.Visible = true;
				break;
			default:
				this.labelFormula1.Text = "&Value:";
				this.labelFormula2.Visible = false;
				this.textBoxFormula2.Visible = false;
				break;
		}

		this.tableLayoutPanelMain.ResumeLayout();
	}

	#endregion


	#region Windows Form Designer generated code

	void OnCF_OperatorChanged(object sender, EventArgs e)
	{
		OnChanged(sender);
	}

	protected override void Dispose(bool disposing)
	{
		if (disposing && (this.components != null))
			this.components.Dispose();

		base.Dispose(disposing);
	}

	/// <summary> 
	/// Required method for Designer support - do not modify 
	/// the contents of this method with the code editor.
	/// </summary>
	void InitializeComponent()
	{
		this.tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
		this.labelOperator = new System.Windows.Forms.Label();
		this.textBoxFormula1 = new System.Windows.Forms.TextBox();
		this.labelFormula2 = new System.Windows.Forms.Label();
		this.textBoxFormula2 = new System.Windows.Forms.TextBox();
		this.labelFormula1 = new System.Windows.Forms.Label();
		this.comboBoxOperator = new System.Windows.Forms.ComboBox();
		this.tableLayoutPanelMain.SuspendLayout();
		this.SuspendLayout();
		// 
		// tableLayoutPanelMain
		// 
		this.tableLayoutPanelMain.AutoSize = true;
		this.tableLayoutPanelMain.ColumnCount = 1;
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
		this.tableLayoutPanelMain.Controls.Add(this.labelOperator, 0, 1);
		this.tableLayoutPanelMain.Controls.Add(this.textBoxFormula1, 0, 5);
		this.tableLayoutPanelMain.Controls.Add(this.labelFormula2, 0, 7);
		this.tableLayoutPanelMain.Controls.Add(this.textBoxFormula2, 0, 8);
		this.tableLayoutPanelMain.Controls.Add(this.labelFormula1, 0, 4);
		this.tableLayoutPanelMain.Controls.Add(this.comboBoxOperator, 0, 2);
		this.tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Top;
		this.tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
		this.tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0);
		this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		this.tableLayoutPanelMain.RowCount = 9;
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.Size = new System.Drawing.Size(480, 148);
		this.tableLayoutPanelMain.TabIndex = 0;
		// 
		// labelOperator
		// 
		this.labelOperator.Anchor = System.Windows.Forms.AnchorStyles.Left;
		this.labelOperator.AutoSize = true;
		this.labelOperator.Location = new System.Drawing.Point(3, 10);
		this.labelOperator.Name = "labelOperator";
		this.labelOperator.Size = new System.Drawing.Size(51, 13);
		this.labelOperator.TabIndex = 0;
		this.labelOperator.Text = "&Operator:";
		// 
		// textBoxFormula1
		// 
		this.textBoxFormula1.Dock = System.Windows.Forms.DockStyle.Fill;
		this.textBoxFormula1.Location = new System.Drawing.Point(3, 76);
		this.textBoxFormula1.Name = "textBoxFormula1";
		this.textBoxFormula1.Size = new System.Drawing.Size(474, 20);
		this.textBoxFormula1.TabIndex = 3;
		// 
		// labelFormula2
		// 
		this.labelFormula2.AutoSize = true;
		this.labelFormula2.Location = new System.Drawing.Point(3, 109);
		this.labelFormula2.Name = "labelFormula2";
		this.labelFormula2.Size = new System.Drawing.Size(71, 13);
		this.labelFormula2.TabIndex = 4;
		this.labelFormula2.Text = "Formula Two:";
		// 
		// textBoxFormula2
		// 
		this.textBoxFormula2.Dock = System.Windows.Forms.DockStyle.Fill;
		this.textBoxFormula2.Location = new System.Drawing.Point(3, 125);
		this.textBoxFormula2.Name = "textBoxFormula2";
		this.textBoxFormula2.Size = new System.Drawing.Size(474, 20);
		this.textBoxFormula2.TabIndex = 5;
		// 
		// labelFormula1
		// 
		this.labelFormula1.AutoSize = true;
		this.labelFormula1.Location = new System.Drawing.Point(3, 60);
		this.labelFormula1.Name = "labelFormula1";
		this.labelFormula1.Size = new System.Drawing.Size(70, 13);
		this.labelFormula1.TabIndex = 2;
		this.labelFormula1.Text = "Formula One:";
		// 
		// comboBoxOperator
		// 
		this.comboBoxOperator.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
		this.comboBoxOperator.FormattingEnabled = true;
		this.comboBoxOperator.Location = new System.Drawing.Point(3, 26);
		this.comboBoxOperator.Name = "comboBoxOperator";
		this.comboBoxOperator.Size = new System.Drawing.Size(124, 21);
		this.comboBoxOperator.TabIndex = 1;
		this.comboBoxOperator.SelectedIndexChanged += new System.EventHandler(this.OnCF_OperatorChanged);
		// 
		// PanelCFCellValue
		// 
		this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.AutoSize = true;
		this.Controls.Add(this.tableLayoutPanelMain);
		this.Margin = new System.Windows.Forms.Padding(0);
		this.Name = "PanelCFCellValue";
		this.Size = new System.Drawing.Size(480, 480);
		this.tableLayoutPanelMain.ResumeLayout(false);
		this.tableLayoutPanelMain.PerformLayout();
		this.ResumeLayout(false);
		this.PerformLayout();
	}
	#endregion
}

/*
 * Edits one end or the midpoint of a conditional format's color scale through a color picker, a
 * value-type combo and a value text box. The owning ColorScalePanel supplies the format condition
 * and scale, and WhichCriterion maps this panel's fixed position onto the scale's criteria list,
 * which is shorter on a two-color scale. Clear copies the criterion into the controls, OnChanged
 * turns a control change into a ColorScaleCriterionCommand, and Activate enables the value box
 * according to the selected type.
 */
using System;
using System.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Commands;

internal class ColorScaleCriterionPanel : PanelBase
{
	/// <summary>
	/// Owning panel; the format condition, the scale and the scale type are all read through it.
	/// </summary>
	ColorScalePanel parent;

	// The side of the scale this panel edits -
	// 0 = Low, 1 = Mid, 2 = High.
	int criterionIndex;

	TextValidator textValidator;

	System.ComponentModel.IContainer components;

	System.Windows.Forms.TableLayoutPanel tableLayoutPanelMain;
	System.Windows.Forms.TextBox textBoxValue;
	System.Windows.Forms.ComboBox comboBoxValueType;
	System.Windows.Forms.Label labelCriterion;
	ColorPicker colorPickerFormatColor;

	public ColorScaleCriterionPanel() : this(null, 0) { }

	/// <summary>
	/// criterionIndex is stored before the caption and the value-type list are read, since both are
	/// chosen by it.
	/// </summary>
	internal ColorScaleCriterionPanel(ColorScalePanel parent, int criterionIndex) : base(parent.Parent)
	{
		this.parent = parent;
		this.criterionIndex = criterionIndex;
		InitializeComponent();
		this.InitializeToolTip();

		this.labelCriterion.Text = this.CriterionCaption;

		UICommon.AddItemsToComboBox(this.comboBoxValueType, UICommon.GetDescriptions(this.ValueTypes));
		SetComboBoxWidth(this.comboBoxValueType, this.ValueTypes.Length);

		this.textValidator = AddValidator(textBoxValue, true);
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
		// A position with no matching criterion, such as the midpoint on a two-color scale, leaves
		// its controls as they are.
		if (!this.IsCriterionUsed)
			return;

		UICommon.SelectComboItemFromTag(this.comboBoxValueType, UICommon.GetDescription(this.Criterion.Type), true);
		UICommon.UpdateColorPicker(this.colorPickerFormatColor, this.Criterion.FormatColor, this.Workbook);
		UICommon.UpdateValidator(this.textValidator, UICommon.GetCriterionValue(base.Range, this.Criterion));
	}

	internal override void OnChanged(object sender)
	{
		if (!this.IsCriterionUsed)
			return;

		Command command = null;
		// Only the property of the control that changed is set on the command, so one edit leaves
		// the criterion's other two settings alone. Any other sender leaves command null. When
		// Modify returns false, UpdatePanel is called.
		if (sender == this.colorPickerFormatColor || sender == this.textBoxValue || sender == this.comboBoxValueType)
		{
			ColorScaleCriterionCommand action = new ColorScaleCriterionCommand(this.Ownner.GetFormatConditionsCommand(), this.FormatCondition, this.WhichCriterion);

			if (sender == this.colorPickerFormatColor)
				action.FormatColor = this.colorPickerFormatColor.SelectedColor;
			else if (sender == this.textBoxValue)
				action.Value = UICommon.GetCriterionValueDouble(base.Range, this.textBoxValue, this.CriterionValueType);
			else if (sender == this.comboBoxValueType)
				action.Type = this.CriterionValueType;

			command = action;
		}

		if (!this.Modify(command))
			this.UpdatePanel();
	}

	internal override bool DoValidation(object sender)
	{
		// An empty value box fails validation; any other text, and any other sender, passes.
		if (sender == this.textBoxValue && string.IsNullOrEmpty(this.textBoxValue.Text))
			return false;

		return true;
	}

	#endregion


	#region Internal Properties

	/// <summary>
	/// An index outside 0 to 2 falls back to the minimum list, as the caption does.
	/// </summary>
	ConditionValueTypes[] ValueTypes
	{
		get
		{
			switch (this.criterionIndex)
			{
				case 0:
					return UICommon.ConditionValueColorScaleMinTypesList;

				case 1:
					return UICommon.ConditionValueColorScaleMidTypesList;

				case 2:
					return UICommon.ConditionValueColorScaleMaxTypesList;
			}

			return UICommon.ConditionValueColorScaleMinTypesList;
		}
	}

	/// <summary>
	/// On a two-color scale the criteria list holds only two entries. Position 1 then maps to -1,
	/// meaning unused, and position 2 maps to 1. For example, the maximum panel edits
	/// ColorScaleCriteria[1]. On other scale types the position is used as is.
	/// </summary>
	int WhichCriterion
	{
		get
		{
			if (this.ScaleType == ColorScaleType.Type2Color)
			{
				if (this.criterionIndex == 1)
					return -1;

				if (this.criterionIndex == 2)
					return 1;
			}

			return criterionIndex;
		}
	}

	bool IsCriterionUsed
	{
		get
		{
			return this.WhichCriterion != -1;
		}
	}

	string CriterionCaption
	{
		get
		{
			switch (this.criterionIndex)
			{
				case 0:
					return "M&inimum:";
				case 1:
					return "Mi&dpoint:";
				case 2:
					return "M&aximum:";
			}

			return "M&inimum:";
		}
	}

	#endregion


	#region Internal Properties

	IFormatCondition FormatCondition
	{
		get
		{
			return this.parent.FormatCondition;
		}
	}

	IColorScale ColorScale
	{
		get
		{
			return this.parent.ColorScale;
		}
	}

	SpreadsheetGear.ColorScale ColorScaleImpl
	{
		get
		{
			return this.parent.ColorScaleImpl;
		}
	}

	IColorScaleCriterion Criterion
	{
		get
		{
			// Clear and OnChanged check IsCriterionUsed first, so -1 never reaches this indexer.
			return this.ColorScale.ColorScaleCriteria[this.WhichCriterion];
		}
	}

	ColorScaleType ScaleType
	{
		get
		{
			return (ColorScaleType)ColorScaleImpl.Type;
		}
	}

	ConditionValueTypes CriterionValueType
	{
		get
		{
			// Read from the combo's current text, so it follows the user's selection before any
			// command is applied.
			return UICommon.SelectValue(this.ValueTypes, comboBoxValueType.Text);
		}
	}

	IWorkbook Workbook
	{
		get
		{
			// Null when the owner has no worksheet; Clear passes it on to UpdateColorPicker.
			if (!this.Ownner.HasWorksheet())
				return null;

			return this.Ownner.Worksheet.Workbook;
		}
	}

	#endregion


	#region Event Handling

	void EnableFormulas()
	{
		bool enable = true;
		ConditionValueTypes type = this.CriterionValueType;
		// LowestValue and HighestValue disable the value box, and every other type enables it.
		// Enabled is written only when it differs.
		switch (type)
		{
			case ConditionValueTypes.LowestValue:
			case ConditionValueTypes.HighestValue:
				enable = false;
				break;
		}

		if (this.textBoxValue.Enabled != enable)
			this.textBoxValue.Enabled = enable;
	}

	void OnCF_TypeChanged(object sender, EventArgs e)
	{
		this.OnChanged(sender);
	}

	void OnColorPicker_SelectedIndexChanged(object sender, EventArgs e)
	{
		OnChanged(sender);
	}
	#endregion


	#region Windows Form Designer generated code

	protected override void Dispose(bool disposing)
	{
		if (disposing && (this.components != null))
			this.components.Dispose();

		base.Dispose(disposing);
	}

	/// <summary>
	/// The caption set here is replaced by CriterionCaption in the constructor. The controls sit in
	/// row 1, below a 5-pixel spacer row. The value box has the only percent-width column.
	/// </summary>
	void InitializeComponent()
	{
		this.tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
		this.textBoxValue = new System.Windows.Forms.TextBox();
		this.comboBoxValueType = new System.Windows.Forms.ComboBox();
		this.labelCriterion = new System.Windows.Forms.Label();
		this.colorPickerFormatColor = new ColorPicker();
		this.tableLayoutPanelMain.SuspendLayout();
		this.SuspendLayout();
		// 
		// tableLayoutPanelMain
		// 
		this.tableLayoutPanelMain.AutoSize = true;
		this.tableLayoutPanelMain.ColumnCount = 6;
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 64F));
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 100F));
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 5F));
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 5F));
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelMain.Controls.Add(this.textBoxValue, 3, 1);
		this.tableLayoutPanelMain.Controls.Add(this.comboBoxValueType, 5, 1);
		this.tableLayoutPanelMain.Controls.Add(this.labelCriterion, 0, 1);
		this.tableLayoutPanelMain.Controls.Add(this.colorPickerFormatColor, 1, 1);
		this.tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Top;
		this.tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
		this.tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(5, 0, 0, 0);
		this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		this.tableLayoutPanelMain.RowCount = 2;
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.Size = new System.Drawing.Size(480, 32);
		this.tableLayoutPanelMain.TabIndex = 0;
		// 
		// textBoxValue
		// 
		this.textBoxValue.Dock = System.Windows.Forms.DockStyle.Fill;
		this.textBoxValue.Location = new System.Drawing.Point(172, 8);
		this.textBoxValue.Name = "textBoxValue";
		this.textBoxValue.Size = new System.Drawing.Size(194, 20);
		this.textBoxValue.TabIndex = 2;
		// 
		// comboBoxValueType
		// 
		this.comboBoxValueType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
		this.comboBoxValueType.FormattingEnabled = true;
		this.comboBoxValueType.Location = new System.Drawing.Point(377, 8);
		this.comboBoxValueType.Name = "comboBoxValueType";
		this.comboBoxValueType.Size = new System.Drawing.Size(100, 21);
		this.comboBoxValueType.TabIndex = 3;
		this.comboBoxValueType.SelectedIndexChanged += new System.EventHandler(this.OnCF_TypeChanged);
		// 
		// labelCriterion
		// 
		this.labelCriterion.Anchor = System.Windows.Forms.AnchorStyles.Left;
		this.labelCriterion.AutoSize = true;
		this.labelCriterion.Location = new System.Drawing.Point(3, 12);
		this.labelCriterion.Name = "labelCriterion";
		this.labelCriterion.Size = new System.Drawing.Size(54, 13);
		this.labelCriterion.TabIndex = 0;
		this.labelCriterion.Text = "M&aximum:";
		// 
		// colorPickerFormatColor
		// 
		this.colorPickerFormatColor.Dock = System.Windows.Forms.DockStyle.Fill;
		this.colorPickerFormatColor.Location = new System.Drawing.Point(67, 8);
		this.colorPickerFormatColor.Name = "colorPickerFormatColor";
		this.colorPickerFormatColor.Size = new System.Drawing.Size(94, 21);
		this.colorPickerFormatColor.TabIndex = 1;
		this.colorPickerFormatColor.SelectedIndexChanged += new System.EventHandler(this.OnColorPicker_SelectedIndexChanged);
		// 
		// PanelCFColorScaleCriterion
		// 
		this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.AutoSize = true;
		this.Controls.Add(this.tableLayoutPanelMain);
		this.Margin = new System.Windows.Forms.Padding(0);
		this.Name = "PanelCFColorScaleCriterion";
		this.Size = new System.Drawing.Size(480, 480);
		this.tableLayoutPanelMain.ResumeLayout(false);
		this.tableLayoutPanelMain.PerformLayout();
		this.ResumeLayout(false);
		this.PerformLayout();
	}
	#endregion
}

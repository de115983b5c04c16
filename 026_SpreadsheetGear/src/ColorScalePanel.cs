/*
 * Shows a conditional format's color-scale settings: a scale-type combo plus three
 * ColorScaleCriterionPanel rows, built once in the constructor for positions 0, 1 and 2. Choosing
 * a scale type issues a ColorScaleTypeCommand. Clear reloads the combo and then every criterion
 * panel. Activate places the rows in the layout table and shows or hides the middle one.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Commands;

internal class ColorScalePanel : PanelBase
{
	/// <summary>
	/// The number of criterion panels, and also the criteria count that marks a three-color scale.
	/// </summary>
	const int MAX_CRITERION_PANELS = 3;

	IPanelCF panelCF;

	List<ColorScaleCriterionPanel> criterionPanelList;

	System.ComponentModel.IContainer components;

	System.Windows.Forms.TableLayoutPanel tableLayoutPanelMain;
	System.Windows.Forms.Label labelScaleType;
	System.Windows.Forms.ComboBox comboBoxScaleType;
	System.Windows.Forms.Label labelCriteria;

	public ColorScalePanel() : this(null) { }

	internal ColorScalePanel(IPanelCF panelCF) : base(panelCF == null ? null : panelCF.Parent)
	{
		this.panelCF = panelCF;
		InitializeComponent();
		this.InitializeToolTip();

		UICommon.AddItemsToComboBox(this.comboBoxScaleType, UICommon.GetDescriptions(UICommon.ColorScaleTypeList));
		SetComboBoxWidth(this.comboBoxScaleType, UICommon.ColorScaleTypeList.Length);

		// The panels are created here but join the layout table only in EnableFormulas.
		this.criterionPanelList = new List<ColorScaleCriterionPanel>(MAX_CRITERION_PANELS);
		for (int i = 0; i < ColorScalePanel.MAX_CRITERION_PANELS; i++)
			this.criterionPanelList.Add(new ColorScaleCriterionPanel(this, i));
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
		// Each criterion panel is refreshed after the combo, including an unused midpoint panel,
		// which returns from Clear without changes.
		UICommon.SelectComboItemFromTag(this.comboBoxScaleType, UICommon.GetDescription((ColorScaleType)this.ColorScaleImpl.Type), true);

		for (int i = 0; i < ColorScalePanel.MAX_CRITERION_PANELS; i++)
			this.criterionPanelList[i].UpdatePanel();
	}

	internal override void OnChanged(object sender)
	{
		Command command = null;
		if (sender == this.comboBoxScaleType)
		{
			// The new type is parsed from the combo text and passed to the command as an int.
			ColorScaleTypeCommand ccmd = new ColorScaleTypeCommand(this.Ownner.GetFormatConditionsCommand(), this.FormatCondition);
			ccmd.Type = (int)this.NewScaleType;
			command = ccmd;
		}

		if (!this.Modify(command))
			this.UpdatePanel();
	}

	#endregion


	#region Internal properties

	internal IFormatCondition FormatCondition
	{
		get
		{
			return this.panelCF.FormatCondition;
		}
	}

	internal IColorScale ColorScale
	{
		get
		{
			return this.FormatCondition.ColorScale;
		}
	}

	internal SpreadsheetGear.ColorScale ColorScaleImpl
	{
		get
		{
			return this.ColorScale as SpreadsheetGear.ColorScale;
		}
	}

	#endregion


	#region Private Properties

	ColorScaleType NewScaleType
	{
		get
		{
			return UICommon.GetColorScaleType(this.comboBoxScaleType.Text);
		}
	}

	#endregion


	#region Event Handling

	void EnableFormulas()
	{
		this.tableLayoutPanelMain.SuspendLayout();
		int count = this.ColorScale.ColorScaleCriteria.Count;
		for (int crit = 0; crit < ColorScalePanel.MAX_CRITERION_PANELS; crit++)
		{
			ColorScaleCriterionPanel panelCFColorScaleCriterion = this.criterionPanelList[crit];
			// The midpoint row shows only when the scale has three criteria. With two criteria,
			// crit 1 gives used = false, while rows 0 and 2 stay visible.
			bool used = count == ColorScalePanel.MAX_CRITERION_PANELS || crit != 1;
			if (panelCFColorScaleCriterion.Visible != used)
				panelCFColorScaleCriterion.Visible = used;

			// tabIx also serves as the table row: crit 0, 1 and 2 go to rows 5, 6 and 7, the last
			// rows of the eight-row table, after the criteria label in row 4.
			int tabIx = ColorScalePanel.MAX_CRITERION_PANELS + crit + 2;
			if (panelCFColorScaleCriterion.TabIndex != tabIx)
				panelCFColorScaleCriterion.TabIndex = tabIx;

			// A panel is added only while its cell is empty, so repeated Activate calls never add
			// it twice.
			if (this.tableLayoutPanelMain.GetControlFromPosition(0, tabIx) == null)
			{
				if (panelCFColorScaleCriterion.Dock != DockStyle.Fill)
					panelCFColorScaleCriterion.Dock = DockStyle.Fill;

				this.tableLayoutPanelMain.SetColumnSpan(panelCFColorScaleCriterion, 3);
				this.tableLayoutPanelMain.Controls.Add(panelCFColorScaleCriterion, 0, tabIx);
			}
		}

		this.tableLayoutPanelMain.ResumeLayout();
	}

	#endregion


	#region Windows Form Designer generated code

	void OnComboBox_ScaleTypeChanged(object sender, EventArgs e)
	{
		OnChanged(sender);
	}

	protected override void Dispose(bool disposing)
	{
		if (disposing && (components != null))
			components.Dispose();

		base.Dispose(disposing);
	}

	void InitializeComponent()
	{
		this.tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
		this.labelScaleType = new System.Windows.Forms.Label();
		this.comboBoxScaleType = new System.Windows.Forms.ComboBox();
		this.labelCriteria = new System.Windows.Forms.Label();
		this.tableLayoutPanelMain.SuspendLayout();
		this.SuspendLayout();
		// 
		// tableLayoutPanelMain
		// 
		this.tableLayoutPanelMain.AutoSize = true;
		this.tableLayoutPanelMain.ColumnCount = 1;
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
		this.tableLayoutPanelMain.Controls.Add(this.labelScaleType, 0, 1);
		this.tableLayoutPanelMain.Controls.Add(this.comboBoxScaleType, 0, 2);
		this.tableLayoutPanelMain.Controls.Add(this.labelCriteria, 0, 4);
		this.tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Top;
		this.tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
		this.tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0);
		this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		this.tableLayoutPanelMain.RowCount = 8;
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
		this.tableLayoutPanelMain.Size = new System.Drawing.Size(480, 73);
		this.tableLayoutPanelMain.TabIndex = 0;
		// 
		// labelScaleType
		// 
		this.labelScaleType.Anchor = System.Windows.Forms.AnchorStyles.Left;
		this.labelScaleType.AutoSize = true;
		this.labelScaleType.Location = new System.Drawing.Point(3, 10);
		this.labelScaleType.Name = "labelScaleType";
		this.labelScaleType.Size = new System.Drawing.Size(60, 13);
		this.labelScaleType.TabIndex = 0;
		this.labelScaleType.Text = "&Scale type:";
		// 
		// comboBoxScaleType
		// 
		this.comboBoxScaleType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
		this.comboBoxScaleType.Location = new System.Drawing.Point(3, 26);
		this.comboBoxScaleType.Name = "comboBoxScaleType";
		this.comboBoxScaleType.Size = new System.Drawing.Size(124, 21);
		this.comboBoxScaleType.TabIndex = 1;
		this.comboBoxScaleType.SelectedIndexChanged += new System.EventHandler(this.OnComboBox_ScaleTypeChanged);
		// 
		// labelCriteria
		// 
		this.labelCriteria.Anchor = System.Windows.Forms.AnchorStyles.Left;
		this.labelCriteria.AutoSize = true;
		this.labelCriteria.Location = new System.Drawing.Point(3, 60);
		this.labelCriteria.Name = "labelCriteria";
		this.labelCriteria.Size = new System.Drawing.Size(68, 13);
		this.labelCriteria.TabIndex = 2;
		this.labelCriteria.Text = "Color &criteria:";
		// 
		// PanelCFColorScale
		// 
		this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.AutoSize = true;
		this.Controls.Add(this.tableLayoutPanelMain);
		this.Margin = new System.Windows.Forms.Padding(0);
		this.Name = "PanelCFColorScale";
		this.Size = new System.Drawing.Size(480, 480);
		this.tableLayoutPanelMain.ResumeLayout(false);
		this.tableLayoutPanelMain.PerformLayout();
		this.ResumeLayout(false);
		this.PerformLayout();
	}
	#endregion
}

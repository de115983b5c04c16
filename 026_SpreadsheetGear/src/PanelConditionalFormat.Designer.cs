internal class PanelConditionalFormat : PanelBase
{
	private SpreadsheetGear.IFormatCondition condition;
	private CellValueConditionPanel cellValuePanel;
	private ExpressionConditionPanel expressionPanel;
	private TextStringConditionPanel textStringPanel;
	private TimePeriodConditionPanel timePeriodPanel;
	private AboveAverageConditionPanel aboveAveragePanel;
	private Top10ConditionPanel top10Panel;
	private UniqueValuesConditionPanel uniqueValuesPanel;
	private IconSetConditionPanel iconSetPanel;
	private DataBarConditionPanel dataBarPanel;
	private ColorScalePanel colorScalePanel;
	private RangeTextBoxSync sync1;
	private System.ComponentModel.IContainer components;
	private System.Windows.Forms.TableLayoutPanel tableLayoutPanelMain;
	private System.Windows.Forms.Label labelType;
	private System.Windows.Forms.ComboBox comboBoxType;
	private System.Windows.Forms.TableLayoutPanel tableLayoutPanelOptions;
	private System.Windows.Forms.TextBox textBoxAppliesTo;
	private System.Windows.Forms.Label labelAppliesTo;
	private CheckBoxControl checkBoxStopIfTrue;

	public PanelConditionalFormat() : this(null) { }
	internal PanelConditionalFormat(IPanelChartContainer container) : base(container)
	{
		InitializeComponent();
		Initialize();
		Misc.SetItems(comboBoxType, Misc.GetDisplayNames(Misc.FormatConditionTypeList));
		LimitListItems(comboBoxType, Misc.FormatConditionTypeList.Length);
		this.sync1 = SyncTextBoxWithList(textBoxAppliesTo, labelAppliesTo, true);
	}
	internal override void OnActivate()
	{
		Enabled = !this.Container.IsAuxiliaryDocument;
		if (Enabled)
			UpdatePanel();
	}
	internal void SetCondition(SpreadsheetGear.IFormatCondition condition)
	{
		this.condition = condition;
		UpdateUI();
	}
	#region Internal Methods
	internal override void PerformUpdateUI()
	{
		SpreadsheetGear.FormatConditionType type = this.condition.Type;
		Misc.SetSelectedIndex(this.comboBoxType, Misc.IndexOf(type), true);
		Misc.SetChecked(this.checkBoxStopIfTrue, this.condition.StopIfTrue, true, true);
		Misc.SetText(this.sync1, this.condition.AppliesTo.Address);

		switch (type)
		{
			case SpreadsheetGear.FormatConditionType.CellValue: GetCellValuePanel().UpdateUI(); break;
			case SpreadsheetGear.FormatConditionType.Expression: GetExpressionPanel().UpdateUI(); break;
			case SpreadsheetGear.FormatConditionType.TextString: GetTextStringPanel().UpdateUI(); break;
			case SpreadsheetGear.FormatConditionType.TimePeriod: GetTimePeriodPanel().UpdateUI(); break;
			case SpreadsheetGear.FormatConditionType.AboveAverage: GetAboveAveragePanel().UpdateUI(); break;
			case SpreadsheetGear.FormatConditionType.Top10: GetTop10Panel().UpdateUI(); break;
			case SpreadsheetGear.FormatConditionType.UniqueValues: GetUniqueValuesPanel().UpdateUI(); break;
			case SpreadsheetGear.FormatConditionType.IconSet: GetIconSetPanel().UpdateUI(); break;
			case SpreadsheetGear.FormatConditionType.DataBar: GetDataBarPanel().UpdateUI(); break;
			case SpreadsheetGear.FormatConditionType.ColorScale: GetColorScalePanel().UpdateUI(); break;
		}
	}
	internal override void ApplyControlChange(object control)
	{
		SpreadsheetGear.Commands.Command command = null;
		if (control == comboBoxType)
		{
			switch (ConditionTypeSelected)
			{
				case SpreadsheetGear.FormatConditionType.CellValue: command = GetCellValuePanel().GetCommand(); break;
				case SpreadsheetGear.FormatConditionType.Expression: command = GetExpressionPanel().GetCommand(); break;
				case SpreadsheetGear.FormatConditionType.TextString: command = GetTextStringPanel().GetCommand(); break;
				case SpreadsheetGear.FormatConditionType.TimePeriod: command = GetTimePeriodPanel().GetCommand(); break;
				case SpreadsheetGear.FormatConditionType.ColorScale:
				case SpreadsheetGear.FormatConditionType.DataBar:
				case SpreadsheetGear.FormatConditionType.Top10:
				case SpreadsheetGear.FormatConditionType.IconSet:
				case SpreadsheetGear.FormatConditionType.UniqueValues:
				case SpreadsheetGear.FormatConditionType.BlanksCondition:
				case SpreadsheetGear.FormatConditionType.AboveAverage:
				case SpreadsheetGear.FormatConditionType.NoBlanksCondition:
				case SpreadsheetGear.FormatConditionType.ErrorsCondition:
				case SpreadsheetGear.FormatConditionType.NoErrorsCondition: command = SetTypeCommand(); break;
			}
		}
		else if (control == this.checkBoxStopIfTrue || control == textBoxAppliesTo)
		{
			UpdateConditionCommand updateCommand = new UpdateConditionCommand(this.Container.Document, ConditionFormatSelected);
			if (control == this.checkBoxStopIfTrue)
				updateCommand.SetStopIfTrue(this.checkBoxStopIfTrue.Checked);
			else if (control == textBoxAppliesTo)
				updateCommand.SetAppliesTo(this.ParseAppliesTo());
			command = updateCommand;
		}
		if (!ExecuteCommand(command))
			UpdateUI();
	}
	internal override bool IsValid(object inputControl)
	{
		return (inputControl != this.textBoxAppliesTo || (ParseAppliesTo() != null));
	}
	private SpreadsheetGear.IRange ParseAppliesTo()
	{
		string value = this.textBoxAppliesTo.Text;
		if (value.Length > 0)
		{
			if (value.StartsWith("="))
				value = value.Remove(0, 1);
			return this.Container.ActiveSheet.EvaluateRange(value);
		}
		else
			return null;
	}
	internal SpreadsheetGear.Commands.Command SetTypeCommand()
	{
		return new ChangeConditionTypeCommand(this.Container.Document, ConditionFormatSelected, ConditionTypeSelected);
	}
	#endregion
	#region Internal Properties
	internal SpreadsheetGear.IFormatCondition ConditionFormatSelected { get { return this.condition; } }
	private SpreadsheetGear.FormatConditionType ConditionTypeSelected
	{ get { return Misc.FormatConditionTypeFromString(this.comboBoxType.Text); } }
	#endregion
	private void OnStopIfTruePropertyChanged(object sender, System.EventArgs e) { OnUpdateUIOptions(sender); }
	private void OnTypeSelectionChanged(object sender, System.EventArgs e) { OnUpdateUIOptions(sender); }
	internal override string HelpDescription { get { return "Select or enter conditional format options"; } }
	#region UpdatePanel
	private void UpdatePanel()
	{
		bool keepFormulaEnabled = true, keepStopIfTrueEnabled = true;
		PanelBase controlNewlyAdded = null;
		switch (this.ConditionTypeSelected)
		{
			case SpreadsheetGear.FormatConditionType.CellValue: controlNewlyAdded = GetCellValuePanel(); break;
			case SpreadsheetGear.FormatConditionType.Expression: controlNewlyAdded = GetExpressionPanel(); break;
			case SpreadsheetGear.FormatConditionType.TextString: controlNewlyAdded = GetTextStringPanel(); break;
			case SpreadsheetGear.FormatConditionType.TimePeriod: controlNewlyAdded = GetTimePeriodPanel(); break;
			case SpreadsheetGear.FormatConditionType.AboveAverage: controlNewlyAdded = GetAboveAveragePanel(); break;
			case SpreadsheetGear.FormatConditionType.Top10: controlNewlyAdded = GetTop10Panel(); break;
			case SpreadsheetGear.FormatConditionType.UniqueValues: controlNewlyAdded = GetUniqueValuesPanel(); break;
			case SpreadsheetGear.FormatConditionType.IconSet:
				keepStopIfTrueEnabled = false;
				controlNewlyAdded = GetIconSetPanel();
				break;
			case SpreadsheetGear.FormatConditionType.DataBar:
				keepStopIfTrueEnabled = false;
				controlNewlyAdded = GetDataBarPanel();
				break;
			case SpreadsheetGear.FormatConditionType.ColorScale:
				keepStopIfTrueEnabled = false;
				controlNewlyAdded = GetColorScalePanel();
				break;
		}
		System.Windows.Forms.Control current = tableLayoutPanelMain.GetControlFromPosition(0, 1);
		if (current != controlNewlyAdded)
		{
			tableLayoutPanelMain.SuspendLayout();
			if (current != null)
				tableLayoutPanelMain.Controls.Remove(current);
			if (controlNewlyAdded != null)
			{
				if (controlNewlyAdded.Dock != System.Windows.Forms.DockStyle.Fill)
					controlNewlyAdded.Dock = System.Windows.Forms.DockStyle.Fill;
				int tabIndex = tableLayoutPanelOptions.TabIndex + 1;
				if (controlNewlyAdded.TabIndex != tabIndex)
					controlNewlyAdded.TabIndex = tabIndex;
				tableLayoutPanelMain.Controls.Add(controlNewlyAdded, 0, 1);
			}
			tableLayoutPanelMain.ResumeLayout();
		}
		if (textBoxAppliesTo.Enabled != keepFormulaEnabled)
			this.textBoxAppliesTo.Enabled = keepFormulaEnabled;
		if (this.checkBoxStopIfTrue.Enabled != keepStopIfTrueEnabled)
			this.checkBoxStopIfTrue.Enabled = keepStopIfTrueEnabled;
	}

	#endregion
	private CellValueConditionPanel GetCellValuePanel()
	{
		if (cellValuePanel == null)
			cellValuePanel = new CellValueConditionPanel(this);
		return cellValuePanel;
	}
	private ExpressionConditionPanel GetExpressionPanel()
	{
		if (expressionPanel == null)
			expressionPanel = new ExpressionConditionPanel(this);
		return expressionPanel;
	}
	private TextStringConditionPanel GetTextStringPanel()
	{
		if (textStringPanel == null)
			textStringPanel = new TextStringConditionPanel(this);
		return textStringPanel;
	}
	private TimePeriodConditionPanel GetTimePeriodPanel()
	{
		if (timePeriodPanel == null)
			timePeriodPanel = new TimePeriodConditionPanel(this);
		return timePeriodPanel;
	}
	private AboveAverageConditionPanel GetAboveAveragePanel()
	{
		if (aboveAveragePanel == null)
			aboveAveragePanel = new AboveAverageConditionPanel(this);
		return aboveAveragePanel;
	}
	private Top10ConditionPanel GetTop10Panel()
	{
		if (top10Panel == null)
			top10Panel = new Top10ConditionPanel(this);
		return top10Panel;
	}
	private UniqueValuesConditionPanel GetUniqueValuesPanel()
	{
		if (uniqueValuesPanel == null)
			uniqueValuesPanel = new UniqueValuesConditionPanel(this);
		return uniqueValuesPanel;
	}
	private IconSetConditionPanel GetIconSetPanel()
	{
		if (iconSetPanel == null)
			iconSetPanel = new IconSetConditionPanel(this);
		return iconSetPanel;
	}
	private DataBarConditionPanel GetDataBarPanel()
	{
		if (dataBarPanel == null)
			dataBarPanel = new DataBarConditionPanel(this);
		return dataBarPanel;
	}
	private ColorScalePanel GetColorScalePanel()
	{
		if (colorScalePanel == null)
			colorScalePanel = new ColorScalePanel(this);
		return colorScalePanel;
	}
	protected override void Dispose(bool disposing)
	{
		if (disposing && (components != null))
			components.Dispose();
		base.Dispose(disposing);
	}

	#region Designer generated code
	private void InitializeComponent()
	{
		this.tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
		this.tableLayoutPanelOptions = new System.Windows.Forms.TableLayoutPanel();
		this.textBoxAppliesTo = new System.Windows.Forms.TextBox();
		this.labelType = new System.Windows.Forms.Label();
		this.labelAppliesTo = new System.Windows.Forms.Label();
		this.comboBoxType = new System.Windows.Forms.ComboBox();
		this.checkBoxStopIfTrue = new CheckBoxControl();
		this.tableLayoutPanelMain.SuspendLayout();
		this.tableLayoutPanelOptions.SuspendLayout();
		this.SuspendLayout();
		// 
		// tableLayoutPanelMain
		// 
		this.tableLayoutPanelMain.ColumnCount = 1;
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelOptions, 0, 0);
		this.tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Fill;
		this.tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
		this.tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0);
		this.tableLayoutPanelMain.MinimumSize = new System.Drawing.Size(320, 220);
		this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		this.tableLayoutPanelMain.Padding = new System.Windows.Forms.Padding(8);
		this.tableLayoutPanelMain.RowCount = 3;
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
		this.tableLayoutPanelMain.Size = new System.Drawing.Size(480, 840);
		this.tableLayoutPanelMain.TabIndex = 0;
		// 
		// tableLayoutPanelOptions
		// 
		this.tableLayoutPanelOptions.AutoSize = true;
		this.tableLayoutPanelOptions.ColumnCount = 3;
		this.tableLayoutPanelOptions.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelOptions.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
		this.tableLayoutPanelOptions.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelOptions.Controls.Add(this.textBoxAppliesTo, 1, 1);
		this.tableLayoutPanelOptions.Controls.Add(this.labelType, 0, 0);
		this.tableLayoutPanelOptions.Controls.Add(this.labelAppliesTo, 1, 0);
		this.tableLayoutPanelOptions.Controls.Add(this.comboBoxType, 0, 1);
		this.tableLayoutPanelOptions.Controls.Add(this.checkBoxStopIfTrue, 2, 1);
		this.tableLayoutPanelOptions.Dock = System.Windows.Forms.DockStyle.Top;
		this.tableLayoutPanelOptions.Location = new System.Drawing.Point(8, 8);
		this.tableLayoutPanelOptions.Margin = new System.Windows.Forms.Padding(0);
		this.tableLayoutPanelOptions.Name = "tableLayoutPanelOptions";
		this.tableLayoutPanelOptions.RowCount = 2;
		this.tableLayoutPanelOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelOptions.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
		this.tableLayoutPanelOptions.Size = new System.Drawing.Size(464, 40);
		this.tableLayoutPanelOptions.TabIndex = 0;
		// 
		// textBoxAppliesTo
		// 
		this.textBoxAppliesTo.Dock = System.Windows.Forms.DockStyle.Fill;
		this.textBoxAppliesTo.Location = new System.Drawing.Point(140, 16);
		this.textBoxAppliesTo.Margin = new System.Windows.Forms.Padding(10, 3, 3, 3);
		this.textBoxAppliesTo.Name = "textBoxAppliesTo";
		this.textBoxAppliesTo.Size = new System.Drawing.Size(227, 20);
		this.textBoxAppliesTo.TabIndex = 3;
		// 
		// labelType
		// 
		this.labelType.Anchor = System.Windows.Forms.AnchorStyles.Left;
		this.labelType.AutoSize = true;
		this.labelType.Location = new System.Drawing.Point(3, 0);
		this.labelType.Name = "labelType";
		this.labelType.Size = new System.Drawing.Size(34, 13);
		this.labelType.TabIndex = 0;
		this.labelType.Text = "&Type:";
		// 
		// labelAppliesTo
		// 
		this.labelAppliesTo.AutoSize = true;
		this.labelAppliesTo.Location = new System.Drawing.Point(140, 0);
		this.labelAppliesTo.Margin = new System.Windows.Forms.Padding(10, 0, 3, 0);
		this.labelAppliesTo.Name = "labelAppliesTo";
		this.labelAppliesTo.Size = new System.Drawing.Size(56, 13);
		this.labelAppliesTo.TabIndex = 1;
		this.labelAppliesTo.Text = "&Applies to:";
		// 
		// comboBoxType
		// 
		this.comboBoxType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
		this.comboBoxType.FormattingEnabled = true;
		this.comboBoxType.Location = new System.Drawing.Point(3, 16);
		this.comboBoxType.Name = "comboBoxType";
		this.comboBoxType.Size = new System.Drawing.Size(124, 21);
		this.comboBoxType.TabIndex = 2;
		this.comboBoxType.SelectedIndexChanged += new System.EventHandler(this.OnTypeSelectionChanged);
		// 
		// checkBoxStopIfTrue
		// 
		this.checkBoxStopIfTrue.AutoSize = true;
		this.checkBoxStopIfTrue.Location = new System.Drawing.Point(380, 18);
		this.checkBoxStopIfTrue.Margin = new System.Windows.Forms.Padding(10, 5, 3, 3);
		this.checkBoxStopIfTrue.Name = "checkBoxStopIfTrue";
		this.checkBoxStopIfTrue.Size = new System.Drawing.Size(81, 17);
		this.checkBoxStopIfTrue.TabIndex = 4;
		this.checkBoxStopIfTrue.Text = "Stop if &True";
		this.checkBoxStopIfTrue.UseVisualStyleBackColor = true;
		this.checkBoxStopIfTrue.CheckStateChanged += new System.EventHandler(this.OnStopIfTruePropertyChanged);
		// 
		// PanelConditionalFormat
		// 
		this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.Controls.Add(this.tableLayoutPanelMain);
		this.Name = "PanelConditionalFormat";
		this.Size = new System.Drawing.Size(480, 840);
		this.tableLayoutPanelMain.ResumeLayout(false);
		this.tableLayoutPanelMain.PerformLayout();
		this.tableLayoutPanelOptions.ResumeLayout(false);
		this.tableLayoutPanelOptions.PerformLayout();
		this.ResumeLayout(false);

	}
	#endregion
}

/*
 * Edits a data-bar conditional format rule: the minimum and maximum condition values, the bar fill
 * and border, and the colors for negative bars. ReadFromDocument copies the rule from the editor's
 * FormatCondition into the controls. Control events go through the base controlValueChanged to
 * WriteToDocument, which builds a command for the changed control and runs it with executeCommand.
 * UpdateFromDocument enables the panel when the workbook view is valid, then turns fields on or
 * off to match the selected types. The constructor must build the controls before it fills the
 * combo boxes or binds the text boxes.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

using SpreadsheetGear;
using SpreadsheetGear.Commands;
using SpreadsheetGear.Windows.Forms;

class DataBarConditionPanel : PanelCFBase {

/// <summary>
/// Stays null when the parameterless constructor is used. Condition reads through it, so reading or
/// writing the document needs an instance built with an editor.
/// </summary>
PanelCFEditor editorPanel;
IContainer components = null;
TableLayoutPanel tableLayoutPanelMain;
TextBox textBoxMinimum;
ComboBox comboBoxMinimumType;
Label labelMinimum;
Label labelMaximum;
ComboBox comboBoxMaximumType;
TextBox textBoxMaximum;
LabelSeparatorControl lineLabelBarFormat;
TableLayoutPanel tableLayoutPanelBarFormat;
Label labelFillType;
ComboBox comboBoxFillType;
Label labelFillColor;
ThemeColorPickerDropDown colorPickerFillColor;
Label labelBorderType;
ComboBox comboBoxBorderType;
Label labelBorderColor;
ThemeColorPickerDropDown colorPickerBorderColor;
LabelSeparatorControl lineLabelNegativeFormat;
TableLayoutPanel tableLayoutPanelNegativeFormat;
Label labelNegativeFillType;
ComboBox comboBoxNegativeColorType;
Label labelNegativeFillColor;
ThemeColorPickerDropDown colorPickerNegativeFillColor;
Label labelNegativeBorderType;
ComboBox comboBoxNegativeBorderColorType;
Label labelNegativeBorderColor;
ThemeColorPickerDropDown colorPickerNegativeBorderColor;
BindingHelper bhMinimum;
BindingHelper bhMaximum;

public DataBarConditionPanel() : this(null) {
}

/// <summary>
/// The base gets the editor's Host, or null when no editor is given.
/// </summary>
internal DataBarConditionPanel(PanelCFEditor editorPanel) : base(editorPanel == null ? null : editorPanel.Host) {
	this.editorPanel = editorPanel;
	// Creates every control, so it must run before the data sources and bindings below touch them.
	InitializeComponent();
	AfterInitializeComponent();

	// The minimum and maximum combos are filled from different lists. MinConditionValueType and
	// MaxConditionValueType parse each combo's text against the same list it was filled from.
	FormatConditionHelper.SetDataSource(comboBoxMinimumType, FormatConditionHelper.ToDisplayItems(FormatConditionHelper.ConditionValueDataBarMinTypesList));
	setDropDownItemCount(comboBoxMinimumType, FormatConditionHelper.ConditionValueDataBarMinTypesList.Length);

	FormatConditionHelper.SetDataSource(comboBoxMaximumType, FormatConditionHelper.ToDisplayItems(FormatConditionHelper.ConditionValueDataBarMaxTypesList));
	setDropDownItemCount(comboBoxMaximumType, FormatConditionHelper.ConditionValueDataBarMaxTypesList.Length);

	FormatConditionHelper.SetDataSource(comboBoxFillType, FormatConditionHelper.ToDisplayItems(FormatConditionHelper.DataBarFillTypeList));
	setDropDownItemCount(comboBoxFillType, FormatConditionHelper.DataBarFillTypeList.Length);

	FormatConditionHelper.SetDataSource(comboBoxBorderType, FormatConditionHelper.ToDisplayItems(FormatConditionHelper.DataBarBorderTypeList));
	setDropDownItemCount(comboBoxBorderType, FormatConditionHelper.DataBarBorderTypeList.Length);

	FormatConditionHelper.SetDataSource(comboBoxNegativeColorType, FormatConditionHelper.ToDisplayItems(FormatConditionHelper.DataBarNegativeColorTypeList));
	setDropDownItemCount(comboBoxNegativeColorType, FormatConditionHelper.DataBarNegativeColorTypeList.Length);

	// Both negative-bar combos share DataBarNegativeColorTypeList, so NegativeColorType and
	// NegativeBorderColorType parse their text the same way.
	FormatConditionHelper.SetDataSource(comboBoxNegativeBorderColorType, FormatConditionHelper.ToDisplayItems(FormatConditionHelper.DataBarNegativeColorTypeList));
	setDropDownItemCount(comboBoxNegativeBorderColorType, FormatConditionHelper.DataBarNegativeColorTypeList.Length);

	// InitializeComponent wires no events on the text boxes; these helpers hook them up, and
	// ReadFromDocument writes the min and max text through them.
	bhMinimum = hookBinding(textBoxMinimum, true);
	bhMaximum = hookBinding(textBoxMaximum, true);
}

internal override void UpdateFromDocument() {
	// Field-level enabling is recomputed only while the view is valid. When it is not, the whole
	// panel is disabled.
	Enabled = WorkbookView.Valid;
	if (Enabled)
		updatePanelEnabled();
}

internal override void ReadFromDocument() {
	IDatabar databar = Databar;
	IConditionValue minConditionValue = databar.MinPoint;
	IConditionValue maxConditionValue = databar.MaxPoint;
	IDataBarBorder dataBarBorder = databar.BarBorder;
	INegativeBarFormat negativeBarFormat = databar.NegativeBarFormat;

	// Each enum value from the rule is turned into its display text and selected in the matching
	// combo.
	FormatConditionHelper.SetText(comboBoxMinimumType, FormatConditionHelper.ControlFor(minConditionValue.Type), true);
	FormatConditionHelper.SetText(comboBoxMaximumType, FormatConditionHelper.ControlFor(maxConditionValue.Type), true);
	FormatConditionHelper.SetText(comboBoxFillType, FormatConditionHelper.ControlFor(databar.BarFillType), true);
	FormatConditionHelper.SetText(comboBoxBorderType, FormatConditionHelper.ControlFor(dataBarBorder.Type), true);
	FormatConditionHelper.SetText(comboBoxNegativeColorType, FormatConditionHelper.ControlFor(negativeBarFormat.ColorType), true);
	FormatConditionHelper.SetText(comboBoxNegativeBorderColorType, FormatConditionHelper.ControlFor(negativeBarFormat.BorderColorType), true);

	// Theme colors are resolved against Workbook, which is null when no Excel workbook set is
	// attached.
	FormatConditionHelper.SetThemeColor(colorPickerFillColor, databar.BarColor, Workbook);
	FormatConditionHelper.SetThemeColor(colorPickerBorderColor, dataBarBorder.Color, Workbook);
	FormatConditionHelper.SetThemeColor(colorPickerNegativeFillColor, negativeBarFormat.Color, Workbook);
	FormatConditionHelper.SetThemeColor(colorPickerNegativeBorderColor, negativeBarFormat.BorderColor, Workbook);

	// The min and max values are formatted relative to the active Worksheet and written through
	// the binding helpers, not straight into TextBox.Text.
	FormatConditionHelper.SetText(bhMinimum, FormatConditionHelper.ControlFor(Worksheet, minConditionValue));
	FormatConditionHelper.SetText(bhMaximum, FormatConditionHelper.ControlFor(Worksheet, maxConditionValue));
}

/// <summary>
/// A change to either the text box or the type combo rebuilds the whole value from both. For
/// example, switching the minimum type re-parses the text already typed under the new type.
/// </summary>
internal override void WriteToDocument(object source) {
	SpreadsheetGear.Commands.Command command = null;
	if (source == textBoxMinimum || source == comboBoxMinimumType) {
		// The third argument picks the end point: false for the minimum here, true for the maximum
		// below.
		SetDatabarRuleCommand setDatabarRuleCommand = new SetDatabarRuleCommand(WorkbookView.DataSource, Condition, false);
		setDatabarRuleCommand.Value = FormatConditionHelper.StringToConditionValue(Worksheet, textBoxMinimum, MinConditionValueType);
		setDatabarRuleCommand.ValueType = MinConditionValueType;
		command = setDatabarRuleCommand;
	} else if (source == textBoxMaximum || source == comboBoxMaximumType) {
		SetDatabarRuleCommand setDatabarRuleCommand = new SetDatabarRuleCommand(WorkbookView.DataSource, Condition, true);
		setDatabarRuleCommand.Value = FormatConditionHelper.StringToConditionValue(Worksheet, textBoxMaximum, MaxConditionValueType);
		setDatabarRuleCommand.ValueType = MaxConditionValueType;
		command = setDatabarRuleCommand;
	} else if (source == comboBoxFillType || source == comboBoxBorderType || source == comboBoxNegativeColorType || source == comboBoxNegativeBorderColorType) {
		// Only the property that matches the changed combo is set on the command.
		DataBarTypeCommand setDatabarFormatCommand = new DataBarTypeCommand(WorkbookView.DataSource, Condition);
		if (source == comboBoxFillType)
			setDatabarFormatCommand.BarFillType = FillType;
		else if (source == comboBoxBorderType)
			setDatabarFormatCommand.BorderType = BorderType;
		else if (source == comboBoxNegativeColorType)
			setDatabarFormatCommand.NegativeColorType = NegativeColorType;
		else if (source == comboBoxNegativeBorderColorType)
			setDatabarFormatCommand.NegativeBorderColorType = NegativeBorderColorType;
		command = setDatabarFormatCommand;
	} else if (source == colorPickerFillColor || source == colorPickerBorderColor || source == colorPickerNegativeFillColor || source == colorPickerNegativeBorderColor) {
		DataBarColorCommand setDatabarFormatDirectCommand = new DataBarColorCommand(WorkbookView.DataSource, Condition);
		if (source == colorPickerFillColor)
			setDatabarFormatDirectCommand.SetFillColor(colorPickerFillColor.ThemeColor);
		else if (source == colorPickerBorderColor)
			setDatabarFormatDirectCommand.SetBorderColor(colorPickerBorderColor.ThemeColor);
		else if (source == colorPickerNegativeFillColor)
			setDatabarFormatDirectCommand.SetNegativeFillColor(colorPickerNegativeFillColor.ThemeColor);
		else if (source == colorPickerNegativeBorderColor)
			setDatabarFormatDirectCommand.SetNegativeBorderColor(colorPickerNegativeBorderColor.ThemeColor);
		command = setDatabarFormatDirectCommand;
	}
	// When executeCommand returns false, the controls are reloaded from the document so they do
	// not keep showing an edit that was not applied.
	if (!executeCommand(command))
		reloadFromDocument();
}

/// <summary>
/// An empty minimum or maximum text is rejected; any other source counts as valid. For example,
/// clearing textBoxMaximum returns false, while any combo change returns true.
/// </summary>
internal override bool isValueValid(object source) {
	if (source == textBoxMinimum) {
		if (string.IsNullOrEmpty(textBoxMinimum.Text))
			return false;
	} else if (source == textBoxMaximum) {
		if (string.IsNullOrEmpty(textBoxMaximum.Text))
			return false;
	}
	return true;			
}

/// <summary>
/// Read fresh from the editor each time, so it always follows whichever condition the editor
/// currently holds.
/// </summary>
IFormatCondition Condition { get { return editorPanel.FormatCondition; } }
IDatabar Databar { get { return Condition.Databar; } }
/// <summary>
/// Each of these parses the combo's current text back to an enum on every read; nothing is cached.
/// </summary>
DataBarBorderType BorderType { get { return FormatConditionHelper.ControlToDataBarBorderType(comboBoxBorderType.Text); } }
DataBarFillType FillType { get { return FormatConditionHelper.ControlToDataBarFillType(comboBoxFillType.Text); } }
DataBarNegativeColorType NegativeColorType { get { return FormatConditionHelper.ControlToDataBarNegativeColorType(comboBoxNegativeColorType.Text); } }
DataBarNegativeColorType NegativeBorderColorType { get { return FormatConditionHelper.ControlToDataBarNegativeColorType(comboBoxNegativeBorderColorType.Text); } }
ConditionValueTypes MinConditionValueType { get { return FormatConditionHelper.ControlToConditionValueType(FormatConditionHelper.ConditionValueDataBarMinTypesList, comboBoxMinimumType.Text); } }
ConditionValueTypes MaxConditionValueType { get { return FormatConditionHelper.ControlToConditionValueType(FormatConditionHelper.ConditionValueDataBarMaxTypesList, comboBoxMaximumType.Text); } }
/// <summary>
/// Null when ExcelWorkbookSet is false. SetThemeColor receives that null in that case.
/// </summary>
IWorkbook Workbook { get { return !WorkbookView.ExcelWorkbookSet ? null : WorkbookView.ActiveSheet.Workbook; } }

// Enable/disable parts of the UI based on the selected types.
void updatePanelEnabled() {
	// By default both value boxes are editable and all colour-dependent fields are off, until the
	// selected types turn them on.
	bool editMin = true;
	bool editMax = true;
	bool showColorBorder = false;
	bool showNegativeColorBorder = false;
	bool showNegativeColorBorderColor = false;

	// LowestValue and AutomaticMin take no typed value, so the minimum box is disabled. The
	// maximum side does the same for HighestValue and AutomaticMax.
	switch (MinConditionValueType) {
		case ConditionValueTypes.LowestValue:
		case ConditionValueTypes.AutomaticMin:
			editMin = false;
			break;
	}
	switch (MaxConditionValueType) {
		case ConditionValueTypes.HighestValue:
		case ConditionValueTypes.AutomaticMax:
			editMax = false;
			break;
	}
	if (BorderType == DataBarBorderType.Solid)
		showColorBorder = true;
	if (NegativeColorType == DataBarNegativeColorType.Color)
		showNegativeColorBorder = true;
	// The negative border color needs both a Solid border and the Color type. For example, Solid
	// with Color enables it, but a non-solid border disables it whatever the negative combo shows.
	if (showColorBorder && NegativeBorderColorType == DataBarNegativeColorType.Color)
		showNegativeColorBorderColor = true;

	// Each setter runs only when the state actually changes.
	if (textBoxMinimum.Enabled != editMin)
		textBoxMinimum.Enabled = editMin;

	if (textBoxMaximum.Enabled != editMax)
		textBoxMaximum.Enabled = editMax;

	// labelBorderColor.Enabled stands for the state of all four controls, which are always
	// switched together. The negative border-type combo is also disabled when the border is not
	// solid.
	if (labelBorderColor.Enabled != showColorBorder) {
		labelBorderColor.Enabled = showColorBorder;
		colorPickerBorderColor.Enabled = showColorBorder;
		labelNegativeBorderType.Enabled = showColorBorder;
		comboBoxNegativeBorderColorType.Enabled = showColorBorder;
	}

	if (labelNegativeFillColor.Enabled != showNegativeColorBorder) {
		labelNegativeFillColor.Enabled = showNegativeColorBorder;
		colorPickerNegativeFillColor.Enabled = showNegativeColorBorder;
	}

	if (labelNegativeBorderColor.Enabled != showNegativeColorBorderColor) {
		labelNegativeBorderColor.Enabled = showNegativeColorBorderColor;
		colorPickerNegativeBorderColor.Enabled = showNegativeColorBorderColor;
	}
}

/// <summary>
/// The combo boxes use this handler and the color pickers use the one below; both pass the sender
/// on unchanged.
/// </summary>
void onControlValueChanged(object sender, EventArgs e) {
	controlValueChanged(sender);
}

void onThemeColorChanged(object sender, EventArgs e) {
	controlValueChanged(sender);
}

//
// Dispose()
//
protected override void Dispose(bool disposing) {
	// Disposes the designer container only on explicit disposal, then lets the base release the
	// rest.
	if (disposing && components != null)
		components.Dispose();
	base.Dispose(disposing);
}

/// <summary>
/// Lays out a 4-column, 10-row main table. Rows 0, 2, 4 and 7 are 5-pixel spacers. The minimum is
/// in row 1, the maximum in row 3, the bar-format separator and grid in rows 5 and 6, and the
/// negative-format separator and grid in rows 8 and 9. The combo and color-picker change events are
/// wired here.
/// </summary>
void InitializeComponent() {
	tableLayoutPanelMain = new TableLayoutPanel();
	lineLabelNegativeFormat = new LabelSeparatorControl();
	tableLayoutPanelNegativeFormat = new TableLayoutPanel();
	labelNegativeBorderType = new Label();
	labelNegativeFillType = new Label();
	comboBoxNegativeColorType = new ComboBox();
	labelNegativeFillColor = new Label();
	colorPickerNegativeFillColor = new ThemeColorPickerDropDown();
	comboBoxNegativeBorderColorType = new ComboBox();
	labelNegativeBorderColor = new Label();
	colorPickerNegativeBorderColor = new ThemeColorPickerDropDown();
	lineLabelBarFormat = new LabelSeparatorControl();
	textBoxMinimum = new TextBox();
	comboBoxMinimumType = new ComboBox();
	labelMinimum = new Label();
	labelMaximum = new Label();
	comboBoxMaximumType = new ComboBox();
	textBoxMaximum = new TextBox();
	tableLayoutPanelBarFormat = new TableLayoutPanel();
	labelBorderType = new Label();
	labelFillType = new Label();
	comboBoxFillType = new ComboBox();
	labelFillColor = new Label();
	colorPickerFillColor = new ThemeColorPickerDropDown();
	comboBoxBorderType = new ComboBox();
	labelBorderColor = new Label();
	colorPickerBorderColor = new ThemeColorPickerDropDown();
	tableLayoutPanelMain.SuspendLayout();
	tableLayoutPanelNegativeFormat.SuspendLayout();
	tableLayoutPanelBarFormat.SuspendLayout();
	SuspendLayout();
	// 
	// tableLayoutPanelMain
	// 
	tableLayoutPanelMain.AutoSize = true;
	tableLayoutPanelMain.ColumnCount = 4;
	tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle());
	tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
	tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle());
	tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 88F));
	tableLayoutPanelMain.Controls.Add(lineLabelNegativeFormat, 0, 8);
	tableLayoutPanelMain.Controls.Add(tableLayoutPanelNegativeFormat, 0, 9);
	tableLayoutPanelMain.Controls.Add(lineLabelBarFormat, 0, 5);
	tableLayoutPanelMain.Controls.Add(textBoxMinimum, 1, 1);
	tableLayoutPanelMain.Controls.Add(comboBoxMinimumType, 2, 1);
	tableLayoutPanelMain.Controls.Add(labelMinimum, 0, 1);
	tableLayoutPanelMain.Controls.Add(labelMaximum, 0, 3);
	tableLayoutPanelMain.Controls.Add(comboBoxMaximumType, 2, 3);
	tableLayoutPanelMain.Controls.Add(textBoxMaximum, 1, 3);
	tableLayoutPanelMain.Controls.Add(tableLayoutPanelBarFormat, 0, 6);
	tableLayoutPanelMain.Dock = DockStyle.Top;
	tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
	tableLayoutPanelMain.Margin = new Padding(0);
	tableLayoutPanelMain.Name = "tableLayoutPanelMain";
	tableLayoutPanelMain.RowCount = 10;
	tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 5F));
	tableLayoutPanelMain.RowStyles.Add(new RowStyle());
	tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 5F));
	tableLayoutPanelMain.RowStyles.Add(new RowStyle());
	tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 5F));
	tableLayoutPanelMain.RowStyles.Add(new RowStyle());
	tableLayoutPanelMain.RowStyles.Add(new RowStyle());
	tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 5F));
	tableLayoutPanelMain.RowStyles.Add(new RowStyle());
	tableLayoutPanelMain.RowStyles.Add(new RowStyle());
	tableLayoutPanelMain.Size = new System.Drawing.Size(480, 256);
	tableLayoutPanelMain.TabIndex = 0;
	// 
	// lineLabelNegativeFormat
	// 
	tableLayoutPanelMain.SetColumnSpan(lineLabelNegativeFormat, 4);
	this.lineLabelNegativeFormat.Dock = DockStyle.Top;
	this.lineLabelNegativeFormat.Location = new System.Drawing.Point(3, 168);
	this.lineLabelNegativeFormat.Name = "lineLabelNegativeFormat";
	this.lineLabelNegativeFormat.Size = new System.Drawing.Size(474, 15);
	this.lineLabelNegativeFormat.TabIndex = 9;
	this.lineLabelNegativeFormat.TabStop = false;
	this.lineLabelNegativeFormat.Text = "Negative bar format";
	// 
	// tableLayoutPanelNegativeFormat
	// 
	tableLayoutPanelNegativeFormat.AutoSize = true;
	tableLayoutPanelNegativeFormat.AutoSizeMode = AutoSizeMode.GrowAndShrink;
	tableLayoutPanelNegativeFormat.ColumnCount = 4;
	tableLayoutPanelMain.SetColumnSpan(tableLayoutPanelNegativeFormat, 4);
	tableLayoutPanelNegativeFormat.ColumnStyles.Add(new ColumnStyle());
	tableLayoutPanelNegativeFormat.ColumnStyles.Add(new ColumnStyle());
	tableLayoutPanelNegativeFormat.ColumnStyles.Add(new ColumnStyle());
	tableLayoutPanelNegativeFormat.ColumnStyles.Add(new ColumnStyle());
	tableLayoutPanelNegativeFormat.Controls.Add(labelNegativeBorderType, 0, 3);
	tableLayoutPanelNegativeFormat.Controls.Add(labelNegativeFillType, 0, 1);
	tableLayoutPanelNegativeFormat.Controls.Add(comboBoxNegativeColorType, 1, 1);
	tableLayoutPanelNegativeFormat.Controls.Add(labelNegativeFillColor, 2, 1);
	tableLayoutPanelNegativeFormat.Controls.Add(colorPickerNegativeFillColor, 3, 1);
	tableLayoutPanelNegativeFormat.Controls.Add(comboBoxNegativeBorderColorType, 1, 3);
	tableLayoutPanelNegativeFormat.Controls.Add(labelNegativeBorderColor, 2, 3);
	tableLayoutPanelNegativeFormat.Controls.Add(colorPickerNegativeBorderColor, 3, 3);
	tableLayoutPanelNegativeFormat.Location = new System.Drawing.Point(3, 189);
	tableLayoutPanelNegativeFormat.Name = "tableLayoutPanelNegativeFormat";
	tableLayoutPanelNegativeFormat.RowCount = 4;
	tableLayoutPanelNegativeFormat.RowStyles.Add(new RowStyle(SizeType.Absolute, 5F));
	tableLayoutPanelNegativeFormat.RowStyles.Add(new RowStyle());
	tableLayoutPanelNegativeFormat.RowStyles.Add(new RowStyle(SizeType.Absolute, 5F));
	tableLayoutPanelNegativeFormat.RowStyles.Add(new RowStyle());
	tableLayoutPanelNegativeFormat.Size = new System.Drawing.Size(328, 64);
	tableLayoutPanelNegativeFormat.TabIndex = 8;
	// 
	// labelNegativeBorderType
	// 
	labelNegativeBorderType.Anchor = AnchorStyles.Left;
	labelNegativeBorderType.AutoSize = true;
	labelNegativeBorderType.Location = new System.Drawing.Point(3, 44);
	labelNegativeBorderType.Margin = new Padding(3, 0, 0, 0);
	labelNegativeBorderType.Name = "labelNegativeBorderType";
	labelNegativeBorderType.Size = new System.Drawing.Size(41, 13);
	labelNegativeBorderType.TabIndex = 4;
	labelNegativeBorderType.Text = "&Border:";
	// 
	// labelNegativeFillType
	// 
	labelNegativeFillType.Anchor = AnchorStyles.Left;
	labelNegativeFillType.AutoSize = true;
	labelNegativeFillType.Location = new System.Drawing.Point(3, 12);
	labelNegativeFillType.Margin = new Padding(3, 0, 0, 0);
	labelNegativeFillType.Name = "labelNegativeFillType";
	labelNegativeFillType.Size = new System.Drawing.Size(22, 13);
	labelNegativeFillType.TabIndex = 0;
	labelNegativeFillType.Text = "&Fill:";
	// 
	// comboBoxNegativeColorType
	// 
	comboBoxNegativeColorType.DropDownStyle = ComboBoxStyle.DropDownList;
	comboBoxNegativeColorType.FormattingEnabled = true;
	comboBoxNegativeColorType.Location = new System.Drawing.Point(47, 8);
	comboBoxNegativeColorType.Name = "comboBoxNegativeColorType";
	comboBoxNegativeColorType.Size = new System.Drawing.Size(108, 21);
	comboBoxNegativeColorType.TabIndex = 1;
	comboBoxNegativeColorType.SelectedIndexChanged += new System.EventHandler(onControlValueChanged);
	// 
	// labelNegativeFillColor
	// 
	labelNegativeFillColor.Anchor = AnchorStyles.Left;
	labelNegativeFillColor.AutoSize = true;
	labelNegativeFillColor.Location = new System.Drawing.Point(168, 12);
	labelNegativeFillColor.Margin = new Padding(10, 0, 0, 0);
	labelNegativeFillColor.Name = "labelNegativeFillColor";
	labelNegativeFillColor.Size = new System.Drawing.Size(34, 13);
	labelNegativeFillColor.TabIndex = 2;
	labelNegativeFillColor.Text = "&Color:";
	// 
	// colorPickerNegativeFillColor
	// 
	colorPickerNegativeFillColor.Location = new System.Drawing.Point(205, 8);
	colorPickerNegativeFillColor.Name = "colorPickerNegativeFillColor";
	colorPickerNegativeFillColor.Size = new System.Drawing.Size(120, 21);
	colorPickerNegativeFillColor.TabIndex = 3;
	colorPickerNegativeFillColor.Text = "themeColorPickerDropDown1";
	colorPickerNegativeFillColor.ThemeColorChanged += new EventHandler(onThemeColorChanged);
	// 
	// comboBoxNegativeBorderColorType
	// 
	comboBoxNegativeBorderColorType.DropDownStyle = ComboBoxStyle.DropDownList;
	comboBoxNegativeBorderColorType.FormattingEnabled = true;
	comboBoxNegativeBorderColorType.Location = new System.Drawing.Point(47, 40);
	comboBoxNegativeBorderColorType.Name = "comboBoxNegativeBorderColorType";
	comboBoxNegativeBorderColorType.Size = new System.Drawing.Size(108, 21);
	comboBoxNegativeBorderColorType.TabIndex = 5;
	comboBoxNegativeBorderColorType.SelectedIndexChanged += new System.EventHandler(onControlValueChanged);
	// 
	// labelNegativeBorderColor
	// 
	labelNegativeBorderColor.Anchor = AnchorStyles.Left;
	labelNegativeBorderColor.AutoSize = true;
	labelNegativeBorderColor.Location = new System.Drawing.Point(168, 44);
	labelNegativeBorderColor.Margin = new Padding(10, 0, 0, 0);
	labelNegativeBorderColor.Name = "labelNegativeBorderColor";
	labelNegativeBorderColor.Size = new System.Drawing.Size(34, 13);
	labelNegativeBorderColor.TabIndex = 6;
	labelNegativeBorderColor.Text = "&Color:";
	// 
	// colorPickerNegativeBorderColor
	// 
	colorPickerNegativeBorderColor.Location = new System.Drawing.Point(205, 40);
	colorPickerNegativeBorderColor.Name = "colorPickerNegativeBorderColor";
	colorPickerNegativeBorderColor.Size = new System.Drawing.Size(120, 21);
	colorPickerNegativeBorderColor.TabIndex = 7;
	colorPickerNegativeBorderColor.Text = "themeColorPickerDropDown1";
	colorPickerNegativeBorderColor.ThemeColorChanged += new EventHandler(onThemeColorChanged);
	// 
	// lineLabelBarFormat
	// 
	tableLayoutPanelMain.SetColumnSpan(lineLabelBarFormat, 4);
	this.lineLabelBarFormat.Dock = DockStyle.Top;
	this.lineLabelBarFormat.Location = new System.Drawing.Point(3, 72);
	this.lineLabelBarFormat.Name = "lineLabelBarFormat";
	this.lineLabelBarFormat.Size = new System.Drawing.Size(474, 15);
	this.lineLabelBarFormat.TabIndex = 6;
	this.lineLabelBarFormat.TabStop = false;
	this.lineLabelBarFormat.Text = "Bar format";
	// 
	// textBoxMinimum
	// 
	textBoxMinimum.Dock = DockStyle.Fill;
	textBoxMinimum.Location = new System.Drawing.Point(60, 8);
	textBoxMinimum.Name = "textBoxMinimum";
	textBoxMinimum.Size = new System.Drawing.Size(216, 20);
	textBoxMinimum.TabIndex = 1;
	// 
	// comboBoxMinimumType
	// 
	comboBoxMinimumType.DropDownStyle = ComboBoxStyle.DropDownList;
	comboBoxMinimumType.FormattingEnabled = true;
	comboBoxMinimumType.Location = new System.Drawing.Point(289, 8);
	comboBoxMinimumType.Margin = new Padding(10, 3, 3, 3);
	comboBoxMinimumType.Name = "comboBoxMinimumType";
	comboBoxMinimumType.Size = new System.Drawing.Size(100, 21);
	comboBoxMinimumType.TabIndex = 2;
	comboBoxMinimumType.SelectedIndexChanged += new System.EventHandler(onControlValueChanged);
	// 
	// labelMinimum
	// 
	labelMinimum.Anchor = AnchorStyles.Left;
	labelMinimum.AutoSize = true;
	labelMinimum.Location = new System.Drawing.Point(3, 12);
	labelMinimum.Margin = new Padding(3, 0, 0, 0);
	labelMinimum.Name = "labelMinimum";
	labelMinimum.Size = new System.Drawing.Size(51, 13);
	labelMinimum.TabIndex = 0;
	labelMinimum.Text = "M&inimum:";
	// 
	// labelMaximum
	// 
	labelMaximum.Anchor = AnchorStyles.Left;
	labelMaximum.AutoSize = true;
	labelMaximum.Location = new System.Drawing.Point(3, 44);
	labelMaximum.Margin = new Padding(3, 0, 0, 0);
	labelMaximum.Name = "labelMaximum";
	labelMaximum.Size = new System.Drawing.Size(54, 13);
	labelMaximum.TabIndex = 3;
	labelMaximum.Text = "M&aximum:";
	// 
	// comboBoxMaximumType
	// 
	comboBoxMaximumType.DropDownStyle = ComboBoxStyle.DropDownList;
	comboBoxMaximumType.FormattingEnabled = true;
	comboBoxMaximumType.Location = new System.Drawing.Point(289, 40);
	comboBoxMaximumType.Margin = new Padding(10, 3, 3, 3);
	comboBoxMaximumType.Name = "comboBoxMaximumType";
	comboBoxMaximumType.Size = new System.Drawing.Size(100, 21);
	comboBoxMaximumType.TabIndex = 5;
	comboBoxMaximumType.SelectedIndexChanged += new System.EventHandler(onControlValueChanged);
	// 
	// textBoxMaximum
	// 
	textBoxMaximum.Dock = DockStyle.Fill;
	textBoxMaximum.Location = new System.Drawing.Point(60, 40);
	textBoxMaximum.Name = "textBoxMaximum";
	textBoxMaximum.Size = new System.Drawing.Size(216, 20);
	textBoxMaximum.TabIndex = 4;
	// 
	// tableLayoutPanelBarFormat
	// 
	tableLayoutPanelBarFormat.AutoSize = true;
	tableLayoutPanelBarFormat.AutoSizeMode = AutoSizeMode.GrowAndShrink;
	tableLayoutPanelBarFormat.ColumnCount = 4;
	tableLayoutPanelMain.SetColumnSpan(tableLayoutPanelBarFormat, 4);
	tableLayoutPanelBarFormat.ColumnStyles.Add(new ColumnStyle());
	tableLayoutPanelBarFormat.ColumnStyles.Add(new ColumnStyle());
	tableLayoutPanelBarFormat.ColumnStyles.Add(new ColumnStyle());
	tableLayoutPanelBarFormat.ColumnStyles.Add(new ColumnStyle());
	tableLayoutPanelBarFormat.Controls.Add(labelBorderType, 0, 3);
	tableLayoutPanelBarFormat.Controls.Add(labelFillType, 0, 1);
	tableLayoutPanelBarFormat.Controls.Add(comboBoxFillType, 1, 1);
	tableLayoutPanelBarFormat.Controls.Add(labelFillColor, 2, 1);
	tableLayoutPanelBarFormat.Controls.Add(colorPickerFillColor, 3, 1);
	tableLayoutPanelBarFormat.Controls.Add(comboBoxBorderType, 1, 3);
	tableLayoutPanelBarFormat.Controls.Add(labelBorderColor, 2, 3);
	tableLayoutPanelBarFormat.Controls.Add(colorPickerBorderColor, 3, 3);
	tableLayoutPanelBarFormat.Location = new System.Drawing.Point(3, 93);
	tableLayoutPanelBarFormat.Name = "tableLayoutPanelBarFormat";
	tableLayoutPanelBarFormat.RowCount = 4;
	tableLayoutPanelBarFormat.RowStyles.Add(new RowStyle(SizeType.Absolute, 5F));
	tableLayoutPanelBarFormat.RowStyles.Add(new RowStyle());
	tableLayoutPanelBarFormat.RowStyles.Add(new RowStyle(SizeType.Absolute, 5F));
	tableLayoutPanelBarFormat.RowStyles.Add(new RowStyle());
	tableLayoutPanelBarFormat.Size = new System.Drawing.Size(328, 64);
	tableLayoutPanelBarFormat.TabIndex = 7;
	// 
	// labelBorderType
	// 
	labelBorderType.Anchor = AnchorStyles.Left;
	labelBorderType.AutoSize = true;
	labelBorderType.Location = new System.Drawing.Point(3, 44);
	labelBorderType.Margin = new Padding(3, 0, 0, 0);
	labelBorderType.Name = "labelBorderType";
	labelBorderType.Size = new System.Drawing.Size(41, 13);
	labelBorderType.TabIndex = 4;
	labelBorderType.Text = "&Border:";
	// 
	// labelFillType
	// 
	labelFillType.Anchor = AnchorStyles.Left;
	labelFillType.AutoSize = true;
	labelFillType.Location = new System.Drawing.Point(3, 12);
	labelFillType.Margin = new Padding(3, 0, 0, 0);
	labelFillType.Name = "labelFillType";
	labelFillType.Size = new System.Drawing.Size(22, 13);
	labelFillType.TabIndex = 0;
	labelFillType.Text = "&Fill:";
	// 
	// comboBoxFillType
	// 
	comboBoxFillType.DropDownStyle = ComboBoxStyle.DropDownList;
	comboBoxFillType.FormattingEnabled = true;
	comboBoxFillType.Location = new System.Drawing.Point(47, 8);
	comboBoxFillType.Name = "comboBoxFillType";
	comboBoxFillType.Size = new System.Drawing.Size(108, 21);
	comboBoxFillType.TabIndex = 1;
	comboBoxFillType.SelectedIndexChanged += new System.EventHandler(onControlValueChanged);
	// 
	// labelFillColor
	// 
	labelFillColor.Anchor = AnchorStyles.Left;
	labelFillColor.AutoSize = true;
	labelFillColor.Location = new System.Drawing.Point(168, 12);
	labelFillColor.Margin = new Padding(10, 0, 0, 0);
	labelFillColor.Name = "labelFillColor";
	labelFillColor.Size = new System.Drawing.Size(34, 13);
	labelFillColor.TabIndex = 2;
	labelFillColor.Text = "&Color:";
	// 
	// colorPickerFillColor
	// 
	colorPickerFillColor.Location = new System.Drawing.Point(205, 8);
	colorPickerFillColor.Name = "colorPickerFillColor";
	colorPickerFillColor.Size = new System.Drawing.Size(120, 21);
	colorPickerFillColor.TabIndex = 3;
	colorPickerFillColor.Text = "themeColorPickerDropDown1";
	colorPickerFillColor.ThemeColorChanged += new System.EventHandler(onThemeColorChanged);
	// 
	// comboBoxBorderType
	// 
	comboBoxBorderType.DropDownStyle = ComboBoxStyle.DropDownList;
	comboBoxBorderType.FormattingEnabled = true;
	comboBoxBorderType.Location = new System.Drawing.Point(47, 40);
	comboBoxBorderType.Name = "comboBoxBorderType";
	comboBoxBorderType.Size = new System.Drawing.Size(108, 21);
	comboBoxBorderType.TabIndex = 5;
	comboBoxBorderType.SelectedIndexChanged += new System.EventHandler(onControlValueChanged);
	// 
	// labelBorderColor
	// 
	labelBorderColor.Anchor = AnchorStyles.Left;
	labelBorderColor.AutoSize = true;
	labelBorderColor.Location = new System.Drawing.Point(168, 44);
	labelBorderColor.Margin = new Padding(10, 0, 0, 0);
	labelBorderColor.Name = "labelBorderColor";
	labelBorderColor.Size = new System.Drawing.Size(34, 13);
	labelBorderColor.TabIndex = 6;
	labelBorderColor.Text = "&Color:";
	// 
	// colorPickerBorderColor
	// 
	colorPickerBorderColor.Location = new System.Drawing.Point(205, 40);
	colorPickerBorderColor.Name = "colorPickerBorderColor";
	colorPickerBorderColor.Size = new System.Drawing.Size(120, 21);
	colorPickerBorderColor.TabIndex = 7;
	colorPickerBorderColor.Text = "themeColorPickerDropDown1";
	colorPickerBorderColor.ThemeColorChanged += new System.EventHandler(onThemeColorChanged);
	// 
	// PanelCFDatabar
	// 
	AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
	AutoScaleMode = AutoScaleMode.Font;
	AutoSize = true;
	Controls.Add(tableLayoutPanelMain);
	Margin = new Padding(0);
	Name = "PanelCFDatabar";
	Size = new System.Drawing.Size(480, 480);
	tableLayoutPanelMain.ResumeLayout(false);
	tableLayoutPanelMain.PerformLayout();
	tableLayoutPanelNegativeFormat.ResumeLayout(false);
	tableLayoutPanelNegativeFormat.PerformLayout();
	tableLayoutPanelBarFormat.ResumeLayout(false);
	tableLayoutPanelBarFormat.PerformLayout();
	ResumeLayout(false);
	PerformLayout();
}

} // class DataBarConditionPanel

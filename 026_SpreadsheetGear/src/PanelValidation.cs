/*
 * Edits the data validation of the selected worksheet range through a tab control whose three
 * pages (criteria, input message, error alert) are covered by three sub-panels. The sub-panels are
 * registered as children of this panel, not of the tab pages, and the tab pages' Layout events
 * move them into place. A shared ValidationSettings object is loaded from the workbook set and
 * pushed into the sub-panels. Any edit in a sub-panel calls back through OnControlChanged, which
 * refreshes visibility and button state and writes the UI back into that object. Apply and Clear
 * build commands against the current selection. PanelValidationCriteria is the criteria sub-panel,
 * whose visible fields and label texts depend on the chosen type and operator.
 */
using System.Windows.Forms; using System;using System.Drawing;using SpreadsheetGear;using System.ComponentModel;internal class PanelValidation:SpreadsheetGearPanel{private System.ComponentModel.IContainer components;private ValidationSettings validationSettings;System.Windows.Forms.Button buttonClear;
System.Windows.Forms.Button buttonApply;System.Windows.Forms.TableLayoutPanel tableLayoutPanelButtons;
System.Windows.Forms.TabPage tabPageErrorAlert;private PanelValidationCriteria panelValidationCriteria;private PanelValidationInputMessage panelValidationInputMessage;private PanelValidationErrorAlert panelValidationErrorAlert;private bool commandSucceeded;System.Windows.Forms.TabPage tabPageInputMessage;
System.Windows.Forms.TabControl tabControlMain;System.Windows.Forms.TableLayoutPanel tableLayoutPanelMain;
System.Windows.Forms.TabPage tabPageCriteria;protected override void Dispose(bool disposing){if(disposing&&components!=null){
components.Dispose();}base.Dispose(disposing);}
private void InitializeComponent(){tableLayoutPanelMain=new System.Windows.Forms.TableLayoutPanel();
this.tabControlMain=new System.Windows.Forms.TabControl();this.tabPageCriteria=new System.Windows.Forms.TabPage();
this.tabPageInputMessage=new System.Windows.Forms.TabPage();this.tabPageErrorAlert=new System.Windows.Forms.TabPage();this.tableLayoutPanelButtons=new System.Windows.Forms.TableLayoutPanel();
this.buttonApply=new System.Windows.Forms.Button();this.buttonClear=new System.Windows.Forms.Button();
tableLayoutPanelMain.SuspendLayout();this.tabControlMain.SuspendLayout();this.tableLayoutPanelButtons.SuspendLayout();this.SuspendLayout();
tableLayoutPanelMain.ColumnCount=1;tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent,100f));
tableLayoutPanelMain.Controls.Add(this.tabControlMain,0,0);tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelButtons,0,1);
tableLayoutPanelMain.Dock=System.Windows.Forms.DockStyle.Fill;tableLayoutPanelMain.Location=new System.Drawing.Point(0,0);
tableLayoutPanelMain.Margin=new System.Windows.Forms.Padding(0);tableLayoutPanelMain.MinimumSize=new System.Drawing.Size(280,220);tableLayoutPanelMain.Name="tableLayoutPanelMain";
tableLayoutPanelMain.Padding=new System.Windows.Forms.Padding(8);tableLayoutPanelMain.RowCount=2;tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent,100f));
tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute,20f));
tableLayoutPanelMain.Size=new System.Drawing.Size(480,480);tableLayoutPanelMain.TabIndex=0;
this.tabControlMain.Controls.Add(this.tabPageCriteria);this.tabControlMain.Controls.Add(this.tabPageInputMessage);this.tabControlMain.Controls.Add(this.tabPageErrorAlert);
this.tabControlMain.Dock=System.Windows.Forms.DockStyle.Fill;this.tabControlMain.Location=new System.Drawing.Point(11,11);
this.tabControlMain.Name="tabControlMain";this.tabControlMain.SelectedIndex=0;this.tabControlMain.Size=new System.Drawing.Size(458,423);
this.tabControlMain.TabIndex=0;this.tabControlMain.SelectedIndexChanged+=new System.EventHandler(tabControlMain_SelectedIndexChanged);this.tabPageCriteria.Location=new System.Drawing.Point(4,22);
this.tabPageCriteria.Name="tabPageCriteria";this.tabPageCriteria.Padding=new System.Windows.Forms.Padding(3);this.tabPageCriteria.Size=new System.Drawing.Size(450,397);
this.tabPageCriteria.TabIndex=0;this.tabPageCriteria.Text="Criteria";this.tabPageCriteria.UseVisualStyleBackColor=true;this.tabPageCriteria.Layout+=new System.Windows.Forms.LayoutEventHandler(tabPage_Layout);
this.tabPageInputMessage.Location=new System.Drawing.Point(4,22);this.tabPageInputMessage.Name="tabPageInputMessage";
this.tabPageInputMessage.Padding=new System.Windows.Forms.Padding(3);this.tabPageInputMessage.Size=new System.Drawing.Size(450,397);
this.tabPageInputMessage.TabIndex=1;this.tabPageInputMessage.Text="Input Message";this.tabPageInputMessage.UseVisualStyleBackColor=true;this.tabPageInputMessage.Layout+=new System.Windows.Forms.LayoutEventHandler(tabPage_Layout);
this.tabPageErrorAlert.Location=new System.Drawing.Point(4,22);this.tabPageErrorAlert.Name="tabPageErrorAlert";
this.tabPageErrorAlert.Padding=new System.Windows.Forms.Padding(3);this.tabPageErrorAlert.Size=new System.Drawing.Size(450,397);
this.tabPageErrorAlert.TabIndex=2;this.tabPageErrorAlert.Text="Error Alert";this.tabPageErrorAlert.UseVisualStyleBackColor=true;this.tabPageErrorAlert.Layout+=new System.Windows.Forms.LayoutEventHandler(tabPage_Layout);
this.tableLayoutPanelButtons.Anchor=((System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Bottom|System.Windows.Forms.AnchorStyles.Right));this.tableLayoutPanelButtons.AutoSize=true;
this.tableLayoutPanelButtons.AutoSizeMode=System.Windows.Forms.AutoSizeMode.GrowAndShrink;this.tableLayoutPanelButtons.ColumnCount=2;
this.tableLayoutPanelButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());this.tableLayoutPanelButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
this.tableLayoutPanelButtons.Controls.Add(this.buttonApply,0,0);this.tableLayoutPanelButtons.Controls.Add(this.buttonClear,1,0);this.tableLayoutPanelButtons.Location=new System.Drawing.Point(307,440);
this.tableLayoutPanelButtons.Name="tableLayoutPanelButtons";this.tableLayoutPanelButtons.RowCount=1;this.tableLayoutPanelButtons.RowStyles.Add(new System.Windows.Forms.RowStyle());
this.tableLayoutPanelButtons.Size=new System.Drawing.Size(162,29);this.tableLayoutPanelButtons.TabIndex=1;this.buttonApply.AutoSize=true;
this.buttonApply.AutoSizeMode=System.Windows.Forms.AutoSizeMode.GrowAndShrink;this.buttonApply.Location=new System.Drawing.Point(3,3);
this.buttonApply.MinimumSize=new System.Drawing.Size(75,0);this.buttonApply.Name="buttonApply";this.buttonApply.Size=new System.Drawing.Size(75,23);
this.buttonApply.TabIndex=0;this.buttonApply.Text="&Apply";this.buttonApply.UseVisualStyleBackColor=true;this.buttonApply.Click+=new System.EventHandler(button_Click);
this.buttonClear.AutoSize=true;this.buttonClear.AutoSizeMode=System.Windows.Forms.AutoSizeMode.GrowAndShrink;this.buttonClear.Location=new System.Drawing.Point(84,3);
this.buttonClear.MinimumSize=new System.Drawing.Size(75,0);this.buttonClear.Name="buttonClear";this.buttonClear.Size=new System.Drawing.Size(75,23);
this.buttonClear.TabIndex=1;this.buttonClear.Text="&Clear";this.buttonClear.UseVisualStyleBackColor=true;this.buttonClear.Click+=new System.EventHandler(button_Click);
AutoScaleDimensions=new System.Drawing.SizeF(6f,13f);AutoScaleMode=System.Windows.Forms.AutoScaleMode.Font;Controls.Add(tableLayoutPanelMain);
Name="PanelValidation";Size=new System.Drawing.Size(480,480);tableLayoutPanelMain.ResumeLayout(false);
tableLayoutPanelMain.PerformLayout();this.tabControlMain.ResumeLayout(false);this.tableLayoutPanelButtons.ResumeLayout(false);
this.tableLayoutPanelButtons.PerformLayout();this.ResumeLayout(false);}public PanelValidation():this(null){}
/// <summary>
/// InitializeComponent must run before the sub-panels are created, because RegisterControl adds
/// them after the tab control and brings them to the front so they draw above it.
/// </summary>
internal PanelValidation(IWorkbookSetSource A_0):base(A_0){InitializeComponent();
this.InitializePanel();validationSettings=new ValidationSettings();
RegisterControl(panelValidationCriteria=new PanelValidationCriteria(this));
RegisterControl(panelValidationInputMessage=new PanelValidationInputMessage(this));RegisterControl(panelValidationErrorAlert=new PanelValidationErrorAlert(this));}
/// <summary>
/// When range editing is not allowed, the whole panel is disabled and nothing is refreshed. Passing
/// false, false leaves validationSettings untouched, and Apply is only enabled if the selection has
/// no validation defined.
/// </summary>
internal override void WorkbookSetChanged(){Enabled=worksheet.ShouldAllowRangeEditing();if(Enabled)DoUpdateControls(false,false);}
/// <summary>
/// Controls are filled between BeginUpdate and EndUpdate so their change events are dropped by
/// IsUpdating in OnControlChanged and do not overwrite validationSettings while it is being loaded.
/// If Load returns false, the controls keep their previous values and are only refreshed.
/// </summary>
internal override void DoApply(){UpdateTabIndex();if(validationSettings.Load(WorkbookSetSource)){BeginUpdate();try{DoUpdateControls(validationSettings);}finally{EndUpdate();}DoUpdateControls(false,false);}}
/// <summary>
/// Each sub-panel writes its own part of the UI into the given settings object, which is either the
/// shared validationSettings or a command's settings.
/// </summary>
private void DoApply(ValidationSettings A_0){panelValidationCriteria.DoApply(A_0);panelValidationInputMessage.DoApply(A_0);panelValidationErrorAlert.DoApply(A_0);}
/// <summary>
/// Nothing happens without a selection. Any sender other than the Clear button is treated as Apply,
/// whose command settings are filled from the UI before it executes. commandSucceeded is read
/// afterwards by button_Click.
/// </summary>
internal override void DoAction(object A_0){if(HasRange){if(A_0==(object)buttonClear){ClearValidationCommand clearCommand=new ClearValidationCommand(GetRange());commandSucceeded=ExecuteCommand(clearCommand);return;}ApplyValidationCommand applyCommand=new ApplyValidationCommand(GetRange());
DoApply(applyCommand.GetSettings());commandSucceeded=ExecuteCommand(applyCommand);}}
private void DoUpdateControls(ValidationSettings A_0){panelValidationCriteria.DoUpdateControls(A_0);panelValidationInputMessage.DoUpdateControls(A_0);
// A user edit forces Apply enabled and copies the UI into validationSettings, so the next refresh
// sees the edited values.
panelValidationErrorAlert.DoUpdateControls(A_0);}internal void OnControlChanged(object A_0,System.EventArgs A_1){if(!IsUpdating())
DoUpdateControls(true,true);}internal override System.Windows.Forms.IButtonControl AcceptButton
{get{return buttonApply;}}
internal override AutoHelpAssistantTopicID HelpFileTopicID{get{return AutoHelpAssistantTopicID.Range_Worksheet_Dialog_Data_Validation;}}
internal override string HelpAssistantDefaultSearchString{get{return"Use the Apply or Clear buttons to update validation";}}
private bool HasRange{get{return worksheet.HasSelection();}}
private IRange GetRange(){return worksheet.GetSelectedRange();}
/// <summary>
/// A_0 forces Apply enabled, and A_1 writes the UI state into validationSettings. Sub-panel
/// visibility is refreshed before the write, so the write uses the fields as they are now shown.
/// </summary>
private void DoUpdateControls(bool A_0,bool A_1){BeginUpdate();try{panelValidationCriteria.DoUpdateControls();
panelValidationInputMessage.DoUpdateControls();panelValidationErrorAlert.DoUpdateControls();
// Example: after loading a range that already has validation, A_0 is false and ValidationDefined
// is true, so Apply stays disabled until the user edits a control.
WinFormsUtil.EnableOrDisableOrHideAsChanged(buttonApply,true,A_0||!GetRange().ValidationDefined);
WinFormsUtil.EnableOrDisableOrHideAsChanged(buttonClear,true,GetRange().HasValidation);
if(A_1)DoApply(validationSettings);}finally{EndUpdate();}}
/// <summary>
/// The sub-panel sits on this panel, not on a tab page, so BringToFront keeps it above the tab
/// control. The Window colour matches the tab page background.
/// </summary>
private void RegisterControl(System.Windows.Forms.Control A_0){A_0.BackColor=System.Drawing.SystemColors.Window;
Controls.Add(A_0);A_0.BringToFront();}
/// <summary>
/// The tab index decides which sub-panel is shown: 0 is criteria, 1 is input message, 2 is error
/// alert. This order follows the order the pages were added to the tab control.
/// </summary>
private void UpdateTabIndex(){int selectedIndex=this.tabControlMain.SelectedIndex;WinFormsUtil.EnableOrDisableOrHideAsChanged(panelValidationCriteria,0==selectedIndex,true);WinFormsUtil.EnableOrDisableOrHideAsChanged(panelValidationInputMessage,1==selectedIndex,true);
WinFormsUtil.EnableOrDisableOrHideAsChanged(panelValidationErrorAlert,2==selectedIndex,true);
}private void tabControlMain_SelectedIndexChanged(object A_0,System.EventArgs A_1){UpdateTabIndex();}private void tabPage_Layout(object A_0,System.Windows.Forms.LayoutEventArgs A_1){if(A_0==(object)tabPageCriteria)
UpdatePanelBounds(tabPageCriteria,panelValidationCriteria);else if(A_0==(object)tabPageInputMessage)UpdatePanelBounds(tabPageInputMessage,panelValidationInputMessage);
else if(A_0==(object)tabPageErrorAlert)UpdatePanelBounds(tabPageErrorAlert,panelValidationErrorAlert);}
/// <summary>
/// A_1 is null when Layout fires inside InitializeComponent, before the constructor creates the
/// sub-panels. Page coordinates are relative to the tab control, so its offset is added. Example:
/// control at (11,11) and page at (4,22) place the sub-panel at (15,33), sized 450 by 397.
/// </summary>
private void UpdatePanelBounds(System.Windows.Forms.TabPage A_0,System.Windows.Forms.Control A_1){if(A_1!=null)
WinFormsUtil.SetBounds(A_1,tabControlMain.Left+A_0.Left,tabControlMain.Top+A_0.Top,A_0.Width,A_0.Height);
}
/// <summary>
/// commandSucceeded is preset to true, so a click that executes no command counts as success. If a
/// command fails, the buttons get back the enabled states captured before the click.
/// </summary>
private void button_Click(object A_0,System.EventArgs A_1){bool applyEnabled=buttonApply.Enabled;bool clearEnabled=buttonClear.Enabled;
commandSucceeded=true;base.OnButtonClick(A_0);if(!commandSucceeded)
{WinFormsUtil.EnableOrDisableOrHideAsChanged(buttonClear,true,clearEnabled);
WinFormsUtil.EnableOrDisableOrHideAsChanged(buttonApply,true,applyEnabled);
}}}
/// <summary>
/// Criteria sub-panel that maps ValidationSettings to the type and operator combo boxes, two
/// formula text boxes and two check boxes. Every edit is forwarded to the owning PanelValidation.
/// </summary>
internal class PanelValidationCriteria:SpreadsheetGearPanel{private System.ComponentModel.IContainer components;
System.Windows.Forms.Label labelType;System.Windows.Forms.TableLayoutPanel tableLayoutPanelCriteria;
System.Windows.Forms.Label labelFormula1;System.Windows.Forms.TextBox textBoxFormula1;
System.Windows.Forms.TextBox textBoxFormula2;System.Windows.Forms.Label labelFormula2;
System.Windows.Forms.ComboBox comboBoxType;System.Windows.Forms.ComboBox comboBoxOperator;
System.Windows.Forms.Label labelOperator;System.Windows.Forms.TableLayoutPanel tableLayoutPanelCriteriaOptions;
CheckBoxEx checkBoxIgnoreBlank;CheckBoxEx checkBoxInCellDropdown;private readonly PanelValidation panelValidation;protected override void Dispose(bool disposing){if(disposing&&components!=null){
components.Dispose();}base.Dispose(disposing);}
private void InitializeComponent(){tableLayoutPanelCriteria=new System.Windows.Forms.TableLayoutPanel();
this.labelType=new System.Windows.Forms.Label();this.labelOperator=new System.Windows.Forms.Label();
this.labelFormula1=new System.Windows.Forms.Label();this.labelFormula2=new System.Windows.Forms.Label();
this.textBoxFormula1=new System.Windows.Forms.TextBox();this.textBoxFormula2=new System.Windows.Forms.TextBox();
this.comboBoxType=new System.Windows.Forms.ComboBox();this.comboBoxOperator=new System.Windows.Forms.ComboBox();
this.tableLayoutPanelCriteriaOptions=new System.Windows.Forms.TableLayoutPanel();this.checkBoxIgnoreBlank=new CheckBoxEx();
this.checkBoxInCellDropdown=new CheckBoxEx();tableLayoutPanelCriteria.SuspendLayout();this.tableLayoutPanelCriteriaOptions.SuspendLayout();
SuspendLayout();
tableLayoutPanelCriteria.AutoSize=true;tableLayoutPanelCriteria.AutoSizeMode=System.Windows.Forms.AutoSizeMode.GrowAndShrink;
tableLayoutPanelCriteria.ColumnCount=2;tableLayoutPanelCriteria.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
tableLayoutPanelCriteria.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent,100f));
tableLayoutPanelCriteria.Controls.Add(this.labelType,0,0);tableLayoutPanelCriteria.Controls.Add(this.labelOperator,0,3);
tableLayoutPanelCriteria.Controls.Add(this.labelFormula1,0,6);tableLayoutPanelCriteria.Controls.Add(this.labelFormula2,0,9);
tableLayoutPanelCriteria.Controls.Add(this.textBoxFormula1,0,7);tableLayoutPanelCriteria.Controls.Add(this.textBoxFormula2,0,10);
tableLayoutPanelCriteria.Controls.Add(this.comboBoxType,0,1);tableLayoutPanelCriteria.Controls.Add(this.comboBoxOperator,0,4);
tableLayoutPanelCriteria.Controls.Add(this.tableLayoutPanelCriteriaOptions,1,1);tableLayoutPanelCriteria.Dock=System.Windows.Forms.DockStyle.Fill;
tableLayoutPanelCriteria.Location=new System.Drawing.Point(0,0);tableLayoutPanelCriteria.Name="tableLayoutPanelCriteria";
tableLayoutPanelCriteria.Padding=new System.Windows.Forms.Padding(8);tableLayoutPanelCriteria.RowCount=11;
tableLayoutPanelCriteria.RowStyles.Add(new System.Windows.Forms.RowStyle());tableLayoutPanelCriteria.RowStyles.Add(new System.Windows.Forms.RowStyle());
tableLayoutPanelCriteria.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute,5f));
tableLayoutPanelCriteria.RowStyles.Add(new System.Windows.Forms.RowStyle());tableLayoutPanelCriteria.RowStyles.Add(new System.Windows.Forms.RowStyle());
tableLayoutPanelCriteria.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute,10f));
tableLayoutPanelCriteria.RowStyles.Add(new System.Windows.Forms.RowStyle());tableLayoutPanelCriteria.RowStyles.Add(new System.Windows.Forms.RowStyle());
tableLayoutPanelCriteria.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute,5f));
tableLayoutPanelCriteria.RowStyles.Add(new System.Windows.Forms.RowStyle());tableLayoutPanelCriteria.RowStyles.Add(new System.Windows.Forms.RowStyle());
tableLayoutPanelCriteria.Size=new System.Drawing.Size(480,480);tableLayoutPanelCriteria.TabIndex=1;
this.labelType.Anchor=System.Windows.Forms.AnchorStyles.Left;this.labelType.AutoSize=true;
this.labelType.Location=new System.Drawing.Point(11,8);this.labelType.Name="labelType";this.labelType.Size=new System.Drawing.Size(34,13);
this.labelType.TabIndex=0;this.labelType.Text="&Type:";this.labelOperator.Anchor=System.Windows.Forms.AnchorStyles.Left;
this.labelOperator.AutoSize=true;this.labelOperator.Location=new System.Drawing.Point(11,53);this.labelOperator.Name="labelOperator";
this.labelOperator.Size=new System.Drawing.Size(51,13);this.labelOperator.TabIndex=2;this.labelOperator.Text="&Operator:";
this.labelFormula1.AutoSize=true;tableLayoutPanelCriteria.SetColumnSpan(this.labelFormula1,2);this.labelFormula1.Location=new System.Drawing.Point(11,103);
this.labelFormula1.Name="labelFormula1";this.labelFormula1.Size=new System.Drawing.Size(70,13);this.labelFormula1.TabIndex=4;
this.labelFormula1.Text="Formula One:";this.labelFormula2.AutoSize=true;tableLayoutPanelCriteria.SetColumnSpan(this.labelFormula2,2);
this.labelFormula2.Location=new System.Drawing.Point(11,147);this.labelFormula2.Name="labelFormula2";
this.labelFormula2.Size=new System.Drawing.Size(71,13);this.labelFormula2.TabIndex=6;this.labelFormula2.Text="Formula Two:";
tableLayoutPanelCriteria.SetColumnSpan(this.textBoxFormula1,2);this.textBoxFormula1.Dock=System.Windows.Forms.DockStyle.Fill;
this.textBoxFormula1.Location=new System.Drawing.Point(11,119);this.textBoxFormula1.Name="textBoxFormula1";
this.textBoxFormula1.Size=new System.Drawing.Size(458,20);this.textBoxFormula1.TabIndex=5;this.textBoxFormula1.TextChanged+=new System.EventHandler(control_Changed);
tableLayoutPanelCriteria.SetColumnSpan(this.textBoxFormula2,2);this.textBoxFormula2.Dock=System.Windows.Forms.DockStyle.Fill;
this.textBoxFormula2.Location=new System.Drawing.Point(11,163);this.textBoxFormula2.Name="textBoxFormula2";
this.textBoxFormula2.Size=new System.Drawing.Size(458,20);this.textBoxFormula2.TabIndex=7;this.textBoxFormula2.TextChanged+=new System.EventHandler(control_Changed);
this.comboBoxType.DropDownStyle=System.Windows.Forms.ComboBoxStyle.DropDownList;this.comboBoxType.FormattingEnabled=true;
this.comboBoxType.Location=new System.Drawing.Point(11,24);this.comboBoxType.Name="comboBoxType";this.comboBoxType.Size=new System.Drawing.Size(160,21);
this.comboBoxType.TabIndex=1;this.comboBoxType.SelectedIndexChanged+=new System.EventHandler(control_Changed);this.comboBoxOperator.DropDownStyle=System.Windows.Forms.ComboBoxStyle.DropDownList;
this.comboBoxOperator.FormattingEnabled=true;this.comboBoxOperator.Location=new System.Drawing.Point(11,69);
this.comboBoxOperator.Name="comboBoxOperator";this.comboBoxOperator.Size=new System.Drawing.Size(160,21);this.comboBoxOperator.TabIndex=3;
this.comboBoxOperator.SelectedIndexChanged+=new System.EventHandler(control_Changed);this.tableLayoutPanelCriteriaOptions.AutoSize=true;
this.tableLayoutPanelCriteriaOptions.AutoSizeMode=System.Windows.Forms.AutoSizeMode.GrowAndShrink;this.tableLayoutPanelCriteriaOptions.ColumnCount=2;
this.tableLayoutPanelCriteriaOptions.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute,20f));
this.tableLayoutPanelCriteriaOptions.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());this.tableLayoutPanelCriteriaOptions.Controls.Add(this.checkBoxIgnoreBlank,1,0);
this.tableLayoutPanelCriteriaOptions.Controls.Add(this.checkBoxInCellDropdown,1,1);this.tableLayoutPanelCriteriaOptions.Location=new System.Drawing.Point(177,24);
this.tableLayoutPanelCriteriaOptions.Name="tableLayoutPanelCriteriaOptions";this.tableLayoutPanelCriteriaOptions.RowCount=2;tableLayoutPanelCriteria.SetRowSpan(this.tableLayoutPanelCriteriaOptions,4);
this.tableLayoutPanelCriteriaOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());this.tableLayoutPanelCriteriaOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
this.tableLayoutPanelCriteriaOptions.Size=new System.Drawing.Size(130,46);this.tableLayoutPanelCriteriaOptions.TabIndex=8;this.checkBoxIgnoreBlank.AutoSize=true;
this.checkBoxIgnoreBlank.Location=new System.Drawing.Point(23,3);this.checkBoxIgnoreBlank.Name="checkBoxIgnoreBlank";
this.checkBoxIgnoreBlank.Size=new System.Drawing.Size(85,17);this.checkBoxIgnoreBlank.TabIndex=0;this.checkBoxIgnoreBlank.Text="Ignore &blank";
this.checkBoxIgnoreBlank.UseVisualStyleBackColor=true;this.checkBoxIgnoreBlank.CheckedChanged+=new System.EventHandler(control_Changed);
this.checkBoxInCellDropdown.AutoSize=true;this.checkBoxInCellDropdown.Location=new System.Drawing.Point(23,26);this.checkBoxInCellDropdown.Name="checkBoxInCellDropdown";
this.checkBoxInCellDropdown.Size=new System.Drawing.Size(104,17);this.checkBoxInCellDropdown.TabIndex=1;this.checkBoxInCellDropdown.Text="&In-cell dropdown";
this.checkBoxInCellDropdown.UseVisualStyleBackColor=true;this.checkBoxInCellDropdown.CheckedChanged+=new System.EventHandler(control_Changed);
AutoScaleDimensions=new System.Drawing.SizeF(6f,13f);AutoScaleMode=System.Windows.Forms.AutoScaleMode.Font;Controls.Add(tableLayoutPanelCriteria);
Name="PanelValidationCriteria";Size=new System.Drawing.Size(480,480);tableLayoutPanelCriteria.ResumeLayout(false);
tableLayoutPanelCriteria.PerformLayout();this.tableLayoutPanelCriteriaOptions.ResumeLayout(false);this.tableLayoutPanelCriteriaOptions.PerformLayout();
ResumeLayout(false);PerformLayout();}internal PanelValidationCriteria(PanelValidation A_0):base(A_0.WorkbookSetSource)
{panelValidation=A_0;InitializeComponent();this.InitializePanel();WinFormsUtil.InitList(comboBoxType,WinFormsUtil.GetDisplayList(WinFormsUtil.ValidationTypeList));
// The combo boxes hold display text. Selections are converted back to enum values with
// GetValidationTypeValue and GetValidationOperatorValue, which read comboBoxType.Text and
// comboBoxOperator.Text.
SetItems(comboBoxType,WinFormsUtil.ValidationTypeList.Length);
WinFormsUtil.InitList(comboBoxOperator,WinFormsUtil.GetDisplayList(WinFormsUtil.ValidationOperatorList));
SetItems(comboBoxOperator,WinFormsUtil.ValidationOperatorList.Length);
}internal void DoUpdateControls(){bool showOperator;bool showIgnoreBlank;bool showInCellDropdown;bool hasFormulaOne;
// Visibility is derived from the current combo selections, not from stored settings, so it tracks
// edits the user has not applied.
bool hasFormulaTwo;string formulaOne;string formulaTwo;GetUIMetrics(out showOperator,out showIgnoreBlank,out showInCellDropdown,out hasFormulaOne,out hasFormulaTwo,out formulaOne,out formulaTwo);
WinFormsUtil.EnableOrDisableOrHideAsChanged(this.labelOperator,true,showOperator);WinFormsUtil.EnableOrDisableOrHideAsChanged(comboBoxOperator,true,showOperator);
WinFormsUtil.EnableOrDisableOrHideAsChanged(checkBoxIgnoreBlank,true,showIgnoreBlank);WinFormsUtil.EnableOrDisableOrHideAsChanged(checkBoxInCellDropdown,true,showInCellDropdown);
// Each label text is set before its enabled state. A formula box and its label are enabled only
// when GetUIMetrics produced a non-empty label for it.
this.labelFormula1.Text=formulaOne;this.labelFormula2.Text=formulaTwo;WinFormsUtil.EnableOrDisableOrHideAsChanged(this.labelFormula1,hasFormulaOne,true);
WinFormsUtil.EnableOrDisableOrHideAsChanged(this.textBoxFormula1,hasFormulaOne,true);WinFormsUtil.EnableOrDisableOrHideAsChanged(this.labelFormula2,hasFormulaTwo,true);
WinFormsUtil.EnableOrDisableOrHideAsChanged(textBoxFormula2,hasFormulaTwo,true);}internal void DoUpdateControls(ValidationSettings A_0){
// Setting these values raises change events. They reach OnControlChanged, which ignores them while
// the owner is between BeginUpdate and EndUpdate.
comboBoxType.Text=WinFormsUtil.GetValidationTypeText(A_0.ValidationType);
comboBoxOperator.Text=WinFormsUtil.GetValidationOperatorText(A_0.ValidationOperator);
WinFormsUtil.SetCheck(checkBoxIgnoreBlank,A_0.IgnoreBlank,true,true);WinFormsUtil.SetCheck(checkBoxInCellDropdown,A_0.InCellDropdown,true,true);
this.textBoxFormula1.Text=A_0.Formula1;textBoxFormula2.Text=A_0.Formula2;}internal void DoApply(ValidationSettings A_0){bool showOperator;
bool showIgnoreBlank;bool showInCellDropdown;bool hasFormulaOne;bool hasFormulaTwo;string formulaOne;
// Computed here so a formula box disabled for the current type and operator stores null instead of
// leftover text. Example: WholeNumber with Equal gives one label, so Formula2 becomes null.
string formulaTwo;GetUIMetrics(out showOperator,out showIgnoreBlank,out showInCellDropdown,out hasFormulaOne,out hasFormulaTwo,out formulaOne,out formulaTwo);
A_0.ValidationType=WinFormsUtil.GetValidationTypeValue(comboBoxType.Text);
A_0.ValidationOperator=WinFormsUtil.GetValidationOperatorValue(comboBoxOperator.Text);A_0.Formula1=hasFormulaOne?WinFormsUtil.GetText(this.textBoxFormula1,true):null;
A_0.Formula2=hasFormulaTwo?WinFormsUtil.GetText(textBoxFormula2,true):null;A_0.IgnoreBlank=checkBoxIgnoreBlank.Checked;
A_0.InCellDropdown=checkBoxInCellDropdown.Checked;}private void GetUIMetrics(out bool A_0,out bool A_1,out bool A_2,
out bool A_3,out bool A_4,out string A_5,out string A_6){SpreadsheetGear.ValidationType
validationType=WinFormsUtil.GetValidationTypeValue(comboBoxType.Text);SpreadsheetGear.ValidationOperator operatorValue=WinFormsUtil.GetValidationOperatorValue(comboBoxOperator.Text);
// Defaults: operator and Ignore blank shown, in-cell dropdown hidden, no formula labels. A_0 is
// operator, A_1 is Ignore blank, A_2 is dropdown, A_5 and A_6 are the two formula labels. Types
// not listed below fall to the default case, which hides operator and Ignore blank and leaves no
// formula fields.
A_0=A_1=true;A_2=false;A_5=A_6="";switch(validationType){case SpreadsheetGear.ValidationType.WholeNumber:case SpreadsheetGear.ValidationType.Decimal:
case SpreadsheetGear.ValidationType.TextLength:
// These six operators compare against one value. Any other operator falls to the default case and
// gets both a lower and an upper bound.
switch(operatorValue){case SpreadsheetGear.ValidationOperator.Equal:case SpreadsheetGear.ValidationOperator.NotEqual:
case SpreadsheetGear.ValidationOperator.Greater:case SpreadsheetGear.ValidationOperator.Less:case SpreadsheetGear.ValidationOperator.GreaterEqual:
case SpreadsheetGear.ValidationOperator.LessEqual:A_5="&Value:";break;default:A_5="&Minimum:";A_6="Ma&ximum:";
// List and Custom hide the operator and use a single formula; only List shows the in-cell
// dropdown.
break;}break;case SpreadsheetGear.ValidationType.List:A_0=false;A_5="Input &source:";
A_2=true;break;case SpreadsheetGear.ValidationType.Date:switch(operatorValue){case SpreadsheetGear.ValidationOperator.Equal:
case SpreadsheetGear.ValidationOperator.NotEqual:case SpreadsheetGear.ValidationOperator.Greater:case SpreadsheetGear.ValidationOperator.Less:
case SpreadsheetGear.ValidationOperator.GreaterEqual:case SpreadsheetGear.ValidationOperator.LessEqual:A_5="&Date:";break;default:A_5="B&egin date:";
A_6="E&nd date:";break;}break;case SpreadsheetGear.ValidationType.Time:
switch(operatorValue){case SpreadsheetGear.ValidationOperator.Equal:case SpreadsheetGear.ValidationOperator.NotEqual:
case SpreadsheetGear.ValidationOperator.Greater:case SpreadsheetGear.ValidationOperator.Less:case SpreadsheetGear.ValidationOperator.GreaterEqual:
case SpreadsheetGear.ValidationOperator.LessEqual:A_5="Ti&me:";break;default:A_5="B&egin time:";A_6="E&nd time:";
break;}break;case SpreadsheetGear.ValidationType.Custom:A_0=false;A_5="&Formula:";
// Whether a formula field is used follows only from its label being non-empty. Example: Date with
// an operator outside the six sets both labels, so A_3 and A_4 are true.
break;default:A_0=A_1=false;break;}A_3=A_5.Length>0;A_4=A_6.Length>0;}
/// <summary>
/// Every edit goes to the owner, which refreshes all sub-panels and copies their values into its
/// settings.
/// </summary>
private void control_Changed(object A_0,EventArgs A_1){panelValidation.OnControlChanged(A_0,A_1);
}}

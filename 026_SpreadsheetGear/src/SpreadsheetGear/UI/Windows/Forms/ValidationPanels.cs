/*
 * Two panels of a data validation dialog: one edits the input message shown when a cell is active,
 * the other the error alert shown when validation fails. Each panel copies a ValidationModel.Info
 * into its controls with UpdateUI and back into the Info with UpdateValidation. Every checkbox,
 * text box and combo box change is forwarded to the owning DialogValidation's OnControlChanged.
 * UpdateControlsEnabled greys out a panel's other inputs while its checkbox is cleared.
 */
using SpreadsheetGear;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace SpreadsheetGear.UI.Windows.Forms
{
  // PANEL INPUT MESSAGE ***********************************************************

  class PanelValidationInputMessage : PanelBase
  {
    /// <summary>
    /// Owning dialog; its context is passed to the base constructor, and it receives every control
    /// change from this panel.
    /// </summary>
    private readonly DialogValidation dialog;
    private IContainer components;
    private TableLayoutPanel tableLayoutPanelInputMessage;
    private CheckBoxEx checkBoxShowInputMessage;
    private Label labelInputTitle;
    private TextBox textBoxInputTitle;
    private Label labelInputMessage;
    private TextBox textBoxInputMessage;

    internal PanelValidationInputMessage(DialogValidation dialog) : base(dialog.GetContext())
    {
      this.dialog = dialog;
      this.InitializeComponent();
      this.InitializeUserInterface();
    }

    /// <summary>
    /// method to  allow the user to enable and disable controls
    /// based on the checkbox input message selection
    /// </summary>
    internal void UpdateControlsEnabled()
    {
      // The title and message controls follow the checkbox, so clearing it disables all four at
      // once.
      bool controlsEnabled = this.checkBoxShowInputMessage.Checked;

      UiUtility.EnableControl(this.labelInputTitle, true, controlsEnabled);
      UiUtility.EnableControl(this.labelInputMessage, true, controlsEnabled);
      UiUtility.EnableControl(this.textBoxInputMessage, true, controlsEnabled);
      UiUtility.EnableControl(this.textBoxInputTitle, true, controlsEnabled);
    }

    /// <summary>
    /// Update UI from Validation info
    /// </summary>
    internal void UpdateUI(ValidationModel.Info info)
    {
      UiUtility.SetCheckBox(this.checkBoxShowInputMessage, info.InputMessageShown, true, true);
      // Setting Text raises TextChanged, which is wired to OnControlChanged, so loading the UI
      // also notifies the dialog.
      this.textBoxInputTitle.Text = info.InputTitle;
      this.textBoxInputMessage.Text = info.InputMessage;
    }

    /// <summary>
    /// Update Validation info from UI
    /// </summary>
    internal void UpdateValidation(ValidationModel.Info info)
    {
      info.InputMessageShown = this.checkBoxShowInputMessage.Checked;
      info.InputTitle = UiUtility.GetText(this.textBoxInputTitle, true);
      info.InputMessage = UiUtility.GetText(this.textBoxInputMessage, true);
    }

    /// <summary>
    /// Lets one handler on the dialog react to edits in either panel.
    /// </summary>
    private void OnControlChanged(object sender, EventArgs e)
    {
      this.dialog.OnControlChanged(sender, e);
    }

    protected override void Dispose(bool disposing)
    {
      // InitializeComponent never assigns components, so this null check keeps Dispose from
      // calling through null.
      if (disposing && this.components != null)
      {
        this.components.Dispose();
      }
      base.Dispose(disposing);
    }

    /// <summary>
    /// One column. Rows 1 and 4 are fixed 10 and 5 pixel spacers, and row 6 (the message box) takes
    /// all remaining height.
    /// </summary>
    private void InitializeComponent()
    {
      this.tableLayoutPanelInputMessage = new TableLayoutPanel();
      this.checkBoxShowInputMessage = new CheckBoxEx();
      this.labelInputTitle = new Label();
      this.textBoxInputTitle = new TextBox();
      this.labelInputMessage = new Label();
      this.textBoxInputMessage = new TextBox();
      this.tableLayoutPanelInputMessage.SuspendLayout();
      this.SuspendLayout();
      // 
      // tableLayoutPanelInputMessage
      // 
      this.tableLayoutPanelInputMessage.AutoSize = true;
      this.tableLayoutPanelInputMessage.AutoSizeMode = AutoSizeMode.GrowAndShrink;
      this.tableLayoutPanelInputMessage.ColumnCount = 1;
      this.tableLayoutPanelInputMessage.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
      this.tableLayoutPanelInputMessage.Controls.Add(this.checkBoxShowInputMessage, 0, 0);
      this.tableLayoutPanelInputMessage.Controls.Add(this.labelInputTitle, 0, 2);
      this.tableLayoutPanelInputMessage.Controls.Add(this.textBoxInputTitle, 0, 3);
      this.tableLayoutPanelInputMessage.Controls.Add(this.labelInputMessage, 0, 5);
      this.tableLayoutPanelInputMessage.Controls.Add(this.textBoxInputMessage, 0, 6);
      this.tableLayoutPanelInputMessage.Dock = DockStyle.Fill;
      this.tableLayoutPanelInputMessage.Location = new Point(0, 0);
      this.tableLayoutPanelInputMessage.Name = "tableLayoutPanelInputMessage";
      this.tableLayoutPanelInputMessage.Padding = new Padding(8);
      this.tableLayoutPanelInputMessage.RowCount = 7;
      this.tableLayoutPanelInputMessage.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelInputMessage.RowStyles.Add(new RowStyle(SizeType.Absolute, 10F));
      this.tableLayoutPanelInputMessage.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelInputMessage.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelInputMessage.RowStyles.Add(new RowStyle(SizeType.Absolute, 5F));
      this.tableLayoutPanelInputMessage.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelInputMessage.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
      this.tableLayoutPanelInputMessage.Size = new Size(480, 480);
      this.tableLayoutPanelInputMessage.TabIndex = 1;
      // 
      // checkBoxShowInputMessage
      // 
      this.checkBoxShowInputMessage.AutoSize = true;
      this.checkBoxShowInputMessage.Location = new Point(11, 11);
      this.checkBoxShowInputMessage.Name = "checkBoxShowInputMessage";
      this.checkBoxShowInputMessage.Size = new Size(214, 17);
      this.checkBoxShowInputMessage.TabIndex = 0;
      this.checkBoxShowInputMessage.Text = "&Show input message when cell is active";
      this.checkBoxShowInputMessage.UseVisualStyleBackColor = true;
      this.checkBoxShowInputMessage.CheckedChanged += new EventHandler(this.OnControlChanged);
      // 
      // labelInputTitle
      // 
      this.labelInputTitle.AutoSize = true;
      this.labelInputTitle.Location = new Point(11, 41);
      this.labelInputTitle.Name = "labelInputTitle";
      this.labelInputTitle.Size = new Size(30, 13);
      this.labelInputTitle.TabIndex = 1;
      this.labelInputTitle.Text = "&Title:";
      // 
      // textBoxInputTitle
      // 
      this.textBoxInputTitle.Dock = DockStyle.Fill;
      this.textBoxInputTitle.Location = new Point(11, 57);
      this.textBoxInputTitle.Name = "textBoxInputTitle";
      this.textBoxInputTitle.Size = new Size(458, 20);
      this.textBoxInputTitle.TabIndex = 2;
      this.textBoxInputTitle.TextChanged += new EventHandler(this.OnControlChanged);
      // 
      // labelInputMessage
      // 
      this.labelInputMessage.AutoSize = true;
      this.labelInputMessage.Location = new Point(11, 85);
      this.labelInputMessage.Name = "labelInputMessage";
      this.labelInputMessage.Size = new Size(50, 13);
      this.labelInputMessage.TabIndex = 3;
      this.labelInputMessage.Text = "&Message";
      // 
      // textBoxInputMessage
      // 
      this.textBoxInputMessage.AcceptsReturn = true;
      this.textBoxInputMessage.Dock = DockStyle.Fill;
      this.textBoxInputMessage.Location = new Point(11, 101);
      this.textBoxInputMessage.Multiline = true;
      this.textBoxInputMessage.Name = "textBoxInputMessage";
      this.textBoxInputMessage.ScrollBars = ScrollBars.Vertical;
      this.textBoxInputMessage.Size = new Size(458, 368);
      this.textBoxInputMessage.TabIndex = 4;
      this.textBoxInputMessage.TextChanged += new EventHandler(this.OnControlChanged);
      // 
      // PanelValidationInputMessage
      // 
      this.AutoScaleDimensions = new SizeF(6F, 13F);
      this.AutoScaleMode = AutoScaleMode.Font;
      this.Controls.Add(this.tableLayoutPanelInputMessage);
      this.Name = "PanelValidationInputMessage";
      this.Size = new Size(480, 480);
      this.tableLayoutPanelInputMessage.ResumeLayout(false);
      this.tableLayoutPanelInputMessage.PerformLayout();
      this.ResumeLayout(false);
      this.PerformLayout();
    }
  }


  // PANEL ERROR ALERT ***********************************************************

  class PanelValidationErrorAlert : PanelBase
  {
    private readonly DialogValidation dialog;
    private IContainer components;
    private TableLayoutPanel tableLayoutPanelErrorAlert;
    private CheckBoxEx checkBoxShowError;
    private Label labelAlertStyle;
    private ComboBox comboBoxAlertStyle;
    private Label labelErrorTitle;
    private TextBox textBoxErrorTitle;
    private Label labelErrorMessage;
    private TextBox textBoxErrorMessage;

    internal PanelValidationErrorAlert(DialogValidation dialog) : base(dialog.GetContext())
    {
      this.dialog = dialog;
      this.InitializeComponent();
      this.InitializeUserInterface();
      // Fills the combo with display text built from the alert style list. The drop-down size is
      // then set from the count of entries in that list.
      UiUtility.SetAlertStyleList(this.comboBoxAlertStyle, UiUtility.ValidationAlertStyleText(UiUtility.ValidationAlertStyleList));
      SetMaxDropSize(this.comboBoxAlertStyle, UiUtility.ValidationAlertStyleList.Length);
    }

    /// <summary>
    /// method to allow the user to enaable/disable the rest of the controls
    /// based on whether the box to input the error is checked
    /// </summary>
    internal void UpdateControlsEnabled()
    {
      bool controlsEnabled = this.checkBoxShowError.Checked;

      UiUtility.EnableControl(this.labelAlertStyle, true, controlsEnabled);
      UiUtility.EnableControl(this.labelErrorTitle, true, controlsEnabled);
      UiUtility.EnableControl(this.labelErrorMessage, true, controlsEnabled);
      UiUtility.EnableControl(this.comboBoxAlertStyle, true, controlsEnabled);
      UiUtility.EnableControl(this.textBoxErrorTitle, true, controlsEnabled);
      UiUtility.EnableControl(this.textBoxErrorMessage, true, controlsEnabled);
    }

    /// <summary>
    /// Update UI from Validation
    /// </summary>
    internal void UpdateUI(ValidationModel.Info info)
    {
      // The combo is a DropDownList, so setting Text selects the item with matching display text.
      // UpdateValidation maps that text back with GetValidationAlertStyle, so both conversions
      // must use the same strings.
      this.comboBoxAlertStyle.Text = UiUtility.ValidationAlertStyleText(info.AlertStyle);
      UiUtility.SetCheckBox(this.checkBoxShowError, info.ErrorMessageShown, true, true);
      this.textBoxErrorTitle.Text = info.ErrorTitle;
      this.textBoxErrorMessage.Text = info.ErrorMessage;
    }

    /// <summary>
    /// Update Validation from UI
    /// </summary>
    internal void UpdateValidation(ValidationModel.Info info)
    {
      // Reads the style back from the selected display text rather than from an index.
      info.AlertStyle = UiUtility.GetValidationAlertStyle(this.comboBoxAlertStyle.Text);
      info.ErrorMessageShown = this.checkBoxShowError.Checked;
      info.ErrorTitle = UiUtility.GetText(this.textBoxErrorTitle, true);
      info.ErrorMessage = UiUtility.GetText(this.textBoxErrorMessage, true);
    }

    /// <summary>
    /// Same forwarding as the input message panel, so the dialog sees edits from both panels
    /// through one method.
    /// </summary>
    private void OnControlChanged(object sender, EventArgs e)
    {
      this.dialog.OnControlChanged(sender, e);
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
    /// Two columns: the first auto-sizes to the alert style label and the second takes the rest.
    /// All controls except the style label and combo span both columns. Rows 1, 3 and 6 are fixed
    /// spacers, and row 8 (the message box) fills the remaining height.
    /// </summary>
    private void InitializeComponent()
    {
      this.tableLayoutPanelErrorAlert = new TableLayoutPanel();
      this.checkBoxShowError = new CheckBoxEx();
      this.labelAlertStyle = new Label();
      this.comboBoxAlertStyle = new ComboBox();
      this.labelErrorTitle = new Label();
      this.textBoxErrorTitle = new TextBox();
      this.labelErrorMessage = new Label();
      this.textBoxErrorMessage = new TextBox();
      this.tableLayoutPanelErrorAlert.SuspendLayout();
      this.SuspendLayout();
      // 
      // tableLayoutPanelErrorAlert
      // 
      this.tableLayoutPanelErrorAlert.AutoSize = true;
      this.tableLayoutPanelErrorAlert.AutoSizeMode = AutoSizeMode.GrowAndShrink;
      this.tableLayoutPanelErrorAlert.ColumnCount = 2;
      this.tableLayoutPanelErrorAlert.ColumnStyles.Add(new ColumnStyle());
      this.tableLayoutPanelErrorAlert.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
      this.tableLayoutPanelErrorAlert.Controls.Add(this.checkBoxShowError, 0, 0);
      this.tableLayoutPanelErrorAlert.Controls.Add(this.labelAlertStyle, 0, 2);
      this.tableLayoutPanelErrorAlert.Controls.Add(this.comboBoxAlertStyle, 1, 2);
      this.tableLayoutPanelErrorAlert.Controls.Add(this.labelErrorTitle, 0, 4);
      this.tableLayoutPanelErrorAlert.Controls.Add(this.textBoxErrorTitle, 0, 5);
      this.tableLayoutPanelErrorAlert.Controls.Add(this.labelErrorMessage, 0, 7);
      this.tableLayoutPanelErrorAlert.Controls.Add(this.textBoxErrorMessage, 0, 8);
      this.tableLayoutPanelErrorAlert.Dock = DockStyle.Fill;
      this.tableLayoutPanelErrorAlert.Location = new Point(0, 0);
      this.tableLayoutPanelErrorAlert.Name = "tableLayoutPanelErrorAlert";
      this.tableLayoutPanelErrorAlert.Padding = new Padding(8);
      this.tableLayoutPanelErrorAlert.RowCount = 9;
      this.tableLayoutPanelErrorAlert.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelErrorAlert.RowStyles.Add(new RowStyle(SizeType.Absolute, 10F));
      this.tableLayoutPanelErrorAlert.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelErrorAlert.RowStyles.Add(new RowStyle(SizeType.Absolute, 10F));
      this.tableLayoutPanelErrorAlert.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelErrorAlert.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelErrorAlert.RowStyles.Add(new RowStyle(SizeType.Absolute, 5F));
      this.tableLayoutPanelErrorAlert.RowStyles.Add(new RowStyle());
      this.tableLayoutPanelErrorAlert.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
      this.tableLayoutPanelErrorAlert.Size = new Size(480, 480);
      this.tableLayoutPanelErrorAlert.TabIndex = 1;
      // 
      // checkBoxShowError
      // 
      this.checkBoxShowError.AutoSize = true;
      this.tableLayoutPanelErrorAlert.SetColumnSpan(this.checkBoxShowError, 2);
      this.checkBoxShowError.Location = new Point(11, 11);
      this.checkBoxShowError.Name = "checkBoxShowError";
      this.checkBoxShowError.Size = new Size(198, 17);
      this.checkBoxShowError.TabIndex = 0;
      this.checkBoxShowError.Text = "&Show error alert when validation fails";
      this.checkBoxShowError.UseVisualStyleBackColor = true;
      this.checkBoxShowError.CheckedChanged += new EventHandler(this.OnControlChanged);
      // 
      // labelAlertStyle
      // 
      this.labelAlertStyle.Anchor = AnchorStyles.Left;
      this.labelAlertStyle.AutoSize = true;
      this.labelAlertStyle.Location = new Point(11, 48);
      this.labelAlertStyle.Name = "labelAlertStyle";
      this.labelAlertStyle.Size = new Size(55, 13);
      this.labelAlertStyle.TabIndex = 1;
      this.labelAlertStyle.Text = "Al&ert style:";
      // 
      // comboBoxAlertStyle
      // 
      this.comboBoxAlertStyle.DropDownStyle = ComboBoxStyle.DropDownList;
      this.comboBoxAlertStyle.FormattingEnabled = true;
      this.comboBoxAlertStyle.Location = new Point(72, 44);
      this.comboBoxAlertStyle.Name = "comboBoxAlertStyle";
      this.comboBoxAlertStyle.Size = new Size(137, 21);
      this.comboBoxAlertStyle.TabIndex = 2;
      this.comboBoxAlertStyle.SelectedIndexChanged += new EventHandler(this.OnControlChanged);
      // 
      // labelErrorTitle
      // 
      this.labelErrorTitle.AutoSize = true;
      this.tableLayoutPanelErrorAlert.SetColumnSpan(this.labelErrorTitle, 2);
      this.labelErrorTitle.Location = new Point(11, 78);
      this.labelErrorTitle.Name = "labelErrorTitle";
      this.labelErrorTitle.Size = new Size(30, 13);
      this.labelErrorTitle.TabIndex = 3;
      this.labelErrorTitle.Text = "&Title:";
      // 
      // textBoxErrorTitle
      // 
      this.tableLayoutPanelErrorAlert.SetColumnSpan(this.textBoxErrorTitle, 2);
      this.textBoxErrorTitle.Dock = DockStyle.Fill;
      this.textBoxErrorTitle.Location = new Point(11, 94);
      this.textBoxErrorTitle.Name = "textBoxErrorTitle";
      this.textBoxErrorTitle.Size = new Size(458, 20);
      this.textBoxErrorTitle.TabIndex = 4;
      this.textBoxErrorTitle.TextChanged += new EventHandler(this.OnControlChanged);
      // 
      // labelErrorMessage
      // 
      this.labelErrorMessage.AutoSize = true;
      this.tableLayoutPanelErrorAlert.SetColumnSpan(this.labelErrorMessage, 2);
      this.labelErrorMessage.Location = new Point(11, 122);
      this.labelErrorMessage.Name = "labelErrorMessage";
      this.labelErrorMessage.Size = new Size(53, 13);
      this.labelErrorMessage.TabIndex = 5;
      this.labelErrorMessage.Text = "&Message:";
      // 
      // textBoxErrorMessage
      // 
      this.textBoxErrorMessage.AcceptsReturn = true;
      this.tableLayoutPanelErrorAlert.SetColumnSpan(this.textBoxErrorMessage, 2);
      this.textBoxErrorMessage.Dock = DockStyle.Fill;
      this.textBoxErrorMessage.Location = new Point(11, 138);
      this.textBoxErrorMessage.Multiline = true;
      this.textBoxErrorMessage.Name = "textBoxErrorMessage";
      this.textBoxErrorMessage.ScrollBars = ScrollBars.Vertical;
      this.textBoxErrorMessage.Size = new Size(458, 331);
      this.textBoxErrorMessage.TabIndex = 6;
      this.textBoxErrorMessage.TextChanged += new EventHandler(this.OnControlChanged);
      // 
      // PanelValidationErrorAlert
      // 
      this.AutoScaleDimensions = new SizeF(6F, 13F);
      this.AutoScaleMode = AutoScaleMode.Font;
      this.Controls.Add(this.tableLayoutPanelErrorAlert);
      this.Name = "PanelValidationErrorAlert";
      this.Size = new Size(480, 480);
      this.tableLayoutPanelErrorAlert.ResumeLayout(false);
      this.tableLayoutPanelErrorAlert.PerformLayout();
      this.ResumeLayout(false);
      this.PerformLayout();
    }
  }

}

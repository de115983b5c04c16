/*
 * A workbook options panel that shows one workbook's window, calculation, protection and shape
 * settings and writes changes back. SetWorkbook stores the workbook in the shared field and then
 * calls base.周; 佅 and 偌 both dereference that field, so they need a non-null workbook stored
 * first. 佅 copies workbook state into the controls. Every control's CheckedChanged goes to
 * OnControlChanged, which hands the sender to base.訧. 偌 picks the matching setting by comparing
 * the sender with each control.
 */
using SpreadsheetGearDemo;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

internal class WorkbookOptionsPanel : 䨢
{
	private SpreadsheetGear.IWorkbook workbook;

	private IContainer components;

	private 앆 checkBoxSheetTabs;

	private 앆 checkBoxHorzScrollbar;

	private 앆 checkBoxVertScrollbar;

	private 앆 checkBoxSaveLinkValues;

	private 앆 checkBoxPrecisionAsDisplayed;

	private 왍 radioButtonDisplayPlaceholders;

	private 왍 radioButtonHideShapes;

	private 왍 radioButtonDisplayShapes;

	private 앆 checkBoxProtectStructure;

	private 앆 checkBoxFilePassword;

	private TableLayoutPanel tableLayoutPanelMain;

	private TableLayoutPanel tableLayoutPanelProtection;

	private TableLayoutPanel tableLayoutPanelObjects;

	private TableLayoutPanel tableLayoutPanelWindowInfo;

	private TableLayoutPanel tableLayoutPanelCalculation;

	private LabelSeparatorControl lineLabelCalculation;

	private LabelSeparatorControl lineLabelProtection;

	private LabelSeparatorControl lineLabelShapes;

	private LabelSeparatorControl lineLabelWindowOptions;

	/// <summary>
	/// Forwards a null 絜 to the base constructor.
	/// </summary>
	public WorkbookOptionsPanel()
		: this((絜)null)
	{
	}

	internal WorkbookOptionsPanel(絜 A_0)
		: base(A_0)
	{
		this.InitializeComponent();
		this.䴷();
	}

	internal void SetWorkbook(SpreadsheetGear.IWorkbook A_0)
	{
		this.workbook = A_0;
		base.周();
	}

	internal override void 佅()
	{
		// GetWindowInfo is read again for each property, so these three values all come from the
		// workbook's current WindowInfo.
		this.checkBoxSheetTabs.Checked = this.GetWindowInfo().DisplayWorkbookTabs;
		this.checkBoxHorzScrollbar.Checked = this.GetWindowInfo().DisplayHorizontalScrollBar;
		this.checkBoxVertScrollbar.Checked = this.GetWindowInfo().DisplayVerticalScrollBar;
		this.checkBoxPrecisionAsDisplayed.Checked = this.workbook.PrecisionAsDisplayed;
		this.checkBoxSaveLinkValues.Checked = this.workbook.SaveLinkValues;
		this.checkBoxProtectStructure.Checked = this.workbook.ProtectStructure;
		// The box shows the result of comparing the workbook's current 鉟() value with null.
		this.checkBoxFilePassword.Checked = 艛.謮(this.GetWorkbookInternal().鉟(), (艛)null);
		switch (this.workbook.DisplayDrawingObjects)
		{
		case SpreadsheetGear.DisplayDrawingObjects.DisplayShapes:
			this.radioButtonDisplayShapes.Checked = true;
			break;
		case SpreadsheetGear.DisplayDrawingObjects.Hide:
			this.radioButtonHideShapes.Checked = true;
			break;
		case SpreadsheetGear.DisplayDrawingObjects.Placeholders:
			this.radioButtonDisplayPlaceholders.Checked = true;
			break;
		}
	}

	internal override void 偌(object A_0)
	{
		SpreadsheetGear.IWorkbookWindowInfo iWorkbookWindowInfo;
		// After a window option changes, the same value is copied to the window info found by
		// FindOtherWindowInfo, if one exists, so both windows show the same setting.
		if (A_0 == this.checkBoxSheetTabs)
		{
			this.GetWindowInfo().DisplayWorkbookTabs = this.checkBoxSheetTabs.Checked;
			iWorkbookWindowInfo = this.FindOtherWindowInfo();
			if (iWorkbookWindowInfo != null)
			{
				iWorkbookWindowInfo.DisplayWorkbookTabs = this.GetWindowInfo().DisplayWorkbookTabs;
			}
		}
		else if (A_0 == this.checkBoxHorzScrollbar)
		{
			this.GetWindowInfo().DisplayHorizontalScrollBar = this.checkBoxHorzScrollbar.Checked;
			iWorkbookWindowInfo = this.FindOtherWindowInfo();
			if (iWorkbookWindowInfo != null)
			{
				iWorkbookWindowInfo.DisplayHorizontalScrollBar = this.GetWindowInfo().DisplayHorizontalScrollBar;
			}
		}
		else if (A_0 == this.checkBoxVertScrollbar)
		{
			this.GetWindowInfo().DisplayVerticalScrollBar = this.checkBoxVertScrollbar.Checked;
			iWorkbookWindowInfo = this.FindOtherWindowInfo();
			if (iWorkbookWindowInfo != null)
			{
				iWorkbookWindowInfo.DisplayVerticalScrollBar = this.GetWindowInfo().DisplayVerticalScrollBar;
			}
		}
		else if (A_0 == this.checkBoxPrecisionAsDisplayed)
		{
			SpreadsheetGear.Commands.Command commandSet_command = new 駼.鍦(this.workbook, this.checkBoxPrecisionAsDisplayed.Checked);
			// If base.訧 rejects the command, the box is reset to the workbook's actual value, so
			// the display does not drift from the model.
			if (!base.訧(commandSet_command))
			{
				this.checkBoxPrecisionAsDisplayed.Checked = this.workbook.PrecisionAsDisplayed;
			}
		}
		else if (A_0 == this.checkBoxSaveLinkValues)
		{
			this.workbook.SaveLinkValues = this.checkBoxSaveLinkValues.Checked;
		}
		else if (A_0 == this.checkBoxProtectStructure)
		{
			// ProtectWindows is passed in unchanged, so only the structure flag comes from the
			// checkbox.
			駼.鑭 enableStructureProtection_command = new 駼.鑭(this.workbook, this, this.checkBoxProtectStructure.Checked, this.workbook.ProtectWindows);
			if (!base.訧(enableStructureProtection_command))
			{
				this.checkBoxProtectStructure.Checked = this.workbook.ProtectStructure;
			}
		}
		else if (A_0 == this.checkBoxFilePassword)
		{
			// The box has already toggled when this runs, so the current state is read from the
			// workbook and not from the checkbox.
			bool flag = 艛.謮(this.GetWorkbookInternal().鉟(), (艛)null);
			餽 passwordDialog = new 餽(this.GetWorkbookInternal().WorkbookSet);
			if (flag)
			{
				passwordDialog.訧("&Password to unprotect workbook:");
				passwordDialog.訧(false);
				// When a value is already set, the dialog closes only after ValidatePassword
				// accepts what was typed.
				passwordDialog.訧(new PasswordValidator(this.ValidatePassword), (虷)null);
			}
			else
			{
				passwordDialog.訧("&Password to open workbook:");
			}
			쌸.訧(base.贼(), this, (Form)passwordDialog);
			if (passwordDialog.DialogResult == System.Windows.Forms.DialogResult.OK)
			{
				艛 password = null;
				// If a value was already set, password stays null and null is passed on. Otherwise
				// a new value is built only when 蹃() is true.
				if (!flag && passwordDialog.蹃())
				{
					password = new 艛(passwordDialog.谵());
				}
				this.GetWorkbookInternal().謮(password, true);
			}
			passwordDialog.謮();
			// Setting Checked raises CheckedChanged again and re-enters this handler. The
			// base.訧(true)/(false) calls surround that update, and it restores the box even if the
			// dialog was cancelled.
			base.訧(true);
			this.checkBoxFilePassword.Checked = 艛.謮(this.GetWorkbookInternal().鉟(), (艛)null);
			base.訧(false);
		}
		else if (A_0 == this.radioButtonDisplayShapes || A_0 == this.radioButtonHideShapes || A_0 == this.radioButtonDisplayPlaceholders)
		{
			// Switching options raises CheckedChanged on both the old and the new button, so this
			// runs twice. Each run reads whichever button is checked and writes the same value.
			if (this.radioButtonDisplayShapes.Checked)
			{
				this.workbook.DisplayDrawingObjects = SpreadsheetGear.DisplayDrawingObjects.DisplayShapes;
			}
			else if (this.radioButtonHideShapes.Checked)
			{
				this.workbook.DisplayDrawingObjects = SpreadsheetGear.DisplayDrawingObjects.Hide;
			}
			else if (this.radioButtonDisplayPlaceholders.Checked)
			{
				this.workbook.DisplayDrawingObjects = SpreadsheetGear.DisplayDrawingObjects.Placeholders;
			}
		}
	}

	private System.Threading.Tasks.Task ValidatePassword(虷 A_0, object A_1, ClosingContext A_2)
	{
		// Cancels closing unless the entered text, wrapped in a new 艛, equals the workbook's
		// current value.
		A_2.Cancel = !object.Equals(new 艛(A_2.訧()), this.GetWorkbookInternal().鉟());
		return 蝾.訧;
	}

	internal override string 䰰()
	{
		return string.Format("Select workbook options, or right click {0} for available actions", this.workbook.Name);
	}

	private void OnControlChanged(object A_0, EventArgs A_1)
	{
		base.訧(A_0);
	}

	private SpreadsheetGear.IWorkbookWindowInfo GetWindowInfo()
	{
		return this.workbook.WindowInfo;
	}

	private 溎 GetWorkbookInternal()
	{
		// The cast goes through object, so a workbook that is not a 溎 throws InvalidCastException.
		return (溎)(object)this.workbook;
	}

	private SpreadsheetGear.IWorkbookWindowInfo FindOtherWindowInfo()
	{
		return base.贼().럇<SpreadsheetGear.IWorkbookWindowInfo>((虷.訧)1, new Func<虷, SpreadsheetGear.IWorkbookWindowInfo>(this.GetOtherWindowInfo));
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
	/// The main table has 11 rows: label/content pairs at rows 0–1, 3–4, 6–7 and 9–10, with
	/// 10-pixel spacer rows at 2, 5 and 8.
	/// </summary>
	private void InitializeComponent()
	{
		this.checkBoxSheetTabs = new 앆();
		this.checkBoxHorzScrollbar = new 앆();
		this.checkBoxVertScrollbar = new 앆();
		this.tableLayoutPanelWindowInfo = new TableLayoutPanel();
		this.tableLayoutPanelCalculation = new TableLayoutPanel();
		this.checkBoxPrecisionAsDisplayed = new 앆();
		this.checkBoxSaveLinkValues = new 앆();
		this.tableLayoutPanelObjects = new TableLayoutPanel();
		this.radioButtonDisplayShapes = new 왍();
		this.radioButtonHideShapes = new 왍();
		this.radioButtonDisplayPlaceholders = new 왍();
		this.tableLayoutPanelProtection = new TableLayoutPanel();
		this.checkBoxFilePassword = new 앆();
		this.checkBoxProtectStructure = new 앆();
		this.tableLayoutPanelMain = new TableLayoutPanel();
		this.lineLabelCalculation = new LabelSeparatorControl();
		this.lineLabelProtection = new LabelSeparatorControl();
		this.lineLabelShapes = new LabelSeparatorControl();
		this.lineLabelWindowOptions = new LabelSeparatorControl();
		this.tableLayoutPanelWindowInfo.SuspendLayout();
		this.tableLayoutPanelCalculation.SuspendLayout();
		this.tableLayoutPanelObjects.SuspendLayout();
		this.tableLayoutPanelProtection.SuspendLayout();
		this.tableLayoutPanelMain.SuspendLayout();
		base.SuspendLayout();
		this.checkBoxSheetTabs.AutoSize = true;
		this.checkBoxSheetTabs.Location = new System.Drawing.Point(3, 3);
		this.checkBoxSheetTabs.Name = "checkBoxSheetTabs";
		this.checkBoxSheetTabs.Size = new System.Drawing.Size(77, 17);
		this.checkBoxSheetTabs.TabIndex = 0;
		this.checkBoxSheetTabs.Text = "Sheet &tabs";
		this.checkBoxSheetTabs.UseVisualStyleBackColor = true;
		this.checkBoxSheetTabs.CheckedChanged += new System.EventHandler(OnControlChanged);
		this.checkBoxHorzScrollbar.AutoSize = true;
		this.checkBoxHorzScrollbar.Location = new System.Drawing.Point(86, 3);
		this.checkBoxHorzScrollbar.Name = "checkBoxHorzScrollbar";
		this.checkBoxHorzScrollbar.Size = new System.Drawing.Size(115, 17);
		this.checkBoxHorzScrollbar.TabIndex = 1;
		this.checkBoxHorzScrollbar.Text = "&Horizontal scrollbar";
		this.checkBoxHorzScrollbar.UseVisualStyleBackColor = true;
		this.checkBoxHorzScrollbar.CheckedChanged += new System.EventHandler(OnControlChanged);
		this.checkBoxVertScrollbar.AutoSize = true;
		this.checkBoxVertScrollbar.Location = new System.Drawing.Point(207, 3);
		this.checkBoxVertScrollbar.Name = "checkBoxVertScrollbar";
		this.checkBoxVertScrollbar.Size = new System.Drawing.Size(103, 17);
		this.checkBoxVertScrollbar.TabIndex = 2;
		this.checkBoxVertScrollbar.Text = "&Vertical scrollbar";
		this.checkBoxVertScrollbar.UseVisualStyleBackColor = true;
		this.checkBoxVertScrollbar.CheckedChanged += new System.EventHandler(OnControlChanged);
		this.tableLayoutPanelWindowInfo.AutoSize = true;
		this.tableLayoutPanelWindowInfo.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelWindowInfo.ColumnCount = 3;
		this.tableLayoutPanelWindowInfo.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelWindowInfo.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelWindowInfo.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelWindowInfo.Controls.Add(this.checkBoxSheetTabs, 0, 0);
		this.tableLayoutPanelWindowInfo.Controls.Add(this.checkBoxHorzScrollbar, 1, 0);
		this.tableLayoutPanelWindowInfo.Controls.Add(this.checkBoxVertScrollbar, 2, 0);
		this.tableLayoutPanelWindowInfo.Location = new System.Drawing.Point(11, 89);
		this.tableLayoutPanelWindowInfo.Name = "tableLayoutPanelWindowInfo";
		this.tableLayoutPanelWindowInfo.RowCount = 1;
		this.tableLayoutPanelWindowInfo.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelWindowInfo.RowStyles.Add(new RowStyle(System.Windows.Forms.SizeType.Absolute, 23f));
		this.tableLayoutPanelWindowInfo.RowStyles.Add(new RowStyle(System.Windows.Forms.SizeType.Absolute, 23f));
		this.tableLayoutPanelWindowInfo.Size = new System.Drawing.Size(313, 23);
		this.tableLayoutPanelWindowInfo.TabIndex = 3;
		this.tableLayoutPanelCalculation.AutoSize = true;
		this.tableLayoutPanelCalculation.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelCalculation.ColumnCount = 2;
		this.tableLayoutPanelCalculation.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelCalculation.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelCalculation.Controls.Add(this.checkBoxPrecisionAsDisplayed, 0, 0);
		this.tableLayoutPanelCalculation.Controls.Add(this.checkBoxSaveLinkValues, 1, 0);
		this.tableLayoutPanelCalculation.Location = new System.Drawing.Point(11, 29);
		this.tableLayoutPanelCalculation.Name = "tableLayoutPanelCalculation";
		this.tableLayoutPanelCalculation.RowCount = 1;
		this.tableLayoutPanelCalculation.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelCalculation.RowStyles.Add(new RowStyle(System.Windows.Forms.SizeType.Absolute, 23f));
		this.tableLayoutPanelCalculation.Size = new System.Drawing.Size(246, 23);
		this.tableLayoutPanelCalculation.TabIndex = 1;
		this.checkBoxPrecisionAsDisplayed.AutoSize = true;
		this.checkBoxPrecisionAsDisplayed.Location = new System.Drawing.Point(3, 3);
		this.checkBoxPrecisionAsDisplayed.Name = "checkBoxPrecisionAsDisplayed";
		this.checkBoxPrecisionAsDisplayed.Size = new System.Drawing.Size(130, 17);
		this.checkBoxPrecisionAsDisplayed.TabIndex = 0;
		this.checkBoxPrecisionAsDisplayed.Text = "&Precision as displayed";
		this.checkBoxPrecisionAsDisplayed.UseVisualStyleBackColor = true;
		this.checkBoxPrecisionAsDisplayed.CheckedChanged += new System.EventHandler(OnControlChanged);
		this.checkBoxSaveLinkValues.AutoSize = true;
		this.checkBoxSaveLinkValues.Location = new System.Drawing.Point(139, 3);
		this.checkBoxSaveLinkValues.Name = "checkBoxSaveLinkValues";
		this.checkBoxSaveLinkValues.Size = new System.Drawing.Size(104, 17);
		this.checkBoxSaveLinkValues.TabIndex = 2;
		this.checkBoxSaveLinkValues.Text = "Save &link values";
		this.checkBoxSaveLinkValues.UseVisualStyleBackColor = true;
		this.checkBoxSaveLinkValues.CheckedChanged += new System.EventHandler(OnControlChanged);
		this.tableLayoutPanelObjects.AutoSize = true;
		this.tableLayoutPanelObjects.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelObjects.ColumnCount = 3;
		this.tableLayoutPanelObjects.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelObjects.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelObjects.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelObjects.Controls.Add(this.radioButtonDisplayShapes, 0, 0);
		this.tableLayoutPanelObjects.Controls.Add(this.radioButtonHideShapes, 1, 0);
		this.tableLayoutPanelObjects.Controls.Add(this.radioButtonDisplayPlaceholders, 2, 0);
		this.tableLayoutPanelObjects.Location = new System.Drawing.Point(11, 209);
		this.tableLayoutPanelObjects.Name = "tableLayoutPanelObjects";
		this.tableLayoutPanelObjects.RowCount = 1;
		this.tableLayoutPanelObjects.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelObjects.Size = new System.Drawing.Size(276, 23);
		this.tableLayoutPanelObjects.TabIndex = 7;
		this.radioButtonDisplayShapes.AutoSize = true;
		this.radioButtonDisplayShapes.Location = new System.Drawing.Point(3, 3);
		this.radioButtonDisplayShapes.Name = "radioButtonDisplayShapes";
		this.radioButtonDisplayShapes.Size = new System.Drawing.Size(96, 17);
		this.radioButtonDisplayShapes.TabIndex = 0;
		this.radioButtonDisplayShapes.TabStop = true;
		this.radioButtonDisplayShapes.Text = "Display &shapes";
		this.radioButtonDisplayShapes.UseVisualStyleBackColor = true;
		this.radioButtonDisplayShapes.CheckedChanged += new System.EventHandler(OnControlChanged);
		this.radioButtonHideShapes.AutoSize = true;
		this.radioButtonHideShapes.Location = new System.Drawing.Point(105, 3);
		this.radioButtonHideShapes.Name = "radioButtonHideShapes";
		this.radioButtonHideShapes.Size = new System.Drawing.Size(47, 17);
		this.radioButtonHideShapes.TabIndex = 1;
		this.radioButtonHideShapes.TabStop = true;
		this.radioButtonHideShapes.Text = "H&ide";
		this.radioButtonHideShapes.UseVisualStyleBackColor = true;
		this.radioButtonHideShapes.CheckedChanged += new System.EventHandler(OnControlChanged);
		this.radioButtonDisplayPlaceholders.AutoSize = true;
		this.radioButtonDisplayPlaceholders.Location = new System.Drawing.Point(158, 3);
		this.radioButtonDisplayPlaceholders.Name = "radioButtonDisplayPlaceholders";
		this.radioButtonDisplayPlaceholders.Size = new System.Drawing.Size(115, 17);
		this.radioButtonDisplayPlaceholders.TabIndex = 2;
		this.radioButtonDisplayPlaceholders.TabStop = true;
		this.radioButtonDisplayPlaceholders.Text = "Show pl&aceholders";
		this.radioButtonDisplayPlaceholders.UseVisualStyleBackColor = true;
		this.radioButtonDisplayPlaceholders.CheckedChanged += new System.EventHandler(OnControlChanged);
		this.tableLayoutPanelProtection.AutoSize = true;
		this.tableLayoutPanelProtection.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelProtection.ColumnCount = 2;
		this.tableLayoutPanelProtection.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelProtection.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelProtection.ColumnStyles.Add(new ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20f));
		this.tableLayoutPanelProtection.Controls.Add(this.checkBoxFilePassword, 1, 0);
		this.tableLayoutPanelProtection.Controls.Add(this.checkBoxProtectStructure, 0, 0);
		this.tableLayoutPanelProtection.Location = new System.Drawing.Point(11, 149);
		this.tableLayoutPanelProtection.Name = "tableLayoutPanelProtection";
		this.tableLayoutPanelProtection.RowCount = 1;
		this.tableLayoutPanelProtection.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelProtection.Size = new System.Drawing.Size(206, 23);
		this.tableLayoutPanelProtection.TabIndex = 5;
		this.checkBoxFilePassword.AutoSize = true;
		this.checkBoxFilePassword.Location = new System.Drawing.Point(113, 3);
		this.checkBoxFilePassword.Name = "checkBoxFilePassword";
		this.checkBoxFilePassword.Size = new System.Drawing.Size(90, 17);
		this.checkBoxFilePassword.TabIndex = 1;
		this.checkBoxFilePassword.Text = "&File password";
		this.checkBoxFilePassword.UseVisualStyleBackColor = true;
		this.checkBoxFilePassword.CheckedChanged += new System.EventHandler(OnControlChanged);
		this.checkBoxProtectStructure.AutoSize = true;
		this.checkBoxProtectStructure.Location = new System.Drawing.Point(3, 3);
		this.checkBoxProtectStructure.Name = "checkBoxProtectStructure";
		this.checkBoxProtectStructure.Size = new System.Drawing.Size(104, 17);
		this.checkBoxProtectStructure.TabIndex = 0;
		this.checkBoxProtectStructure.Text = "Protect str&ucture";
		this.checkBoxProtectStructure.UseVisualStyleBackColor = true;
		this.checkBoxProtectStructure.CheckedChanged += new System.EventHandler(OnControlChanged);
		this.tableLayoutPanelMain.ColumnCount = 1;
		this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(System.Windows.Forms.SizeType.Percent, 100f));
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelObjects, 0, 10);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelProtection, 0, 7);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelCalculation, 0, 1);
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelCalculation, 0, 0);
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelProtection, 0, 6);
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelShapes, 0, 9);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelWindowInfo, 0, 4);
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelWindowOptions, 0, 3);
		this.tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Fill;
		this.tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
		this.tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0);
		this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		this.tableLayoutPanelMain.Padding = new System.Windows.Forms.Padding(8, 5, 8, 8);
		this.tableLayoutPanelMain.RowCount = 11;
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(System.Windows.Forms.SizeType.Absolute, 10f));
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(System.Windows.Forms.SizeType.Absolute, 10f));
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(System.Windows.Forms.SizeType.Absolute, 10f));
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.Size = new System.Drawing.Size(480, 480);
		this.tableLayoutPanelMain.TabIndex = 0;
		this.lineLabelCalculation.Dock = System.Windows.Forms.DockStyle.Top;
		this.lineLabelCalculation.Location = new System.Drawing.Point(11, 8);
		this.lineLabelCalculation.Name = "lineLabelCalculation";
		this.lineLabelCalculation.Size = new System.Drawing.Size(458, 15);
		this.lineLabelCalculation.TabIndex = 0;
		this.lineLabelCalculation.TabStop = false;
		this.lineLabelCalculation.Text = "Calculation";
		this.lineLabelProtection.Dock = System.Windows.Forms.DockStyle.Top;
		this.lineLabelProtection.Location = new System.Drawing.Point(11, 128);
		this.lineLabelProtection.Name = "lineLabelProtection";
		this.lineLabelProtection.Size = new System.Drawing.Size(458, 15);
		this.lineLabelProtection.TabIndex = 4;
		this.lineLabelProtection.TabStop = false;
		this.lineLabelProtection.Text = "Protection";
		this.lineLabelShapes.Dock = System.Windows.Forms.DockStyle.Top;
		this.lineLabelShapes.Location = new System.Drawing.Point(11, 188);
		this.lineLabelShapes.Name = "lineLabelShapes";
		this.lineLabelShapes.Size = new System.Drawing.Size(458, 15);
		this.lineLabelShapes.TabIndex = 6;
		this.lineLabelShapes.TabStop = false;
		this.lineLabelShapes.Text = "Shapes";
		this.lineLabelWindowOptions.Dock = System.Windows.Forms.DockStyle.Top;
		this.lineLabelWindowOptions.Location = new System.Drawing.Point(11, 68);
		this.lineLabelWindowOptions.Name = "lineLabelWindowOptions";
		this.lineLabelWindowOptions.Size = new System.Drawing.Size(458, 15);
		this.lineLabelWindowOptions.TabIndex = 2;
		this.lineLabelWindowOptions.TabStop = false;
		this.lineLabelWindowOptions.Text = "Window options";
		base.AutoScaleDimensions = new System.Drawing.SizeF(6f, 13f);
		base.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		base.Controls.Add(this.tableLayoutPanelMain);
		base.Name = "PanelWorkbook";
		base.Size = new System.Drawing.Size(480, 480);
		this.tableLayoutPanelWindowInfo.ResumeLayout(false);
		this.tableLayoutPanelWindowInfo.PerformLayout();
		this.tableLayoutPanelCalculation.ResumeLayout(false);
		this.tableLayoutPanelCalculation.PerformLayout();
		this.tableLayoutPanelObjects.ResumeLayout(false);
		this.tableLayoutPanelObjects.PerformLayout();
		this.tableLayoutPanelProtection.ResumeLayout(false);
		this.tableLayoutPanelProtection.PerformLayout();
		this.tableLayoutPanelMain.ResumeLayout(false);
		this.tableLayoutPanelMain.PerformLayout();
		base.ResumeLayout(false);
	}

	private SpreadsheetGear.IWorkbookWindowInfo GetOtherWindowInfo(虷 A_0)
	{
		// Returns the handle's window info only when it differs from this workbook's own
		// WindowInfo. Otherwise it returns null, so the caller skips the copy.
		䓛 handle = (䓛)(object)袅.訧<WorkbookHandle>(A_0, ((륩)base.贼()).蹃().訧(A_0, this.workbook));
		if (handle != null)
		{
			SpreadsheetGear.IWorkbookWindowInfo windowInfo = handle.䅚();
			if (windowInfo != this.GetWindowInfo())
			{
				return windowInfo;
			}
		}
		return null;
	}
}

/*
 * A Windows Forms panel that shows and edits one worksheet's display options, zoom, gridline
 * color, content protection, visibility and tab color. SetWorksheet stores the sheet, and 佅 copies
 * its current state into the controls. Control events go through OnCheckedChanged and
 * OnColorChanged to base.訧, and 偌 takes a changed control and writes its value back. Display
 * options are written to the sheet's window info and copied to a second window info when
 * GetOtherWindowInfo finds one. Protection, visibility and tab color changes are sent as Command
 * objects through base.訧.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using SpreadsheetGear.Commands;
using SpreadsheetGear;
using SG = SpreadsheetGear;

internal class PanelWorksheet : 䨢 {
	/// <summary>
	/// Set only by SetWorksheet. Every member except 䰰 uses it without a null check, so it must be
	/// set before 佅 or 偌 runs.
	/// </summary>
	private SpreadsheetGear.IWorksheet worksheet;
	/// <summary>
	/// Wraps numericUpDownZoom with the same 10 to 400 range as the control's Minimum and Maximum.
	/// 偌 reads the zoom from it, and 佅 writes custom zoom values into it.
	/// </summary>
	private 셎 zoomInput;
	private IContainer components;
	private TableLayoutPanel tableLayoutPanelMain;
	private TableLayoutPanel tableLayoutPanelWindowOptions;
	private 앆 checkBoxGridlines;
	private 앆 checkBoxFormulas;
	private 앆 checkBoxHeadings;
	private 앆 checkBoxOutline;
	private 앆 checkBoxZeros;
	private TableLayoutPanel tableLayoutPanelProtection;
	private 앆 checkBoxProtectContents;
	private 앆 checkBoxHidden;
	private LabelSeparatorControl lineLabelWindowOptions;
	private LabelSeparatorControl lineLabelProtection;
	private LabelSeparatorControl lineLabelTabOptions;
	private TableLayoutPanel tableLayoutPanelTabOptions;
	private Label labelTabColor;
	private Label labelZoom;
	private NumericUpDown numericUpDownZoom;
	private Label labelGridlineColor;
	private 낺 colorPickerDropDownGridlines;
	private TableLayoutPanel tableLayoutPanelGridlineColor;
	private 왍 radioButtonZoom200;
	private 왍 radioButtonZoom100;
	private 왍 radioButtonZoom75;
	private 왍 radioButtonZoom50;
	private 왍 radioButtonZoomCustom;
	private 돳 colorPickerDropDownTabs;

	public PanelWorksheet() : this((絜) null) {
	}

	internal PanelWorksheet(絜 A_0) : base(A_0) {
		this.InitializeComponent();
		this.䴷();
		// InitializeComponent must run first, so that numericUpDownZoom exists before it is
		// wrapped.
		this.zoomInput = this.訧((Control) this.numericUpDownZoom, 쀣.轊, 10.0, 400.0);
	}

	internal void SetWorksheet(IWorksheet A_0) {
		this.worksheet = A_0;
		base.周();
	}

	internal override void 举() {
		base.举();
		if (!this.Enabled)
			return;
		// Hiding the sheet is blocked while the workbook structure is protected. The check is made
		// only when the panel is enabled after base.举.
		this.checkBoxHidden.Enabled = !this.GetWorkbook().ProtectStructure;
	}

	/// <summary>
	/// A preset radio is checked only on an exact match. For example, a zoom of 150 checks Custom
	/// and writes "150" into zoomInput. Checking a preset radio raises OnCheckedChanged, which also
	/// sets numericUpDownZoom to that preset.
	/// </summary>
	internal override void 佅() {
		this.checkBoxFormulas.Checked = this.GetWindowInfo().DisplayFormulas;
		this.checkBoxGridlines.Checked = this.GetWindowInfo().DisplayGridlines;
		this.checkBoxHeadings.Checked = this.GetWindowInfo().DisplayHeadings;
		this.checkBoxOutline.Checked = this.GetWindowInfo().DisplayOutline;
		this.checkBoxZeros.Checked = this.GetWindowInfo().DisplayZeros;
		this.checkBoxProtectContents.Checked = this.IsContentProtected();
		// Only SheetVisibility.Hidden checks the box. Any other visibility leaves it unchecked.
		this.checkBoxHidden.Checked = ((ISheet) this.worksheet).Visible == SheetVisibility.Hidden;
		this.colorPickerDropDownGridlines.訧(SpreadsheetGear.Drawing.Color.GetDrawingColor(䞨.陻));
		this.colorPickerDropDownGridlines.訧(this.GetColors());
		this.colorPickerDropDownGridlines.訧(false);
		this.colorPickerDropDownGridlines.訧(this.GetWindowInfo().GridlineColorIndex);
		this.colorPickerDropDownTabs.訧((溎) (object) this.GetWorkbook(), false);
		this.colorPickerDropDownTabs.謮(false);
		this.colorPickerDropDownTabs.訧(((뮛) (object) ((ISheet) this.worksheet).Tab).謮());
		switch (this.GetWindowInfo().Zoom) {
			case 50:
				this.radioButtonZoom50.Checked = true;
				break;
			case 75:
				this.radioButtonZoom75.Checked = true;
				break;
			case 100:
				this.radioButtonZoom100.Checked = true;
				break;
			case 200:
				this.radioButtonZoom200.Checked = true;
				break;
			default:
				this.radioButtonZoomCustom.Checked = true;
				this.zoomInput.訧(this.GetWindowInfo().Zoom.ToString());
				break;
		}
		((밫) this.zoomInput).訧();
	}

	/// <summary>
	/// Matches the sender against each control in turn. Each display option is set on this sheet's
	/// window info first and then copied to the other window info, if there is one.
	/// </summary>
	internal override void 偌(object A_0) {
		if (A_0 == this.numericUpDownZoom) {
			this.GetWindowInfo().Zoom = this.zoomInput.訧();
			IWorksheetWindowInfo windowInfo = this.GetOtherWindowInfo();
			if (windowInfo == null)
				return;
			windowInfo.Zoom = this.GetWindowInfo().Zoom;
		} else if (A_0 == this.checkBoxFormulas) {
			this.GetWindowInfo().DisplayFormulas = this.checkBoxFormulas.Checked;
			IWorksheetWindowInfo windowInfo = this.GetOtherWindowInfo();
			if (windowInfo == null)
				return;
			windowInfo.DisplayFormulas = this.GetWindowInfo().DisplayFormulas;
		} else if (A_0 == this.checkBoxHeadings) {
			this.GetWindowInfo().DisplayHeadings = this.checkBoxHeadings.Checked;
			IWorksheetWindowInfo windowInfo = this.GetOtherWindowInfo();
			if (windowInfo == null)
				return;
			windowInfo.DisplayHeadings = this.GetWindowInfo().DisplayHeadings;
		} else if (A_0 == this.checkBoxOutline) {
			this.GetWindowInfo().DisplayOutline = this.checkBoxOutline.Checked;
			IWorksheetWindowInfo windowInfo = this.GetOtherWindowInfo();
			if (windowInfo == null)
				return;
			windowInfo.DisplayOutline = this.GetWindowInfo().DisplayOutline;
		} else if (A_0 == this.checkBoxZeros) {
			this.GetWindowInfo().DisplayZeros = this.checkBoxZeros.Checked;
			IWorksheetWindowInfo windowInfo = this.GetOtherWindowInfo();
			if (windowInfo == null)
				return;
			windowInfo.DisplayZeros = this.GetWindowInfo().DisplayZeros;
		} else if (A_0 == this.checkBoxGridlines) {
			this.GetWindowInfo().DisplayGridlines = this.checkBoxGridlines.Checked;
			IWorksheetWindowInfo windowInfo = this.GetOtherWindowInfo();
			if (windowInfo == null)
				return;
			windowInfo.DisplayGridlines = this.GetWindowInfo().DisplayGridlines;
		} else if (A_0 == this.colorPickerDropDownGridlines) {
			// The gridline color is written only when the picker's 蹃 check passes.
			if (!((齧<니>) this.colorPickerDropDownGridlines).蹃())
				return;
			this.GetWindowInfo().GridlineColorIndex = this.colorPickerDropDownGridlines.谵();
			IWorksheetWindowInfo windowInfo = this.GetOtherWindowInfo();
			if (windowInfo == null)
				return;
			windowInfo.GridlineColorIndex = this.GetWindowInfo().GridlineColorIndex;
		} else if (A_0 == this.checkBoxProtectContents) {
			// Returning early when nothing differs stops repeat work. For example, if the dialog
			// is cancelled, the resync below unchecks the box and re-enters here with false ==
			// false.
			if (this.IsContentProtected() == this.checkBoxProtectContents.Checked)
				return;
			鰊.蹃 command = (鰊.蹃) null;
			if (this.checkBoxProtectContents.Checked) {
				// Turning protection on needs the SheetProtectionDialog to be shown and its
				// GetWorksheetInfo to return true. Otherwise no command is built. Turning it off
				// sends a null password, a default 핊 and EnableSelection.NoRestrictions.
				ActivationState protectionState = ActivationState.訧((object) this.worksheet, (string) null, false, false, false, true);
				string password;
				핊 allowEdit;
				EnableSelection enableSelection;
				SG.Windows.Forms.SheetProtectionDialog dialog = base.贼().訧((object) this, typeof (SG.Windows.Forms.SheetProtectionDialog), protectionState) as SG.Windows.Forms.SheetProtectionDialog;
				if (dialog != null && dialog.GetWorksheetInfo(out password, out allowEdit, out enableSelection)) {
					command = new 鰊.蹃(this.worksheet);
					command.訧(password, allowEdit, enableSelection, (object) this);
				}
			} else {
				command = new 鰊.蹃(this.worksheet);
				command.訧((string) null, default (핊), EnableSelection.NoRestrictions, (object) this);
			}
			if (command != null)
				base.訧((Command) command);
			// Resyncs the box with the sheet's real protection state, whatever happened to the
			// command or dialog.
			this.checkBoxProtectContents.Checked = this.IsContentProtected();
		} else if (A_0 == this.checkBoxHidden) {
			飵.遑 command = new 飵.遑((ISheet) this.worksheet, this.checkBoxHidden.Checked ? SheetVisibility.Hidden : SheetVisibility.Visible);
			// If base.訧 returns false, the box is reset to the sheet's actual visibility.
			if (base.訧((Command) command))
				return;
			this.checkBoxHidden.Checked = ((ISheet) this.worksheet).Visible == SheetVisibility.Hidden;
		} else {
			if (A_0 != this.colorPickerDropDownTabs || !((齧<똁>) this.colorPickerDropDownTabs).蹃())
				return;
			飵.谵 tabColorCommand = new 飵.谵((ISheet) this.worksheet, this.colorPickerDropDownTabs.贼());
			base.訧((Command) tabColorCommand);
		}
	}

	[SpecialName]
	internal override string 䰰() {
		// Falls back to the word "worksheet" when no sheet has been set.
		string str = this.worksheet != null ? ((ISheet) this.worksheet).Name : "worksheet";
		return string.Format("Select worksheet options, or right click {0} for available actions", (object) str);
	}

	/// <summary>
	/// A preset radio acts only when it becomes checked, pushing its value into numericUpDownZoom.
	/// Custom only moves focus to the number box. All other senders go to base.訧, including radios
	/// being unchecked and every checkbox.
	/// </summary>
	private void OnCheckedChanged(object A_0, EventArgs A_1) {
		if (A_0 == this.radioButtonZoom200 && this.radioButtonZoom200.Checked)
			this.numericUpDownZoom.Value = (Decimal) 200;
		else if (A_0 == this.radioButtonZoom100 && this.radioButtonZoom100.Checked)
			this.numericUpDownZoom.Value = (Decimal) 100;
		else if (A_0 == this.radioButtonZoom75 && this.radioButtonZoom75.Checked)
			this.numericUpDownZoom.Value = (Decimal) 75;
		else if (A_0 == this.radioButtonZoom50 && this.radioButtonZoom50.Checked) {
			this.numericUpDownZoom.Value = (Decimal) 50;
		}
		else if (A_0 == this.radioButtonZoomCustom && this.radioButtonZoomCustom.Checked) {
			this.numericUpDownZoom.Focus();
		}
		else {
			base.訧(A_0);
		}
	}

	/// <summary>
	/// Both color pickers are wired to this handler, which forwards the sender unchanged.
	/// </summary>
	private void OnColorChanged(object A_0, EventArgs A_1) => base.訧(A_0);

	[SpecialName]
	private bool IsContentProtected() {
		return this.worksheet.ProtectContents;
	}

	[SpecialName]
	private IWorkbook GetWorkbook() {
		return ((ISheet) this.worksheet).Workbook;
	}

	[SpecialName]
	private IColors GetColors() {
		return this.GetWorkbook() != null ? this.GetWorkbook().Colors : (IColors) null;
	}

	[SpecialName]
	private IWorksheetWindowInfo GetWindowInfo() {
		return this.worksheet.WindowInfo;
	}

	/// <summary>
	/// Looks up a window for the sheet. It returns null when there is none, or when that window's
	/// info is the same object as the sheet's own, so callers never apply a setting twice to one
	/// object.
	/// </summary>
	private IWorksheetWindowInfo GetOtherWindowInfo() {
		뭷 window = base.贼().訧((ISheet) this.worksheet);
		if (window == null)
			return (IWorksheetWindowInfo) null;
		IWorksheetWindowInfo windowInfo = window.鍦();
		return windowInfo == this.GetWindowInfo() ? (IWorksheetWindowInfo) null : windowInfo;
	}

	protected override void 䴷() {
	}

	/// <summary>
	/// The base Dispose is called even when there are no components to dispose.
	/// </summary>
	protected override void Dispose(bool disposing) {
		if (disposing && this.components != null)
			this.components.Dispose();
		base.Dispose(disposing);
	}

	/// <summary>
	/// The main table stacks its rows top to bottom: window header, window options, gridline color,
	/// a 7-pixel spacer, protection header, protection, a 10-pixel spacer, tab header, then tab
	/// options. The zoom box steps by 5 within 10 to 400.
	/// </summary>
	private void InitializeComponent() {
		this.tableLayoutPanelMain = new TableLayoutPanel();
		this.tableLayoutPanelWindowOptions = new TableLayoutPanel();
		this.numericUpDownZoom = new NumericUpDown();
		this.checkBoxFormulas = new 앆();
		this.radioButtonZoomCustom = new 왍();
		this.radioButtonZoom50 = new 왍();
		this.radioButtonZoom75 = new 왍();
		this.radioButtonZoom100 = new 왍();
		this.radioButtonZoom200 = new 왍();
		this.labelZoom = new Label();
		this.checkBoxGridlines = new 앆();
		this.checkBoxZeros = new 앆();
		this.checkBoxOutline = new 앆();
		this.checkBoxHeadings = new 앆();
		this.tableLayoutPanelProtection = new TableLayoutPanel();
		this.checkBoxHidden = new 앆();
		this.checkBoxProtectContents = new 앆();
		this.lineLabelProtection = new LabelSeparatorControl();
		this.lineLabelTabOptions = new LabelSeparatorControl();
		this.tableLayoutPanelTabOptions = new TableLayoutPanel();
		this.labelTabColor = new Label();
		this.tableLayoutPanelGridlineColor = new TableLayoutPanel();
		this.colorPickerDropDownGridlines = new 낺();
		this.labelGridlineColor = new Label();
		this.lineLabelWindowOptions = new LabelSeparatorControl();
		this.colorPickerDropDownTabs = new 돳();
		this.tableLayoutPanelMain.SuspendLayout();
		this.tableLayoutPanelWindowOptions.SuspendLayout();
		this.numericUpDownZoom.BeginInit();
		this.tableLayoutPanelProtection.SuspendLayout();
		this.tableLayoutPanelTabOptions.SuspendLayout();
		this.tableLayoutPanelGridlineColor.SuspendLayout();
		this.SuspendLayout();
		this.tableLayoutPanelMain.ColumnCount = 1;
		this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
		this.tableLayoutPanelMain.Controls.Add((Control) this.tableLayoutPanelWindowOptions, 0, 1);
		this.tableLayoutPanelMain.Controls.Add((Control) this.tableLayoutPanelProtection, 0, 5);
		this.tableLayoutPanelMain.Controls.Add((Control) this.lineLabelProtection, 0, 4);
		this.tableLayoutPanelMain.Controls.Add((Control) this.lineLabelTabOptions, 0, 7);
		this.tableLayoutPanelMain.Controls.Add((Control) this.tableLayoutPanelTabOptions, 0, 8);
		this.tableLayoutPanelMain.Controls.Add((Control) this.tableLayoutPanelGridlineColor, 0, 2);
		this.tableLayoutPanelMain.Controls.Add((Control) this.lineLabelWindowOptions, 0, 0);
		this.tableLayoutPanelMain.Dock = DockStyle.Fill;
		this.tableLayoutPanelMain.Location = new Point(0, 0);
		this.tableLayoutPanelMain.Margin = new Padding(0);
		this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		this.tableLayoutPanelMain.Padding = new Padding(8, 5, 8, 8);
		this.tableLayoutPanelMain.RowCount = 9;
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 7f));
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
		this.tableLayoutPanelMain.Size = new Size(480, 480);
		this.tableLayoutPanelMain.TabIndex = 0;
		this.tableLayoutPanelWindowOptions.AutoSize = true;
		this.tableLayoutPanelWindowOptions.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelWindowOptions.ColumnCount = 5;
		this.tableLayoutPanelWindowOptions.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelWindowOptions.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 10f));
		this.tableLayoutPanelWindowOptions.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelWindowOptions.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelWindowOptions.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelWindowOptions.Controls.Add((Control) this.numericUpDownZoom, 4, 4);
		this.tableLayoutPanelWindowOptions.Controls.Add((Control) this.checkBoxFormulas, 0, 0);
		this.tableLayoutPanelWindowOptions.Controls.Add((Control) this.radioButtonZoomCustom, 3, 4);
		this.tableLayoutPanelWindowOptions.Controls.Add((Control) this.radioButtonZoom50, 3, 3);
		this.tableLayoutPanelWindowOptions.Controls.Add((Control) this.radioButtonZoom75, 3, 2);
		this.tableLayoutPanelWindowOptions.Controls.Add((Control) this.radioButtonZoom100, 3, 1);
		this.tableLayoutPanelWindowOptions.Controls.Add((Control) this.radioButtonZoom200, 3, 0);
		this.tableLayoutPanelWindowOptions.Controls.Add((Control) this.labelZoom, 2, 0);
		this.tableLayoutPanelWindowOptions.Controls.Add((Control) this.checkBoxGridlines, 0, 4);
		this.tableLayoutPanelWindowOptions.Controls.Add((Control) this.checkBoxZeros, 0, 1);
		this.tableLayoutPanelWindowOptions.Controls.Add((Control) this.checkBoxOutline, 0, 2);
		this.tableLayoutPanelWindowOptions.Controls.Add((Control) this.checkBoxHeadings, 0, 3);
		this.tableLayoutPanelWindowOptions.Location = new Point(11, 29);
		this.tableLayoutPanelWindowOptions.Name = "tableLayoutPanelWindowOptions";
		this.tableLayoutPanelWindowOptions.RowCount = 5;
		this.tableLayoutPanelWindowOptions.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelWindowOptions.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelWindowOptions.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelWindowOptions.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelWindowOptions.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelWindowOptions.Size = new Size(319, 118);
		this.tableLayoutPanelWindowOptions.TabIndex = 1;
		this.numericUpDownZoom.Increment = new Decimal(new int[4] {
  5,
  0,
  0,
  0
 });
		this.numericUpDownZoom.Location = new Point(266, 95);
		this.numericUpDownZoom.Maximum = new Decimal(new int[4] {
  400,
  0,
  0,
  0
 });
		this.numericUpDownZoom.Minimum = new Decimal(new int[4] {
  10,
  0,
  0,
  0
 });
		this.numericUpDownZoom.Name = "numericUpDownZoom";
		this.numericUpDownZoom.Size = new Size(50, 20);
		this.numericUpDownZoom.TabIndex = 11;
		this.numericUpDownZoom.Value = new Decimal(new int[4] {
  10,
  0,
  0,
  0
 });
		this.checkBoxFormulas.AutoSize = true;
		this.checkBoxFormulas.Location = new Point(3, 3);
		this.checkBoxFormulas.Name = "checkBoxFormulas";
		this.checkBoxFormulas.Size = new Size(68, 17);
		this.checkBoxFormulas.TabIndex = 0;
		this.checkBoxFormulas.Text = "&Formulas";
		this.checkBoxFormulas.UseVisualStyleBackColor = true;
		this.checkBoxFormulas.CheckedChanged += new EventHandler(this.OnCheckedChanged);
		this.radioButtonZoomCustom.AutoSize = true;
		this.radioButtonZoomCustom.Location = new Point(197, 95);
		this.radioButtonZoomCustom.Name = "radioButtonZoomCustom";
		this.radioButtonZoomCustom.Size = new Size(63, 17);
		this.radioButtonZoomCustom.TabIndex = 10;
		this.radioButtonZoomCustom.TabStop = true;
		this.radioButtonZoomCustom.Text = "C&ustom:";
		this.radioButtonZoomCustom.UseVisualStyleBackColor = true;
		this.radioButtonZoomCustom.CheckedChanged += new EventHandler(this.OnCheckedChanged);
		this.radioButtonZoom50.AutoSize = true;
		this.radioButtonZoom50.Location = new Point(197, 72);
		this.radioButtonZoom50.Name = "radioButtonZoom50";
		this.radioButtonZoom50.Size = new Size(45, 17);
		this.radioButtonZoom50.TabIndex = 9;
		this.radioButtonZoom50.TabStop = true;
		this.radioButtonZoom50.Text = "&50%";
		this.radioButtonZoom50.UseVisualStyleBackColor = true;
		this.radioButtonZoom50.CheckedChanged += new EventHandler(this.OnCheckedChanged);
		this.radioButtonZoom75.AutoSize = true;
		this.radioButtonZoom75.Location = new Point(197, 49);
		this.radioButtonZoom75.Name = "radioButtonZoom75";
		this.radioButtonZoom75.Size = new Size(45, 17);
		this.radioButtonZoom75.TabIndex = 8;
		this.radioButtonZoom75.TabStop = true;
		this.radioButtonZoom75.Text = "&75%";
		this.radioButtonZoom75.UseVisualStyleBackColor = true;
		this.radioButtonZoom75.CheckedChanged += new EventHandler(this.OnCheckedChanged);
		this.radioButtonZoom100.AutoSize = true;
		this.radioButtonZoom100.Location = new Point(197, 26);
		this.radioButtonZoom100.Name = "radioButtonZoom100";
		this.radioButtonZoom100.Size = new Size(51, 17);
		this.radioButtonZoom100.TabIndex = 7;
		this.radioButtonZoom100.TabStop = true;
		this.radioButtonZoom100.Text = "&100%";
		this.radioButtonZoom100.UseVisualStyleBackColor = true;
		this.radioButtonZoom100.CheckedChanged += new EventHandler(this.OnCheckedChanged);
		this.radioButtonZoom200.AutoSize = true;
		this.radioButtonZoom200.Location = new Point(197, 3);
		this.radioButtonZoom200.Name = "radioButtonZoom200";
		this.radioButtonZoom200.Size = new Size(51, 17);
		this.radioButtonZoom200.TabIndex = 6;
		this.radioButtonZoom200.TabStop = true;
		this.radioButtonZoom200.Text = "20&0%";
		this.radioButtonZoom200.UseVisualStyleBackColor = true;
		this.radioButtonZoom200.CheckedChanged += new EventHandler(this.OnCheckedChanged);
		this.labelZoom.Anchor = AnchorStyles.Left;
		this.labelZoom.AutoSize = true;
		this.labelZoom.Location = new Point(154, 5);
		this.labelZoom.Name = "labelZoom";
		this.labelZoom.Size = new Size(37, 13);
		this.labelZoom.TabIndex = 5;
		this.labelZoom.Text = "&Zoom:";
		this.checkBoxGridlines.Anchor = AnchorStyles.Left;
		this.checkBoxGridlines.AutoSize = true;
		this.checkBoxGridlines.Location = new Point(3, 96);
		this.checkBoxGridlines.Name = "checkBoxGridlines";
		this.checkBoxGridlines.Size = new Size(66, 17);
		this.checkBoxGridlines.TabIndex = 4;
		this.checkBoxGridlines.Text = "&Gridlines";
		this.checkBoxGridlines.UseVisualStyleBackColor = true;
		this.checkBoxGridlines.CheckedChanged += new EventHandler(this.OnCheckedChanged);
		this.checkBoxZeros.AutoSize = true;
		this.checkBoxZeros.Location = new Point(3, 26);
		this.checkBoxZeros.Name = "checkBoxZeros";
		this.checkBoxZeros.Size = new Size(82, 17);
		this.checkBoxZeros.TabIndex = 1;
		this.checkBoxZeros.Text = "Z&ero values";
		this.checkBoxZeros.UseVisualStyleBackColor = true;
		this.checkBoxZeros.CheckedChanged += new EventHandler(this.OnCheckedChanged);
		this.checkBoxOutline.AutoSize = true;
		this.checkBoxOutline.Location = new Point(3, 49);
		this.checkBoxOutline.Name = "checkBoxOutline";
		this.checkBoxOutline.Size = new Size(99, 17);
		this.checkBoxOutline.TabIndex = 2;
		this.checkBoxOutline.Text = "&Outline symbols";
		this.checkBoxOutline.UseVisualStyleBackColor = true;
		this.checkBoxOutline.CheckedChanged += new EventHandler(this.OnCheckedChanged);
		this.checkBoxHeadings.AutoSize = true;
		this.checkBoxHeadings.Location = new Point(3, 72);
		this.checkBoxHeadings.Name = "checkBoxHeadings";
		this.checkBoxHeadings.Size = new Size(135, 17);
		this.checkBoxHeadings.TabIndex = 3;
		this.checkBoxHeadings.Text = "Row && column &headers";
		this.checkBoxHeadings.UseVisualStyleBackColor = true;
		this.checkBoxHeadings.CheckedChanged += new EventHandler(this.OnCheckedChanged);
		this.tableLayoutPanelProtection.AutoSize = true;
		this.tableLayoutPanelProtection.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelProtection.ColumnCount = 2;
		this.tableLayoutPanelProtection.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelProtection.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelProtection.Controls.Add((Control) this.checkBoxHidden, 0, 0);
		this.tableLayoutPanelProtection.Controls.Add((Control) this.checkBoxProtectContents, 0, 0);
		this.tableLayoutPanelProtection.Location = new Point(11, 214);
		this.tableLayoutPanelProtection.Name = "tableLayoutPanelProtection";
		this.tableLayoutPanelProtection.RowCount = 1;
		this.tableLayoutPanelProtection.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelProtection.Size = new Size(222, 23);
		this.tableLayoutPanelProtection.TabIndex = 4;
		this.checkBoxHidden.AutoSize = true;
		this.checkBoxHidden.Location = new Point(142, 3);
		this.checkBoxHidden.Name = "checkBoxHidden";
		this.checkBoxHidden.Size = new Size(77, 17);
		this.checkBoxHidden.TabIndex = 1;
		this.checkBoxHidden.Text = "H&ide sheet";
		this.checkBoxHidden.UseVisualStyleBackColor = true;
		this.checkBoxHidden.CheckedChanged += new EventHandler(this.OnCheckedChanged);
		this.checkBoxProtectContents.AutoSize = true;
		this.checkBoxProtectContents.Location = new Point(3, 3);
		this.checkBoxProtectContents.Name = "checkBoxProtectContents";
		this.checkBoxProtectContents.Size = new Size(133, 17);
		this.checkBoxProtectContents.TabIndex = 0;
		this.checkBoxProtectContents.Text = "Pro&tect sheet contents";
		this.checkBoxProtectContents.UseVisualStyleBackColor = true;
		this.checkBoxProtectContents.CheckedChanged += new EventHandler(this.OnCheckedChanged);
		this.lineLabelProtection.Dock = DockStyle.Top;
		this.lineLabelProtection.Location = new Point(11, 193);
		this.lineLabelProtection.Name = "lineLabelProtection";
		this.lineLabelProtection.Size = new Size(458, 15);
		this.lineLabelProtection.TabIndex = 3;
		this.lineLabelProtection.TabStop = false;
		this.lineLabelProtection.Text = "Protection";
		this.lineLabelTabOptions.Dock = DockStyle.Top;
		this.lineLabelTabOptions.Location = new Point(11, 253);
		this.lineLabelTabOptions.Name = "lineLabelTabOptions";
		this.lineLabelTabOptions.Size = new Size(458, 15);
		this.lineLabelTabOptions.TabIndex = 5;
		this.lineLabelTabOptions.TabStop = false;
		this.lineLabelTabOptions.Text = "Tab options";
		this.tableLayoutPanelTabOptions.AutoSize = true;
		this.tableLayoutPanelTabOptions.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelTabOptions.ColumnCount = 2;
		this.tableLayoutPanelTabOptions.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelTabOptions.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelTabOptions.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20f));
		this.tableLayoutPanelTabOptions.Controls.Add((Control) this.labelTabColor, 0, 0);
		this.tableLayoutPanelTabOptions.Controls.Add((Control) this.colorPickerDropDownTabs, 1, 0);
		this.tableLayoutPanelTabOptions.Location = new Point(11, 274);
		this.tableLayoutPanelTabOptions.Name = "tableLayoutPanelTabOptions";
		this.tableLayoutPanelTabOptions.RowCount = 1;
		this.tableLayoutPanelTabOptions.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelTabOptions.Size = new Size(228, 27);
		this.tableLayoutPanelTabOptions.TabIndex = 6;
		this.labelTabColor.Anchor = AnchorStyles.Left;
		this.labelTabColor.AutoSize = true;
		this.labelTabColor.Location = new Point(3, 7);
		this.labelTabColor.Name = "labelTabColor";
		this.labelTabColor.Size = new Size(55, 13);
		this.labelTabColor.TabIndex = 0;
		this.labelTabColor.Text = "T&ab color:";
		this.tableLayoutPanelGridlineColor.AutoSize = true;
		this.tableLayoutPanelGridlineColor.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelGridlineColor.ColumnCount = 2;
		this.tableLayoutPanelGridlineColor.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelGridlineColor.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelGridlineColor.Controls.Add((Control) this.colorPickerDropDownGridlines, 1, 0);
		this.tableLayoutPanelGridlineColor.Controls.Add((Control) this.labelGridlineColor, 0, 0);
		this.tableLayoutPanelGridlineColor.Location = new Point(11, 153);
		this.tableLayoutPanelGridlineColor.Name = "tableLayoutPanelGridlineColor";
		this.tableLayoutPanelGridlineColor.RowCount = 1;
		this.tableLayoutPanelGridlineColor.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelGridlineColor.Size = new Size(225, 27);
		this.tableLayoutPanelGridlineColor.TabIndex = 2;
		this.colorPickerDropDownGridlines.Location = new Point(80, 3);
		this.colorPickerDropDownGridlines.Name = "colorPickerDropDownGridlines";
		this.colorPickerDropDownGridlines.Size = new Size(142, 21);
		this.colorPickerDropDownGridlines.TabIndex = 1;
		this.colorPickerDropDownGridlines.謮(new EventHandler(this.OnColorChanged));
		this.labelGridlineColor.Anchor = AnchorStyles.Left;
		this.labelGridlineColor.AutoSize = true;
		this.labelGridlineColor.Location = new Point(3, 7);
		this.labelGridlineColor.Name = "labelGridlineColor";
		this.labelGridlineColor.Size = new Size(71, 13);
		this.labelGridlineColor.TabIndex = 0;
		this.labelGridlineColor.Text = "Gridline &color:";
		this.lineLabelWindowOptions.Dock = DockStyle.Top;
		this.lineLabelWindowOptions.Location = new Point(11, 8);
		this.lineLabelWindowOptions.Name = "lineLabelWindowOptions";
		this.lineLabelWindowOptions.Size = new Size(458, 15);
		this.lineLabelWindowOptions.TabIndex = 0;
		this.lineLabelWindowOptions.TabStop = false;
		this.lineLabelWindowOptions.Text = "Window options";
		this.colorPickerDropDownTabs.Location = new Point(64, 3);
		this.colorPickerDropDownTabs.Name = "colorPickerDropDownTabs";
		this.colorPickerDropDownTabs.Size = new Size(161, 21);
		this.colorPickerDropDownTabs.TabIndex = 2;
		this.colorPickerDropDownTabs.Text = "themeColorPickerDropDown1";
		this.colorPickerDropDownTabs.謮(new EventHandler(this.OnColorChanged));
		this.AutoScaleDimensions = new SizeF(6f, 13f);
		this.AutoScaleMode = AutoScaleMode.Font;
		this.Controls.Add((Control) this.tableLayoutPanelMain);
		this.Name = "PanelWorksheet";
		this.Size = new Size(480, 480);
		this.tableLayoutPanelMain.ResumeLayout(false);
		this.tableLayoutPanelMain.PerformLayout();
		this.tableLayoutPanelWindowOptions.ResumeLayout(false);
		this.tableLayoutPanelWindowOptions.PerformLayout();
		this.numericUpDownZoom.EndInit();
		this.tableLayoutPanelProtection.ResumeLayout(false);
		this.tableLayoutPanelProtection.PerformLayout();
		this.tableLayoutPanelTabOptions.ResumeLayout(false);
		this.tableLayoutPanelTabOptions.PerformLayout();
		this.tableLayoutPanelGridlineColor.ResumeLayout(false);
		this.tableLayoutPanelGridlineColor.PerformLayout();
		this.ResumeLayout(false);
	}
}

/*
 * Shows and edits the orientation and case sensitivity held in a SortSettings object.
 * SetSortSettings supplies the settings. LoadValues copies them into the radio buttons and check
 * box. Every control change is reported through NotifyChanged. ApplyValues writes the control
 * states back into the settings and passes them to the owner's sort command. The panel is enabled
 * only while the host has a worksheet.
 */
using SpreadsheetGear;
using SpreadsheetGear.Advanced.Cells;
using SpreadsheetGear.Drawing;
using SpreadsheetGear.Windows.Forms;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;
internal class PanelSort : OptionsPanelBase {
	private SortSettings sortSettings;
	private IContainer components;
	private TableLayoutPanel tableLayoutPanelMain;
	private TableLayoutPanel tableLayoutPanelOrientation;
	private LabelSeparatorControl lineLabelOrientation;
	private OptionRadioButton radioButtonOrientationRows;
	private OptionRadioButton radioButtonOrientationColumns;
	private TableLayoutPanel tableLayoutPanelDataOption;
	private LabelSeparatorControl lineLabelDataOptions;
	private OptionCheckBox checkBoxCaseSensitive;
	private LabelSeparatorControl lineLabelSortKeys;
	private Label labelNotes;

	public PanelSort() : this((PanelHost) null) { }
	internal  PanelSort(PanelHost host) : base(host) { 
		this.InitializeComponent();
		this.InitializePanel();
	}

	/// <summary>
	/// LoadValues and ApplyValues both read sortSettings, which stays null until this is called.
	/// </summary>
	internal void SetSortSettings(SortSettings settings) {
		this.sortSettings = settings;
		base.RefreshControls();
	}

	internal override void UpdateEnabled() {
		this.Enabled = this.Host().HasWorksheet();
	}

	internal override void LoadValues() {
		// An orientation other than Rows or Columns leaves both radio buttons as they were.
		switch(this.sortSettings.Orientation()) {
			case SortOrientation.Rows:
				this.radioButtonOrientationRows.Checked = true;
				break;
			default:
				if(this.sortSettings.Orientation() == SortOrientation.Columns) {
					this.radioButtonOrientationColumns.Checked = true;
				}
				break;
		}
		this.checkBoxCaseSensitive.Checked = this.sortSettings.CaseSensitive();
	}

	internal override void ApplyValues(object sender) {
		// If neither button is checked, the stored orientation is kept.
		if(this.radioButtonOrientationRows.Checked) {
			this.sortSettings.SetOrientation(SortOrientation.Rows);
		} else {
			if(this.radioButtonOrientationColumns.Checked) {
				this.sortSettings.SetOrientation(SortOrientation.Columns);
			}
		}
		this.sortSettings.SetCaseSensitive(this.checkBoxCaseSensitive.Checked);
		this.Command().Apply(this.sortSettings);
	}

	/// <summary>
	/// The case-sensitive check box and both orientation radio buttons share this handler.
	/// </summary>
	private void control_CheckedChanged(object sender, EventArgs e) {
		base.NotifyChanged(sender);
	}

	internal override string HelpTopic() {
		return null;
	}

	private SortCommand Command() {
		return this.Owner().GetSortCommand();
	}

	protected override void Dispose(bool disposing) {
		if (disposing && (this.components != null)) {
			this.components.Dispose();
		}
		base.Dispose(disposing);
	}

	private void InitializeComponent() {
		this.tableLayoutPanelMain = new TableLayoutPanel();
		this.tableLayoutPanelDataOption = new TableLayoutPanel();
		this.checkBoxCaseSensitive = new OptionCheckBox();
		this.tableLayoutPanelOrientation = new TableLayoutPanel();
		this.radioButtonOrientationRows = new OptionRadioButton();
		this.radioButtonOrientationColumns = new OptionRadioButton();
		this.lineLabelOrientation = new LabelSeparatorControl();
		this.lineLabelDataOptions = new LabelSeparatorControl();
		this.lineLabelSortKeys = new LabelSeparatorControl();
		this.labelNotes = new Label();
		this.tableLayoutPanelMain.SuspendLayout();
		this.tableLayoutPanelDataOption.SuspendLayout();
		this.tableLayoutPanelOrientation.SuspendLayout();
		this.SuspendLayout();
		this.tableLayoutPanelMain.ColumnCount = 1;
		this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
		this.tableLayoutPanelMain.Controls.Add(this.labelNotes, 0, 1);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelDataOption, 0, 7);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelOrientation, 0, 4);
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelOrientation, 0, 3);
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelDataOptions, 0, 6);
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelSortKeys, 0, 0);
		this.tableLayoutPanelMain.Dock = DockStyle.Fill;
		this.tableLayoutPanelMain.Location = new Point(0, 0);
		this.tableLayoutPanelMain.Margin = new Padding(0);
		this.tableLayoutPanelMain.MinimumSize = new Size(220, 220);
		this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		this.tableLayoutPanelMain.Padding = new Padding(8, 5, 8, 8);
		this.tableLayoutPanelMain.RowCount = 8;
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.Size = new Size(480, 480);
		this.tableLayoutPanelMain.TabIndex = 0;
		this.tableLayoutPanelDataOption.AutoSize = true;
		this.tableLayoutPanelDataOption.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelDataOption.ColumnCount = 1;
		this.tableLayoutPanelDataOption.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelDataOption.Controls.Add(this.checkBoxCaseSensitive, 0, 0);
		this.tableLayoutPanelDataOption.Location = new Point(11, 240);
		this.tableLayoutPanelDataOption.Name = "tableLayoutPanelDataOption";
		this.tableLayoutPanelDataOption.RowCount = 1;
		this.tableLayoutPanelDataOption.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelDataOption.Size = new Size(100, 23);
		this.tableLayoutPanelDataOption.TabIndex = 3;
		this.checkBoxCaseSensitive.AutoSize = true;
		this.checkBoxCaseSensitive.Location = new Point(3, 3);
		this.checkBoxCaseSensitive.Name = "checkBoxCaseSensitive";
		this.checkBoxCaseSensitive.Size = new Size(94, 17);
		this.checkBoxCaseSensitive.TabIndex = 0;
		this.checkBoxCaseSensitive.Text = "&Case sensitive";
		this.checkBoxCaseSensitive.UseVisualStyleBackColor = true;
		this.checkBoxCaseSensitive.CheckedChanged += new EventHandler(this.control_CheckedChanged);
		this.tableLayoutPanelOrientation.AutoSize = true;
		this.tableLayoutPanelOrientation.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelOrientation.ColumnCount = 1;
		this.tableLayoutPanelOrientation.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelOrientation.Controls.Add(this.radioButtonOrientationRows, 0, 0);
		this.tableLayoutPanelOrientation.Controls.Add(this.radioButtonOrientationColumns, 0, 1);
		this.tableLayoutPanelOrientation.Location = new Point(11, 157);
		this.tableLayoutPanelOrientation.Name = "tableLayoutPanelOrientation";
		this.tableLayoutPanelOrientation.RowCount = 2;
		this.tableLayoutPanelOrientation.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelOrientation.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelOrientation.Size = new Size(115, 46);
		this.tableLayoutPanelOrientation.TabIndex = 1;
		this.radioButtonOrientationRows.AutoSize = true;
		this.radioButtonOrientationRows.Location = new Point(3, 3);
		this.radioButtonOrientationRows.Name = "radioButtonOrientationRows";
		this.radioButtonOrientationRows.Size = new Size(109, 17);
		this.radioButtonOrientationRows.TabIndex = 0;
		this.radioButtonOrientationRows.TabStop = true;
		this.radioButtonOrientationRows.Text = "Sort &top to bottom";
		this.radioButtonOrientationRows.UseVisualStyleBackColor = true;
		this.radioButtonOrientationRows.CheckedChanged += new EventHandler(this.control_CheckedChanged);
		this.radioButtonOrientationColumns.AutoSize = true;
		this.radioButtonOrientationColumns.Location = new Point(3, 26);
		this.radioButtonOrientationColumns.Name = "radioButtonOrientationColumns";
		this.radioButtonOrientationColumns.Size = new Size(96, 17);
		this.radioButtonOrientationColumns.TabIndex = 1;
		this.radioButtonOrientationColumns.TabStop = true;
		this.radioButtonOrientationColumns.Text = "Sort &left to right";
		this.radioButtonOrientationColumns.UseVisualStyleBackColor = true;
		this.radioButtonOrientationColumns.CheckedChanged += new EventHandler(this.control_CheckedChanged);
		this.lineLabelOrientation.Dock = DockStyle.Top;
		this.lineLabelOrientation.Location = new Point(11, 136);
		this.lineLabelOrientation.Name = "lineLabelOrientation";
		this.lineLabelOrientation.Size = new Size(458, 15);
		this.lineLabelOrientation.TabIndex = 0;
		this.lineLabelOrientation.TabStop = false;
		this.lineLabelOrientation.Text = "Orientation";
		this.lineLabelDataOptions.Dock = DockStyle.Top;
		this.lineLabelDataOptions.Location = new Point(11, 219);
		this.lineLabelDataOptions.Name = "lineLabelDataOptions";
		this.lineLabelDataOptions.Size = new Size(458, 15);
		this.lineLabelDataOptions.TabIndex = 2;
		this.lineLabelDataOptions.TabStop = false;
		this.lineLabelDataOptions.Text = "Data options";
		this.lineLabelSortKeys.Dock = DockStyle.Top;
		this.lineLabelSortKeys.Location = new Point(11, 8);
		this.lineLabelSortKeys.Name = "lineLabelSortKeys";
		this.lineLabelSortKeys.Size = new Size(458, 15);
		this.lineLabelSortKeys.TabIndex = 4;
		this.lineLabelSortKeys.TabStop = false;
		this.lineLabelSortKeys.Text = "Key";
		this.labelNotes.AutoSize = true;
		this.labelNotes.Location = new Point(11, 29);
		this.labelNotes.Margin = new Padding(3);
		this.labelNotes.Name = "labelNotes";
		this.labelNotes.Size = new Size(152, 91);
		this.labelNotes.TabIndex = 5;
		this.labelNotes.Text = "To Add a Sort Key:\r\n\r\n  Right click on \"Sort Options\",\r\n\r\n  Choose \"New Sort Key\".\r\n\r\n  Set sort key options.";
		base.AutoScaleDimensions = new SizeF(6f, 13f);
		base.AutoScaleMode = AutoScaleMode.Font;
		base.Controls.Add(this.tableLayoutPanelMain);
		base.Name = "PanelSort";
		base.Size = new Size(480, 480);
		this.tableLayoutPanelMain.ResumeLayout(false);
		this.tableLayoutPanelMain.PerformLayout();
		this.tableLayoutPanelDataOption.ResumeLayout(false);
		this.tableLayoutPanelDataOption.PerformLayout();
		this.tableLayoutPanelOrientation.ResumeLayout(false);
		this.tableLayoutPanelOrientation.PerformLayout();
		this.ResumeLayout(false);
	}
}

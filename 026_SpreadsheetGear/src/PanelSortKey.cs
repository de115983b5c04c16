/*
 * Edits one sort key, chosen by index from the key list of a SortSettings object. The key sets
 * which row or column to sort by, ascending or descending order, and whether text sorts as
 * numbers. SetSortKey supplies the settings and index. LoadValues rebuilds the key list from the
 * settings range and worksheet, then selects the stored key and checks the matching buttons.
 * ApplyValues writes the list selection and button states back into the key and passes the whole
 * settings object to the owner's sort command.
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
internal class PanelSortKey : OptionsPanelBase {
	private SortSettings sortSettings;
	private int keyIndex;

	private const int MaxListItems = 2000;
	private IContainer components;
	private TableLayoutPanel tableLayoutPanelMain;
	private TableLayoutPanel tableLayoutPanelOrder;
	private LabelSeparatorControl lineLabelOrder;
	private OptionRadioButton radioButtonOrderAscending;
	private OptionRadioButton radioButtonOrderDescending;
	private TableLayoutPanel tableLayoutPanelDataOption;
	private OptionRadioButton radioButtonDataOptionNormal;
	private OptionRadioButton radioButtonDataOptionTextAsNumbers;
	private LabelSeparatorControl lineLabelDataOption;
	private ListBox listBoxKey;
	private Label labelKey;

	public PanelSortKey() : this((PanelHost) null) { }
	internal  PanelSortKey(PanelHost host) : base(host) {
		this.InitializeComponent();
		this.InitializePanel();
	}

	internal void SetSortKey(SortSettings settings, int index) {
		this.sortSettings = settings;
		this.keyIndex = index;
		// The index is zero-based, and the label shows it one-based. For example, index 0 gives
		// "Key &1:", where & marks the mnemonic character.
		this.labelKey.Text = "Key &" + (this.keyIndex + 1).ToString() + ":";
		base.RefreshControls();
	}

	internal override void UpdateEnabled() {
		this.Enabled = this.Host().HasWorksheet();
	}

	internal override void LoadValues() {
		this.FillKeyList();
		SortKey sortKey = this.CurrentKey();
		// A stored key past the end of the rebuilt list falls back to the first entry. For
		// example, a Key of 5 with only 3 listed columns becomes 0.
		if(this.listBoxKey.Items.Count <= sortKey.Key) {
			sortKey.Key = 0;
		}
		this.listBoxKey.SelectedIndex = sortKey.Key;
		switch(sortKey.Order) {
			case SpreadsheetGear.SortOrder.Ascending:
				this.radioButtonOrderAscending.Checked = true;
				break;
			default:
				if(sortKey.Order == SpreadsheetGear.SortOrder.Descending) {
					this.radioButtonOrderDescending.Checked = true;
				}
				break;
		}
		switch(sortKey.DataOption) {
			case SortDataOption.TextAsNumbers:
				this.radioButtonDataOptionTextAsNumbers.Checked = true;
				break;
			default:
				if(sortKey.DataOption == SortDataOption.Normal) {
					this.radioButtonDataOptionNormal.Checked = true;
				}
				break;
		}
	}

	internal override void ApplyValues(object sender) {
		SortKey sortKey = this.CurrentKey();
		// The list starts at the range's first row or column, so Key is relative to the range. For
		// a range starting at column index 2, picking the second entry stores 1.
		sortKey.Key = this.listBoxKey.SelectedIndex;
		if(this.radioButtonOrderAscending.Checked) {
			sortKey.Order = SpreadsheetGear.SortOrder.Ascending;
		} else {
			if(this.radioButtonOrderDescending.Checked) {
				sortKey.Order = SpreadsheetGear.SortOrder.Descending;
			}
		}
		if(this.radioButtonDataOptionNormal.Checked) {
			sortKey.DataOption = SortDataOption.Normal;
		} else {
			if(this.radioButtonDataOptionTextAsNumbers.Checked) {
				sortKey.DataOption = SortDataOption.TextAsNumbers;
			}
		}
		this.Command().Apply(this.sortSettings);
	}

	private void radioButton_CheckedChanged(object sender, EventArgs e) {
		this.NotifyChanged(sender);
	}

	private void listBoxKey_SelectedIndexChanged(object sender, EventArgs e) {
		this.NotifyChanged(sender);
	}

	internal override string HelpTopic() {
		return null;
	}

	private SortKey CurrentKey() {
		return this.sortSettings.Keys()[this.keyIndex];
	}

	private SortCommand Command() {
		return base.Owner().GetSortCommand();
	}

	private void FillKeyList() {
		// The worksheet cells are read only for header text and are null when the host has no
		// worksheet.
		IRange range = this.Host().HasWorksheet() ? this.Host().Worksheet().Cells : (IRange)null;
		SelectionRange current = this.sortSettings.Range();
		int firstRow = current.FirstRow();
		int firstColumn = current.FirstColumn();
		int lastRow = current.LastRow();
		int lastColumn = current.LastColumn();
		this.listBoxKey.Items.Clear();
		if(this.sortSettings.Orientation() == SortOrientation.Rows) {
			// Header text comes from the row just above the range, so a range starting at row 0
			// has no header.
			bool hasHeader = range != null && firstRow > 0;
			// The list is capped at 2000 entries. For example, firstColumn 5 and lastColumn 9000
			// give lastColumn 2004.
			if(lastColumn - firstColumn + 1 > 2000) {
				lastColumn = firstColumn + 2000 - 1;
			}
			for(int column = firstColumn; column <= lastColumn; column++) {
				string text = "Column " + ColumnNames.GetColumnName((IWorkbookSet)((DialogOwner)base.Owner()).WorkbookSet, column);
				if(hasHeader) {
					string header = range[firstRow - 1, column].Text;
					if(header != null && header.Length > 0) {
						// A non-empty header is appended in parentheses after three spaces.
						text = text + "   (" + header + ")";
					}
				}
				this.listBoxKey.Items.Add(text);
			}
			return;
		}
		// Any orientation other than Rows lists rows instead. Headers come from the column left of
		// the range, and labels are one-based, so row index 4 shows as "Row 5".
		bool hasRowHeader = range != null && firstColumn > 0;
		// The same 2000-entry cap applies to rows.
		if(lastRow - firstRow + 1 > 2000) {
			lastRow = firstRow + 2000 - 1;
		}
		for(int row = firstRow; row <= lastRow; row++) {
			string rowText = "Row " + (row + 1).ToString();
			if(hasRowHeader) {
				string rowHeader = range[row, firstColumn - 1].Text;
				if(rowHeader != null && rowHeader.Length > 0) {
					rowText = rowText + "   (" + rowHeader + ")";
				}
			}
			this.listBoxKey.Items.Add(rowText);
		}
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
		this.radioButtonDataOptionNormal = new OptionRadioButton();
		this.radioButtonDataOptionTextAsNumbers = new OptionRadioButton();
		this.tableLayoutPanelOrder = new TableLayoutPanel();
		this.radioButtonOrderAscending = new OptionRadioButton();
		this.radioButtonOrderDescending = new OptionRadioButton();
		this.lineLabelOrder = new LabelSeparatorControl();
		this.lineLabelDataOption = new LabelSeparatorControl();
		this.listBoxKey = new ListBox();
		this.labelKey = new Label();
		this.tableLayoutPanelMain.SuspendLayout();
		this.tableLayoutPanelDataOption.SuspendLayout();
		this.tableLayoutPanelOrder.SuspendLayout();
		this.SuspendLayout();
		this.tableLayoutPanelMain.ColumnCount = 1;
		this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelDataOption, 0, 7);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelOrder, 0, 4);
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelOrder, 0, 3);
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelDataOption, 0, 6);
		this.tableLayoutPanelMain.Controls.Add(this.listBoxKey, 0, 1);
		this.tableLayoutPanelMain.Controls.Add(this.labelKey, 0, 0);
		this.tableLayoutPanelMain.Dock = DockStyle.Fill;
		this.tableLayoutPanelMain.Location = new Point(0, 0);
		this.tableLayoutPanelMain.Margin = new Padding(0);
		this.tableLayoutPanelMain.MinimumSize = new Size(220, 220);
		this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		this.tableLayoutPanelMain.Padding = new Padding(8);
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
		this.tableLayoutPanelDataOption.Controls.Add(this.radioButtonDataOptionNormal, 0, 0);
		this.tableLayoutPanelDataOption.Controls.Add(this.radioButtonDataOptionTextAsNumbers, 0, 1);
		this.tableLayoutPanelDataOption.Location = new Point(11, 226);
		this.tableLayoutPanelDataOption.Name = "tableLayoutPanelDataOption";
		this.tableLayoutPanelDataOption.RowCount = 2;
		this.tableLayoutPanelDataOption.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelDataOption.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelDataOption.Size = new Size(127, 46);
		this.tableLayoutPanelDataOption.TabIndex = 5;
		this.radioButtonDataOptionNormal.AutoSize = true;
		this.radioButtonDataOptionNormal.Location = new Point(3, 3);
		this.radioButtonDataOptionNormal.Name = "radioButtonDataOptionNormal";
		this.radioButtonDataOptionNormal.Size = new Size(58, 17);
		this.radioButtonDataOptionNormal.TabIndex = 0;
		this.radioButtonDataOptionNormal.TabStop = true;
		this.radioButtonDataOptionNormal.Text = "&Normal";
		this.radioButtonDataOptionNormal.UseVisualStyleBackColor = true;
		this.radioButtonDataOptionNormal.CheckedChanged += new EventHandler(this.radioButton_CheckedChanged);
		this.radioButtonDataOptionTextAsNumbers.AutoSize = true;
		this.radioButtonDataOptionTextAsNumbers.Location = new Point(3, 26);
		this.radioButtonDataOptionTextAsNumbers.Name = "radioButtonDataOptionTextAsNumbers";
		this.radioButtonDataOptionTextAsNumbers.Size = new Size(121, 17);
		this.radioButtonDataOptionTextAsNumbers.TabIndex = 1;
		this.radioButtonDataOptionTextAsNumbers.TabStop = true;
		this.radioButtonDataOptionTextAsNumbers.Text = "Sort &text as numbers";
		this.radioButtonDataOptionTextAsNumbers.UseVisualStyleBackColor = true;
		this.radioButtonDataOptionTextAsNumbers.CheckedChanged += new EventHandler(this.radioButton_CheckedChanged);
		this.tableLayoutPanelOrder.AutoSize = true;
		this.tableLayoutPanelOrder.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelOrder.ColumnCount = 1;
		this.tableLayoutPanelOrder.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelOrder.Controls.Add(this.radioButtonOrderAscending, 0, 0);
		this.tableLayoutPanelOrder.Controls.Add(this.radioButtonOrderDescending, 0, 1);
		this.tableLayoutPanelOrder.Location = new Point(11, 143);
		this.tableLayoutPanelOrder.Name = "tableLayoutPanelOrder";
		this.tableLayoutPanelOrder.RowCount = 2;
		this.tableLayoutPanelOrder.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelOrder.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelOrder.Size = new Size(88, 46);
		this.tableLayoutPanelOrder.TabIndex = 3;
		this.radioButtonOrderAscending.AutoSize = true;
		this.radioButtonOrderAscending.Location = new Point(3, 3);
		this.radioButtonOrderAscending.Name = "radioButtonOrderAscending";
		this.radioButtonOrderAscending.Size = new Size(75, 17);
		this.radioButtonOrderAscending.TabIndex = 0;
		this.radioButtonOrderAscending.TabStop = true;
		this.radioButtonOrderAscending.Text = "&Ascending";
		this.radioButtonOrderAscending.UseVisualStyleBackColor = true;
		this.radioButtonOrderAscending.CheckedChanged += new EventHandler(this.radioButton_CheckedChanged);
		this.radioButtonOrderDescending.AutoSize = true;
		this.radioButtonOrderDescending.Location = new Point(3, 26);
		this.radioButtonOrderDescending.Name = "radioButtonOrderDescending";
		this.radioButtonOrderDescending.Size = new Size(82, 17);
		this.radioButtonOrderDescending.TabIndex = 1;
		this.radioButtonOrderDescending.TabStop = true;
		this.radioButtonOrderDescending.Text = "&Descending";
		this.radioButtonOrderDescending.UseVisualStyleBackColor = true;
		this.radioButtonOrderDescending.CheckedChanged += new EventHandler(this.radioButton_CheckedChanged);
		this.lineLabelOrder.Dock = DockStyle.Top;
		this.lineLabelOrder.Location = new Point(11, 122);
		this.lineLabelOrder.Name = "lineLabelOrder";
		this.lineLabelOrder.Size = new Size(458, 15);
		this.lineLabelOrder.TabIndex = 2;
		this.lineLabelOrder.TabStop = false;
		this.lineLabelOrder.Text = "Order";
		this.lineLabelDataOption.Dock = DockStyle.Top;
		this.lineLabelDataOption.Location = new Point(11, 205);
		this.lineLabelDataOption.Name = "lineLabelDataOption";
		this.lineLabelDataOption.Size = new Size(458, 15);
		this.lineLabelDataOption.TabIndex = 4;
		this.lineLabelDataOption.TabStop = false;
		this.lineLabelDataOption.Text = "Data options";
		this.listBoxKey.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
		this.listBoxKey.FormattingEnabled = true;
		this.listBoxKey.Location = new Point(11, 24);
		this.listBoxKey.Name = "listBoxKey";
		this.listBoxKey.ScrollAlwaysVisible = true;
		this.listBoxKey.Size = new Size(458, 82);
		this.listBoxKey.TabIndex = 1;
		this.listBoxKey.SelectedIndexChanged += new EventHandler(this.listBoxKey_SelectedIndexChanged);
		this.labelKey.AutoSize = true;
		this.labelKey.Location = new Point(11, 8);
		this.labelKey.Name = "labelKey";
		this.labelKey.Size = new Size(28, 13);
		this.labelKey.TabIndex = 0;
		this.labelKey.Text = "Key:";
		base.AutoScaleDimensions = new SizeF(6f, 13f);
		base.AutoScaleMode = AutoScaleMode.Font;
		base.Controls.Add(this.tableLayoutPanelMain);
		base.Name = "PanelSortKey";
		base.Size = new Size(480, 480);
		this.tableLayoutPanelMain.ResumeLayout(false);
		this.tableLayoutPanelMain.PerformLayout();
		this.tableLayoutPanelDataOption.ResumeLayout(false);
		this.tableLayoutPanelDataOption.PerformLayout();
		this.tableLayoutPanelOrder.ResumeLayout(false);
		this.tableLayoutPanelOrder.PerformLayout();
		this.ResumeLayout(false);
	}
}

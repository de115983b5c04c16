/*
 * Shows a workbook's built-in document statistics (author of last save, creation, last save and
 * last print times) in read-only labels, with only the revision number editable. SetWorkbook
 * stores the workbook that UpdateControls reads, so it must be set before the controls are filled.
 * Validate and Apply both run ApplyRevisionNumber, which changes the workbook only through a
 * command passed to the base panel.
 */
using System;
using System.Globalization;
using System.Windows.Forms;
using SpreadsheetGear;

internal class PanelDocumentStatistics : DialogPanel
{
	private IWorkbook workbook;

	private readonly PropertyChangeManager propChangeManager;

	/// <summary>
	/// Set to true only while UpdateControls writes workbook values into the controls.
	/// </summary>
	private bool suspendChangeProcessing;

	private System.ComponentModel.IContainer components;

	private TableLayoutPanel tableLayoutPanelMain;

	private LabelSeparatorControl lineLabelDocumentStats;

	private Label labelLastSavedBy;

	private Label labelLastAuthor;

	private TableLayoutPanel tableLayoutPanelCreatedAndPrinted;

	private Label labelCreated;

	private Label labelCreationDate;

	private Label labelPrinted;

	private Label labelLastPrintDate;

	private Label labelRevisionNumber;

	private TextBox textBoxRevisionNumber;

	private Label labelRevision;

	private Label labelLastSaveTime;

	private PanelDocumentStatistics()
		: this(null)
	{
	}

	internal PanelDocumentStatistics(Host host)
		: base(host)
	{
		InitializeComponent();
		SetupLocalization();
		// Tracks edits to the revision box, the one control on this panel the user can change.
		propChangeManager = this.CreatePropertyChangeManager((Control)this.textBoxRevisionNumber, true);
	}

	internal void SetWorkbook(IWorkbook newWorkbook)
	{
		workbook = newWorkbook;
		base.RefreshPanel();
	}

	/// <summary>
	/// Returns an empty string for null; otherwise converts to local time and formats it as the
	/// current culture's long date, a space, then its long time.
	/// </summary>
	private static string FormatDateTime(DateTime? dateTime)
	{
		if (dateTime.HasValue)
		{
			string format = CultureInfo.CurrentCulture.DateTimeFormat.LongDatePattern + " " + CultureInfo.CurrentCulture.DateTimeFormat.LongTimePattern;
			DateTime value = dateTime.Value;
			value = value.ToLocalTime();
			return value.ToString(format);
		}
		return string.Empty;
	}

	internal override void UpdateControls()
	{
		suspendChangeProcessing = true;
		IBuiltinDocumentProperties builtinDocumentProperties = workbook.BuiltinDocumentProperties;
		StringUtil.SetText((Control)this.labelLastAuthor, builtinDocumentProperties.LastAuthor);
		StringUtil.SetText((Control)this.labelCreationDate, FormatDateTime(builtinDocumentProperties.CreationDate));
		StringUtil.SetText((Control)this.labelLastSaveTime, FormatDateTime(builtinDocumentProperties.LastSaveTime));
		StringUtil.SetText((Control)this.labelLastPrintDate, FormatDateTime(builtinDocumentProperties.LastPrintDate));
		// A missing revision number is shown as empty text.
		StringUtil.SetText((Control)this.textBoxRevisionNumber, builtinDocumentProperties.RevisionNumber.HasValue ? builtinDocumentProperties.RevisionNumber.Value.ToString() : null);
		suspendChangeProcessing = false;
		// Clears the change flags after filling, so values loaded from the workbook do not count
		// as user edits.
		propChangeManager.ClearAllControlsChanged();
	}

	internal override void Apply(object state)
	{
		ApplyRevisionNumber();
	}

	/// <summary>
	/// Empty text means no revision (null). Text that does not parse returns false and writes
	/// nothing. Text "12" becomes the boxed int 12, and a command runs only if that differs from
	/// the stored value.
	/// </summary>
	private bool ApplyRevisionNumber()
	{
		string text = this.textBoxRevisionNumber.Text;
		object obj = null;
		if (!string.IsNullOrEmpty(text))
		{
			int value;
			if (!NumberParser.TryParse(this.textBoxRevisionNumber.Text, out value))
			{
				return false;
			}
			obj = value;
		}
		IBuiltinDocumentProperties builtinDocumentProperties = workbook.BuiltinDocumentProperties;
		if (!object.Equals(((IDocumentProperties)builtinDocumentProperties)["Revision number"].Value, obj))
		{
			DocumentPropertyCommands.SetBuiltinDocumentPropertyValue command = new DocumentPropertyCommands.SetBuiltinDocumentPropertyValue(workbook, ((IDocumentProperties)builtinDocumentProperties)["Revision number"], obj);
			base.ExecuteCommand(command);
		}
		return true;
	}

	internal override bool Validate(object state)
	{
		return ApplyRevisionNumber();
	}

	internal override string HelpTopicName
	{
		get
		{
			return "Select document statistics options";
		}
	}

	protected override void Dispose(bool disposing)
	{
		if (disposing && components != null)
		{
			components.Dispose();
		}
		base.Dispose(disposing);
	}

	/// <summary>
	/// The inner table holds content in rows 1, 3, 5, 7 and 9 with fixed-height spacer rows between
	/// them, and its last row takes the leftover height.
	/// </summary>
	private void InitializeComponent()
	{
		this.tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
		this.lineLabelDocumentStats = new LabelSeparatorControl();
		this.tableLayoutPanelCreatedAndPrinted = new System.Windows.Forms.TableLayoutPanel();
		this.labelLastPrintDate = new System.Windows.Forms.Label();
		this.labelCreationDate = new System.Windows.Forms.Label();
		this.textBoxRevisionNumber = new System.Windows.Forms.TextBox();
		this.labelLastSaveTime = new System.Windows.Forms.Label();
		this.labelLastAuthor = new System.Windows.Forms.Label();
		this.labelRevisionNumber = new System.Windows.Forms.Label();
		this.labelRevision = new System.Windows.Forms.Label();
		this.labelLastSavedBy = new System.Windows.Forms.Label();
		this.labelCreated = new System.Windows.Forms.Label();
		this.labelPrinted = new System.Windows.Forms.Label();
		this.tableLayoutPanelMain.SuspendLayout();
		this.tableLayoutPanelCreatedAndPrinted.SuspendLayout();
		this.SuspendLayout();
		this.tableLayoutPanelMain.ColumnCount = 1;
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100f));
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelDocumentStats, 0, 0);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelCreatedAndPrinted, 0, 1);
		this.tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Fill;
		this.tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
		this.tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0);
		this.tableLayoutPanelMain.MinimumSize = new System.Drawing.Size(280, 220);
		this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		this.tableLayoutPanelMain.Padding = new System.Windows.Forms.Padding(8, 5, 8, 8);
		this.tableLayoutPanelMain.RowCount = 2;
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20f));
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20f));
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20f));
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20f));
		this.tableLayoutPanelMain.Size = new System.Drawing.Size(420, 320);
		this.tableLayoutPanelMain.TabIndex = 0;
		this.lineLabelDocumentStats.Dock = System.Windows.Forms.DockStyle.Top;
		this.lineLabelDocumentStats.Location = new System.Drawing.Point(11, 8);
		this.lineLabelDocumentStats.Name = "lineLabelDocumentStats";
		this.lineLabelDocumentStats.Size = new System.Drawing.Size(398, 15);
		this.lineLabelDocumentStats.TabIndex = 0;
		this.lineLabelDocumentStats.TabStop = false;
		this.lineLabelDocumentStats.Text = "Document statistics";
		this.tableLayoutPanelCreatedAndPrinted.ColumnCount = 3;
		this.tableLayoutPanelCreatedAndPrinted.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelCreatedAndPrinted.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100f));
		this.tableLayoutPanelCreatedAndPrinted.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 15f));
		this.tableLayoutPanelCreatedAndPrinted.Controls.Add(this.textBoxRevisionNumber, 1, 9);
		this.tableLayoutPanelCreatedAndPrinted.Controls.Add(this.labelLastSaveTime, 1, 7);
		this.tableLayoutPanelCreatedAndPrinted.Controls.Add(this.labelLastAuthor, 1, 5);
		this.tableLayoutPanelCreatedAndPrinted.Controls.Add(this.labelRevisionNumber, 0, 9);
		this.tableLayoutPanelCreatedAndPrinted.Controls.Add(this.labelRevision, 0, 7);
		this.tableLayoutPanelCreatedAndPrinted.Controls.Add(this.labelLastSavedBy, 0, 5);
		this.tableLayoutPanelCreatedAndPrinted.Controls.Add(this.labelCreated, 0, 1);
		this.tableLayoutPanelCreatedAndPrinted.Controls.Add(this.labelCreationDate, 1, 1);
		this.tableLayoutPanelCreatedAndPrinted.Controls.Add(this.labelPrinted, 0, 3);
		this.tableLayoutPanelCreatedAndPrinted.Controls.Add(this.labelLastPrintDate, 1, 3);
		this.tableLayoutPanelCreatedAndPrinted.Dock = System.Windows.Forms.DockStyle.Fill;
		this.tableLayoutPanelCreatedAndPrinted.Location = new System.Drawing.Point(11, 29);
		this.tableLayoutPanelCreatedAndPrinted.Name = "tableLayoutPanelCreatedAndPrinted";
		this.tableLayoutPanelCreatedAndPrinted.RowCount = 11;
		this.tableLayoutPanelCreatedAndPrinted.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5f));
		this.tableLayoutPanelCreatedAndPrinted.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelCreatedAndPrinted.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10f));
		this.tableLayoutPanelCreatedAndPrinted.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelCreatedAndPrinted.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20f));
		this.tableLayoutPanelCreatedAndPrinted.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelCreatedAndPrinted.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10f));
		this.tableLayoutPanelCreatedAndPrinted.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelCreatedAndPrinted.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20f));
		this.tableLayoutPanelCreatedAndPrinted.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelCreatedAndPrinted.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100f));
		this.tableLayoutPanelCreatedAndPrinted.Size = new System.Drawing.Size(398, 280);
		this.tableLayoutPanelCreatedAndPrinted.TabIndex = 1;
		this.labelLastPrintDate.AutoSize = true;
		this.labelLastPrintDate.Location = new System.Drawing.Point(87, 28);
		this.labelLastPrintDate.Name = "labelLastPrintDate";
		this.labelLastPrintDate.Size = new System.Drawing.Size(22, 13);
		this.labelLastPrintDate.TabIndex = 3;
		this.labelLastPrintDate.Text = "     ";
		this.labelCreationDate.AutoSize = true;
		this.labelCreationDate.Location = new System.Drawing.Point(87, 5);
		this.labelCreationDate.Name = "labelCreationDate";
		this.labelCreationDate.Size = new System.Drawing.Size(22, 13);
		this.labelCreationDate.TabIndex = 1;
		this.labelCreationDate.Text = "     ";
		this.textBoxRevisionNumber.Dock = System.Windows.Forms.DockStyle.Fill;
		this.textBoxRevisionNumber.Location = new System.Drawing.Point(87, 120);
		this.textBoxRevisionNumber.Name = "textBoxRevisionNumber";
		this.textBoxRevisionNumber.Size = new System.Drawing.Size(293, 20);
		this.textBoxRevisionNumber.TabIndex = 9;
		this.labelLastSaveTime.AutoSize = true;
		this.labelLastSaveTime.Location = new System.Drawing.Point(87, 84);
		this.labelLastSaveTime.Name = "labelLastSaveTime";
		this.labelLastSaveTime.Size = new System.Drawing.Size(22, 13);
		this.labelLastSaveTime.TabIndex = 7;
		this.labelLastSaveTime.Text = "     ";
		this.labelLastAuthor.AutoSize = true;
		this.labelLastAuthor.Location = new System.Drawing.Point(87, 61);
		this.labelLastAuthor.Name = "labelLastAuthor";
		this.labelLastAuthor.Size = new System.Drawing.Size(22, 13);
		this.labelLastAuthor.TabIndex = 5;
		this.labelLastAuthor.Text = "     ";
		this.labelRevisionNumber.Anchor = System.Windows.Forms.AnchorStyles.Left;
		this.labelRevisionNumber.AutoSize = true;
		this.labelRevisionNumber.Location = new System.Drawing.Point(3, 123);
		this.labelRevisionNumber.Name = "labelRevisionNumber";
		this.labelRevisionNumber.Size = new System.Drawing.Size(66, 13);
		this.labelRevisionNumber.TabIndex = 8;
		this.labelRevisionNumber.Text = "&Revision no:";
		this.labelRevision.AutoSize = true;
		this.labelRevision.Location = new System.Drawing.Point(3, 84);
		this.labelRevision.Name = "labelRevision";
		this.labelRevision.Size = new System.Drawing.Size(78, 13);
		this.labelRevision.TabIndex = 6;
		this.labelRevision.Text = "Last save time:";
		this.labelLastSavedBy.AutoSize = true;
		this.labelLastSavedBy.Location = new System.Drawing.Point(3, 61);
		this.labelLastSavedBy.Name = "labelLastSavedBy";
		this.labelLastSavedBy.Size = new System.Drawing.Size(76, 13);
		this.labelLastSavedBy.TabIndex = 4;
		this.labelLastSavedBy.Text = "Last saved by:";
		this.labelCreated.AutoSize = true;
		this.labelCreated.Location = new System.Drawing.Point(3, 5);
		this.labelCreated.Name = "labelCreated";
		this.labelCreated.Size = new System.Drawing.Size(47, 13);
		this.labelCreated.TabIndex = 0;
		this.labelCreated.Text = "Created:";
		this.labelPrinted.AutoSize = true;
		this.labelPrinted.Location = new System.Drawing.Point(3, 28);
		this.labelPrinted.Name = "labelPrinted";
		this.labelPrinted.Size = new System.Drawing.Size(65, 13);
		this.labelPrinted.TabIndex = 2;
		this.labelPrinted.Text = "Last printed:";
		base.AutoScaleDimensions = new System.Drawing.SizeF(6f, 13f);
		base.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		base.Controls.Add(this.tableLayoutPanelMain);
		base.Name = "PanelDocumentStatistics";
		base.Size = new System.Drawing.Size(420, 320);
		this.tableLayoutPanelMain.ResumeLayout(false);
		this.tableLayoutPanelCreatedAndPrinted.ResumeLayout(false);
		this.tableLayoutPanelCreatedAndPrinted.PerformLayout();
		this.ResumeLayout(false);
	}
}

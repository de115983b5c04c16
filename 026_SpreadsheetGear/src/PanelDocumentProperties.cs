/*
 * Edits a workbook's built-in Title, Subject, Author, Category, Keywords and Comments properties
 * through six text boxes. SetWorkbook stores the workbook, initializes the built-in collection
 * when it is empty, and refreshes the panel. LoadValues copies each property into its box. An
 * edited box goes to ApplyText, which maps the box to its property name and issues a
 * SetBuiltinPropertyValueCommand only when the text differs from the stored value. Applying and
 * validating do the same work.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SpreadsheetGear;

internal class PanelDocumentProperties : OptionsPanelBase
{
	private IWorkbook workbook;

	private bool updating;

	/// <summary>
	/// Holds one tracker per text box, filled by RegisterTextBox in the constructor.
	/// </summary>
	private ValueList<TextChangeTracker> textTrackers;

	private IContainer components;

	private TableLayoutPanel tableLayoutPanelMain;

	private LabelSeparatorControl lineLabelDocumentProperties;

	private TableLayoutPanel tableLayoutPanelProperties;

	private Label labelTitle;

	private TextBox textBoxTitle;

	private Label labelSubject;

	private TextBox textBoxSubject;

	private Label labelAuthor;

	private TextBox textBoxAuthor;

	private Label labelCategory;

	private TextBox textBoxCategory;

	private Label labelKeywords;

	private TextBox textBoxKeywords;

	private Label labelComments;

	private TextBox textBoxComments;

	private PanelDocumentProperties()
		: this((DesignerContext)null)
	{
	}

	internal PanelDocumentProperties(DesignerContext context)
		: base(context)
	{
		InitializeComponent();
		InitializePanel();
		// The capacity of 6 matches the six RegisterTextBox calls that follow.
		textTrackers.EnsureCapacity(6);
		RegisterTextBox(textBoxAuthor);
		RegisterTextBox(textBoxCategory);
		RegisterTextBox(textBoxComments);
		RegisterTextBox(textBoxKeywords);
		RegisterTextBox(textBoxSubject);
		RegisterTextBox(textBoxTitle);
	}

	private void RegisterTextBox(TextBox textBox)
	{
		textBox.MaxLength = 32767;
		textTrackers.Add(TrackTextChanges(textBox, true));
	}

	internal void SetWorkbook(IWorkbook workbook)
	{
		this.workbook = workbook;
		// An empty built-in collection is initialized before UpdatePanel, so the panel reads a
		// populated collection.
		if (workbook.BuiltinDocumentProperties.Count == 0)
		{
			((BuiltinDocumentPropertiesImpl)workbook.BuiltinDocumentProperties).Initialize(true, false);
		}
		UpdatePanel();
	}

	internal override void LoadValues()
	{
		updating = true;
		IBuiltinDocumentProperties builtinDocumentProperties = workbook.BuiltinDocumentProperties;
		ControlHelper.SetText(textBoxTitle, builtinDocumentProperties.Title);
		ControlHelper.SetText(textBoxSubject, builtinDocumentProperties.Subject);
		ControlHelper.SetText(textBoxAuthor, builtinDocumentProperties.Author);
		ControlHelper.SetText(textBoxCategory, builtinDocumentProperties.Category);
		ControlHelper.SetText(textBoxKeywords, builtinDocumentProperties.Keywords);
		ControlHelper.SetText(textBoxComments, builtinDocumentProperties.Comments);
		updating = false;
	}

	internal override void ApplyControl(object control)
	{
		ApplyText(control);
	}

	/// <summary>
	/// Validation applies the text and always succeeds, because ApplyText always returns true.
	/// </summary>
	internal override bool ValidateControl(object control)
	{
		return ApplyText(control);
	}

	internal override string StatusText
	{
		get
		{
			return "Select document properties options";
		}
	}

	/// <summary>
	/// Looks up the built-in property by the name tied to the box. The box text is compared with
	/// the stored value using string.Equals, so a stored value that is not an equal string, such as
	/// null, always leads to a command.
	/// </summary>
	private bool ApplyText(object control)
	{
		TextBox textBox = control as TextBox;
		string text = null;
		if (textBox == textBoxTitle)
		{
			text = "Title";
		}
		else if (textBox == textBoxSubject)
		{
			text = "Subject";
		}
		else if (textBox == textBoxAuthor)
		{
			text = "Author";
		}
		else if (textBox == textBoxCategory)
		{
			text = "Category";
		}
		else if (textBox == textBoxKeywords)
		{
			text = "Keywords";
		}
		else if (textBox == textBoxComments)
		{
			text = "Comments";
		}
		string text2 = textBox.Text;
		IDocumentProperty documentProperty = workbook.BuiltinDocumentProperties[text];
		if (!text2.Equals(documentProperty.Value))
		{
			PanelCommands.SetBuiltinPropertyValueCommand command = new PanelCommands.SetBuiltinPropertyValueCommand(workbook, documentProperty, text2);
			ExecuteCommand(command);
		}
		return true;
	}

	protected override void Dispose(bool disposing)
	{
		if (disposing && components != null)
		{
			components.Dispose();
		}
		base.Dispose(disposing);
	}

	private void InitializeComponent()
	{
		tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
		lineLabelDocumentProperties = new LabelSeparatorControl();
		tableLayoutPanelProperties = new System.Windows.Forms.TableLayoutPanel();
		textBoxAuthor = new System.Windows.Forms.TextBox();
		textBoxComments = new System.Windows.Forms.TextBox();
		textBoxKeywords = new System.Windows.Forms.TextBox();
		textBoxCategory = new System.Windows.Forms.TextBox();
		labelCategory = new System.Windows.Forms.Label();
		labelKeywords = new System.Windows.Forms.Label();
		labelComments = new System.Windows.Forms.Label();
		labelTitle = new System.Windows.Forms.Label();
		textBoxTitle = new System.Windows.Forms.TextBox();
		labelSubject = new System.Windows.Forms.Label();
		textBoxSubject = new System.Windows.Forms.TextBox();
		labelAuthor = new System.Windows.Forms.Label();
		tableLayoutPanelMain.SuspendLayout();
		tableLayoutPanelProperties.SuspendLayout();
		SuspendLayout();
		tableLayoutPanelMain.ColumnCount = 1;
		tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100f));
		tableLayoutPanelMain.Controls.Add(lineLabelDocumentProperties, 0, 0);
		tableLayoutPanelMain.Controls.Add(tableLayoutPanelProperties, 0, 1);
		tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Fill;
		tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
		tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0);
		tableLayoutPanelMain.MinimumSize = new System.Drawing.Size(280, 220);
		tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		tableLayoutPanelMain.Padding = new System.Windows.Forms.Padding(8, 5, 8, 8);
		tableLayoutPanelMain.RowCount = 2;
		tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100f));
		tableLayoutPanelMain.Size = new System.Drawing.Size(420, 320);
		tableLayoutPanelMain.TabIndex = 0;
		lineLabelDocumentProperties.Dock = System.Windows.Forms.DockStyle.Top;
		lineLabelDocumentProperties.Location = new System.Drawing.Point(11, 8);
		lineLabelDocumentProperties.Name = "lineLabelDocumentProperties";
		lineLabelDocumentProperties.Size = new System.Drawing.Size(398, 15);
		lineLabelDocumentProperties.TabIndex = 0;
		lineLabelDocumentProperties.TabStop = false;
		lineLabelDocumentProperties.Text = "Document properties";
		tableLayoutPanelProperties.ColumnCount = 3;
		tableLayoutPanelProperties.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		tableLayoutPanelProperties.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100f));
		tableLayoutPanelProperties.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 15f));
		tableLayoutPanelProperties.Controls.Add(textBoxAuthor, 1, 2);
		tableLayoutPanelProperties.Controls.Add(textBoxComments, 1, 6);
		tableLayoutPanelProperties.Controls.Add(textBoxKeywords, 1, 5);
		tableLayoutPanelProperties.Controls.Add(textBoxCategory, 1, 4);
		tableLayoutPanelProperties.Controls.Add(labelCategory, 0, 4);
		tableLayoutPanelProperties.Controls.Add(labelKeywords, 0, 5);
		tableLayoutPanelProperties.Controls.Add(labelComments, 0, 6);
		tableLayoutPanelProperties.Controls.Add(labelTitle, 0, 0);
		tableLayoutPanelProperties.Controls.Add(textBoxTitle, 1, 0);
		tableLayoutPanelProperties.Controls.Add(labelSubject, 0, 1);
		tableLayoutPanelProperties.Controls.Add(textBoxSubject, 1, 1);
		tableLayoutPanelProperties.Controls.Add(labelAuthor, 0, 2);
		tableLayoutPanelProperties.Dock = System.Windows.Forms.DockStyle.Fill;
		tableLayoutPanelProperties.Location = new System.Drawing.Point(11, 29);
		tableLayoutPanelProperties.Name = "tableLayoutPanelProperties";
		tableLayoutPanelProperties.RowCount = 7;
		tableLayoutPanelProperties.RowStyles.Add(new System.Windows.Forms.RowStyle());
		tableLayoutPanelProperties.RowStyles.Add(new System.Windows.Forms.RowStyle());
		tableLayoutPanelProperties.RowStyles.Add(new System.Windows.Forms.RowStyle());
		tableLayoutPanelProperties.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10f));
		tableLayoutPanelProperties.RowStyles.Add(new System.Windows.Forms.RowStyle());
		tableLayoutPanelProperties.RowStyles.Add(new System.Windows.Forms.RowStyle());
		tableLayoutPanelProperties.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100f));
		tableLayoutPanelProperties.Size = new System.Drawing.Size(398, 280);
		tableLayoutPanelProperties.TabIndex = 1;
		textBoxAuthor.Dock = System.Windows.Forms.DockStyle.Fill;
		textBoxAuthor.Location = new System.Drawing.Point(68, 55);
		textBoxAuthor.Name = "textBoxAuthor";
		textBoxAuthor.Size = new System.Drawing.Size(312, 20);
		textBoxAuthor.TabIndex = 5;
		textBoxComments.Dock = System.Windows.Forms.DockStyle.Fill;
		textBoxComments.Location = new System.Drawing.Point(68, 143);
		textBoxComments.Multiline = true;
		textBoxComments.Name = "textBoxComments";
		textBoxComments.Size = new System.Drawing.Size(312, 134);
		textBoxComments.TabIndex = 11;
		textBoxKeywords.Dock = System.Windows.Forms.DockStyle.Fill;
		textBoxKeywords.Location = new System.Drawing.Point(68, 117);
		textBoxKeywords.Name = "textBoxKeywords";
		textBoxKeywords.Size = new System.Drawing.Size(312, 20);
		textBoxKeywords.TabIndex = 9;
		textBoxCategory.Dock = System.Windows.Forms.DockStyle.Fill;
		textBoxCategory.Location = new System.Drawing.Point(68, 91);
		textBoxCategory.Name = "textBoxCategory";
		textBoxCategory.Size = new System.Drawing.Size(312, 20);
		textBoxCategory.TabIndex = 7;
		labelCategory.Anchor = System.Windows.Forms.AnchorStyles.Left;
		labelCategory.AutoSize = true;
		labelCategory.Location = new System.Drawing.Point(3, 94);
		labelCategory.Name = "labelCategory";
		labelCategory.Size = new System.Drawing.Size(52, 13);
		labelCategory.TabIndex = 6;
		labelCategory.Text = "&Category:";
		labelKeywords.Anchor = System.Windows.Forms.AnchorStyles.Left;
		labelKeywords.AutoSize = true;
		labelKeywords.Location = new System.Drawing.Point(3, 120);
		labelKeywords.Name = "labelKeywords";
		labelKeywords.Size = new System.Drawing.Size(56, 13);
		labelKeywords.TabIndex = 8;
		labelKeywords.Text = "&Keywords:";
		labelComments.AutoSize = true;
		labelComments.Location = new System.Drawing.Point(3, 146);
		labelComments.Margin = new System.Windows.Forms.Padding(3, 6, 3, 0);
		labelComments.Name = "labelComments";
		labelComments.Size = new System.Drawing.Size(59, 13);
		labelComments.TabIndex = 10;
		labelComments.Text = "Co&mments:";
		labelTitle.Anchor = System.Windows.Forms.AnchorStyles.Left;
		labelTitle.AutoSize = true;
		labelTitle.Location = new System.Drawing.Point(3, 6);
		labelTitle.Name = "labelTitle";
		labelTitle.Size = new System.Drawing.Size(30, 13);
		labelTitle.TabIndex = 0;
		labelTitle.Text = "&Title:";
		textBoxTitle.Dock = System.Windows.Forms.DockStyle.Fill;
		textBoxTitle.Location = new System.Drawing.Point(68, 3);
		textBoxTitle.Name = "textBoxTitle";
		textBoxTitle.Size = new System.Drawing.Size(312, 20);
		textBoxTitle.TabIndex = 1;
		labelSubject.Anchor = System.Windows.Forms.AnchorStyles.Left;
		labelSubject.AutoSize = true;
		labelSubject.Location = new System.Drawing.Point(3, 32);
		labelSubject.Name = "labelSubject";
		labelSubject.Size = new System.Drawing.Size(46, 13);
		labelSubject.TabIndex = 2;
		labelSubject.Text = "&Subject:";
		textBoxSubject.Dock = System.Windows.Forms.DockStyle.Fill;
		textBoxSubject.Location = new System.Drawing.Point(68, 29);
		textBoxSubject.Name = "textBoxSubject";
		textBoxSubject.Size = new System.Drawing.Size(312, 20);
		textBoxSubject.TabIndex = 3;
		labelAuthor.Anchor = System.Windows.Forms.AnchorStyles.Left;
		labelAuthor.AutoSize = true;
		labelAuthor.Location = new System.Drawing.Point(3, 58);
		labelAuthor.Name = "labelAuthor";
		labelAuthor.Size = new System.Drawing.Size(52, 13);
		labelAuthor.TabIndex = 4;
		labelAuthor.Text = "&Author(s):";
		AutoScaleDimensions = new System.Drawing.SizeF(6f, 13f);
		AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		Controls.Add(tableLayoutPanelMain);
		Name = "PanelDocumentProperties";
		Size = new System.Drawing.Size(420, 320);
		tableLayoutPanelMain.ResumeLayout(false);
		tableLayoutPanelProperties.ResumeLayout(false);
		tableLayoutPanelProperties.PerformLayout();
		ResumeLayout(false);
	}
}

/*
 * Builds a font options panel: a name list on the left, and style, size, underline, color and
 * effect controls on the right. The constructor creates and lays out the controls first. It then
 * passes those control references to a FontBinder, which SetFont later uses to show a given font
 * state. Superscript and subscript start hidden.
 */
using System.ComponentModel;
using System.Windows.Forms;

internal class FontPanel : OptionsPanel
{
	private FontBinder fontBinder;

	private IContainer components;

	private TableLayoutPanel tableLayoutPanelMain;

	private Label labelName;

	private ListBox listBoxName;

	private Label labelSize;

	private ListBox listBoxSize;

	private Label labelStyle;

	private ListBox listBoxStyle;

	private Label labelColor;

	private TableLayoutPanel tableLayoutPanelRight;

	private TableLayoutPanel tableLayoutPanelLeft;

	private TableLayoutPanel tableLayoutPanelEffects;

	private OptionCheckBox checkBoxStrikethrough;

	private Label labelUnderline;

	private ComboBox comboBoxUnderline;

	private OptionCheckBox checkBoxSuperscript;

	private OptionCheckBox checkBoxSubscript;

	private LabelSeparatorControl lineLabelEffects;

	private ThemeColorPickerDropDown colorPickerColor;

	public FontPanel()
		: this(null)
	{
	}

	internal FontPanel(PanelHost host)
		: base(host)
	{
		InitializeComponent();
		this.InitializePanel();
		// The binder takes the controls that InitializeComponent just created, so it must be built
		// after that call, or it would receive null references.
		fontBinder = new FontBinder(GetContext(), this, labelName, labelSize, listBoxName, listBoxStyle, listBoxSize, comboBoxUnderline, colorPickerColor, checkBoxStrikethrough, checkBoxSuperscript, checkBoxSubscript);
	}

	internal void SetFont(Formatting.FontState font)
	{
		// The panel keeps no font of its own; the font state is only handed to the binder.
		fontBinder.Bind(font);
	}

	internal override PanelKind Kind
	{
		get
		{
			return PanelKind.Font;
		}
	}

	internal override string Description
	{
		get
		{
			return "Select or enter font options";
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

	private void InitializeComponent()
	{
		tableLayoutPanelMain = new TableLayoutPanel();
		tableLayoutPanelLeft = new TableLayoutPanel();
		listBoxName = new ListBox();
		labelName = new Label();
		tableLayoutPanelRight = new TableLayoutPanel();
		comboBoxUnderline = new ComboBox();
		this.labelUnderline = new Label();
		labelColor = new Label();
		listBoxSize = new ListBox();
		this.labelStyle = new Label();
		labelSize = new Label();
		listBoxStyle = new ListBox();
		tableLayoutPanelEffects = new TableLayoutPanel();
		checkBoxSuperscript = new OptionCheckBox();
		checkBoxSubscript = new OptionCheckBox();
		checkBoxStrikethrough = new OptionCheckBox();
		lineLabelEffects = new LabelSeparatorControl();
		this.colorPickerColor = new ThemeColorPickerDropDown();
		tableLayoutPanelMain.SuspendLayout();
		tableLayoutPanelLeft.SuspendLayout();
		tableLayoutPanelRight.SuspendLayout();
		tableLayoutPanelEffects.SuspendLayout();
		base.SuspendLayout();
		tableLayoutPanelMain.ColumnCount = 3;
		tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
		tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 5f));
		tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 160f));
		tableLayoutPanelMain.Controls.Add(tableLayoutPanelLeft, 0, 0);
		tableLayoutPanelMain.Controls.Add(tableLayoutPanelRight, 2, 0);
		tableLayoutPanelMain.Dock = DockStyle.Fill;
		tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
		tableLayoutPanelMain.Margin = new Padding(0);
		tableLayoutPanelMain.MinimumSize = new System.Drawing.Size(280, 220);
		tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		tableLayoutPanelMain.Padding = new Padding(8);
		tableLayoutPanelMain.RowCount = 1;
		tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Percent, 100f));
		tableLayoutPanelMain.Size = new System.Drawing.Size(480, 480);
		tableLayoutPanelMain.TabIndex = 0;
		tableLayoutPanelLeft.ColumnCount = 1;
		tableLayoutPanelLeft.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
		tableLayoutPanelLeft.Controls.Add(listBoxName, 0, 1);
		tableLayoutPanelLeft.Controls.Add(labelName, 0, 0);
		tableLayoutPanelLeft.Dock = DockStyle.Fill;
		tableLayoutPanelLeft.Location = new System.Drawing.Point(8, 8);
		tableLayoutPanelLeft.Margin = new Padding(0);
		tableLayoutPanelLeft.Name = "tableLayoutPanelLeft";
		tableLayoutPanelLeft.RowCount = 2;
		tableLayoutPanelLeft.RowStyles.Add(new RowStyle());
		tableLayoutPanelLeft.RowStyles.Add(new RowStyle(SizeType.Percent, 100f));
		tableLayoutPanelLeft.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
		tableLayoutPanelLeft.Size = new System.Drawing.Size(299, 464);
		tableLayoutPanelLeft.TabIndex = 0;
		listBoxName.Dock = DockStyle.Fill;
		listBoxName.IntegralHeight = false;
		listBoxName.Location = new System.Drawing.Point(3, 16);
		listBoxName.Name = "listBoxName";
		listBoxName.ScrollAlwaysVisible = true;
		listBoxName.Size = new System.Drawing.Size(293, 445);
		listBoxName.TabIndex = 1;
		labelName.AutoSize = true;
		labelName.Location = new System.Drawing.Point(3, 0);
		labelName.Name = "labelName";
		labelName.Size = new System.Drawing.Size(38, 13);
		labelName.TabIndex = 0;
		labelName.Text = "&Name:";
		tableLayoutPanelRight.ColumnCount = 3;
		tableLayoutPanelRight.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 65f));
		tableLayoutPanelRight.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 5f));
		tableLayoutPanelRight.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 35f));
		tableLayoutPanelRight.Controls.Add(comboBoxUnderline, 0, 3);
		tableLayoutPanelRight.Controls.Add(this.labelUnderline, 0, 2);
		tableLayoutPanelRight.Controls.Add(labelColor, 0, 4);
		tableLayoutPanelRight.Controls.Add(listBoxSize, 2, 1);
		tableLayoutPanelRight.Controls.Add(this.labelStyle, 0, 0);
		tableLayoutPanelRight.Controls.Add(labelSize, 2, 0);
		tableLayoutPanelRight.Controls.Add(listBoxStyle, 0, 1);
		tableLayoutPanelRight.Controls.Add(tableLayoutPanelEffects, 0, 8);
		tableLayoutPanelRight.Controls.Add(lineLabelEffects, 0, 7);
		tableLayoutPanelRight.Controls.Add(colorPickerColor, 0, 5);
		tableLayoutPanelRight.Dock = DockStyle.Fill;
		tableLayoutPanelRight.Location = new System.Drawing.Point(312, 8);
		tableLayoutPanelRight.Margin = new Padding(0);
		tableLayoutPanelRight.Name = "tableLayoutPanelRight";
		tableLayoutPanelRight.RowCount = 9;
		tableLayoutPanelRight.RowStyles.Add(new RowStyle());
		tableLayoutPanelRight.RowStyles.Add(new RowStyle());
		tableLayoutPanelRight.RowStyles.Add(new RowStyle());
		tableLayoutPanelRight.RowStyles.Add(new RowStyle());
		tableLayoutPanelRight.RowStyles.Add(new RowStyle());
		tableLayoutPanelRight.RowStyles.Add(new RowStyle());
		tableLayoutPanelRight.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
		tableLayoutPanelRight.RowStyles.Add(new RowStyle());
		tableLayoutPanelRight.RowStyles.Add(new RowStyle());
		tableLayoutPanelRight.Size = new System.Drawing.Size(160, 464);
		tableLayoutPanelRight.TabIndex = 0;
		comboBoxUnderline.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
		tableLayoutPanelRight.SetColumnSpan(comboBoxUnderline, 3);
		comboBoxUnderline.DropDownStyle = ComboBoxStyle.DropDownList;
		comboBoxUnderline.FormattingEnabled = true;
		comboBoxUnderline.Location = new System.Drawing.Point(3, 97);
		comboBoxUnderline.Name = "comboBoxUnderline";
		comboBoxUnderline.Size = new System.Drawing.Size(154, 21);
		comboBoxUnderline.TabIndex = 5;
		this.labelUnderline.AutoSize = true;
		tableLayoutPanelRight.SetColumnSpan(this.labelUnderline, 3);
		this.labelUnderline.Location = new System.Drawing.Point(3, 81);
		this.labelUnderline.Margin = new Padding(3, 6, 3, 0);
		this.labelUnderline.Name = "labelUnderline";
		this.labelUnderline.Size = new System.Drawing.Size(55, 13);
		this.labelUnderline.TabIndex = 4;
		this.labelUnderline.Text = "&Underline:";
		labelColor.AutoSize = true;
		tableLayoutPanelRight.SetColumnSpan(labelColor, 3);
		labelColor.Location = new System.Drawing.Point(3, 127);
		labelColor.Margin = new Padding(3, 6, 3, 0);
		labelColor.Name = "labelColor";
		labelColor.Size = new System.Drawing.Size(34, 13);
		labelColor.TabIndex = 6;
		labelColor.Text = "&Color:";
		listBoxSize.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
		listBoxSize.Location = new System.Drawing.Point(108, 16);
		listBoxSize.Name = "listBoxSize";
		listBoxSize.ScrollAlwaysVisible = true;
		listBoxSize.Size = new System.Drawing.Size(49, 56);
		listBoxSize.TabIndex = 3;
		this.labelStyle.AutoSize = true;
		this.labelStyle.Location = new System.Drawing.Point(3, 0);
		this.labelStyle.Name = "labelStyle";
		this.labelStyle.Size = new System.Drawing.Size(33, 13);
		this.labelStyle.TabIndex = 0;
		this.labelStyle.Text = "S&tyle:";
		labelSize.AutoSize = true;
		labelSize.Location = new System.Drawing.Point(108, 0);
		labelSize.Name = "labelSize";
		labelSize.Size = new System.Drawing.Size(30, 13);
		labelSize.TabIndex = 2;
		labelSize.Text = "&Size:";
		listBoxStyle.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
		listBoxStyle.Location = new System.Drawing.Point(3, 16);
		listBoxStyle.Name = "listBoxStyle";
		listBoxStyle.ScrollAlwaysVisible = true;
		listBoxStyle.Size = new System.Drawing.Size(94, 56);
		listBoxStyle.TabIndex = 1;
		tableLayoutPanelEffects.AutoSize = true;
		tableLayoutPanelEffects.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		tableLayoutPanelEffects.ColumnCount = 1;
		tableLayoutPanelRight.SetColumnSpan(tableLayoutPanelEffects, 3);
		tableLayoutPanelEffects.ColumnStyles.Add(new ColumnStyle());
		tableLayoutPanelEffects.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20f));
		tableLayoutPanelEffects.Controls.Add(checkBoxSuperscript, 0, 1);
		tableLayoutPanelEffects.Controls.Add(checkBoxSubscript, 0, 1);
		tableLayoutPanelEffects.Controls.Add(checkBoxStrikethrough, 0, 0);
		tableLayoutPanelEffects.Location = new System.Drawing.Point(3, 201);
		tableLayoutPanelEffects.Name = "tableLayoutPanelEffects";
		tableLayoutPanelEffects.RowCount = 2;
		tableLayoutPanelEffects.RowStyles.Add(new RowStyle());
		tableLayoutPanelEffects.RowStyles.Add(new RowStyle());
		tableLayoutPanelEffects.RowStyles.Add(new RowStyle());
		tableLayoutPanelEffects.Size = new System.Drawing.Size(95, 69);
		tableLayoutPanelEffects.TabIndex = 9;
		checkBoxSuperscript.AutoSize = true;
		checkBoxSuperscript.Location = new System.Drawing.Point(3, 26);
		checkBoxSuperscript.Name = "checkBoxSuperscript";
		checkBoxSuperscript.Size = new System.Drawing.Size(79, 17);
		checkBoxSuperscript.TabIndex = 1;
		checkBoxSuperscript.Text = "Sup&erscript";
		checkBoxSuperscript.UseVisualStyleBackColor = true;
		checkBoxSuperscript.Visible = false;
		checkBoxSubscript.AutoSize = true;
		checkBoxSubscript.Location = new System.Drawing.Point(3, 49);
		checkBoxSubscript.Name = "checkBoxSubscript";
		checkBoxSubscript.Size = new System.Drawing.Size(70, 17);
		checkBoxSubscript.TabIndex = 2;
		checkBoxSubscript.Text = "Su&bscript";
		checkBoxSubscript.UseVisualStyleBackColor = true;
		checkBoxSubscript.Visible = false;
		checkBoxStrikethrough.AutoSize = true;
		checkBoxStrikethrough.Location = new System.Drawing.Point(3, 3);
		checkBoxStrikethrough.Name = "checkBoxStrikethrough";
		checkBoxStrikethrough.Size = new System.Drawing.Size(89, 17);
		checkBoxStrikethrough.TabIndex = 0;
		checkBoxStrikethrough.Text = "Stri&kethrough";
		checkBoxStrikethrough.UseVisualStyleBackColor = true;
		tableLayoutPanelRight.SetColumnSpan(lineLabelEffects, 3);
		lineLabelEffects.Dock = DockStyle.Top;
		lineLabelEffects.Location = new System.Drawing.Point(3, 180);
		lineLabelEffects.Name = "lineLabelEffects";
		lineLabelEffects.Size = new System.Drawing.Size(154, 15);
		lineLabelEffects.TabIndex = 8;
		lineLabelEffects.TabStop = false;
		lineLabelEffects.Text = "Effects";
		tableLayoutPanelRight.SetColumnSpan(colorPickerColor, 3);
		colorPickerColor.Dock = DockStyle.Fill;
		colorPickerColor.Location = new System.Drawing.Point(3, 143);
		colorPickerColor.Name = "colorPickerColor";
		colorPickerColor.Size = new System.Drawing.Size(154, 21);
		colorPickerColor.TabIndex = 7;
		colorPickerColor.Text = "themeColorPickerDropDown1";
		AutoScaleDimensions = new System.Drawing.SizeF(6f, 13f);
		AutoScaleMode = AutoScaleMode.Font;
		base.Controls.Add(tableLayoutPanelMain);
		base.Name = "PanelFont";
		base.Size = new System.Drawing.Size(480, 480);
		tableLayoutPanelMain.ResumeLayout(false);
		tableLayoutPanelLeft.ResumeLayout(false);
		tableLayoutPanelLeft.PerformLayout();
		tableLayoutPanelRight.ResumeLayout(false);
		tableLayoutPanelRight.PerformLayout();
		tableLayoutPanelEffects.ResumeLayout(false);
		tableLayoutPanelEffects.PerformLayout();
		base.ResumeLayout(false);
	}
}

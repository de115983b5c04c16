/*
 * Formatting panel with alignment, font, interior and number-format sections, laid out in a
 * three-column table whose outer columns share the width equally around a 5-pixel gap, with number
 * format filling the right column. With all category flags, the constructor creates four targets
 * and four binders, and hands each binder its section's controls plus fresh controls that are
 * never placed on the panel. With any other flags, every section is hidden and the binders stay
 * null. The 周 override then passes each existing binder the target created alongside it.
 */
using System.Drawing;
using System.Windows.Forms;

internal class PanelRange : 䨢
{
    private AlignmentBinder alignmentBinder;
    private FontBinder fontBinder;
    private PatternBinder patternBinder;
    private NumberFormatBinder numberFormatBinder;

    /// <summary>
    /// Created only in the all-categories case; 周 hands it to the number-format binder.
    /// </summary>
    private NumberFormatTarget.訧 numberFormatTarget;

    private System.ComponentModel.IContainer components;
    private TableLayoutPanel tableLayoutPanelMain;
    private TableLayoutPanel tableLayoutPanelAlignment;
    private ComboBox comboBoxHorizontal;
    private Label labelHorizontal;
    private Label labelVertical;
    private ComboBox comboBoxVertical;
    private TableLayoutPanel tableLayoutPanelFont;
    private ComboBox comboBoxFontSize;
    private Label labelFontSize;
    private ComboBox comboBoxFontStyle;
    private Label labelFontStyle;
    private Label labelFontName;
    private ComboBox comboBoxFontName;
    private TableLayoutPanel tableLayoutPanelInterior;
    private Label labelInteriorPattern;
    private Label labelInteriorPatternColor;
    private Label labelInteriorColor;
    private 魋 patternPickerInterior;
    private TableLayoutPanel tableLayoutPanelNumberFormat;
    private Label labelFormatCategory;
    private Label labelFormat;
    private ComboBox comboBoxNumberFormatCategory;
    private ListBox listBoxFormat;
    private LabelSeparatorControl lineLabelAlignment;
    private LabelSeparatorControl lineLabelFont;
    private LabelSeparatorControl lineLabelInterior;
    private LabelSeparatorControl lineLabelNumberFormat;
    private 돳 colorPickerInteriorColor;
    private 돳 colorPickerInteriorPatternColor;

    /// <summary>
    /// Parameterless form: a null document and all categories, so every section is built.
    /// </summary>
    public PanelRange() : this(null, SpreadsheetGear.Windows.Forms.RangeExplorerCategoryFlags.All)
    {
    }

    internal PanelRange(絜 document, SpreadsheetGear.Windows.Forms.RangeExplorerCategoryFlags categoryFlags) : base(document)
    {
        InitializeComponent();
        this.䴷();

        // Only the exact All value builds the sections; a combination missing even one category
        // takes the else branch and hides all four, not just the missing one.
        if (categoryFlags == SpreadsheetGear.Windows.Forms.RangeExplorerCategoryFlags.All)
        {
            蹃 = new __n26e3102f546644303ae602d5.訧.謮(贼());
            轊 = new __n85e1f66f88c8e8c1a7442146.訧.谵(贼());
            遑 = new __n25dfdac88b8b144d17b0e95c.訧.謮(贼());
            this.numberFormatTarget = new NumberFormatTarget.訧.谵(贼());
            // Controls created inline here are not added to the panel, so the binder gets working
            // instances the user never sees.
            alignmentBinder = new AlignmentBinder(贼(), this, base.酘(), comboBoxHorizontal, comboBoxVertical, new 왍(), new 왍(), new 왍(), new 왍(), new NumericUpDown(), new 앆(), new 앆(), new 앆());
            fontBinder = new FontBinder(贼(), this, labelFontName, labelFontSize, comboBoxFontName, comboBoxFontStyle, comboBoxFontSize, new ComboBox(), new 돳(), new 앆(), new 앆(), new 앆());
            patternBinder = new PatternBinder(贼(), this, this.colorPickerInteriorColor.訧(), this.colorPickerInteriorPatternColor.訧(), this.patternPickerInterior.轊(), true);
            numberFormatBinder = new NumberFormatBinder(贼(), this, base.酘(), comboBoxNumberFormatCategory, listBoxFormat, new TextBox(), new 앆());
        }
        else
        {
            // Hiding both the separators and the tables leaves an empty panel, while the binder
            // fields stay null, which 周 checks for.
            lineLabelAlignment.Visible = false;
            this.lineLabelFont.Visible = false;
            this.lineLabelInterior.Visible = false;
            this.lineLabelNumberFormat.Visible = false;
            tableLayoutPanelAlignment.Visible = false;
            tableLayoutPanelFont.Visible = false;
            tableLayoutPanelInterior.Visible = false;
            this.tableLayoutPanelNumberFormat.Visible = false;
        }
    }

    /// <summary>
    /// Each binder is checked for null because binders exist only when all categories were
    /// requested; otherwise this call does nothing.
    /// </summary>
    internal override void 周()
    {
        if (alignmentBinder != null)
        {
            alignmentBinder.訧(this.蹃);
        }
        if (fontBinder != null)
        {
            fontBinder.訧(this.轊);
        }
        if (patternBinder != null)
        {
            patternBinder.訧(this.遑);
        }
        if (numberFormatBinder != null)
        {
            numberFormatBinder.訧(this.numberFormatTarget);
        }
    }

    /// <summary>
    /// Fixed caption text returned for this panel.
    /// </summary>
    internal override string 䰰()
    {
        return "Select formatting options";
    }

    /// <param name="disposing"><c>true</c> if managed resources should be disposed; otherwise, <c>false</c>.</param>
    protected override void Dispose(bool disposing)
    {
        // Designer components are released only on explicit disposal; the base call runs in both
        // cases.
        if (disposing && (components != null))
            components.Dispose();
        base.Dispose(disposing);
    }

    #region Component Designer generated code
    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
            this.tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
            this.lineLabelAlignment = new LabelSeparatorControl();
            this.tableLayoutPanelAlignment = new System.Windows.Forms.TableLayoutPanel();
            this.labelHorizontal = new System.Windows.Forms.Label();
            this.labelVertical = new System.Windows.Forms.Label();
            this.comboBoxHorizontal = new System.Windows.Forms.ComboBox();
            this.comboBoxVertical = new System.Windows.Forms.ComboBox();
            this.lineLabelFont = new LabelSeparatorControl();
            this.tableLayoutPanelFont = new System.Windows.Forms.TableLayoutPanel();
            this.comboBoxFontStyle = new System.Windows.Forms.ComboBox();
            this.labelFontName = new System.Windows.Forms.Label();
            this.labelFontStyle = new System.Windows.Forms.Label();
            this.comboBoxFontName = new System.Windows.Forms.ComboBox();
            this.labelFontSize = new System.Windows.Forms.Label();
            this.comboBoxFontSize = new System.Windows.Forms.ComboBox();
            this.tableLayoutPanelInterior = new System.Windows.Forms.TableLayoutPanel();
            this.labelInteriorColor = new System.Windows.Forms.Label();
            this.labelInteriorPatternColor = new System.Windows.Forms.Label();
            this.labelInteriorPattern = new System.Windows.Forms.Label();
            this.patternPickerInterior = new 魋();
            this.colorPickerInteriorColor = new 돳();
            this.colorPickerInteriorPatternColor = new 돳();
            this.lineLabelInterior = new LabelSeparatorControl();
            this.lineLabelNumberFormat = new LabelSeparatorControl();
            this.tableLayoutPanelNumberFormat = new System.Windows.Forms.TableLayoutPanel();
            this.listBoxFormat = new System.Windows.Forms.ListBox();
            this.labelFormatCategory = new System.Windows.Forms.Label();
            this.labelFormat = new System.Windows.Forms.Label();
            this.comboBoxNumberFormatCategory = new System.Windows.Forms.ComboBox();
            this.tableLayoutPanelMain.SuspendLayout();
            this.tableLayoutPanelAlignment.SuspendLayout();
            this.tableLayoutPanelFont.SuspendLayout();
            this.tableLayoutPanelInterior.SuspendLayout();
            this.tableLayoutPanelNumberFormat.SuspendLayout();
            this.SuspendLayout();
            // 
            // tableLayoutPanelMain
            // 
            this.tableLayoutPanelMain.ColumnCount = 3;
            this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 5F));
            this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanelMain.Controls.Add(this.lineLabelAlignment, 0, 0);
            this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelAlignment, 0, 1);
            this.tableLayoutPanelMain.Controls.Add(this.lineLabelFont, 0, 3);
            this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelFont, 0, 4);
            this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelInterior, 0, 7);
            this.tableLayoutPanelMain.Controls.Add(this.lineLabelInterior, 0, 6);
            this.tableLayoutPanelMain.Controls.Add(this.lineLabelNumberFormat, 2, 0);
            this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelNumberFormat, 2, 1);
            this.tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanelMain.MinimumSize = new System.Drawing.Size(280, 220);
            this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
            this.tableLayoutPanelMain.Padding = new System.Windows.Forms.Padding(8, 5, 8, 8);
            this.tableLayoutPanelMain.RowCount = 9;
            this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
            this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
            this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelMain.Size = new System.Drawing.Size(480, 480);
            this.tableLayoutPanelMain.TabIndex = 0;
            // 
            // lineLabelAlignment
            // 
            this.lineLabelAlignment.Dock = System.Windows.Forms.DockStyle.Top;
            this.lineLabelAlignment.Location = new System.Drawing.Point(11, 8);
            this.lineLabelAlignment.Name = "lineLabelAlignment";
            this.lineLabelAlignment.Size = new System.Drawing.Size(223, 15);
            this.lineLabelAlignment.TabIndex = 0;
            this.lineLabelAlignment.TabStop = false;
            this.lineLabelAlignment.Text = "Alignment";
            // 
            // tableLayoutPanelAlignment
            // 
            this.tableLayoutPanelAlignment.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.tableLayoutPanelAlignment.AutoSize = true;
            this.tableLayoutPanelAlignment.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanelAlignment.ColumnCount = 2;
            this.tableLayoutPanelAlignment.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelAlignment.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelAlignment.Controls.Add(this.labelHorizontal, 0, 0);
            this.tableLayoutPanelAlignment.Controls.Add(this.labelVertical, 0, 1);
            this.tableLayoutPanelAlignment.Controls.Add(this.comboBoxHorizontal, 1, 0);
            this.tableLayoutPanelAlignment.Controls.Add(this.comboBoxVertical, 1, 1);
            this.tableLayoutPanelAlignment.Location = new System.Drawing.Point(11, 29);
            this.tableLayoutPanelAlignment.Name = "tableLayoutPanelAlignment";
            this.tableLayoutPanelAlignment.RowCount = 2;
            this.tableLayoutPanelAlignment.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelAlignment.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelAlignment.Size = new System.Drawing.Size(223, 54);
            this.tableLayoutPanelAlignment.TabIndex = 1;
            // 
            // labelHorizontal
            // 
            this.labelHorizontal.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.labelHorizontal.AutoSize = true;
            this.labelHorizontal.Location = new System.Drawing.Point(3, 7);
            this.labelHorizontal.Margin = new System.Windows.Forms.Padding(3, 0, 0, 0);
            this.labelHorizontal.Name = "labelHorizontal";
            this.labelHorizontal.Size = new System.Drawing.Size(57, 13);
            this.labelHorizontal.TabIndex = 0;
            this.labelHorizontal.Text = "&Horizontal:";
            // 
            // labelVertical
            // 
            this.labelVertical.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.labelVertical.AutoSize = true;
            this.labelVertical.Location = new System.Drawing.Point(3, 34);
            this.labelVertical.Margin = new System.Windows.Forms.Padding(3, 0, 0, 0);
            this.labelVertical.Name = "labelVertical";
            this.labelVertical.Size = new System.Drawing.Size(45, 13);
            this.labelVertical.TabIndex = 2;
            this.labelVertical.Text = "&Vertical:";
            // 
            // comboBoxHorizontal
            // 
            this.comboBoxHorizontal.Dock = System.Windows.Forms.DockStyle.Fill;
            this.comboBoxHorizontal.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxHorizontal.FormattingEnabled = true;
            this.comboBoxHorizontal.Location = new System.Drawing.Point(63, 3);
            this.comboBoxHorizontal.Name = "comboBoxHorizontal";
            this.comboBoxHorizontal.Size = new System.Drawing.Size(157, 21);
            this.comboBoxHorizontal.TabIndex = 1;
            // 
            // comboBoxVertical
            // 
            this.comboBoxVertical.Dock = System.Windows.Forms.DockStyle.Fill;
            this.comboBoxVertical.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxVertical.FormattingEnabled = true;
            this.comboBoxVertical.Location = new System.Drawing.Point(63, 30);
            this.comboBoxVertical.Name = "comboBoxVertical";
            this.comboBoxVertical.Size = new System.Drawing.Size(157, 21);
            this.comboBoxVertical.TabIndex = 3;
            // 
            // lineLabelFont
            // 
            this.lineLabelFont.Dock = System.Windows.Forms.DockStyle.Top;
            this.lineLabelFont.Location = new System.Drawing.Point(11, 94);
            this.lineLabelFont.Name = "lineLabelFont";
            this.lineLabelFont.Size = new System.Drawing.Size(223, 15);
            this.lineLabelFont.TabIndex = 1;
            this.lineLabelFont.TabStop = false;
            this.lineLabelFont.Text = "Font";
            // 
            // tableLayoutPanelFont
            // 
            this.tableLayoutPanelFont.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.tableLayoutPanelFont.AutoSize = true;
            this.tableLayoutPanelFont.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanelFont.ColumnCount = 3;
            this.tableLayoutPanelFont.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelFont.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 60F));
            this.tableLayoutPanelFont.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 40F));
            this.tableLayoutPanelFont.Controls.Add(this.comboBoxFontStyle, 1, 1);
            this.tableLayoutPanelFont.Controls.Add(this.labelFontName, 0, 0);
            this.tableLayoutPanelFont.Controls.Add(this.labelFontStyle, 0, 1);
            this.tableLayoutPanelFont.Controls.Add(this.comboBoxFontName, 1, 0);
            this.tableLayoutPanelFont.Controls.Add(this.labelFontSize, 0, 2);
            this.tableLayoutPanelFont.Controls.Add(this.comboBoxFontSize, 1, 2);
            this.tableLayoutPanelFont.Location = new System.Drawing.Point(11, 115);
            this.tableLayoutPanelFont.Name = "tableLayoutPanelFont";
            this.tableLayoutPanelFont.RowCount = 3;
            this.tableLayoutPanelFont.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelFont.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelFont.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelFont.Size = new System.Drawing.Size(223, 81);
            this.tableLayoutPanelFont.TabIndex = 2;
            // 
            // comboBoxFontStyle
            // 
            this.comboBoxFontStyle.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.comboBoxFontStyle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxFontStyle.FormattingEnabled = true;
            this.comboBoxFontStyle.Location = new System.Drawing.Point(44, 30);
            this.comboBoxFontStyle.Name = "comboBoxFontStyle";
            this.comboBoxFontStyle.Size = new System.Drawing.Size(103, 21);
            this.comboBoxFontStyle.TabIndex = 3;
            // 
            // labelFontName
            // 
            this.labelFontName.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.labelFontName.AutoSize = true;
            this.labelFontName.Location = new System.Drawing.Point(3, 7);
            this.labelFontName.Margin = new System.Windows.Forms.Padding(3, 0, 0, 0);
            this.labelFontName.Name = "labelFontName";
            this.labelFontName.Size = new System.Drawing.Size(38, 13);
            this.labelFontName.TabIndex = 0;
            this.labelFontName.Text = "&Name:";
            // 
            // labelFontStyle
            // 
            this.labelFontStyle.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.labelFontStyle.AutoSize = true;
            this.labelFontStyle.Location = new System.Drawing.Point(3, 34);
            this.labelFontStyle.Margin = new System.Windows.Forms.Padding(3, 0, 0, 0);
            this.labelFontStyle.Name = "labelFontStyle";
            this.labelFontStyle.Size = new System.Drawing.Size(33, 13);
            this.labelFontStyle.TabIndex = 2;
            this.labelFontStyle.Text = "S&tyle:";
            // 
            // comboBoxFontName
            // 
            this.tableLayoutPanelFont.SetColumnSpan(this.comboBoxFontName, 2);
            this.comboBoxFontName.Dock = System.Windows.Forms.DockStyle.Fill;
            this.comboBoxFontName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxFontName.FormattingEnabled = true;
            this.comboBoxFontName.Location = new System.Drawing.Point(44, 3);
            this.comboBoxFontName.Name = "comboBoxFontName";
            this.comboBoxFontName.Size = new System.Drawing.Size(176, 21);
            this.comboBoxFontName.TabIndex = 1;
            // 
            // labelFontSize
            // 
            this.labelFontSize.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.labelFontSize.AutoSize = true;
            this.labelFontSize.Location = new System.Drawing.Point(3, 61);
            this.labelFontSize.Margin = new System.Windows.Forms.Padding(3, 0, 0, 0);
            this.labelFontSize.Name = "labelFontSize";
            this.labelFontSize.Size = new System.Drawing.Size(30, 13);
            this.labelFontSize.TabIndex = 4;
            this.labelFontSize.Text = "&Size:";
            // 
            // comboBoxFontSize
            // 
            this.comboBoxFontSize.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.comboBoxFontSize.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxFontSize.FormattingEnabled = true;
            this.comboBoxFontSize.Location = new System.Drawing.Point(44, 57);
            this.comboBoxFontSize.Name = "comboBoxFontSize";
            this.comboBoxFontSize.Size = new System.Drawing.Size(103, 21);
            this.comboBoxFontSize.TabIndex = 5;
            // 
            // tableLayoutPanelInterior
            // 
            this.tableLayoutPanelInterior.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.tableLayoutPanelInterior.AutoSize = true;
            this.tableLayoutPanelInterior.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanelInterior.ColumnCount = 2;
            this.tableLayoutPanelInterior.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelInterior.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelInterior.Controls.Add(this.labelInteriorColor, 0, 0);
            this.tableLayoutPanelInterior.Controls.Add(this.labelInteriorPatternColor, 0, 1);
            this.tableLayoutPanelInterior.Controls.Add(this.labelInteriorPattern, 0, 2);
            this.tableLayoutPanelInterior.Controls.Add(this.patternPickerInterior, 1, 2);
            this.tableLayoutPanelInterior.Controls.Add(this.colorPickerInteriorColor, 1, 0);
            this.tableLayoutPanelInterior.Controls.Add(this.colorPickerInteriorPatternColor, 1, 1);
            this.tableLayoutPanelInterior.Location = new System.Drawing.Point(11, 228);
            this.tableLayoutPanelInterior.Name = "tableLayoutPanelInterior";
            this.tableLayoutPanelInterior.RowCount = 3;
            this.tableLayoutPanelInterior.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelInterior.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelInterior.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelInterior.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutPanelInterior.Size = new System.Drawing.Size(223, 81);
            this.tableLayoutPanelInterior.TabIndex = 4;
            // 
            // labelInteriorColor
            // 
            this.labelInteriorColor.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.labelInteriorColor.AutoSize = true;
            this.labelInteriorColor.Location = new System.Drawing.Point(3, 7);
            this.labelInteriorColor.Margin = new System.Windows.Forms.Padding(3, 0, 0, 0);
            this.labelInteriorColor.Name = "labelInteriorColor";
            this.labelInteriorColor.Size = new System.Drawing.Size(34, 13);
            this.labelInteriorColor.TabIndex = 0;
            this.labelInteriorColor.Text = "&Color:";
            // 
            // labelInteriorPatternColor
            // 
            this.labelInteriorPatternColor.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.labelInteriorPatternColor.AutoSize = true;
            this.labelInteriorPatternColor.Location = new System.Drawing.Point(3, 34);
            this.labelInteriorPatternColor.Margin = new System.Windows.Forms.Padding(3, 0, 0, 0);
            this.labelInteriorPatternColor.Name = "labelInteriorPatternColor";
            this.labelInteriorPatternColor.Size = new System.Drawing.Size(70, 13);
            this.labelInteriorPatternColor.TabIndex = 2;
            this.labelInteriorPatternColor.Text = "Pattern c&olor:";
            // 
            // labelInteriorPattern
            // 
            this.labelInteriorPattern.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.labelInteriorPattern.AutoSize = true;
            this.labelInteriorPattern.Location = new System.Drawing.Point(3, 61);
            this.labelInteriorPattern.Margin = new System.Windows.Forms.Padding(3, 0, 0, 0);
            this.labelInteriorPattern.Name = "labelInteriorPattern";
            this.labelInteriorPattern.Size = new System.Drawing.Size(44, 13);
            this.labelInteriorPattern.TabIndex = 4;
            this.labelInteriorPattern.Text = "&Pattern:";
            // 
            // patternPickerInterior
            // 
            this.patternPickerInterior.Location = new System.Drawing.Point(76, 57);
            this.patternPickerInterior.MinimumSize = new System.Drawing.Size(80, 21);
            this.patternPickerInterior.Name = "patternPickerInterior";
            this.patternPickerInterior.Size = new System.Drawing.Size(120, 21);
            this.patternPickerInterior.TabIndex = 5;
            // 
            // colorPickerInteriorColor
            // 
            this.colorPickerInteriorColor.Location = new System.Drawing.Point(76, 3);
            this.colorPickerInteriorColor.MinimumSize = new System.Drawing.Size(80, 21);
            this.colorPickerInteriorColor.Name = "colorPickerInteriorColor";
            this.colorPickerInteriorColor.Size = new System.Drawing.Size(120, 21);
            this.colorPickerInteriorColor.TabIndex = 1;
            this.colorPickerInteriorColor.Text = "themeColorPickerDropDown1";
            // 
            // colorPickerInteriorPatternColor
            // 
            this.colorPickerInteriorPatternColor.Location = new System.Drawing.Point(76, 30);
            this.colorPickerInteriorPatternColor.MinimumSize = new System.Drawing.Size(80, 21);
            this.colorPickerInteriorPatternColor.Name = "colorPickerInteriorPatternColor";
            this.colorPickerInteriorPatternColor.Size = new System.Drawing.Size(120, 21);
            this.colorPickerInteriorPatternColor.TabIndex = 3;
            this.colorPickerInteriorPatternColor.Text = "themeColorPickerDropDown1";
            // 
            // lineLabelInterior
            // 
            this.lineLabelInterior.Dock = System.Windows.Forms.DockStyle.Top;
            this.lineLabelInterior.Location = new System.Drawing.Point(11, 207);
            this.lineLabelInterior.Name = "lineLabelInterior";
            this.lineLabelInterior.Size = new System.Drawing.Size(223, 15);
            this.lineLabelInterior.TabIndex = 3;
            this.lineLabelInterior.TabStop = false;
            this.lineLabelInterior.Text = "Interior";
            // 
            // lineLabelNumberFormat
            // 
            this.lineLabelNumberFormat.Dock = System.Windows.Forms.DockStyle.Top;
            this.lineLabelNumberFormat.Location = new System.Drawing.Point(245, 8);
            this.lineLabelNumberFormat.Name = "lineLabelNumberFormat";
            this.lineLabelNumberFormat.Size = new System.Drawing.Size(224, 15);
            this.lineLabelNumberFormat.TabIndex = 5;
            this.lineLabelNumberFormat.TabStop = false;
            this.lineLabelNumberFormat.Text = "Number Format";
            // 
            // tableLayoutPanelNumberFormat
            // 
            this.tableLayoutPanelNumberFormat.ColumnCount = 2;
            this.tableLayoutPanelNumberFormat.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelNumberFormat.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelNumberFormat.Controls.Add(this.listBoxFormat, 0, 2);
            this.tableLayoutPanelNumberFormat.Controls.Add(this.labelFormatCategory, 0, 0);
            this.tableLayoutPanelNumberFormat.Controls.Add(this.labelFormat, 0, 1);
            this.tableLayoutPanelNumberFormat.Controls.Add(this.comboBoxNumberFormatCategory, 1, 0);
            this.tableLayoutPanelNumberFormat.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelNumberFormat.Location = new System.Drawing.Point(245, 29);
            this.tableLayoutPanelNumberFormat.Name = "tableLayoutPanelNumberFormat";
            this.tableLayoutPanelNumberFormat.RowCount = 3;
            this.tableLayoutPanelMain.SetRowSpan(this.tableLayoutPanelNumberFormat, 8);
            this.tableLayoutPanelNumberFormat.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelNumberFormat.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelNumberFormat.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelNumberFormat.Size = new System.Drawing.Size(224, 440);
            this.tableLayoutPanelNumberFormat.TabIndex = 6;
            // 
            // listBoxFormat
            // 
            this.tableLayoutPanelNumberFormat.SetColumnSpan(this.listBoxFormat, 2);
            this.listBoxFormat.Dock = System.Windows.Forms.DockStyle.Fill;
            this.listBoxFormat.FormattingEnabled = true;
            this.listBoxFormat.IntegralHeight = false;
            this.listBoxFormat.Location = new System.Drawing.Point(3, 49);
            this.listBoxFormat.Name = "listBoxFormat";
            this.listBoxFormat.ScrollAlwaysVisible = true;
            this.listBoxFormat.Size = new System.Drawing.Size(218, 388);
            this.listBoxFormat.TabIndex = 3;
            // 
            // labelFormatCategory
            // 
            this.labelFormatCategory.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.labelFormatCategory.AutoSize = true;
            this.labelFormatCategory.Location = new System.Drawing.Point(3, 7);
            this.labelFormatCategory.Margin = new System.Windows.Forms.Padding(3, 0, 0, 0);
            this.labelFormatCategory.Name = "labelFormatCategory";
            this.labelFormatCategory.Size = new System.Drawing.Size(52, 13);
            this.labelFormatCategory.TabIndex = 0;
            this.labelFormatCategory.Text = "C&ategory:";
            // 
            // labelFormat
            // 
            this.labelFormat.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.labelFormat.AutoSize = true;
            this.tableLayoutPanelNumberFormat.SetColumnSpan(this.labelFormat, 2);
            this.labelFormat.Location = new System.Drawing.Point(3, 33);
            this.labelFormat.Margin = new System.Windows.Forms.Padding(3, 6, 0, 0);
            this.labelFormat.Name = "labelFormat";
            this.labelFormat.Size = new System.Drawing.Size(42, 13);
            this.labelFormat.TabIndex = 2;
            this.labelFormat.Text = "&Format:";
            // 
            // comboBoxNumberFormatCategory
            // 
            this.comboBoxNumberFormatCategory.Dock = System.Windows.Forms.DockStyle.Fill;
            this.comboBoxNumberFormatCategory.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxNumberFormatCategory.FormattingEnabled = true;
            this.comboBoxNumberFormatCategory.Location = new System.Drawing.Point(58, 3);
            this.comboBoxNumberFormatCategory.Name = "comboBoxNumberFormatCategory";
            this.comboBoxNumberFormatCategory.Size = new System.Drawing.Size(163, 21);
            this.comboBoxNumberFormatCategory.TabIndex = 1;
            // 
            // PanelRange
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.tableLayoutPanelMain);
            this.Name = "PanelRange";
            this.Size = new System.Drawing.Size(480, 480);
            this.tableLayoutPanelMain.ResumeLayout(false);
            this.tableLayoutPanelMain.PerformLayout();
            this.tableLayoutPanelAlignment.ResumeLayout(false);
            this.tableLayoutPanelAlignment.PerformLayout();
            this.tableLayoutPanelFont.ResumeLayout(false);
            this.tableLayoutPanelFont.PerformLayout();
            this.tableLayoutPanelInterior.ResumeLayout(false);
            this.tableLayoutPanelInterior.PerformLayout();
            this.tableLayoutPanelNumberFormat.ResumeLayout(false);
            this.tableLayoutPanelNumberFormat.PerformLayout();
            this.ResumeLayout(false);
    }
    #endregion
}

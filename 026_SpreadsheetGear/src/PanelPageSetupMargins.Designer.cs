partial class PanelPageSetupMargins
{
	private System.ComponentModel.IContainer components = null;

	protected override void Dispose(bool disposing)
	{
		if (disposing && (components != null))
		{
			components.Dispose();
		}
		base.Dispose(disposing);
	}

	#region Component Designer generated code

	/// <summary> 
	/// Required method for Designer support - do not modify 
	/// the contents of this method with the code editor.
	/// </summary>
	private void InitializeComponent()
	{
        this.m_tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
        this.m_tableLayoutPanelPrint = new System.Windows.Forms.TableLayoutPanel();
        this.m_buttonPrint = new System.Windows.Forms.Button();
        this.m_buttonPrintPreview = new System.Windows.Forms.Button();
        this.m_lineLabelMargins = new LabelSeparatorControl();
        this.m_lineLabelCenterOnPage = new LabelSeparatorControl();
        this.m_tableLayoutPanelMargins = new System.Windows.Forms.TableLayoutPanel();
        this.m_labelTop = new System.Windows.Forms.Label();
        this.m_labelLeft = new System.Windows.Forms.Label();
        this.m_labelRight = new System.Windows.Forms.Label();
        this.m_labelFooter = new System.Windows.Forms.Label();
        this.m_numericUpDownTopMargin = new System.Windows.Forms.NumericUpDown();
        this.m_numericUpDownLeftMargin = new System.Windows.Forms.NumericUpDown();
        this.m_numericUpDownRightMargin = new System.Windows.Forms.NumericUpDown();
        this.m_numericUpDownFooterMargin = new System.Windows.Forms.NumericUpDown();
        this.m_labelHeader = new System.Windows.Forms.Label();
        this.m_numericUpDownHeaderMargin = new System.Windows.Forms.NumericUpDown();
        this.m_labelBottom = new System.Windows.Forms.Label();
        this.m_numericUpDownBottomMargin = new System.Windows.Forms.NumericUpDown();
        this.m_tableLayoutPanelCenterOnPage = new System.Windows.Forms.TableLayoutPanel();
        this.m_checkBoxCenterHorizontal = new CheckBoxEx();
        this.m_checkBoxCenterVertical = new CheckBoxEx();
        this.m_tableLayoutPanelMain.SuspendLayout();
        this.m_tableLayoutPanelPrint.SuspendLayout();
        this.m_tableLayoutPanelMargins.SuspendLayout();
        ((System.ComponentModel.ISupportInitialize)(this.m_numericUpDownTopMargin)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.m_numericUpDownLeftMargin)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.m_numericUpDownRightMargin)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.m_numericUpDownFooterMargin)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.m_numericUpDownHeaderMargin)).BeginInit();
        ((System.ComponentModel.ISupportInitialize)(this.m_numericUpDownBottomMargin)).BeginInit();
        this.m_tableLayoutPanelCenterOnPage.SuspendLayout();
        this.SuspendLayout();
        // 
        // m_tableLayoutPanelMain
        // 
        this.m_tableLayoutPanelMain.ColumnCount = 3;
        this.m_tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
        this.m_tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 5F));
        this.m_tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.m_tableLayoutPanelMain.Controls.Add(this.m_tableLayoutPanelPrint, 2, 0);
        this.m_tableLayoutPanelMain.Controls.Add(this.m_lineLabelMargins, 0, 0);
        this.m_tableLayoutPanelMain.Controls.Add(this.m_lineLabelCenterOnPage, 0, 3);
        this.m_tableLayoutPanelMain.Controls.Add(this.m_tableLayoutPanelMargins, 0, 1);
        this.m_tableLayoutPanelMain.Controls.Add(this.m_tableLayoutPanelCenterOnPage, 0, 4);
        this.m_tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Fill;
        this.m_tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
        this.m_tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0);
        this.m_tableLayoutPanelMain.MinimumSize = new System.Drawing.Size(320, 220);
        this.m_tableLayoutPanelMain.Name = "tableLayoutPanelMain";
        this.m_tableLayoutPanelMain.Padding = new System.Windows.Forms.Padding(8, 5, 8, 8);
        this.m_tableLayoutPanelMain.RowCount = 5;
        this.m_tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.m_tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.m_tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
        this.m_tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.m_tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.m_tableLayoutPanelMain.Size = new System.Drawing.Size(480, 480);
        this.m_tableLayoutPanelMain.TabIndex = 0;
        // 
        // m_tableLayoutPanelPrint
        // 
        this.m_tableLayoutPanelPrint.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
        this.m_tableLayoutPanelPrint.AutoSize = true;
        this.m_tableLayoutPanelPrint.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
        this.m_tableLayoutPanelPrint.ColumnCount = 1;
        this.m_tableLayoutPanelPrint.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.m_tableLayoutPanelPrint.Controls.Add(this.m_buttonPrint, 0, 0);
        this.m_tableLayoutPanelPrint.Controls.Add(this.m_buttonPrintPreview, 0, 2);
        this.m_tableLayoutPanelPrint.Location = new System.Drawing.Point(383, 8);
        this.m_tableLayoutPanelPrint.Name = "tableLayoutPanelPrint";
        this.m_tableLayoutPanelPrint.RowCount = 3;
        this.m_tableLayoutPanelMain.SetRowSpan(this.m_tableLayoutPanelPrint, 5);
        this.m_tableLayoutPanelPrint.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.m_tableLayoutPanelPrint.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
        this.m_tableLayoutPanelPrint.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.m_tableLayoutPanelPrint.Size = new System.Drawing.Size(86, 63);
        this.m_tableLayoutPanelPrint.TabIndex = 4;
        // 
        // m_buttonPrint
        // 
        this.m_buttonPrint.AutoSize = true;
        this.m_buttonPrint.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
        this.m_buttonPrint.Location = new System.Drawing.Point(3, 3);
        this.m_buttonPrint.MinimumSize = new System.Drawing.Size(80, 0);
        this.m_buttonPrint.Name = "buttonPrint";
        this.m_buttonPrint.Size = new System.Drawing.Size(80, 23);
        this.m_buttonPrint.TabIndex = 0;
        this.m_buttonPrint.Text = "&Print...";
        this.m_buttonPrint.UseVisualStyleBackColor = true;
        this.m_buttonPrint.Click += new System.EventHandler(this.HandlePrintClick);
        // 
        // m_buttonPrintPreview
        // 
        this.m_buttonPrintPreview.AutoSize = true;
        this.m_buttonPrintPreview.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
        this.m_buttonPrintPreview.Location = new System.Drawing.Point(3, 37);
        this.m_buttonPrintPreview.MinimumSize = new System.Drawing.Size(80, 0);
        this.m_buttonPrintPreview.Name = "buttonPrintPreview";
        this.m_buttonPrintPreview.Size = new System.Drawing.Size(80, 23);
        this.m_buttonPrintPreview.TabIndex = 1;
        this.m_buttonPrintPreview.Text = "Print Previe&w";
        this.m_buttonPrintPreview.UseVisualStyleBackColor = true;
        this.m_buttonPrintPreview.Click += new System.EventHandler(this.HandlePrintPreviewClick);
        // 
        // m_lineLabelMargins
        // 
        this.m_lineLabelMargins.Dock = System.Windows.Forms.DockStyle.Top;
        this.m_lineLabelMargins.Location = new System.Drawing.Point(11, 8);
        this.m_lineLabelMargins.Name = "lineLabelMargins";
        this.m_lineLabelMargins.Size = new System.Drawing.Size(361, 15);
        this.m_lineLabelMargins.TabIndex = 0;
        this.m_lineLabelMargins.TabStop = false;
        this.m_lineLabelMargins.Text = "Margins";
        // 
        // m_lineLabelCenterOnPage
        // 
        this.m_lineLabelCenterOnPage.Dock = System.Windows.Forms.DockStyle.Top;
        this.m_lineLabelCenterOnPage.Location = new System.Drawing.Point(11, 123);
        this.m_lineLabelCenterOnPage.Name = "lineLabelCenterOnPage";
        this.m_lineLabelCenterOnPage.Size = new System.Drawing.Size(361, 15);
        this.m_lineLabelCenterOnPage.TabIndex = 2;
        this.m_lineLabelCenterOnPage.TabStop = false;
        this.m_lineLabelCenterOnPage.Text = "Center printed pages";
        // 
        // m_tableLayoutPanelMargins
        // 
        this.m_tableLayoutPanelMargins.AutoSize = true;
        this.m_tableLayoutPanelMargins.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
        this.m_tableLayoutPanelMargins.ColumnCount = 5;
        this.m_tableLayoutPanelMargins.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.m_tableLayoutPanelMargins.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.m_tableLayoutPanelMargins.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 15F));
        this.m_tableLayoutPanelMargins.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.m_tableLayoutPanelMargins.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.m_tableLayoutPanelMargins.Controls.Add(this.m_labelTop, 0, 0);
        this.m_tableLayoutPanelMargins.Controls.Add(this.m_labelLeft, 0, 1);
        this.m_tableLayoutPanelMargins.Controls.Add(this.m_labelRight, 3, 1);
        this.m_tableLayoutPanelMargins.Controls.Add(this.m_labelFooter, 3, 2);
        this.m_tableLayoutPanelMargins.Controls.Add(this.m_numericUpDownTopMargin, 1, 0);
        this.m_tableLayoutPanelMargins.Controls.Add(this.m_numericUpDownLeftMargin, 1, 1);
        this.m_tableLayoutPanelMargins.Controls.Add(this.m_numericUpDownRightMargin, 4, 1);
        this.m_tableLayoutPanelMargins.Controls.Add(this.m_numericUpDownFooterMargin, 4, 2);
        this.m_tableLayoutPanelMargins.Controls.Add(this.m_labelHeader, 3, 0);
        this.m_tableLayoutPanelMargins.Controls.Add(this.m_numericUpDownHeaderMargin, 4, 0);
        this.m_tableLayoutPanelMargins.Controls.Add(this.m_labelBottom, 0, 2);
        this.m_tableLayoutPanelMargins.Controls.Add(this.m_numericUpDownBottomMargin, 1, 2);
        this.m_tableLayoutPanelMargins.Location = new System.Drawing.Point(11, 29);
        this.m_tableLayoutPanelMargins.Name = "tableLayoutPanelMargins";
        this.m_tableLayoutPanelMargins.RowCount = 3;
        this.m_tableLayoutPanelMargins.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.m_tableLayoutPanelMargins.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.m_tableLayoutPanelMargins.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.m_tableLayoutPanelMargins.Size = new System.Drawing.Size(241, 78);
        this.m_tableLayoutPanelMargins.TabIndex = 1;
        // 
        // m_labelTop
        // 
        this.m_labelTop.Anchor = System.Windows.Forms.AnchorStyles.Left;
        this.m_labelTop.AutoSize = true;
        this.m_labelTop.Location = new System.Drawing.Point(3, 6);
        this.m_labelTop.Name = "labelTop";
        this.m_labelTop.Size = new System.Drawing.Size(26, 13);
        this.m_labelTop.TabIndex = 0;
        this.m_labelTop.Text = "&Top";
        // 
        // m_labelLeft
        // 
        this.m_labelLeft.Anchor = System.Windows.Forms.AnchorStyles.Left;
        this.m_labelLeft.AutoSize = true;
        this.m_labelLeft.Location = new System.Drawing.Point(3, 32);
        this.m_labelLeft.Name = "labelLeft";
        this.m_labelLeft.Size = new System.Drawing.Size(25, 13);
        this.m_labelLeft.TabIndex = 4;
        this.m_labelLeft.Text = "&Left";
        // 
        // m_labelRight
        // 
        this.m_labelRight.Anchor = System.Windows.Forms.AnchorStyles.Left;
        this.m_labelRight.AutoSize = true;
        this.m_labelRight.Location = new System.Drawing.Point(130, 32);
        this.m_labelRight.Name = "labelRight";
        this.m_labelRight.Size = new System.Drawing.Size(32, 13);
        this.m_labelRight.TabIndex = 6;
        this.m_labelRight.Text = "&Right";
        // 
        // m_labelFooter
        // 
        this.m_labelFooter.Anchor = System.Windows.Forms.AnchorStyles.Left;
        this.m_labelFooter.AutoSize = true;
        this.m_labelFooter.Location = new System.Drawing.Point(130, 58);
        this.m_labelFooter.Name = "labelFooter";
        this.m_labelFooter.Size = new System.Drawing.Size(37, 13);
        this.m_labelFooter.TabIndex = 10;
        this.m_labelFooter.Text = "&Footer";
        // 
        // m_numericUpDownTopMargin
        // 
        this.m_numericUpDownTopMargin.DecimalPlaces = 2;
        this.m_numericUpDownTopMargin.Increment = new decimal(new int[] {
        25,
        0,
        0,
        131072});
        this.m_numericUpDownTopMargin.Location = new System.Drawing.Point(49, 3);
        this.m_numericUpDownTopMargin.Name = "numericUpDownTopMargin";
        this.m_numericUpDownTopMargin.Size = new System.Drawing.Size(60, 20);
        this.m_numericUpDownTopMargin.TabIndex = 1;
        // 
        // m_numericUpDownLeftMargin
        // 
        this.m_numericUpDownLeftMargin.DecimalPlaces = 2;
        this.m_numericUpDownLeftMargin.Increment = new decimal(new int[] {
        25,
        0,
        0,
        131072});
        this.m_numericUpDownLeftMargin.Location = new System.Drawing.Point(49, 29);
        this.m_numericUpDownLeftMargin.Name = "numericUpDownLeftMargin";
        this.m_numericUpDownLeftMargin.Size = new System.Drawing.Size(60, 20);
        this.m_numericUpDownLeftMargin.TabIndex = 5;
        // 
        // m_numericUpDownRightMargin
        // 
        this.m_numericUpDownRightMargin.DecimalPlaces = 2;
        this.m_numericUpDownRightMargin.Increment = new decimal(new int[] {
        25,
        0,
        0,
        131072});
        this.m_numericUpDownRightMargin.Location = new System.Drawing.Point(178, 29);
        this.m_numericUpDownRightMargin.Name = "numericUpDownRightMargin";
        this.m_numericUpDownRightMargin.Size = new System.Drawing.Size(60, 20);
        this.m_numericUpDownRightMargin.TabIndex = 7;
        // 
        // m_numericUpDownFooterMargin
        // 
        this.m_numericUpDownFooterMargin.DecimalPlaces = 2;
        this.m_numericUpDownFooterMargin.Increment = new decimal(new int[] {
        25,
        0,
        0,
        131072});
        this.m_numericUpDownFooterMargin.Location = new System.Drawing.Point(178, 55);
        this.m_numericUpDownFooterMargin.Name = "numericUpDownFooterMargin";
        this.m_numericUpDownFooterMargin.Size = new System.Drawing.Size(60, 20);
        this.m_numericUpDownFooterMargin.TabIndex = 11;
        // 
        // m_labelHeader
        // 
        this.m_labelHeader.Anchor = System.Windows.Forms.AnchorStyles.Left;
        this.m_labelHeader.AutoSize = true;
        this.m_labelHeader.Location = new System.Drawing.Point(130, 6);
        this.m_labelHeader.Name = "labelHeader";
        this.m_labelHeader.Size = new System.Drawing.Size(42, 13);
        this.m_labelHeader.TabIndex = 2;
        this.m_labelHeader.Text = "He&ader";
        // 
        // m_numericUpDownHeaderMargin
        // 
        this.m_numericUpDownHeaderMargin.DecimalPlaces = 2;
        this.m_numericUpDownHeaderMargin.Increment = new decimal(new int[] {
        25,
        0,
        0,
        131072});
        this.m_numericUpDownHeaderMargin.Location = new System.Drawing.Point(178, 3);
        this.m_numericUpDownHeaderMargin.Name = "numericUpDownHeaderMargin";
        this.m_numericUpDownHeaderMargin.Size = new System.Drawing.Size(60, 20);
        this.m_numericUpDownHeaderMargin.TabIndex = 3;
        // 
        // m_labelBottom
        // 
        this.m_labelBottom.Anchor = System.Windows.Forms.AnchorStyles.Left;
        this.m_labelBottom.AutoSize = true;
        this.m_labelBottom.Location = new System.Drawing.Point(3, 58);
        this.m_labelBottom.Name = "labelBottom";
        this.m_labelBottom.Size = new System.Drawing.Size(40, 13);
        this.m_labelBottom.TabIndex = 8;
        this.m_labelBottom.Text = "&Bottom";
        // 
        // m_numericUpDownBottomMargin
        // 
        this.m_numericUpDownBottomMargin.DecimalPlaces = 2;
        this.m_numericUpDownBottomMargin.Increment = new decimal(new int[] {
        25,
        0,
        0,
        131072});
        this.m_numericUpDownBottomMargin.Location = new System.Drawing.Point(49, 55);
        this.m_numericUpDownBottomMargin.Name = "numericUpDownBottomMargin";
        this.m_numericUpDownBottomMargin.Size = new System.Drawing.Size(60, 20);
        this.m_numericUpDownBottomMargin.TabIndex = 9;
        // 
        // m_tableLayoutPanelCenterOnPage
        // 
        this.m_tableLayoutPanelCenterOnPage.AutoSize = true;
        this.m_tableLayoutPanelCenterOnPage.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
        this.m_tableLayoutPanelCenterOnPage.ColumnCount = 3;
        this.m_tableLayoutPanelCenterOnPage.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.m_tableLayoutPanelCenterOnPage.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
        this.m_tableLayoutPanelCenterOnPage.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.m_tableLayoutPanelCenterOnPage.Controls.Add(this.m_checkBoxCenterHorizontal, 0, 0);
        this.m_tableLayoutPanelCenterOnPage.Controls.Add(this.m_checkBoxCenterVertical, 2, 0);
        this.m_tableLayoutPanelCenterOnPage.Location = new System.Drawing.Point(11, 144);
        this.m_tableLayoutPanelCenterOnPage.Name = "tableLayoutPanelCenterOnPage";
        this.m_tableLayoutPanelCenterOnPage.RowCount = 1;
        this.m_tableLayoutPanelCenterOnPage.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.m_tableLayoutPanelCenterOnPage.Size = new System.Drawing.Size(180, 23);
        this.m_tableLayoutPanelCenterOnPage.TabIndex = 3;
        // 
        // m_checkBoxCenterHorizontal
        // 
        this.m_checkBoxCenterHorizontal.AutoSize = true;
        this.m_checkBoxCenterHorizontal.Location = new System.Drawing.Point(3, 3);
        this.m_checkBoxCenterHorizontal.Name = "checkBoxCenterHorizontal";
        this.m_checkBoxCenterHorizontal.Size = new System.Drawing.Size(80, 17);
        this.m_checkBoxCenterHorizontal.TabIndex = 0;
        this.m_checkBoxCenterHorizontal.Text = "Hori&zontally";
        this.m_checkBoxCenterHorizontal.UseVisualStyleBackColor = true;
        this.m_checkBoxCenterHorizontal.CheckedChanged += new System.EventHandler(this.HandleCheckBoxCheckedChanged);
        // 
        // m_checkBoxCenterVertical
        // 
        this.m_checkBoxCenterVertical.AutoSize = true;
        this.m_checkBoxCenterVertical.Location = new System.Drawing.Point(109, 3);
        this.m_checkBoxCenterVertical.Name = "checkBoxCenterVertical";
        this.m_checkBoxCenterVertical.Size = new System.Drawing.Size(68, 17);
        this.m_checkBoxCenterVertical.TabIndex = 1;
        this.m_checkBoxCenterVertical.Text = "&Vertically";
        this.m_checkBoxCenterVertical.UseVisualStyleBackColor = true;
        this.m_checkBoxCenterVertical.CheckedChanged += new System.EventHandler(this.HandleCheckBoxCheckedChanged);
        // 
        // PanelPageSetupMargins
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.Controls.Add(this.m_tableLayoutPanelMain);
        this.Name = "PanelPageSetupMargins";
        this.Size = new System.Drawing.Size(480, 480);
        this.m_tableLayoutPanelMain.ResumeLayout(false);
        this.m_tableLayoutPanelMain.PerformLayout();
        this.m_tableLayoutPanelPrint.ResumeLayout(false);
        this.m_tableLayoutPanelPrint.PerformLayout();
        this.m_tableLayoutPanelMargins.ResumeLayout(false);
        this.m_tableLayoutPanelMargins.PerformLayout();
        ((System.ComponentModel.ISupportInitialize)(this.m_numericUpDownTopMargin)).EndInit();
        ((System.ComponentModel.ISupportInitialize)(this.m_numericUpDownLeftMargin)).EndInit();
        ((System.ComponentModel.ISupportInitialize)(this.m_numericUpDownRightMargin)).EndInit();
        ((System.ComponentModel.ISupportInitialize)(this.m_numericUpDownFooterMargin)).EndInit();
        ((System.ComponentModel.ISupportInitialize)(this.m_numericUpDownHeaderMargin)).EndInit();
        ((System.ComponentModel.ISupportInitialize)(this.m_numericUpDownBottomMargin)).EndInit();
        this.m_tableLayoutPanelCenterOnPage.ResumeLayout(false);
        this.m_tableLayoutPanelCenterOnPage.PerformLayout();
        this.ResumeLayout(false);
    }

	#endregion

	private SpreadsheetGear.IPrintable m_printableObject;
	private NumericUpDownNamed m_namedTopMargin;
	private NumericUpDownNamed m_namedLeftMargin;
	private NumericUpDownNamed m_namedHeaderMargin;
	private NumericUpDownNamed m_namedBottomMargin;
	private NumericUpDownNamed m_namedRightMargin;
	private NumericUpDownNamed m_namedFooterMargin;
	private System.Windows.Forms.TableLayoutPanel m_tableLayoutPanelMain;
	private LabelSeparatorControl m_lineLabelMargins;
	private LabelSeparatorControl m_lineLabelCenterOnPage;
	private System.Windows.Forms.TableLayoutPanel m_tableLayoutPanelPrint;
	private System.Windows.Forms.Button m_buttonPrint;
	private System.Windows.Forms.Button m_buttonPrintPreview;
	private System.Windows.Forms.TableLayoutPanel m_tableLayoutPanelMargins;
	private System.Windows.Forms.Label m_labelTop;
	private System.Windows.Forms.Label m_labelLeft;
	private System.Windows.Forms.Label m_labelRight;
	private System.Windows.Forms.Label m_labelFooter;
	private System.Windows.Forms.Label m_labelHeader;
	private System.Windows.Forms.Label m_labelBottom;
	private System.Windows.Forms.NumericUpDown m_numericUpDownTopMargin;
	private System.Windows.Forms.NumericUpDown m_numericUpDownLeftMargin;
	private System.Windows.Forms.NumericUpDown m_numericUpDownHeaderMargin;
	private System.Windows.Forms.NumericUpDown m_numericUpDownBottomMargin;
	private System.Windows.Forms.NumericUpDown m_numericUpDownRightMargin;
	private System.Windows.Forms.NumericUpDown m_numericUpDownFooterMargin;
	private System.Windows.Forms.TableLayoutPanel m_tableLayoutPanelCenterOnPage;
	private CheckBoxEx m_checkBoxCenterHorizontal;
	private CheckBoxEx m_checkBoxCenterVertical;
}

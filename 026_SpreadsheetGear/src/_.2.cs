/*
 * A page-setup panel that shows one printable object's orientation, scaling and first page number,
 * and writes each edit back to that object's page setup. 訧(IPrintable) stores the target and then
 * calls the inherited 周. 佅 copies the current settings, or fixed defaults when there is no target,
 * into the radio buttons and the validated inputs. 偌 receives the control that changed and writes
 * only the matching setting. The radio buttons reach 偌 through the inherited 訧(sender), and the
 * two buttons hand the stored printable to the inherited print routine.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
internal class 莪 : 䨢
{
    /// <summary>
    /// Null means there is nothing to edit: HasPrintable turns false, 举 disables the panel, and
    /// both 佅 and 偌 avoid touching PageSetup.
    /// </summary>
    private SpreadsheetGear.IPrintable printable;
    /// <summary>
    /// Each validator wraps one input control with a numeric range set in the constructor and
    /// converts between its text and an int.
    /// </summary>
    private 셎 zoomValidator;
    private 셎 fitToPagesWideValidator;
    private 셎 fitToPagesTallValidator;
    private 셎 firstPageNumberValidator;
    private IContainer components;
    private TableLayoutPanel tableLayoutPanelMain;
    private LabelSeparatorControl lineLabelOrientation;
    private TableLayoutPanel tableLayoutPanelOrientation;
    private 왍 radioButtonPortrait;
    private 왍 radioButtonLandscape;
    private LabelSeparatorControl separatorLabelScaling;
    private TableLayoutPanel tableLayoutPanelScaling;
    private 왍 radioButtonZoom;
    private 왍 radioButtonFitToPages;
    private Label labelWide;
    private Label labelTall;
    private LabelSeparatorControl lineLabelOptions;
    private TableLayoutPanel tableLayoutPanelOptions;
    private Label labelFirstPageNumber;
    private TextBox textBoxFirstPageNumber;
    private TableLayoutPanel tableLayoutPanelPrint;
    private Button buttonPrint;
    private Button buttonPrintPreview;
    private NumericUpDown numericUpDownFitToPagesWide;
    private NumericUpDown numericUpDownFitToPagesTall;
    private NumericUpDown numericUpDownZoom;
    public 莪() : this((絜)null)
    {
    }
    internal 莪(絜 A_0) : base(A_0)
    {
        InitializeComponent();
        this.䴷();
        // The zoom range 10–400 matches the spinner's Minimum and Maximum. The fit-to-pages counts
        // allow 0–32767, and the first page number allows 0–65535.
        zoomValidator = 訧((Control)this.numericUpDownZoom, 쀣.轊, 10d, 400d);
        fitToPagesWideValidator = 訧((Control)this.numericUpDownFitToPagesWide, 쀣.轊, 0d, 32767d);
        fitToPagesTallValidator = 訧((Control)this.numericUpDownFitToPagesTall, 쀣.轊, 0d, 32767d);
        firstPageNumberValidator = 訧((Control)textBoxFirstPageNumber, 쀣.轊, 0d, 65535d);
    }
    internal override void 举()
    {
        base.举();
        // The &= keeps the panel disabled if the base call already disabled it, and also disables
        // it when no printable is set.
        this.Enabled &= HasPrintable;
        // Charts get no scaling controls, so Zoom and Fit-to-pages stay disabled for an IChart
        // target even when the rest of the panel is enabled.
        tableLayoutPanelScaling.Enabled = this.Enabled && !((object)printable is SpreadsheetGear.Charts.IChart);
    }
    internal void 訧(SpreadsheetGear.IPrintable A_0)
    {
        printable = A_0;
        base.周();
    }
    internal override void 佅()
    {
        SpreadsheetGear.PageOrientation orientation;
        bool fitToPages;
        int zoom;
        int fitToPagesWide;
        int fitToPagesTall;
        int firstPageNumber;
        // Without a printable the controls show Portrait, Zoom 100, 1 page wide, 1 page tall and
        // first page number 1.
        if (HasPrintable)
        {
            SpreadsheetGear.IPageSetup pageSetup = PageSetup;
            orientation = pageSetup.Orientation;
            fitToPages = pageSetup.FitToPages;
            zoom = pageSetup.Zoom;
            fitToPagesWide = pageSetup.FitToPagesWide;
            fitToPagesTall = pageSetup.FitToPagesTall;
            firstPageNumber = pageSetup.FirstPageNumber;
        }
        else
        {
            orientation = SpreadsheetGear.PageOrientation.Portrait;
            fitToPages = false;
            zoom = 100;
            fitToPagesWide = (fitToPagesTall = (firstPageNumber = 1));
        }
        // An orientation other than Portrait or Landscape matches no case, so both radio buttons
        // keep their previous state.
        switch (orientation)
        {
            case SpreadsheetGear.PageOrientation.Portrait:
                radioButtonPortrait.Checked = true;
                break;
            case SpreadsheetGear.PageOrientation.Landscape:
                radioButtonLandscape.Checked = true;
                break;
        }
        if (fitToPages)
        {
            radioButtonFitToPages.Checked = true;
        }
        else
        {
            radioButtonZoom.Checked = true;
        }
        // Values go in as text through the validators rather than straight into the controls, so
        // the validators' ranges apply to what is displayed.
        zoomValidator.訧(zoom.ToString());
        fitToPagesWideValidator.訧(fitToPagesWide.ToString());
        fitToPagesTallValidator.訧(fitToPagesTall.ToString());
        firstPageNumberValidator.訧(firstPageNumber.ToString());
        ((밫)zoomValidator).訧();
        ((밫)fitToPagesWideValidator).訧();
        ((밫)fitToPagesTallValidator).訧();
        ((밫)firstPageNumberValidator).訧();
    }
    /// <summary>
    /// A_0 is the control that changed, and it is compared by reference. Only the one matching
    /// setting is written per call, and a control that matches nothing, or a missing printable,
    /// writes nothing.
    /// </summary>
    internal override void 偌(object A_0)
    {
        if (HasPrintable)
        {
            SpreadsheetGear.IPageSetup pageSetup;
            if (A_0 == (object)numericUpDownZoom)
            {
                pageSetup = PageSetup;
                pageSetup.Zoom = zoomValidator.訧();
            }
            else if (A_0 == (object)numericUpDownFitToPagesWide)
            {
                pageSetup = PageSetup;
                pageSetup.FitToPagesWide = fitToPagesWideValidator.訧();
            }
            else if (A_0 == (object)numericUpDownFitToPagesTall)
            {
                pageSetup = PageSetup;
                pageSetup.FitToPagesTall = fitToPagesTallValidator.訧();
            }
            else if (A_0 == (object)textBoxFirstPageNumber)
            {
                pageSetup = PageSetup;
                pageSetup.FirstPageNumber = firstPageNumberValidator.訧();
            }
            else if (A_0 == (object)radioButtonZoom || A_0 == (object)radioButtonFitToPages)
            {
                // The current Checked state decides the write, not which button raised the event,
                // so both events of a radio switch store the same value. If neither button is
                // checked, nothing is written.
                if (radioButtonZoom.Checked)
                {
                    pageSetup = PageSetup;
                    pageSetup.FitToPages = false;
                }
                else if (radioButtonFitToPages.Checked)
                {
                    pageSetup = PageSetup;
                    pageSetup.FitToPages = true;
                }
            }
            else if (A_0 == (object)radioButtonPortrait || A_0 == (object)radioButtonLandscape)
            {
                if (radioButtonPortrait.Checked)
                {
                    pageSetup = PageSetup;
                    pageSetup.Orientation = SpreadsheetGear.PageOrientation.Portrait;
                }
                else if (radioButtonLandscape.Checked)
                {
                    pageSetup = PageSetup;
                    pageSetup.Orientation = SpreadsheetGear.PageOrientation.Landscape;
                }
            }
        }
    }
    internal override string 䰰()
    {
        return "Select or enter page setup options";
    }
    private bool HasPrintable
    {
        get { return (object)printable != null; }
    }
    private SpreadsheetGear.IPageSetup PageSetup
    {
        // The page setup is fetched afresh on every access rather than cached. It is read only
        // after HasPrintable has been checked.
        get { return 쌸.訧(printable); }
    }
    private void radioButton_CheckedChanged(object sender, EventArgs e)
    {
        base.訧(sender);
    }
    private void buttonPrint_Click(object sender, EventArgs e)
    {
        // Print and preview differ only in the two flags passed to the inherited 訧. Both pass the
        // stored printable as it stands.
        訧(printable, false, true);
    }
    private void buttonPrintPreview_Click(object sender, EventArgs e)
    {
        訧(printable, true, false);
    }
    protected override void 䴷()
    {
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
        lineLabelOrientation = new LabelSeparatorControl();
        tableLayoutPanelOrientation = new TableLayoutPanel();
        radioButtonPortrait = new 왍();
        radioButtonLandscape = new 왍();
        separatorLabelScaling = new LabelSeparatorControl();
        tableLayoutPanelScaling = new TableLayoutPanel();
        radioButtonZoom = new 왍();
        radioButtonFitToPages = new 왍();
        labelWide = new Label();
        numericUpDownFitToPagesWide = new NumericUpDown();
        numericUpDownZoom = new NumericUpDown();
        numericUpDownFitToPagesTall = new NumericUpDown();
        labelTall = new Label();
        lineLabelOptions = new LabelSeparatorControl();
        tableLayoutPanelOptions = new TableLayoutPanel();
        labelFirstPageNumber = new Label();
        textBoxFirstPageNumber = new TextBox();
        tableLayoutPanelPrint = new TableLayoutPanel();
        buttonPrint = new Button();
        buttonPrintPreview = new Button();
        tableLayoutPanelMain.SuspendLayout();
        tableLayoutPanelOrientation.SuspendLayout();
        tableLayoutPanelScaling.SuspendLayout();
        ((ISupportInitialize)numericUpDownFitToPagesWide).BeginInit();
        ((ISupportInitialize)numericUpDownZoom).BeginInit();
        ((ISupportInitialize)numericUpDownFitToPagesTall).BeginInit();
        tableLayoutPanelOptions.SuspendLayout();
        tableLayoutPanelPrint.SuspendLayout();
        SuspendLayout();
        tableLayoutPanelMain.ColumnCount = 3;
        tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
        tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 5f));
        tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelMain.Controls.Add(lineLabelOrientation, 0, 0);
        tableLayoutPanelMain.Controls.Add(tableLayoutPanelOrientation, 0, 1);
        tableLayoutPanelMain.Controls.Add(separatorLabelScaling, 0, 3);
        tableLayoutPanelMain.Controls.Add(tableLayoutPanelScaling, 0, 4);
        tableLayoutPanelMain.Controls.Add(lineLabelOptions, 0, 6);
        tableLayoutPanelMain.Controls.Add(tableLayoutPanelOptions, 0, 7);
        tableLayoutPanelMain.Controls.Add(tableLayoutPanelPrint, 2, 0);
        tableLayoutPanelMain.Dock = DockStyle.Fill;
        tableLayoutPanelMain.Location = new Point(0, 0);
        tableLayoutPanelMain.Margin = new Padding(0);
        tableLayoutPanelMain.MinimumSize = new Size(320, 220);
        tableLayoutPanelMain.Name = "tableLayoutPanelMain";
        tableLayoutPanelMain.Padding = new Padding(8, 5, 8, 8);
        tableLayoutPanelMain.RowCount = 8;
        tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
        tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
        tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        tableLayoutPanelMain.RowStyles.Add(new RowStyle());
        tableLayoutPanelMain.Size = new Size(480, 480);
        tableLayoutPanelMain.TabIndex = 0;
        lineLabelOrientation.Dock = DockStyle.Top;
        lineLabelOrientation.Location = new Point(11, 8);
        lineLabelOrientation.Name = "lineLabelOrientation";
        lineLabelOrientation.Size = new Size(361, 13);
        lineLabelOrientation.TabIndex = 0;
        lineLabelOrientation.TabStop = false;
        lineLabelOrientation.Text = "Orientation";
        tableLayoutPanelOrientation.AutoSize = true;
        tableLayoutPanelOrientation.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        tableLayoutPanelOrientation.ColumnCount = 3;
        tableLayoutPanelOrientation.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelOrientation.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 25f));
        tableLayoutPanelOrientation.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelOrientation.Controls.Add(radioButtonPortrait, 0, 0);
        tableLayoutPanelOrientation.Controls.Add(radioButtonLandscape, 2, 0);
        tableLayoutPanelOrientation.Location = new Point(11, 27);
        tableLayoutPanelOrientation.Name = "tableLayoutPanelOrientation";
        tableLayoutPanelOrientation.RowCount = 1;
        tableLayoutPanelOrientation.RowStyles.Add(new RowStyle());
        tableLayoutPanelOrientation.Size = new Size(173, 23);
        tableLayoutPanelOrientation.TabIndex = 1;
        radioButtonPortrait.AutoSize = true;
        radioButtonPortrait.Location = new Point(3, 3);
        radioButtonPortrait.Name = "radioButtonPortrait";
        radioButtonPortrait.Size = new Size(58, 17);
        radioButtonPortrait.TabIndex = 0;
        radioButtonPortrait.TabStop = true;
        radioButtonPortrait.Text = "Por&trait";
        radioButtonPortrait.UseVisualStyleBackColor = true;
        radioButtonPortrait.CheckedChanged += new EventHandler(radioButton_CheckedChanged);
        radioButtonLandscape.AutoSize = true;
        radioButtonLandscape.Location = new Point(92, 3);
        radioButtonLandscape.Name = "radioButtonLandscape";
        radioButtonLandscape.Size = new Size(78, 17);
        radioButtonLandscape.TabIndex = 1;
        radioButtonLandscape.TabStop = true;
        radioButtonLandscape.Text = "&Landscape";
        radioButtonLandscape.UseVisualStyleBackColor = true;
        radioButtonLandscape.CheckedChanged += new EventHandler(radioButton_CheckedChanged);
        separatorLabelScaling.Dock = DockStyle.Top;
        separatorLabelScaling.Location = new Point(11, 66);
        separatorLabelScaling.Name = "lineLabelScaling";
        separatorLabelScaling.Size = new Size(361, 13);
        separatorLabelScaling.TabIndex = 2;
        separatorLabelScaling.TabStop = false;
        separatorLabelScaling.Text = "Scaling";
        tableLayoutPanelScaling.AutoSize = true;
        tableLayoutPanelScaling.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        tableLayoutPanelScaling.ColumnCount = 3;
        tableLayoutPanelScaling.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelScaling.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelScaling.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelScaling.Controls.Add(radioButtonZoom, 0, 0);
        tableLayoutPanelScaling.Controls.Add(radioButtonFitToPages, 0, 2);
        tableLayoutPanelScaling.Controls.Add(labelWide, 2, 2);
        tableLayoutPanelScaling.Controls.Add(numericUpDownFitToPagesWide, 1, 2);
        tableLayoutPanelScaling.Controls.Add(numericUpDownZoom, 1, 0);
        tableLayoutPanelScaling.Controls.Add(numericUpDownFitToPagesTall, 1, 3);
        tableLayoutPanelScaling.Controls.Add(labelTall, 2, 3);
        tableLayoutPanelScaling.Location = new Point(11, 85);
        tableLayoutPanelScaling.Name = "tableLayoutPanelScaling";
        tableLayoutPanelScaling.RowCount = 4;
        tableLayoutPanelScaling.RowStyles.Add(new RowStyle());
        tableLayoutPanelScaling.RowStyles.Add(new RowStyle(SizeType.Absolute, 5f));
        tableLayoutPanelScaling.RowStyles.Add(new RowStyle());
        tableLayoutPanelScaling.RowStyles.Add(new RowStyle());
        tableLayoutPanelScaling.Size = new Size(190, 83);
        tableLayoutPanelScaling.TabIndex = 3;
        radioButtonZoom.AutoSize = true;
        radioButtonZoom.Location = new Point(3, 3);
        radioButtonZoom.Name = "radioButtonZoom";
        radioButtonZoom.Size = new Size(55, 17);
        radioButtonZoom.TabIndex = 0;
        radioButtonZoom.TabStop = true;
        radioButtonZoom.Text = "&Zoom:";
        radioButtonZoom.UseVisualStyleBackColor = true;
        radioButtonZoom.CheckedChanged += new EventHandler(radioButton_CheckedChanged);
        radioButtonFitToPages.AutoSize = true;
        radioButtonFitToPages.Location = new Point(3, 34);
        radioButtonFitToPages.Name = "radioButtonFitToPages";
        radioButtonFitToPages.Size = new Size(83, 17);
        radioButtonFitToPages.TabIndex = 2;
        radioButtonFitToPages.TabStop = true;
        radioButtonFitToPages.Text = "&Fit to pages:";
        radioButtonFitToPages.UseVisualStyleBackColor = true;
        radioButtonFitToPages.CheckedChanged += new EventHandler(radioButton_CheckedChanged);
        labelWide.Anchor = AnchorStyles.Left;
        labelWide.AutoSize = true;
        labelWide.Location = new Point(158, 37);
        labelWide.Name = "labelWide";
        labelWide.Size = new Size(29, 13);
        labelWide.TabIndex = 4;
        labelWide.Text = "wide";
        numericUpDownFitToPagesWide.Location = new Point(92, 34);
        numericUpDownFitToPagesWide.Maximum = new decimal(new int[]
        {
            32767,
            0,
            0,
            0
        });
        numericUpDownFitToPagesWide.Name = "numericUpDownFitToPagesWide";
        numericUpDownFitToPagesWide.Size = new Size(60, 20);
        numericUpDownFitToPagesWide.TabIndex = 3;
        numericUpDownFitToPagesWide.Value = new decimal(new int[]
        {
            1,
            0,
            0,
            0
        });
        numericUpDownZoom.Increment = new decimal(new int[]
        {
            5,
            0,
            0,
            0
        });
        numericUpDownZoom.Location = new Point(92, 3);
        numericUpDownZoom.Maximum = new decimal(new int[]
        {
            400,
            0,
            0,
            0
        });
        numericUpDownZoom.Minimum = new decimal(new int[]
        {
            10,
            0,
            0,
            0
        });
        numericUpDownZoom.Name = "numericUpDownZoom";
        numericUpDownZoom.Size = new Size(60, 20);
        numericUpDownZoom.TabIndex = 1;
        numericUpDownZoom.Value = new decimal(new int[]
        {
            10,
            0,
            0,
            0
        });
        numericUpDownFitToPagesTall.Location = new Point(92, 60);
        numericUpDownFitToPagesTall.Maximum = new decimal(new int[]
        {
            32767,
            0,
            0,
            0
        });
        numericUpDownFitToPagesTall.Name = "numericUpDownFitToPagesTall";
        numericUpDownFitToPagesTall.Size = new Size(60, 20);
        numericUpDownFitToPagesTall.TabIndex = 5;
        numericUpDownFitToPagesTall.Value = new decimal(new int[]
        {
            1,
            0,
            0,
            0
        });
        labelTall.Anchor = AnchorStyles.Left;
        labelTall.AutoSize = true;
        labelTall.Location = new Point(158, 63);
        labelTall.Name = "labelTall";
        labelTall.Size = new Size(20, 13);
        labelTall.TabIndex = 6;
        labelTall.Text = "tall";
        lineLabelOptions.Dock = DockStyle.Top;
        lineLabelOptions.Location = new Point(11, 184);
        lineLabelOptions.Name = "lineLabelOptions";
        lineLabelOptions.Size = new Size(361, 13);
        lineLabelOptions.TabIndex = 4;
        lineLabelOptions.TabStop = false;
        lineLabelOptions.Text = "Options";
        tableLayoutPanelOptions.AutoSize = true;
        tableLayoutPanelOptions.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        tableLayoutPanelOptions.ColumnCount = 3;
        tableLayoutPanelOptions.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelOptions.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelOptions.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20f));
        tableLayoutPanelOptions.Controls.Add(labelFirstPageNumber, 0, 0);
        tableLayoutPanelOptions.Controls.Add(textBoxFirstPageNumber, 1, 0);
        tableLayoutPanelOptions.Location = new Point(11, 203);
        tableLayoutPanelOptions.Name = "tableLayoutPanelOptions";
        tableLayoutPanelOptions.RowCount = 1;
        tableLayoutPanelOptions.RowStyles.Add(new RowStyle());
        tableLayoutPanelOptions.Size = new Size(186, 26);
        tableLayoutPanelOptions.TabIndex = 5;
        labelFirstPageNumber.Anchor = AnchorStyles.Left;
        labelFirstPageNumber.AutoSize = true;
        labelFirstPageNumber.Location = new Point(3, 6);
        labelFirstPageNumber.Name = "labelFirstPageNumber";
        labelFirstPageNumber.Size = new Size(94, 13);
        labelFirstPageNumber.TabIndex = 0;
        labelFirstPageNumber.Text = "Fi&rst page number:";
        textBoxFirstPageNumber.Anchor = AnchorStyles.Left;
        textBoxFirstPageNumber.Location = new Point(103, 3);
        textBoxFirstPageNumber.Name = "textBoxFirstPageNumber";
        textBoxFirstPageNumber.Size = new Size(60, 20);
        textBoxFirstPageNumber.TabIndex = 1;
        tableLayoutPanelPrint.Anchor = AnchorStyles.Top | AnchorStyles.Right;
        tableLayoutPanelPrint.AutoSize = true;
        tableLayoutPanelPrint.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        tableLayoutPanelPrint.ColumnCount = 1;
        tableLayoutPanelPrint.ColumnStyles.Add(new ColumnStyle());
        tableLayoutPanelPrint.Controls.Add(buttonPrint, 0, 0);
        tableLayoutPanelPrint.Controls.Add(buttonPrintPreview, 0, 2);
        tableLayoutPanelPrint.Location = new Point(383, 8);
        tableLayoutPanelPrint.Name = "tableLayoutPanelPrint";
        tableLayoutPanelPrint.RowCount = 3;
        tableLayoutPanelMain.SetRowSpan(tableLayoutPanelPrint, 8);
        tableLayoutPanelPrint.RowStyles.Add(new RowStyle());
        tableLayoutPanelPrint.RowStyles.Add(new RowStyle(SizeType.Absolute, 5f));
        tableLayoutPanelPrint.RowStyles.Add(new RowStyle());
        tableLayoutPanelPrint.Size = new Size(86, 63);
        tableLayoutPanelPrint.TabIndex = 6;
        buttonPrint.AutoSize = true;
        buttonPrint.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        buttonPrint.Location = new Point(3, 3);
        buttonPrint.MinimumSize = new Size(80, 0);
        buttonPrint.Name = "buttonPrint";
        buttonPrint.Size = new Size(80, 23);
        buttonPrint.TabIndex = 0;
        buttonPrint.Text = "&Print...";
        buttonPrint.UseVisualStyleBackColor = true;
        buttonPrint.Click += new EventHandler(buttonPrint_Click);
        buttonPrintPreview.AutoSize = true;
        buttonPrintPreview.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        buttonPrintPreview.Location = new Point(3, 37);
        buttonPrintPreview.MinimumSize = new Size(80, 0);
        buttonPrintPreview.Name = "buttonPrintPreview";
        buttonPrintPreview.Size = new Size(80, 23);
        buttonPrintPreview.TabIndex = 1;
        buttonPrintPreview.Text = "Print Previe&w";
        buttonPrintPreview.UseVisualStyleBackColor = true;
        buttonPrintPreview.Click += new EventHandler(buttonPrintPreview_Click);
        AutoScaleDimensions = new SizeF(6f, 13f);
        AutoScaleMode = AutoScaleMode.Font;
        Controls.Add(tableLayoutPanelMain);
        Name = "PanelPageSetupPage";
        Size = new Size(480, 480);
        tableLayoutPanelMain.ResumeLayout(false);
        tableLayoutPanelMain.PerformLayout();
        tableLayoutPanelOrientation.ResumeLayout(false);
        tableLayoutPanelOrientation.PerformLayout();
        tableLayoutPanelScaling.ResumeLayout(false);
        tableLayoutPanelScaling.PerformLayout();
        ((ISupportInitialize)numericUpDownFitToPagesWide).EndInit();
        ((ISupportInitialize)numericUpDownZoom).EndInit();
        ((ISupportInitialize)numericUpDownFitToPagesTall).EndInit();
        tableLayoutPanelOptions.ResumeLayout(false);
        tableLayoutPanelOptions.PerformLayout();
        tableLayoutPanelPrint.ResumeLayout(false);
        tableLayoutPanelPrint.PerformLayout();
        ResumeLayout(false);
    }
}

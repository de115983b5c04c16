using System.Windows.Forms;

// Super class has a base.Dispose(bool).
#pragma warning disable CA1816
// Class member type not camel-cased.
#pragma warning disable CA1709

internal partial class ShapeExplorerControlSummaryPage
{
	private global::System.ComponentModel.IContainer components;
	private global::System.Windows.Forms.TableLayoutPanel tableLayoutPanelMain;
	private LabelSeparatorControl lineLabelPlacement;

	private TableLayoutPanel tableLayoutPanelPlacement;
	private RadioButtonControl radioButtonMove;
	private RadioButtonControl radioButtonMoveAndSize;
	private RadioButtonControl radioButtonFreeFloating;
	private LabelSeparatorControl lineLabelOptions;
	private TableLayoutPanel tableLayoutPanelOptions;
	private CheckBoxControl checkBoxPrintObject;
	private LabelSeparatorControl lineLabelSize;
	private global::System.Windows.Forms.TableLayoutPanel tableLayoutPanelSize;
	private global::System.Windows.Forms.Label labelWidth;
	private global::System.Windows.Forms.Label labelHeight;
	private global::System.Windows.Forms.NumericUpDown numericUpDownWidth;
	private global::System.Windows.Forms.NumericUpDown numericUpDownHeight;
	private LabelSeparatorControl lineLabelCrop;
	private TableLayoutPanel tableLayoutPanelCrop;
	private global::System.Windows.Forms.NumericUpDown numericUpDownCropLeft;
	private global::System.Windows.Forms.Label labelCropLeft;
	private global::System.Windows.Forms.NumericUpDown numericUpDownCropTop;
	private global::System.Windows.Forms.Label labelCropTop;
	private global::System.Windows.Forms.NumericUpDown numericUpDownCropRight;
	private global::System.Windows.Forms.NumericUpDown numericUpDownCropBottom;
	private global::System.Windows.Forms.Label labelCropRight;
	private global::System.Windows.Forms.Label labelCropBottom;
	private Button buttonResetAll;

	protected override void Dispose(bool disposing)
	{
		if (disposing && this.components != null)
		{
			this.components.Dispose();
		}
		base.Dispose(disposing);
	}

	/// <summary>
	/// Initialize components for design view.
	/// </summary>
	private void InitializeComponents()
	{
		this.tableLayoutPanelMain = new TableLayoutPanel();
		this.tableLayoutPanelCrop = new TableLayoutPanel();
		this.numericUpDownCropLeft = new NumericUpDown();
		this.labelCropLeft = new Label();
		this.numericUpDownCropTop = new NumericUpDown();
		this.labelCropTop = new Label();
		this.numericUpDownCropRight = new NumericUpDown();
		this.numericUpDownCropBottom = new NumericUpDown();
		this.labelCropRight = new Label();
		this.labelCropBottom = new Label();
		this.buttonResetAll = new Button();
		this.lineLabelCrop = new LabelSeparatorControl();
		this.lineLabelPlacement = new LabelSeparatorControl();
		this.tableLayoutPanelPlacement = new TableLayoutPanel();
		this.radioButtonMove = new RadioButtonControl();
		this.radioButtonMoveAndSize = new RadioButtonControl();
		this.radioButtonFreeFloating = new RadioButtonControl();
		this.lineLabelOptions = new LabelSeparatorControl();
		this.tableLayoutPanelOptions = new TableLayoutPanel();
		this.checkBoxPrintObject = new CheckBoxControl();
		this.lineLabelSize = new LabelSeparatorControl();
		this.tableLayoutPanelSize = new TableLayoutPanel();
		this.numericUpDownWidth = new System.Windows.Forms.NumericUpDown();
		this.labelWidth = new System.Windows.Forms.Label();
		this.numericUpDownHeight = new System.Windows.Forms.NumericUpDown();
		this.labelHeight = new System.Windows.Forms.Label();
		this.tableLayoutPanelMain.SuspendLayout();
		this.tableLayoutPanelCrop.SuspendLayout();
		((System.ComponentModel.ISupportInitialize)(this.numericUpDownCropLeft)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.numericUpDownCropTop)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.numericUpDownCropRight)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.numericUpDownCropBottom)).BeginInit();
		this.tableLayoutPanelPlacement.SuspendLayout();
		this.tableLayoutPanelOptions.SuspendLayout();
		this.tableLayoutPanelSize.SuspendLayout();
		((System.ComponentModel.ISupportInitialize)(this.numericUpDownWidth)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.numericUpDownHeight)).BeginInit();
		this.SuspendLayout();
		// 
		// tableLayoutPanelMain
		// 
		this.tableLayoutPanelMain.ColumnCount = 1;
		this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));

		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelCrop, 0, 7);
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelCrop, 0, 6);
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelPlacement, 0, 0);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelPlacement, 0, 1);
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelOptions, 0, 9);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelOptions, 0, 10);
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelSize, 0, 3);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelSize, 0, 4);
		
		//
		// tableLayoutPanelMain
		// 
		this.tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Fill;
		this.tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
		this.tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0, 0, 0, 0);
		this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		this.tableLayoutPanelMain.Padding = new System.Windows.Forms.Padding(8, 5, 8, 8);
		this.tableLayoutPanelMain.RowCount = 11;
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 5F));
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 5F));
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 5F));
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.Size = new System.Drawing.Size(480, 480);
		this.tableLayoutPanelMain.TabIndex = 0;
		// 
		// tableLayoutPanelCrop
		// 
		this.tableLayoutPanelCrop.AutoSize = true;
		this.tableLayoutPanelCrop.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelCrop.ColumnCount = 7;
		this.tableLayoutPanelCrop.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelCrop.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelCrop.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 15F));
		this.tableLayoutPanelCrop.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelCrop.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelCrop.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 15F));
		this.tableLayoutPanelCrop.ColumnStyles.Add(new ColumnStyle());

		this.tableLayoutPanelCrop.Controls.Add(this.numericUpDownCropLeft, 0, 0);
		this.tableLayoutPanelCrop.Controls.Add(this.labelCropLeft, 0, 0);
		this.tableLayoutPanelCrop.Controls.Add(this.numericUpDownCropTop, 4, 0);
		this.tableLayoutPanelCrop.Controls.Add(this.labelCropTop, 3, 0);
		this.tableLayoutPanelCrop.Controls.Add(this.numericUpDownCropRight, 1, 1);
		this.tableLayoutPanelCrop.Controls.Add(this.numericUpDownCropBottom, 4, 1);
		this.tableLayoutPanelCrop.Controls.Add(this.labelCropRight, 0, 1);
		this.tableLayoutPanelCrop.Controls.Add(this.labelCropBottom, 3, 1);
		this.tableLayoutPanelCrop.Controls.Add(this.buttonResetAll, 6, 0);

		this.tableLayoutPanelCrop.Location = new System.Drawing.Point(11, 188);
		this.tableLayoutPanelCrop.Name = "tableLayoutPanelCrop";
		this.tableLayoutPanelCrop.RowCount = 2;
		this.tableLayoutPanelCrop.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelCrop.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelCrop.Size = new System.Drawing.Size(327, 55);
		this.tableLayoutPanelCrop.TabIndex = 7;
		// 
		// numericUpDownCropLeft
		// 
		this.numericUpDownCropLeft.DecimalPlaces = 2;
		this.numericUpDownCropLeft.Increment = new decimal(new int[] {10, 0, 0, 131072});
		this.numericUpDownCropLeft.Location = new System.Drawing.Point(41, 3);
		this.numericUpDownCropLeft.Maximum = new decimal(new int[] {2348, 0, 0, 0});
		this.numericUpDownCropLeft.Minimum = new decimal(new int[] {2348, 0, 0, -2147483648});
		this.numericUpDownCropLeft.Name = "numericUpDownCropLeft";
		this.numericUpDownCropLeft.Size = new System.Drawing.Size(60, 20);
		this.numericUpDownCropLeft.TabIndex = 1;
		// 
		// labelCropLeft
		// 
		this.labelCropLeft.Anchor = AnchorStyles.Left;
		this.labelCropLeft.AutoSize = true;
		this.labelCropLeft.Location = new System.Drawing.Point(3, 8);
		this.labelCropLeft.Name = "labelCropLeft";
		this.labelCropLeft.Size = new System.Drawing.Size(25, 13);
		this.labelCropLeft.TabIndex = 0;
		this.labelCropLeft.Text = "&Left";
		// 
		// numericUpDownCropTop
		// 
		this.numericUpDownCropTop.DecimalPlaces = 2;
		this.numericUpDownCropTop.Increment = new decimal(new int[] {10, 0, 0, 131072});
		this.numericUpDownCropTop.Location = new System.Drawing.Point(168, 3);
		this.numericUpDownCropTop.Maximum = new decimal(new int[] {2348, 0, 0, 0});
		this.numericUpDownCropTop.Minimum = new decimal(new int[] {2348, 0, 0, -2147483648});
		this.numericUpDownCropTop.Name = "numericUpDownCropTop";
		this.numericUpDownCropTop.Size = new System.Drawing.Size(60, 20);
		this.numericUpDownCropTop.TabIndex = 3;
		// 
		// labelCropTop
		// 
		this.labelCropTop.Anchor = AnchorStyles.Left;
		this.labelCropTop.AutoSize = true;
		this.labelCropTop.Location = new System.Drawing.Point(122, 8);
		this.labelCropTop.Name = "labelCropTop";
		this.labelCropTop.Size = new System.Drawing.Size(26, 13);
		this.labelCropTop.TabIndex = 2;
		this.labelCropTop.Text = "&Top";
		// 
		// numericUpDownCropRight
		// 
		this.numericUpDownCropRight.DecimalPlaces = 2;
		this.numericUpDownCropRight.Increment = new decimal(new int[] {10, 0, 0, 131072});
		this.numericUpDownCropRight.Location = new System.Drawing.Point(41, 32);
		this.numericUpDownCropRight.Maximum = new decimal(new int[] {2348, 0, 0, 0});
		this.numericUpDownCropRight.Minimum = new decimal(new int[] {2348, 0, 0, -2147483648});
		this.numericUpDownCropRight.Name = "numericUpDownCropRight";
		this.numericUpDownCropRight.Size = new System.Drawing.Size(60, 20);
		this.numericUpDownCropRight.TabIndex = 5;
		// 
		// numericUpDownCropBottom
		// 
		this.numericUpDownCropBottom.DecimalPlaces = 2;
		this.numericUpDownCropBottom.Increment = new decimal(new int[] {10, 0, 0, 131072});
		this.numericUpDownCropBottom.Location = new System.Drawing.Point(168, 32);
		this.numericUpDownCropBottom.Maximum = new decimal(new int[] {2348, 0, 0, 0});
		this.numericUpDownCropBottom.Minimum = new decimal(new int[] {2348, 0, 0, -2147483648});
		this.numericUpDownCropBottom.Name = "numericUpDownCropBottom";
		this.numericUpDownCropBottom.Size = new System.Drawing.Size(60, 20);
		this.numericUpDownCropBottom.TabIndex = 6;
		// 
		// labelCropRight
		// 
		this.labelCropRight.AutoSize = true;
		this.labelCropRight.Location = new System.Drawing.Point(3, 33);
		this.labelCropRight.Margin = new System.Windows.Forms.Padding(3, 4, 3, 0);
		this.labelCropRight.Name = "labelCropRight";
		this.labelCropRight.Size = new System.Drawing.Size(32, 13);
		this.labelCropRight.TabIndex = 4;
		this.labelCropRight.Text = "&Right";
		// 
		// labelCropBottom
		// 
		this.labelCropBottom.AutoSize = true;
		this.labelCropBottom.Location = new System.Drawing.Point(122, 33);
		this.labelCropBottom.Margin = new System.Windows.Forms.Padding(3, 4, 3, 0);
		this.labelCropBottom.Name = "labelCropBottom";
		this.labelCropBottom.Size = new System.Drawing.Size(40, 13);
		this.labelCropBottom.TabIndex = 7;
		this.labelCropBottom.Text = "&Bottom";
		this.labelCropBottom.TextAlign = System.Drawing.ContentAlignment.BottomRight;
		// 
		// buttonResetAll
		//
		this.buttonResetAll.AutoSize = true;
		this.buttonResetAll.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.buttonResetAll.Location = new System.Drawing.Point(249, 3);
		this.buttonResetAll.MinimumSize = new System.Drawing.Size(75, 0);
		this.buttonResetAll.Name = "buttonResetAll";
		this.buttonResetAll.Size = new System.Drawing.Size(75, 23);
		this.buttonResetAll.TabIndex = 8;
		this.buttonResetAll.Text = "Reset all";
		this.buttonResetAll.UseVisualStyleBackColor = true;
		this.buttonResetAll.Click += this.buttonReset_Click;
		// 
		// lineLabelCrop
		// 
		this.lineLabelCrop.Dock = System.Windows.Forms.DockStyle.Top;
		this.lineLabelCrop.Location = new System.Drawing.Point(11, 167);
		this.lineLabelCrop.Name = "lineLabelCrop";
		this.lineLabelCrop.Size = new System.Drawing.Size(458, 15);
		this.lineLabelCrop.TabIndex = 6;
		this.lineLabelCrop.TabStop = false;
		this.lineLabelCrop.Text = "Picture crop from";
		// 
		// lineLabelPlacement
		// 
		this.lineLabelPlacement.Dock = System.Windows.Forms.DockStyle.Top;
		this.lineLabelPlacement.Location = new System.Drawing.Point(11, 8);
		this.lineLabelPlacement.Name = "lineLabelPlacement";
		this.lineLabelPlacement.Size = new System.Drawing.Size(458, 15);
		this.lineLabelPlacement.TabIndex = 0;
		this.lineLabelPlacement.TabStop = false;
		this.lineLabelPlacement.Text = "Placement";
		// 
		// tableLayoutPanelPlacement
		// 
		this.tableLayoutPanelPlacement.AutoSize = true;
		this.tableLayoutPanelPlacement.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelPlacement.ColumnCount = 1;
		this.tableLayoutPanelPlacement.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelPlacement.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20F));
		this.tableLayoutPanelPlacement.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20F));
		this.tableLayoutPanelPlacement.Controls.Add(this.radioButtonMove, 0, 0);
		this.tableLayoutPanelPlacement.Controls.Add(this.radioButtonMoveAndSize, 0, 1);
		this.tableLayoutPanelPlacement.Controls.Add(this.radioButtonFreeFloating, 0, 2);
		this.tableLayoutPanelPlacement.Location = new System.Drawing.Point(11, 29);
		this.tableLayoutPanelPlacement.Name = "tableLayoutPanelPlacement";
		this.tableLayoutPanelPlacement.RowCount = 3;
		this.tableLayoutPanelPlacement.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelPlacement.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelPlacement.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelPlacement.Size = new System.Drawing.Size(171, 69);
		this.tableLayoutPanelPlacement.TabIndex = 1;
		// 
		// radioButtonMove
		// 
		this.radioButtonMove.AutoSize = true;
		this.radioButtonMove.Location = new System.Drawing.Point(3, 3);
		this.radioButtonMove.Name = "radioButtonMove";
		this.radioButtonMove.Size = new System.Drawing.Size(98, 17);
		this.radioButtonMove.TabIndex = 0;
		this.radioButtonMove.TabStop = true;
		this.radioButtonMove.Text = "&Move with cells";
		this.radioButtonMove.UseVisualStyleBackColor = true;
		// 
		// radioButtonMoveAndSize
		// 
		this.radioButtonMoveAndSize.AutoSize = true;
		this.radioButtonMoveAndSize.Location = new System.Drawing.Point(3, 26);
		this.radioButtonMoveAndSize.Name = "radioButtonMoveAndSize";
		this.radioButtonMoveAndSize.Size = new System.Drawing.Size(140, 17);
		this.radioButtonMoveAndSize.TabIndex = 1;
		this.radioButtonMoveAndSize.TabStop = true;
		this.radioButtonMoveAndSize.Text = "Move and &size with cells";
		this.radioButtonMoveAndSize.UseVisualStyleBackColor = true;
		// 
		// radioButtonFreeFloating
		// 
		this.radioButtonFreeFloating.AutoSize = true;
		this.radioButtonFreeFloating.Location = new System.Drawing.Point(3, 49);
		this.radioButtonFreeFloating.Name = "radioButtonFreeFloating";
		this.radioButtonFreeFloating.Size = new System.Drawing.Size(165, 17);
		this.radioButtonFreeFloating.TabIndex = 2;
		this.radioButtonFreeFloating.TabStop = true;
		this.radioButtonFreeFloating.Text = "&Do not move or size with cells";
		this.radioButtonFreeFloating.UseVisualStyleBackColor = true;
		// 
		// lineLabelOptions
		// 
		this.lineLabelOptions.Dock = System.Windows.Forms.DockStyle.Top;
		this.lineLabelOptions.Location = new System.Drawing.Point(11, 254);
		this.lineLabelOptions.Name = "lineLabelOptions";
		this.lineLabelOptions.Size = new System.Drawing.Size(458, 15);
		this.lineLabelOptions.TabIndex = 4;
		this.lineLabelOptions.TabStop = false;
		this.lineLabelOptions.Text = "Options";
		// 
		// tableLayoutPanelOptions
		//
		this.tableLayoutPanelOptions.AutoSize = true;
		this.tableLayoutPanelOptions.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelOptions.ColumnCount = 1;
		this.tableLayoutPanelOptions.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelOptions.Controls.Add(this.checkBoxPrintObject, 0, 0);
		this.tableLayoutPanelOptions.Location = new System.Drawing.Point(11, 275);
		this.tableLayoutPanelOptions.Name = "tableLayoutPanelOptions";
		this.tableLayoutPanelOptions.RowCount = 1;
		this.tableLayoutPanelOptions.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelOptions.Size = new System.Drawing.Size(85, 23);
		this.tableLayoutPanelOptions.TabIndex = 5;
		// 
		// checkBoxPrintObject
		// 
		this.checkBoxPrintObject.AutoSize = true;
		this.checkBoxPrintObject.Location = new System.Drawing.Point(3, 3);
		this.checkBoxPrintObject.Name = "checkBoxPrintObject";
		this.checkBoxPrintObject.Size = new System.Drawing.Size(79, 17);
		this.checkBoxPrintObject.TabIndex = 0;
		this.checkBoxPrintObject.Text = "&Print object";
		this.checkBoxPrintObject.UseVisualStyleBackColor = true;
		// 
		// lineLabelSize
		// 
		this.lineLabelSize.Dock = System.Windows.Forms.DockStyle.Top;
		this.lineLabelSize.Location = new System.Drawing.Point(11, 109);
		this.lineLabelSize.Name = "lineLabelSize";
		this.lineLabelSize.Size = new System.Drawing.Size(458, 15);
		this.lineLabelSize.TabIndex = 2;
		this.lineLabelSize.TabStop = false;
		this.lineLabelSize.Text = "Size";
		// 
		// tableLayoutPanelSize
		// 
		this.tableLayoutPanelSize.AutoSize = true;
		this.tableLayoutPanelSize.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelSize.ColumnCount = 5;
		this.tableLayoutPanelSize.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelSize.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelSize.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 15F));
		this.tableLayoutPanelSize.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelSize.ColumnStyles.Add(new ColumnStyle());

		this.tableLayoutPanelSize.Controls.Add(this.numericUpDownWidth, 0, 0);
		this.tableLayoutPanelSize.Controls.Add(this.labelWidth, 0, 0);
		this.tableLayoutPanelSize.Controls.Add(this.numericUpDownHeight, 4, 0);
		this.tableLayoutPanelSize.Controls.Add(this.labelHeight, 3, 0);
		this.tableLayoutPanelSize.Location = new System.Drawing.Point(11, 130);
		this.tableLayoutPanelSize.Name = "tableLayoutPanelSize";
		this.tableLayoutPanelSize.RowCount = 1;
		this.tableLayoutPanelSize.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelSize.Size = new System.Drawing.Size(232, 26);
		this.tableLayoutPanelSize.TabIndex = 3;
		// 
		// numericUpDownWidth
		// 
		this.numericUpDownWidth.DecimalPlaces = 2;
		this.numericUpDownWidth.Increment = new decimal(new int[] {10, 0, 0, 131072});
		this.numericUpDownWidth.Location = new System.Drawing.Point(44, 3);
		this.numericUpDownWidth.Maximum = new decimal(new int[] {2348, 0, 0, 0});
		this.numericUpDownWidth.Name = "numericUpDownWidth";
		this.numericUpDownWidth.Size = new System.Drawing.Size(60, 20);
		this.numericUpDownWidth.TabIndex = 1;
		// 
		// labelWidth
		// 
		this.labelWidth.Anchor = AnchorStyles.Left;
		this.labelWidth.AutoSize = true;
		this.labelWidth.Location = new System.Drawing.Point(3, 6);
		this.labelWidth.Name = "labelWidth";
		this.labelWidth.Size = new System.Drawing.Size(35, 13);
		this.labelWidth.TabIndex = 0;
		this.labelWidth.Text = "&Width";
		// 
		// numericUpDownHeight
		// 
		this.numericUpDownHeight.DecimalPlaces = 2;
		this.numericUpDownHeight.Increment = new decimal(new int[] {1, 0, 0, 65536});
		this.numericUpDownHeight.Location = new System.Drawing.Point(169, 3);
		this.numericUpDownHeight.Maximum = new decimal(new int[] {2348, 0, 0, 0});
		this.numericUpDownHeight.Name = "numericUpDownHeight";
		this.numericUpDownHeight.Size = new System.Drawing.Size(60, 20);
		this.numericUpDownHeight.TabIndex = 3;
		// 
		// labelHeight
		// 
		this.labelHeight.Anchor = AnchorStyles.Left;
		this.labelHeight.AutoSize = true;
		this.labelHeight.Location = new System.Drawing.Point(125, 6);
		this.labelHeight.Name = "labelHeight";
		this.labelHeight.Size = new System.Drawing.Size(38, 13);
		this.labelHeight.TabIndex = 2;
		this.labelHeight.Text = "&Height";
		// 
		// ShapeExplorerControlSummaryPage
		// 
		this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.Controls.Add(this.tableLayoutPanelMain);
		this.Name = "PanelShapeRange";
		this.Size = new System.Drawing.Size(480, 480);
		this.tableLayoutPanelMain.ResumeLayout(false);
		this.tableLayoutPanelMain.PerformLayout();
		this.tableLayoutPanelCrop.ResumeLayout(false);
		this.tableLayoutPanelCrop.PerformLayout();
		((System.ComponentModel.ISupportInitialize)(this.numericUpDownCropLeft)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.numericUpDownCropTop)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.numericUpDownCropRight)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.numericUpDownCropBottom)).EndInit();
		this.tableLayoutPanelPlacement.ResumeLayout(false);
		this.tableLayoutPanelPlacement.PerformLayout();
		this.tableLayoutPanelOptions.ResumeLayout(false);
		this.tableLayoutPanelOptions.PerformLayout();
		this.tableLayoutPanelSize.ResumeLayout(false);
		this.tableLayoutPanelSize.PerformLayout();
		((System.ComponentModel.ISupportInitialize)(this.numericUpDownWidth)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.numericUpDownHeight)).EndInit();
		this.ResumeLayout(false);
	}
}

#pragma warning restore CA1816
#pragma warning restore CA1709

using System.Windows.Forms;
using System.ComponentModel;

// Super class has a base.Dispose(bool).
#pragma warning disable CA1816
// Class member type not camel-cased.
#pragma warning disable CA1709

internal partial class ShapeExplorerControlSummaryPageAutoShape
{
	private IContainer components;
	private TableLayoutPanel tableLayoutPanelMain;
	private Label labelBasicShapes;
	private AutoShapePicker autoShapePickerBasicShapes;
	private Label labelArrows;
	private AutoShapePicker autoShapePickerArrows;
	private Label labelFlowchart;
	private AutoShapePicker autoShapePickerFlowchart;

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
		this.labelBasicShapes = new Label();
		this.autoShapePickerBasicShapes = new AutoShapePicker();
		this.labelArrows = new Label();
		this.autoShapePickerArrows = new AutoShapePicker();
		this.labelFlowchart = new Label();
		this.autoShapePickerFlowchart = new AutoShapePicker();
		this.tableLayoutPanelMain.SuspendLayout();
		this.SuspendLayout();
		// 
		// tableLayoutPanelMain
		// 
		this.tableLayoutPanelMain.AutoSize = true;
		this.tableLayoutPanelMain.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelMain.ColumnCount = 3;
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 10F));
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelMain.Controls.Add(this.labelBasicShapes, 0, 0);
		this.tableLayoutPanelMain.Controls.Add(this.autoShapePickerBasicShapes, 0, 1);
		this.tableLayoutPanelMain.Controls.Add(this.labelArrows, 2, 0);
		this.tableLayoutPanelMain.Controls.Add(this.autoShapePickerArrows, 2, 1);
		this.tableLayoutPanelMain.Controls.Add(this.labelFlowchart, 0, 3);
		this.tableLayoutPanelMain.Controls.Add(this.autoShapePickerFlowchart, 0, 4);
		this.tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
		this.tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0, 0, 0, 0);
		this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		this.tableLayoutPanelMain.Padding = new System.Windows.Forms.Padding(8, 8, 8, 8);
		this.tableLayoutPanelMain.RowCount = 5;
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.Size = new System.Drawing.Size(334, 288);
		this.tableLayoutPanelMain.TabIndex = 0;
		// 
		// labelBasicShapes
		// 
		this.labelBasicShapes.AutoSize = true;
		this.labelBasicShapes.Location = new System.Drawing.Point(11, 8);
		this.labelBasicShapes.Name = "labelBasicShapes";
		this.labelBasicShapes.Size = new System.Drawing.Size(73, 13);
		this.labelBasicShapes.TabIndex = 0;
		this.labelBasicShapes.Text = "&Basic shapes:";
		// 
		// autoShapePickerBasicShapes
		//
		this.autoShapePickerBasicShapes.Location = new System.Drawing.Point(11, 24);
		this.autoShapePickerBasicShapes.Name = "autoShapePickerBasicShapes";
		this.autoShapePickerBasicShapes.Size = new System.Drawing.Size(148, 112);
		this.autoShapePickerBasicShapes.TabIndex = 1;
		this.autoShapePickerBasicShapes.Text = "autoShapePickerBasicShapes1";
		// 
		// labelArrows
		// 
		this.labelArrows.AutoSize = true;
		this.labelArrows.Location = new System.Drawing.Point(175, 8);
		this.labelArrows.Name = "labelArrows";
		this.labelArrows.Size = new System.Drawing.Size(42, 13);
		this.labelArrows.TabIndex = 2;
		this.labelArrows.Text = "&Arrows:";
		// 
		// autoShapePickerArrows
		// 
		this.autoShapePickerArrows.Location = new System.Drawing.Point(175, 24);
		this.autoShapePickerArrows.Name = "autoShapePickerArrows";
		this.autoShapePickerArrows.Size = new System.Drawing.Size(148, 112);
		this.autoShapePickerArrows.TabIndex = 3;
		this.autoShapePickerArrows.Text = "autoShapePicker1";
		// 
		// labelFlowchart
		// 
		this.labelFlowchart.AutoSize = true;
		this.labelFlowchart.Location = new System.Drawing.Point(11, 149);
		this.labelFlowchart.Name = "labelFlowchart";
		this.labelFlowchart.Size = new System.Drawing.Size(56, 13);
		this.labelFlowchart.TabIndex = 4;
		this.labelFlowchart.Text = "&Flowchart:";
		// 
		// autoShapePickerFlowchart
		// 
		this.autoShapePickerFlowchart.Location = new System.Drawing.Point(11, 165);
		this.autoShapePickerFlowchart.Name = "autoShapePickerFlowchart";
		this.autoShapePickerFlowchart.Size = new System.Drawing.Size(148, 112);
		this.autoShapePickerFlowchart.TabIndex = 5;
		this.autoShapePickerFlowchart.Text = "autoShapePicker1";
		// 
		// ShapeExplorerControlSummaryPageAutoShape
		// 
		this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.Controls.Add(this.tableLayoutPanelMain);
		this.Name = "PanelShapeRangeAutoShape";
		this.Size = new System.Drawing.Size(480, 480);
		this.tableLayoutPanelMain.ResumeLayout(false);
		this.tableLayoutPanelMain.PerformLayout();
		this.ResumeLayout(false);
		this.PerformLayout();
	}
}

#pragma warning restore CA1816
#pragma warning restore CA1709

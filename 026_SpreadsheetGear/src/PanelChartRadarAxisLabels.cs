/*
 * Holds only an empty layout table and a prompt string. 佅 and 偌 are empty, so this panel loads and
 * applies no chart settings.
 */
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;

internal class PanelChartRadarAxisLabels : 䨢
{
	private System.ComponentModel.IContainer components;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanelMain;

	public PanelChartRadarAxisLabels()
		: this(null)
	{
	}

	
	internal PanelChartRadarAxisLabels(絜 A_0)
		: base(A_0)
	{
		this.InitializeComponent();
		this.䴷();
	}

	/// <summary>
	/// Nothing is read from the chart.
	/// </summary>
	internal override void 佅()
	{
	}

	/// <summary>
	/// No command is built for any sender.
	/// </summary>
	internal override void 偌(object A_0)
	{
	}

	#region UI Logic and Construction

	[System.Runtime.CompilerServices.SpecialName]
	internal override string 䰰()
	{
		return "Select radar category axis label options";
	}

	protected override void Dispose(bool disposing)
	{
		if (disposing && (this.components != null)) {
			this.components.Dispose();
		}
		base.Dispose(disposing);
	}

    private void InitializeComponent()
    {
        this.tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
        this.SuspendLayout();
        // 
        // tableLayoutPanelMain
        // 
        this.tableLayoutPanelMain.ColumnCount = 1;
        this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
        this.tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Fill;
        this.tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
        this.tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0);
        this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
        this.tableLayoutPanelMain.Padding = new System.Windows.Forms.Padding(8, 5, 8, 8);
        this.tableLayoutPanelMain.RowCount = 1;
        this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
        this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
        this.tableLayoutPanelMain.Size = new System.Drawing.Size(480, 480);
        this.tableLayoutPanelMain.TabIndex = 0;
        // 
        // PanelChartRadarAxisLabels
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.Controls.Add(this.tableLayoutPanelMain);
        this.Name = "PanelChartRadarAxisLabels";
        this.Size = new System.Drawing.Size(480, 480);
        this.ResumeLayout(false);

    }

    #endregion
}

/*
 * Edits whether a chart shows a legend, where it sits, and whether it takes part in automatic
 * layout. 举 enables the panel and, when the panel is enabled, ties the position controls to
 * whether the chart has a legend. 佅 copies the chart's legend state into the controls. Control
 * events pass their sender to 訧. 偌 builds either a 鋋.SetLegendCommand or a
 * 鋋.SetLegendLayoutCommand and passes it to 訧.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

internal class PanelChartLegend : 䨢
{
    private System.ComponentModel.IContainer components;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanelMain;
    private LabelSeparatorControl lineLabelPosition;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanelPosition;
    private 왍 radioButtonRight;
    private 왍 radioButtonLeft;
    private 왍 radioButtonTop;
    private 왍 radioButtonBottom;
    private 왍 radioButtonTopRight;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanelOptions;
    private 앆 checkBoxShowLegend;
    private 앆 checkBoxIncludeInLayout;
	
	public PanelChartLegend()
		: this(null)
	{
	}

	
	internal PanelChartLegend(絜 A_0)
		: base(A_0)
	{
		this.InitializeComponent();
		this.䴷();
	}

	internal override void 举()
	{
		this.Enabled = this.鍦().__n9a54c132703f5643de42fa2c();
		if (this.Enabled)
		{
			// checkBoxShowLegend is left enabled so a hidden legend can be shown again. Only the
			// position buttons, their separator and the layout box follow HasLegend.
			bool hasLegend = this.CurrentChart().HasLegend;
			this.lineLabelPosition.Enabled = hasLegend;
			this.radioButtonBottom.Enabled = hasLegend;
			this.radioButtonLeft.Enabled = hasLegend;
			this.radioButtonRight.Enabled = hasLegend;
			this.radioButtonTop.Enabled = hasLegend;
			this.radioButtonTopRight.Enabled = hasLegend;
			this.checkBoxIncludeInLayout.Enabled = hasLegend;
		}
	}

	internal override void 佅()
	{
		// These defaults are kept when there is no chart or it has no legend: both boxes unchecked
		// and position RightOfChart.
		bool value = false;
		bool checked2 = false;
		SpreadsheetGear.Charts.LegendPosition position = SpreadsheetGear.Charts.LegendPosition.RightOfChart;
		if (this.HasChart())
		{
			value = this.CurrentChart().HasLegend;
			if (value)
			{
				checked2 = this.CurrentLegend().IncludeInLayout;
				position = this.CurrentLegend().Position;
			}
		}
		this.checkBoxShowLegend.Checked = value;
		this.checkBoxIncludeInLayout.Checked = checked2;
		// Each button is set from its own comparison. A position that matches none of the five
		// leaves all five unchecked.
		this.radioButtonBottom.Checked = position == SpreadsheetGear.Charts.LegendPosition.Bottom;
		this.radioButtonLeft.Checked = position == SpreadsheetGear.Charts.LegendPosition.Left;
		this.radioButtonRight.Checked = position == SpreadsheetGear.Charts.LegendPosition.Right;
		this.radioButtonTop.Checked = position == SpreadsheetGear.Charts.LegendPosition.Top;
		this.radioButtonTopRight.Checked = position == SpreadsheetGear.Charts.LegendPosition.TopRight;
	}

	#region Private Methods

	private void OnControlChanged(object A_0, System.EventArgs A_1)
	{
		this.訧(A_0);
	}

	private void OnRadioButtonCheckedChanged(object A_0, System.EventArgs A_1)
	{
		// Only a sender that is now checked is forwarded, so a button turning off makes no call.
		if (((왍)A_0).Checked)
			this.訧(A_0);
	}

	#endregion

	#region UI Logic and Construction

	[System.Runtime.CompilerServices.SpecialName]
	internal override string 䰰()
	{
		return "Select legend options";
	}
	
	protected override void Dispose(bool disposing)
	{
		if (disposing && (this.components != null)) {
			this.components.Dispose();
		}
		base.Dispose(disposing);
	}

	internal override void 偌(object A_0)
	{
		if (A_0 == this.radioButtonBottom || A_0 == this.radioButtonLeft || A_0 == this.radioButtonRight || A_0 == this.radioButtonTop || A_0 == this.radioButtonTopRight || A_0 == this.checkBoxShowLegend)
		{
			// Visibility and position are always sent together. When no listed button is checked,
			// the position falls back to Right.
			bool show = this.checkBoxShowLegend.Checked;
			SpreadsheetGear.Charts.LegendPosition position;
			if (this.radioButtonBottom.Checked)
				position = SpreadsheetGear.Charts.LegendPosition.Bottom;
			else if (this.radioButtonLeft.Checked)
				position = SpreadsheetGear.Charts.LegendPosition.Left;
			else if (this.radioButtonTop.Checked)
				position = SpreadsheetGear.Charts.LegendPosition.Top;
			else if (this.radioButtonTopRight.Checked)
				position = SpreadsheetGear.Charts.LegendPosition.TopRight;
			else
				position = SpreadsheetGear.Charts.LegendPosition.Right;
			var command = new 鋋.SetLegendCommand(this.CurrentChart(), position, show);
			this.訧(command);
		}
		else if (A_0 == this.checkBoxIncludeInLayout)
		{
			// The layout flag is sent alone, separately from position and visibility.
			bool includeInLayout = this.checkBoxIncludeInLayout.Checked;
			var command = new 鋋.SetLegendLayoutCommand(this.CurrentChart(), includeInLayout);
			this.訧(command);
		}
	}

	#region Small Utility Methods

	[System.Runtime.CompilerServices.SpecialName]
	private bool HasChart()
	{
		return this.鍦().쟋();
	}

	[System.Runtime.CompilerServices.SpecialName]
	private SpreadsheetGear.Charts.IChart CurrentChart()
	{
		return this.鍦().㜔();
	}
	
	#endregion

	[System.Runtime.CompilerServices.SpecialName]
	private SpreadsheetGear.Charts.ILegend CurrentLegend()
	{
		// Returns null when there is no chart. 佅 calls this only after HasChart and HasLegend are
		// true.
		if (this.HasChart())
		{
			return this.CurrentChart().Legend;
		}
		else
		{
			return null;
		}
	}

    private void InitializeComponent()
    {
        this.tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
        this.tableLayoutPanelOptions = new System.Windows.Forms.TableLayoutPanel();
        this.checkBoxShowLegend = new 앆();
        this.tableLayoutPanelPosition = new System.Windows.Forms.TableLayoutPanel();
        this.radioButtonLeft = new 왍();
        this.checkBoxIncludeInLayout = new 앆();
        this.radioButtonRight = new 왍();
        this.radioButtonTop = new 왍();
        this.radioButtonBottom = new 왍();
        this.radioButtonTopRight = new 왍();
        this.lineLabelPosition = new LabelSeparatorControl();
        this.tableLayoutPanelMain.SuspendLayout();
        this.tableLayoutPanelOptions.SuspendLayout();
        this.tableLayoutPanelPosition.SuspendLayout();
        this.SuspendLayout();
        // 
        // tableLayoutPanelMain
        // 
        this.tableLayoutPanelMain.ColumnCount = 1;
        this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
        this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelOptions, 0, 0);
        this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelPosition, 0, 3);
        this.tableLayoutPanelMain.Controls.Add(this.lineLabelPosition, 0, 2);
        this.tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Fill;
        this.tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
        this.tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0);
        this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
        this.tableLayoutPanelMain.Padding = new System.Windows.Forms.Padding(8, 5, 8, 8);
        this.tableLayoutPanelMain.RowCount = 4;
        this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
        this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelMain.Size = new System.Drawing.Size(480, 480);
        this.tableLayoutPanelMain.TabIndex = 0;
        // 
        // tableLayoutPanelOptions
        // 
        this.tableLayoutPanelOptions.AutoSize = true;
        this.tableLayoutPanelOptions.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
        this.tableLayoutPanelOptions.ColumnCount = 1;
        this.tableLayoutPanelOptions.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.tableLayoutPanelOptions.Controls.Add(this.checkBoxShowLegend, 0, 0);
        this.tableLayoutPanelOptions.Location = new System.Drawing.Point(11, 8);
        this.tableLayoutPanelOptions.Name = "tableLayoutPanelOptions";
        this.tableLayoutPanelOptions.RowCount = 1;
        this.tableLayoutPanelOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelOptions.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23F));
        this.tableLayoutPanelOptions.Size = new System.Drawing.Size(94, 23);
        this.tableLayoutPanelOptions.TabIndex = 0;
        // 
        // checkBoxShowLegend
        // 
        this.checkBoxShowLegend.AutoSize = true;
        this.checkBoxShowLegend.Location = new System.Drawing.Point(3, 3);
        this.checkBoxShowLegend.Name = "checkBoxShowLegend";
        this.checkBoxShowLegend.Size = new System.Drawing.Size(88, 17);
        this.checkBoxShowLegend.TabIndex = 0;
        this.checkBoxShowLegend.Text = "&Show legend";
        this.checkBoxShowLegend.UseVisualStyleBackColor = true;
        this.checkBoxShowLegend.CheckedChanged += new System.EventHandler(this.OnControlChanged);
        // 
        // tableLayoutPanelPosition
        // 
        this.tableLayoutPanelPosition.AutoSize = true;
        this.tableLayoutPanelPosition.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
        this.tableLayoutPanelPosition.ColumnCount = 1;
        this.tableLayoutPanelPosition.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.tableLayoutPanelPosition.Controls.Add(this.radioButtonLeft, 0, 1);
        this.tableLayoutPanelPosition.Controls.Add(this.checkBoxIncludeInLayout, 0, 6);
        this.tableLayoutPanelPosition.Controls.Add(this.radioButtonRight, 0, 2);
        this.tableLayoutPanelPosition.Controls.Add(this.radioButtonTop, 0, 0);
        this.tableLayoutPanelPosition.Controls.Add(this.radioButtonBottom, 0, 3);
        this.tableLayoutPanelPosition.Controls.Add(this.radioButtonTopRight, 0, 4);
        this.tableLayoutPanelPosition.Location = new System.Drawing.Point(11, 63);
        this.tableLayoutPanelPosition.Name = "tableLayoutPanelPosition";
        this.tableLayoutPanelPosition.RowCount = 7;
        this.tableLayoutPanelPosition.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelPosition.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelPosition.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelPosition.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelPosition.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelPosition.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 7F));
        this.tableLayoutPanelPosition.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelPosition.Size = new System.Drawing.Size(238, 145);
        this.tableLayoutPanelPosition.TabIndex = 2;
        // 
        // radioButtonLeft
        // 
        this.radioButtonLeft.AutoSize = true;
        this.radioButtonLeft.Location = new System.Drawing.Point(3, 26);
        this.radioButtonLeft.Name = "radioButtonLeft";
        this.radioButtonLeft.Size = new System.Drawing.Size(43, 17);
        this.radioButtonLeft.TabIndex = 1;
        this.radioButtonLeft.TabStop = true;
        this.radioButtonLeft.Text = "&Left";
        this.radioButtonLeft.UseVisualStyleBackColor = true;
        this.radioButtonLeft.CheckedChanged += new System.EventHandler(this.OnRadioButtonCheckedChanged);
        // 
        // checkBoxIncludeInLayout
        // 
        this.checkBoxIncludeInLayout.AutoSize = true;
        this.checkBoxIncludeInLayout.Location = new System.Drawing.Point(3, 125);
        this.checkBoxIncludeInLayout.Name = "checkBoxIncludeInLayout";
        this.checkBoxIncludeInLayout.Size = new System.Drawing.Size(232, 17);
        this.checkBoxIncludeInLayout.TabIndex = 5;
        this.checkBoxIncludeInLayout.Text = "&Include the legend in automatic chart layout";
        this.checkBoxIncludeInLayout.UseVisualStyleBackColor = true;
        this.checkBoxIncludeInLayout.CheckedChanged += new System.EventHandler(this.OnControlChanged);
        // 
        // radioButtonRight
        // 
        this.radioButtonRight.AutoSize = true;
        this.radioButtonRight.Location = new System.Drawing.Point(3, 49);
        this.radioButtonRight.Name = "radioButtonRight";
        this.radioButtonRight.Size = new System.Drawing.Size(50, 17);
        this.radioButtonRight.TabIndex = 2;
        this.radioButtonRight.TabStop = true;
        this.radioButtonRight.Text = "&Right";
        this.radioButtonRight.UseVisualStyleBackColor = true;
        this.radioButtonRight.CheckedChanged += new System.EventHandler(this.OnRadioButtonCheckedChanged);
        // 
        // radioButtonTop
        // 
        this.radioButtonTop.AutoSize = true;
        this.radioButtonTop.Location = new System.Drawing.Point(3, 3);
        this.radioButtonTop.Name = "radioButtonTop";
        this.radioButtonTop.Size = new System.Drawing.Size(44, 17);
        this.radioButtonTop.TabIndex = 0;
        this.radioButtonTop.TabStop = true;
        this.radioButtonTop.Text = "&Top";
        this.radioButtonTop.UseVisualStyleBackColor = true;
        this.radioButtonTop.CheckedChanged += new System.EventHandler(this.OnRadioButtonCheckedChanged);
        // 
        // radioButtonBottom
        // 
        this.radioButtonBottom.AutoSize = true;
        this.radioButtonBottom.Location = new System.Drawing.Point(3, 72);
        this.radioButtonBottom.Name = "radioButtonBottom";
        this.radioButtonBottom.Size = new System.Drawing.Size(58, 17);
        this.radioButtonBottom.TabIndex = 3;
        this.radioButtonBottom.TabStop = true;
        this.radioButtonBottom.Text = "&Bottom";
        this.radioButtonBottom.UseVisualStyleBackColor = true;
        this.radioButtonBottom.CheckedChanged += new System.EventHandler(this.OnRadioButtonCheckedChanged);
        // 
        // radioButtonTopRight
        // 
        this.radioButtonTopRight.AutoSize = true;
        this.radioButtonTopRight.Location = new System.Drawing.Point(3, 95);
        this.radioButtonTopRight.Name = "radioButtonTopRight";
        this.radioButtonTopRight.Size = new System.Drawing.Size(100, 17);
        this.radioButtonTopRight.TabIndex = 4;
        this.radioButtonTopRight.TabStop = true;
        this.radioButtonTopRight.Text = "T&op right corner";
        this.radioButtonTopRight.UseVisualStyleBackColor = true;
        this.radioButtonTopRight.CheckedChanged += new System.EventHandler(this.OnRadioButtonCheckedChanged);
        // 
        // lineLabelPosition
        // 
        this.lineLabelPosition.Dock = System.Windows.Forms.DockStyle.Top;
        this.lineLabelPosition.Location = new System.Drawing.Point(11, 42);
        this.lineLabelPosition.Name = "lineLabelPosition";
        this.lineLabelPosition.Size = new System.Drawing.Size(458, 15);
        this.lineLabelPosition.TabIndex = 1;
        this.lineLabelPosition.TabStop = false;
        this.lineLabelPosition.Text = "Position";
        // 
        // PanelChartLegend
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.Controls.Add(this.tableLayoutPanelMain);
        this.Name = "PanelChartLegend";
        this.Size = new System.Drawing.Size(480, 480);
        this.tableLayoutPanelMain.ResumeLayout(false);
        this.tableLayoutPanelMain.PerformLayout();
        this.tableLayoutPanelOptions.ResumeLayout(false);
        this.tableLayoutPanelOptions.PerformLayout();
        this.tableLayoutPanelPosition.ResumeLayout(false);
        this.tableLayoutPanelPosition.PerformLayout();
        this.ResumeLayout(false);

    }

 
    #endregion
}

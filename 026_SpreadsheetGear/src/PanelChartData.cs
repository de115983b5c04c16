/*
 * Shows and edits a chart's data range, its series direction, and how it plots blank and hidden
 * cells. The constructor builds the controls, calls 䴷, and wraps textBoxFormula in formulaEditor.
 * 佅 copies the current chart into the controls and then calls UpdateControls. Control events pass
 * their sender to 訧. 偌 compares its argument with each control and builds a 鋋 command for 訧. 兓
 * accepts formula text only if it evaluates to a range on the chart's sheet.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;

internal class PanelChartData : 䨢
{
	/// <summary>
	/// Created in the constructor from textBoxFormula. 偌 checks its 酘() result before applying a
	/// range, and 佅 calls its 谵() after loading.
	/// </summary>
	private 쁇 formulaEditor;
	private System.ComponentModel.IContainer components;
	private System.Windows.Forms.TableLayoutPanel tableLayoutPanelMain;
	private LabelSeparatorControl lineLabelDataSource;
	private System.Windows.Forms.TableLayoutPanel tableLayoutPanelDataSource;
	private System.Windows.Forms.Label labelFormula;
	private System.Windows.Forms.TextBox textBoxFormula;
	private System.Windows.Forms.Label labelPlotBy;
	private System.Windows.Forms.TableLayoutPanel tableLayoutPanelPlotBy;
	private 왍 radioButtonPlotByRows;
	private 왍 radioButtonPlotByColumns;
	private LabelSeparatorControl lineLabelDataOptions;
	private System.Windows.Forms.TableLayoutPanel tableLayoutPanelDataOptions;
	private 왍 radioButtonDispBlanksInterpolated;
	private System.Windows.Forms.Label labelDisplayBlanksAs;
	private 앆 checkBoxPlotVisibleOnly;
	private 왍 radioButtonDispBlanksNotPlotted;
	private 왍 radioButtonDispBlanksZero;

	public PanelChartData()
		: this(null)
	{
	}

	
	internal PanelChartData(絜 A_0)
		: base(A_0)
	{
		this.InitializeComponent();
		this.䴷();
		// This must follow InitializeComponent, because textBoxFormula is only created there.
		this.formulaEditor = this.訧(this.textBoxFormula, true);
		((밫)this.formulaEditor).訧(true);
	}

	internal override void 举()
	{
		// Enabled is set again from this call each time 举 runs.
		this.Enabled = this.鍦().__n9a54c132703f5643de42fa2c();
	}

	private SpreadsheetGear.IRange GetRange(string A_0)
	{
		// Only one leading '=' is removed, so "=A1:B5" is evaluated as "A1:B5". A null A_0 throws
		// at StartsWith.
		if (A_0.StartsWith("="))
			A_0 = A_0.Remove(0, 1);
		return this.CurrentChart().Sheet.EvaluateRange(A_0);
	}

	internal override void 佅()
	{
		// These defaults apply when there is no chart: both option bits set, Zero selected, the
		// check box off, the formula cleared, and the data-source controls given false.
		㝜 options = 㝜.DisplayBlanksAs | 㝜.PlotVisibleOnly;
		SpreadsheetGear.Charts.DisplayBlanksAs displayBlanksAs = SpreadsheetGear.Charts.DisplayBlanksAs.Zero;
		bool value = false;
		bool flag = true;
		bool flag2 = false;
		if (this.HasChart())
		{
			// The chart's 鉟() bits decide which chart properties are read. An unset bit keeps the
			// default.
			options = this.ChartImpl().鉟();
			if ((options & 㝜.DisplayBlanksAs) != 0)
				displayBlanksAs = this.CurrentChart().DisplayBlanksAs;
			if ((options & 㝜.PlotVisibleOnly) != 0)
				value = this.CurrentChart().PlotVisibleOnly;
			flag = false;
			// flag2 is true only when the chart's data is not protected. It becomes
			// UpdateControls' second argument.
			flag2 = !this.CurrentChart().ProtectData;
		}
		// Any other value leaves all three blank-cell radio buttons as they were.
		switch (displayBlanksAs)
		{
			case SpreadsheetGear.Charts.DisplayBlanksAs.Interpolated:
				this.radioButtonDispBlanksInterpolated.Checked = true;
				break;
			case SpreadsheetGear.Charts.DisplayBlanksAs.NotPlotted:
				this.radioButtonDispBlanksNotPlotted.Checked = true;
				break;
			case SpreadsheetGear.Charts.DisplayBlanksAs.Zero:
				this.radioButtonDispBlanksZero.Checked = true;
				break;
		}
		this.checkBoxPlotVisibleOnly.Checked = value;
		// The text is cleared only when there is no chart. With a chart, the existing text stays.
		if (flag)
			this.textBoxFormula.Text = "";
		this.formulaEditor.谵();
		this.UpdateControls(options, flag2);
	}

	#region Private Methods

	private void UpdateControls(㝜 A_0, bool A_1)
	{
		// Layout is suspended so that all of the calls below lay out once, at ResumeLayout.
		this.tableLayoutPanelMain.SuspendLayout();
		bool flag = this.鍦().__n9a54c132703f5643de42fa2c();
		쌸.訧(this.textBoxFormula, true, A_1);
		쌸.訧(this.radioButtonPlotByRows, true, A_1);
		쌸.訧(this.radioButtonPlotByColumns, true, A_1);
		// flag4 is true when either bit is set. For example, options with only PlotVisibleOnly
		// give flag2 false, flag3 true and flag4 true.
		bool flag2 = (A_0 & 㝜.DisplayBlanksAs) != 0;
		bool flag3 = (A_0 & 㝜.PlotVisibleOnly) != 0;
		bool flag4 = flag2 || flag3;
		쌸.訧(this.lineLabelDataOptions, flag4, flag);
		쌸.訧(this.tableLayoutPanelDataOptions, flag4, flag);
		this.tableLayoutPanelMain.ResumeLayout();
	}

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
		return "Select or enter chart data options";
	}

	protected override void Dispose(bool disposing)
	{
		if (disposing && this.components != null)
		{
			this.components.Dispose();
		}
		base.Dispose(disposing);
	}

	internal override void 偌(object A_0)
	{
		if (A_0 == this.textBoxFormula || A_0 == this.radioButtonPlotByRows || A_0 == this.radioButtonPlotByColumns)
		{
			// A plot-by change calls formulaEditor's 訧() first. The command is built only if 酘()
			// then returns true and the data is not protected.
			if (A_0 != this.textBoxFormula)
				((밫)this.formulaEditor).訧();
			if (this.formulaEditor.酘() && !this.CurrentChart().ProtectData)
			{
				string range = this.textBoxFormula.Text;
				SpreadsheetGear.IRange range2 = this.GetRange(range);
				// Rows when that button is checked, otherwise Columns.
				SpreadsheetGear.Charts.RowCol rowCol = this.radioButtonPlotByRows.Checked ? SpreadsheetGear.Charts.RowCol.Rows : SpreadsheetGear.Charts.RowCol.Columns;
				var command = new 鋋.骗(this.CurrentChart(), range2, rowCol);
				this.訧(command);
			}
		}
		else if (A_0 == this.radioButtonDispBlanksInterpolated || A_0 == this.radioButtonDispBlanksNotPlotted || A_0 == this.radioButtonDispBlanksZero || A_0 == this.checkBoxPlotVisibleOnly)
		{
			SpreadsheetGear.Charts.DisplayBlanksAs displayBlanksAs;
			// The buttons are tested in order, with Zero as the fallback. The blank setting and
			// PlotVisibleOnly are always sent together in one command.
			if (this.radioButtonDispBlanksInterpolated.Checked)
				displayBlanksAs = SpreadsheetGear.Charts.DisplayBlanksAs.Interpolated;
			else if (this.radioButtonDispBlanksNotPlotted.Checked)
				displayBlanksAs = SpreadsheetGear.Charts.DisplayBlanksAs.NotPlotted;
			else
				displayBlanksAs = SpreadsheetGear.Charts.DisplayBlanksAs.Zero;
			bool plotVisibleOnly = this.checkBoxPlotVisibleOnly.Checked;
			var command = new 鋋.鮞(this.CurrentChart(), displayBlanksAs, plotVisibleOnly);
			this.訧(command);
		}
	}

	
	internal override bool 兓(object A_0)
	{
		// Starts true, so other senders pass, and so does textBoxFormula when there is no chart or
		// the data is protected. Empty text or a null range fails. Any exception, including a
		// non-TextBox sender (null from as), also gives false.
		bool flag = true;
		try
		{
			TextBox textBox = A_0 as TextBox;
			string text = textBox.Text;
			if (textBox == this.textBoxFormula && this.HasChart() && !this.CurrentChart().ProtectData)
			{
				flag = this.textBoxFormula.TextLength > 0;
				if (flag)
					flag = this.GetRange(text) != null;
			}
		}
		catch (System.Exception)
		{
			flag = false;
		}
		return flag;
	}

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

	[System.Runtime.CompilerServices.SpecialName]
	private Ά ChartImpl()
	{
		// Throws InvalidCastException if the current chart is not a Ά.
		return (Ά)this.CurrentChart();
	}

	private void InitializeComponent()
	{
		this.tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
		this.lineLabelDataSource = new LabelSeparatorControl();
		this.tableLayoutPanelDataSource = new System.Windows.Forms.TableLayoutPanel();
		this.labelFormula = new System.Windows.Forms.Label();
		this.textBoxFormula = new System.Windows.Forms.TextBox();
		this.labelPlotBy = new System.Windows.Forms.Label();
		this.tableLayoutPanelPlotBy = new System.Windows.Forms.TableLayoutPanel();
		this.radioButtonPlotByRows = new 왍();
		this.radioButtonPlotByColumns = new 왍();
		this.lineLabelDataOptions = new LabelSeparatorControl();
		this.tableLayoutPanelDataOptions = new System.Windows.Forms.TableLayoutPanel();
		this.checkBoxPlotVisibleOnly = new 앆();
		this.radioButtonDispBlanksNotPlotted = new 왍();
		this.radioButtonDispBlanksZero = new 왍();
		this.radioButtonDispBlanksInterpolated = new 왍();
		this.labelDisplayBlanksAs = new System.Windows.Forms.Label();
		this.tableLayoutPanelMain.SuspendLayout();
		this.tableLayoutPanelDataSource.SuspendLayout();
		this.tableLayoutPanelPlotBy.SuspendLayout();
		this.tableLayoutPanelDataOptions.SuspendLayout();
		this.SuspendLayout();
		// 
		// tableLayoutPanelMain
		// 
		this.tableLayoutPanelMain.ColumnCount = 1;
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelDataOptions, 0, 4);
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelDataOptions, 0, 3);
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelDataSource, 0, 0);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelDataSource, 0, 1);
		this.tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Fill;
		this.tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
		this.tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0);
		this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		this.tableLayoutPanelMain.Padding = new System.Windows.Forms.Padding(8, 5, 8, 8);
		this.tableLayoutPanelMain.RowCount = 5;
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.Size = new System.Drawing.Size(480, 480);
		this.tableLayoutPanelMain.TabIndex = 0;
		// 
		// lineLabelDataSource
		// 
		this.lineLabelDataSource.Dock = System.Windows.Forms.DockStyle.Top;
		this.lineLabelDataSource.Location = new System.Drawing.Point(11, 8);
		this.lineLabelDataSource.Name = "lineLabelDataSource";
		this.lineLabelDataSource.Size = new System.Drawing.Size(458, 15);
		this.lineLabelDataSource.TabIndex = 0;
		this.lineLabelDataSource.TabStop = false;
		this.lineLabelDataSource.Text = "Chart data";
		// 
		// tableLayoutPanelDataSource
		// 
		this.tableLayoutPanelDataSource.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
		this.tableLayoutPanelDataSource.AutoSize = true;
		this.tableLayoutPanelDataSource.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelDataSource.ColumnCount = 3;
		this.tableLayoutPanelDataSource.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelDataSource.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
		this.tableLayoutPanelDataSource.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 15F));
		this.tableLayoutPanelDataSource.Controls.Add(this.tableLayoutPanelPlotBy, 1, 1);
		this.tableLayoutPanelDataSource.Controls.Add(this.labelFormula, 0, 0);
		this.tableLayoutPanelDataSource.Controls.Add(this.textBoxFormula, 1, 0);
		this.tableLayoutPanelDataSource.Controls.Add(this.labelPlotBy, 0, 1);
		this.tableLayoutPanelDataSource.Location = new System.Drawing.Point(11, 29);
		this.tableLayoutPanelDataSource.Name = "tableLayoutPanelDataSource";
		this.tableLayoutPanelDataSource.RowCount = 2;
		this.tableLayoutPanelDataSource.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelDataSource.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelDataSource.Size = new System.Drawing.Size(458, 55);
		this.tableLayoutPanelDataSource.TabIndex = 1;
		// 
		// labelFormula
		// 
		this.labelFormula.Anchor = System.Windows.Forms.AnchorStyles.Left;
		this.labelFormula.AutoSize = true;
		this.labelFormula.Location = new System.Drawing.Point(3, 6);
		this.labelFormula.Name = "labelFormula";
		this.labelFormula.Size = new System.Drawing.Size(86, 13);
		this.labelFormula.TabIndex = 0;
		this.labelFormula.Text = "&New data range:";
		// 
		// textBoxFormula
		// 
		this.textBoxFormula.Dock = System.Windows.Forms.DockStyle.Fill;
		this.textBoxFormula.Location = new System.Drawing.Point(95, 3);
		this.textBoxFormula.Name = "textBoxFormula";
		this.textBoxFormula.Size = new System.Drawing.Size(345, 20);
		this.textBoxFormula.TabIndex = 1;
		// 
		// labelPlotBy
		// 
		this.labelPlotBy.Anchor = System.Windows.Forms.AnchorStyles.Left;
		this.labelPlotBy.AutoSize = true;
		this.labelPlotBy.Location = new System.Drawing.Point(3, 34);
		this.labelPlotBy.Name = "labelPlotBy";
		this.labelPlotBy.Size = new System.Drawing.Size(72, 13);
		this.labelPlotBy.TabIndex = 2;
		this.labelPlotBy.Text = "&Plot series by:";
		// 
		// tableLayoutPanelPlotBy
		// 
		this.tableLayoutPanelPlotBy.AutoSize = true;
		this.tableLayoutPanelPlotBy.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelPlotBy.ColumnCount = 2;
		this.tableLayoutPanelPlotBy.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelPlotBy.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelPlotBy.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
		this.tableLayoutPanelPlotBy.Controls.Add(this.radioButtonPlotByRows, 0, 0);
		this.tableLayoutPanelPlotBy.Controls.Add(this.radioButtonPlotByColumns, 1, 0);
		this.tableLayoutPanelPlotBy.Location = new System.Drawing.Point(95, 29);
		this.tableLayoutPanelPlotBy.Name = "tableLayoutPanelPlotBy";
		this.tableLayoutPanelPlotBy.RowCount = 1;
		this.tableLayoutPanelPlotBy.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelPlotBy.Size = new System.Drawing.Size(129, 23);
		this.tableLayoutPanelPlotBy.TabIndex = 3;
		// 
		// radioButtonPlotByRows
		// 
		this.radioButtonPlotByRows.AutoSize = true;
		this.radioButtonPlotByRows.Location = new System.Drawing.Point(3, 3);
		this.radioButtonPlotByRows.Name = "radioButtonPlotByRows";
		this.radioButtonPlotByRows.Size = new System.Drawing.Size(52, 17);
		this.radioButtonPlotByRows.TabIndex = 0;
		this.radioButtonPlotByRows.Text = "&Rows";
		this.radioButtonPlotByRows.UseVisualStyleBackColor = true;
		this.radioButtonPlotByRows.CheckedChanged += new System.EventHandler(this.OnRadioButtonCheckedChanged);
		// 
		// radioButtonPlotByColumns
		// 
		this.radioButtonPlotByColumns.AutoSize = true;
		this.radioButtonPlotByColumns.Checked = true;
		this.radioButtonPlotByColumns.Location = new System.Drawing.Point(61, 3);
		this.radioButtonPlotByColumns.Name = "radioButtonPlotByColumns";
		this.radioButtonPlotByColumns.Size = new System.Drawing.Size(65, 17);
		this.radioButtonPlotByColumns.TabIndex = 1;
		this.radioButtonPlotByColumns.TabStop = true;
		this.radioButtonPlotByColumns.Text = "&Columns";
		this.radioButtonPlotByColumns.UseVisualStyleBackColor = true;
		this.radioButtonPlotByColumns.CheckedChanged += new System.EventHandler(this.OnRadioButtonCheckedChanged);
		// 
		// lineLabelDataOptions
		// 
		this.lineLabelDataOptions.Dock = System.Windows.Forms.DockStyle.Top;
		this.lineLabelDataOptions.Location = new System.Drawing.Point(11, 100);
		this.lineLabelDataOptions.Name = "lineLabelDataOptions";
		this.lineLabelDataOptions.Size = new System.Drawing.Size(458, 15);
		this.lineLabelDataOptions.TabIndex = 2;
		this.lineLabelDataOptions.TabStop = false;
		this.lineLabelDataOptions.Text = "Data options";
		// 
		// tableLayoutPanelDataOptions
		// 
		this.tableLayoutPanelDataOptions.AutoSize = true;
		this.tableLayoutPanelDataOptions.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelDataOptions.ColumnCount = 2;
		this.tableLayoutPanelDataOptions.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelDataOptions.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelDataOptions.Controls.Add(this.radioButtonDispBlanksInterpolated, 1, 2);
		this.tableLayoutPanelDataOptions.Controls.Add(this.labelDisplayBlanksAs, 0, 0);
		this.tableLayoutPanelDataOptions.Controls.Add(this.checkBoxPlotVisibleOnly, 0, 4);
		this.tableLayoutPanelDataOptions.Controls.Add(this.radioButtonDispBlanksNotPlotted, 1, 1);
		this.tableLayoutPanelDataOptions.Controls.Add(this.radioButtonDispBlanksZero, 1, 0);
		this.tableLayoutPanelDataOptions.Location = new System.Drawing.Point(11, 121);
		this.tableLayoutPanelDataOptions.Name = "tableLayoutPanelDataOptions";
		this.tableLayoutPanelDataOptions.RowCount = 5;
		this.tableLayoutPanelDataOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelDataOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelDataOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelDataOptions.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
		this.tableLayoutPanelDataOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelDataOptions.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
		this.tableLayoutPanelDataOptions.Size = new System.Drawing.Size(242, 102);
		this.tableLayoutPanelDataOptions.TabIndex = 3;
		// 
		// checkBoxPlotVisibleOnly
		// 
		this.tableLayoutPanelDataOptions.SetColumnSpan(this.checkBoxPlotVisibleOnly, 2);
		this.checkBoxPlotVisibleOnly.AutoSize = true;
		this.checkBoxPlotVisibleOnly.Location = new System.Drawing.Point(3, 82);
		this.checkBoxPlotVisibleOnly.Name = "checkBoxPlotVisibleOnly";
		this.checkBoxPlotVisibleOnly.Size = new System.Drawing.Size(174, 17);
		this.checkBoxPlotVisibleOnly.TabIndex = 4;
		this.checkBoxPlotVisibleOnly.Text = "Plot &visible worksheet cells only";
		this.checkBoxPlotVisibleOnly.UseVisualStyleBackColor = true;
		this.checkBoxPlotVisibleOnly.CheckedChanged += new System.EventHandler(this.OnControlChanged);
		// 
		// radioButtonDispBlanksNotPlotted
		// 
		this.radioButtonDispBlanksNotPlotted.AutoSize = true;
		this.radioButtonDispBlanksNotPlotted.Location = new System.Drawing.Point(158, 26);
		this.radioButtonDispBlanksNotPlotted.Name = "radioButtonDispBlanksNotPlotted";
		this.radioButtonDispBlanksNotPlotted.Size = new System.Drawing.Size(77, 17);
		this.radioButtonDispBlanksNotPlotted.TabIndex = 2;
		this.radioButtonDispBlanksNotPlotted.TabStop = true;
		this.radioButtonDispBlanksNotPlotted.Text = "&Not plotted";
		this.radioButtonDispBlanksNotPlotted.UseVisualStyleBackColor = true;
		this.radioButtonDispBlanksNotPlotted.CheckedChanged += new System.EventHandler(this.OnRadioButtonCheckedChanged);
		// 
		// radioButtonDispBlanksZero
		// 
		this.radioButtonDispBlanksZero.AutoSize = true;
		this.radioButtonDispBlanksZero.Location = new System.Drawing.Point(158, 3);
		this.radioButtonDispBlanksZero.Name = "radioButtonDispBlanksZero";
		this.radioButtonDispBlanksZero.Size = new System.Drawing.Size(47, 17);
		this.radioButtonDispBlanksZero.TabIndex = 1;
		this.radioButtonDispBlanksZero.TabStop = true;
		this.radioButtonDispBlanksZero.Text = "&Zero";
		this.radioButtonDispBlanksZero.UseVisualStyleBackColor = true;
		this.radioButtonDispBlanksZero.CheckedChanged += new System.EventHandler(this.OnRadioButtonCheckedChanged);
		// 
		// radioButtonDispBlanksInterpolated
		// 
		this.radioButtonDispBlanksInterpolated.AutoSize = true;
		this.radioButtonDispBlanksInterpolated.Location = new System.Drawing.Point(158, 49);
		this.radioButtonDispBlanksInterpolated.Name = "radioButtonDispBlanksInterpolated";
		this.radioButtonDispBlanksInterpolated.Size = new System.Drawing.Size(81, 17);
		this.radioButtonDispBlanksInterpolated.TabIndex = 3;
		this.radioButtonDispBlanksInterpolated.TabStop = true;
		this.radioButtonDispBlanksInterpolated.Text = "&Interpolated";
		this.radioButtonDispBlanksInterpolated.UseVisualStyleBackColor = true;
		this.radioButtonDispBlanksInterpolated.CheckedChanged += new System.EventHandler(this.OnRadioButtonCheckedChanged);
		// 
		// labelDisplayBlanksAs
		// 
		this.labelDisplayBlanksAs.Anchor = System.Windows.Forms.AnchorStyles.Left;
		this.labelDisplayBlanksAs.AutoSize = true;
		this.labelDisplayBlanksAs.Location = new System.Drawing.Point(3, 5);
		this.labelDisplayBlanksAs.Name = "labelDisplayBlanksAs";
		this.labelDisplayBlanksAs.Size = new System.Drawing.Size(149, 13);
		this.labelDisplayBlanksAs.TabIndex = 0;
		this.labelDisplayBlanksAs.Text = "Plot empty worksheet cells as:";
		// 
		// PanelChartData
		// 
		this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.Controls.Add(this.tableLayoutPanelMain);
		this.Name = "PanelChartData";
		this.Size = new System.Drawing.Size(480, 480);
		this.tableLayoutPanelMain.ResumeLayout(false);
		this.tableLayoutPanelMain.PerformLayout();
		this.tableLayoutPanelDataSource.ResumeLayout(false);
		this.tableLayoutPanelDataSource.PerformLayout();
		this.tableLayoutPanelPlotBy.ResumeLayout(false);
		this.tableLayoutPanelPlotBy.PerformLayout();
		this.tableLayoutPanelDataOptions.ResumeLayout(false);
		this.tableLayoutPanelDataOptions.PerformLayout();
		this.ResumeLayout(false);

	}

	#endregion
}

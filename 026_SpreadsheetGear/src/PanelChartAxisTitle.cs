/*
 * Shows and edits one chart axis title's text and its include-in-layout flag. SetAxis stores the
 * axis and asks the base panel to refresh. RefreshControls copies the title into the text box and
 * check box, leaving them blank or unchecked when the axis has no title. The Apply button and
 * check-box handlers pass the changed control to the base class. ApplyControl turns a control into
 * a chart command run through ExecuteCommand.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SpreadsheetGear.Charts;

internal class PanelChartAxisTitle : ChartPanelBase
{
	private IAxis axis;

	private IContainer components;

	private TableLayoutPanel tableLayoutPanelMain;

	private Label labelText;

	private TextBox textBoxText;

	private TableLayoutPanel tableLayoutPanelButtons;

	private Button buttonApply;

	private CheckBoxEx checkBoxIncludeInLayout;

	public PanelChartAxisTitle()
		: this((PanelOwner)null)
	{
	}

	internal PanelChartAxisTitle(PanelOwner owner)
		: base(owner)
	{
		InitializeComponent();
		this.InitializeState();
	}

	internal override void UpdateEnabled()
	{
		this.Enabled = IsEditable;
		UpdateControlStates();
	}

	internal void SetAxis(IAxis axis)
	{
		this.axis = axis;
		base.RefreshPanel();
	}

	internal override void RefreshControls()
	{
		string text = "";
		bool includeInLayout = false;
		if (HasTitle)
		{
			AxisFeatures features = ChartUtility.GetAxisFeatures(Axis);
			text = AxisTitleAdapter.GetText();
			// The flag is read only when the axis supports it; otherwise the box stays unchecked.
			if ((features & AxisFeatures.TitleIncludeInLayout) != 0)
			{
				includeInLayout = AxisTitle.IncludeInLayout;
			}
		}
		textBoxText.Text = text;
		checkBoxIncludeInLayout.Checked = includeInLayout;
	}

	internal override void ApplyControl(object control)
	{
		// Compares references to tell which control triggered the apply.
		if (control == (object)buttonApply)
		{
			string text = textBoxText.Text;
			// Sends the whole text box content, which can span several lines because the box is
			// multiline and accepts Enter.
			ChartCommands.SetAxisTitleText command = new ChartCommands.SetAxisTitleText(Chart, Axis, text);
			base.ExecuteCommand(command);
			return;
		}
		if (control == (object)checkBoxIncludeInLayout)
		{
			bool includeInLayout = checkBoxIncludeInLayout.Checked;
			ChartCommands.SetAxisTitleIncludeInLayout command = new ChartCommands.SetAxisTitleIncludeInLayout(Chart, Axis, includeInLayout);
			base.ExecuteCommand(command);
		}
	}

	internal override string Description
	{
		get
		{
			return "Select or enter axis title options";
		}
	}

	private IAxis Axis
	{
		get
		{
			return axis;
		}
	}

	private AxisAdapter Adapter
	{
		get
		{
			// Needs the stored axis to be an AxisAdapter, or the cast throws InvalidCastException.
			return (AxisAdapter)(object)axis;
		}
	}

	private IAxisTitle AxisTitle
	{
		get
		{
			return Axis.AxisTitle;
		}
	}

	private AxisAdapter.TitleAdapter AxisTitleAdapter
	{
		get
		{
			return (AxisAdapter.TitleAdapter)(object)AxisTitle;
		}
	}

	private IChart Chart
	{
		get
		{
			return ChartImpl;
		}
	}

	private ChartAdapter ChartImpl
	{
		get
		{
			return Adapter.GetChart();
		}
	}

	private bool IsEditable
	{
		get
		{
			return base.GetOwner().AllowsEditing();
		}
	}

	private bool HasTitle
	{
		get
		{
			// Throws if SetAxis has not yet supplied an axis.
			return Axis.HasTitle;
		}
	}

	private void UpdateControlStates()
	{
		bool enabled = IsEditable;
		bool supported = (ChartUtility.GetAxisFeatures(Axis) & AxisFeatures.TitleIncludeInLayout) != 0;
		// Passes whether the axis supports the flag, and allows editing only when editing is
		// permitted and a title exists.
		ChartUtility.SetControlState(checkBoxIncludeInLayout, supported, enabled && HasTitle);
	}

	private void buttonApply_Click(object sender, EventArgs e)
	{
		base.OnControlChanged(sender);
	}

	private void checkBoxIncludeInLayout_CheckedChanged(object sender, EventArgs e)
	{
		base.OnControlChanged(sender);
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
		checkBoxIncludeInLayout = new CheckBoxEx();
		tableLayoutPanelButtons = new TableLayoutPanel();
		buttonApply = new Button();
		labelText = new Label();
		textBoxText = new TextBox();
		tableLayoutPanelMain.SuspendLayout();
		tableLayoutPanelButtons.SuspendLayout();
		this.SuspendLayout();
		tableLayoutPanelMain.ColumnCount = 1;
		tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
		tableLayoutPanelMain.Controls.Add(checkBoxIncludeInLayout, 0, 4);
		tableLayoutPanelMain.Controls.Add(tableLayoutPanelButtons, 0, 2);
		tableLayoutPanelMain.Controls.Add(labelText, 0, 0);
		tableLayoutPanelMain.Controls.Add(textBoxText, 0, 1);
		tableLayoutPanelMain.Dock = DockStyle.Fill;
		tableLayoutPanelMain.Location = new Point(0, 0);
		tableLayoutPanelMain.Margin = new Padding(0);
		tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		tableLayoutPanelMain.Padding = new Padding(8);
		tableLayoutPanelMain.RowCount = 5;
		tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 5f));
		tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		tableLayoutPanelMain.Size = new Size(480, 480);
		tableLayoutPanelMain.TabIndex = 0;
		checkBoxIncludeInLayout.AutoSize = true;
		checkBoxIncludeInLayout.Location = new Point(11, 164);
		checkBoxIncludeInLayout.Name = "checkBoxIncludeInLayout";
		checkBoxIncludeInLayout.Size = new Size(237, 17);
		checkBoxIncludeInLayout.TabIndex = 3;
		checkBoxIncludeInLayout.Text = "&Include the axis title in automatic chart layout";
		checkBoxIncludeInLayout.UseVisualStyleBackColor = true;
		checkBoxIncludeInLayout.CheckedChanged += new EventHandler(checkBoxIncludeInLayout_CheckedChanged);
		tableLayoutPanelButtons.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
		tableLayoutPanelButtons.AutoSize = true;
		tableLayoutPanelButtons.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		tableLayoutPanelButtons.ColumnCount = 1;
		tableLayoutPanelButtons.ColumnStyles.Add(new ColumnStyle());
		tableLayoutPanelButtons.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20f));
		tableLayoutPanelButtons.Controls.Add(buttonApply, 0, 0);
		tableLayoutPanelButtons.Location = new Point(391, 124);
		tableLayoutPanelButtons.Name = "tableLayoutPanelButtons";
		tableLayoutPanelButtons.RowCount = 1;
		tableLayoutPanelButtons.RowStyles.Add(new RowStyle());
		tableLayoutPanelButtons.Size = new Size(78, 29);
		tableLayoutPanelButtons.TabIndex = 2;
		buttonApply.AutoSize = true;
		buttonApply.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		buttonApply.Location = new Point(3, 3);
		buttonApply.Margin = new Padding(3, 3, 0, 3);
		buttonApply.MinimumSize = new Size(75, 0);
		buttonApply.Name = "buttonApply";
		buttonApply.Size = new Size(75, 23);
		buttonApply.TabIndex = 0;
		buttonApply.Text = "&Apply";
		buttonApply.UseVisualStyleBackColor = true;
		buttonApply.Click += new EventHandler(buttonApply_Click);
		labelText.Anchor = AnchorStyles.Left | AnchorStyles.Right;
		labelText.AutoSize = true;
		labelText.Location = new Point(11, 8);
		labelText.Name = "labelText";
		labelText.Size = new Size(458, 13);
		labelText.TabIndex = 0;
		labelText.Text = "&Text:";
		textBoxText.AcceptsReturn = true;
		textBoxText.Dock = DockStyle.Fill;
		textBoxText.Location = new Point(11, 24);
		textBoxText.Multiline = true;
		textBoxText.Name = "textBoxText";
		textBoxText.Size = new Size(458, 94);
		textBoxText.TabIndex = 1;
		this.AutoScaleDimensions = new SizeF(6f, 13f);
		this.AutoScaleMode = AutoScaleMode.Font;
		this.Controls.Add(tableLayoutPanelMain);
		this.Name = "PanelChartAxisTitle";
		this.Size = new Size(480, 480);
		tableLayoutPanelMain.ResumeLayout(false);
		tableLayoutPanelMain.PerformLayout();
		tableLayoutPanelButtons.ResumeLayout(false);
		tableLayoutPanelButtons.PerformLayout();
		this.ResumeLayout(false);
	}
}

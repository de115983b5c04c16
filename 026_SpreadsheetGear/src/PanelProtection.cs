/*
 * A panel with two check boxes edits the Locked and hidden-formula protection flags of the panel's
 * target. A ProtectionCheckBoxEditor owns both boxes and handles loading and writing their values.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

internal class PanelProtection : ExplorerPanel
{
	private ProtectionCheckBoxEditor protectionEditor;

	private IContainer components;

	private TableLayoutPanel tableLayoutPanelMain;

	private ExplorerCheckBox checkBoxLocked;

	private ExplorerCheckBox checkBoxFormulaHidden;

	private Label labelNotes;

	public PanelProtection()
		: this(null)
	{
	}

	internal PanelProtection(PanelContext A_0)
		: base(A_0)
	{
		this.InitializeComponent();
		base.InitializePanel();
		// The editor is created after InitializeComponent, because it needs both check boxes to
		// exist.
		this.protectionEditor = new ProtectionCheckBoxEditor(base.GetTarget(), this, this.checkBoxLocked, this.checkBoxFormulaHidden);
	}

	/// <summary>
	/// The base refresh is replaced, so only the editor reloads values on refresh.
	/// </summary>
	internal override void RefreshPanel()
	{
		this.protectionEditor.LoadValues();
	}

	internal override string PanelDescription
	{
		get
		{
			return "Select protection options";
		}
	}

	protected override void Dispose(bool disposing)
	{
		if (disposing && this.components != null)
		{
			this.components.Dispose();
		}
		base.Dispose(disposing);
	}

	private void InitializeComponent()
	{
		this.tableLayoutPanelMain = new TableLayoutPanel();
		this.checkBoxLocked = new ExplorerCheckBox();
		this.labelNotes = new Label();
		this.checkBoxFormulaHidden = new ExplorerCheckBox();
		this.tableLayoutPanelMain.SuspendLayout();
		base.SuspendLayout();
		// tableLayoutPanelMain
		this.tableLayoutPanelMain.ColumnCount = 1;
		this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelMain.Controls.Add(this.checkBoxLocked, 0, 0);
		this.tableLayoutPanelMain.Controls.Add(this.labelNotes, 0, 3);
		this.tableLayoutPanelMain.Controls.Add(this.checkBoxFormulaHidden, 0, 1);
		this.tableLayoutPanelMain.Dock = DockStyle.Fill;
		this.tableLayoutPanelMain.Location = new Point(0, 0);
		this.tableLayoutPanelMain.Margin = new Padding(0);
		this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		this.tableLayoutPanelMain.Padding = new Padding(8);
		this.tableLayoutPanelMain.RowCount = 4;
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 40f));
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.Size = new Size(480, 480);
		this.tableLayoutPanelMain.TabIndex = 0;
		// checkBoxLocked
		this.checkBoxLocked.AutoSize = true;
		this.checkBoxLocked.Dock = DockStyle.Fill;
		this.checkBoxLocked.Location = new Point(11, 11);
		this.checkBoxLocked.Name = "checkBoxLocked";
		this.checkBoxLocked.Size = new Size(458, 17);
		this.checkBoxLocked.TabIndex = 0;
		this.checkBoxLocked.Text = "&Locked";
		this.checkBoxLocked.UseVisualStyleBackColor = true;
		// labelNotes
		this.labelNotes.AutoSize = true;
		this.labelNotes.Location = new Point(11, 97);
		this.labelNotes.Margin = new Padding(3);
		this.labelNotes.Name = "labelNotes";
		this.labelNotes.Size = new Size(319, 39);
		this.labelNotes.TabIndex = 2;
		this.labelNotes.Text = "You must enable worksheet protection in order for these options to\r\ntake affect.  Use the Workbook Explorer to enable and disable \r\nworksheet protection for any worksheet in a workbook.";
		// checkBoxFormulaHidden
		this.checkBoxFormulaHidden.AutoSize = true;
		this.checkBoxFormulaHidden.Dock = DockStyle.Fill;
		this.checkBoxFormulaHidden.Location = new Point(11, 34);
		this.checkBoxFormulaHidden.Name = "checkBoxFormulaHidden";
		this.checkBoxFormulaHidden.Size = new Size(458, 17);
		this.checkBoxFormulaHidden.TabIndex = 1;
		this.checkBoxFormulaHidden.Text = "H&ide Formulas";
		this.checkBoxFormulaHidden.UseVisualStyleBackColor = true;
		// PanelProtection
		base.AutoScaleDimensions = new SizeF(6f, 13f);
		base.AutoScaleMode = AutoScaleMode.Font;
		base.Controls.Add(this.tableLayoutPanelMain);
		base.Name = "PanelProtection";
		base.Size = new Size(480, 480);
		this.tableLayoutPanelMain.ResumeLayout(false);
		this.tableLayoutPanelMain.PerformLayout();
		base.ResumeLayout(false);
		base.PerformLayout();
	}
}

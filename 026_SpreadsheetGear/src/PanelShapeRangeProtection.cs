/*
 * Shows a protection page with Locked and Lock text check boxes and a note about sheet protection.
 * The constructor hands both boxes to a ShapeLockEditor, and each update is passed straight on to
 * it.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Shapes;
using SpreadsheetGear.Runtime;

class PanelShapeRangeProtection : PanelShapeBase
{
	/// <summary>
	/// Created in the constructor after InitializeComponent, so the check boxes already exist when
	/// they are passed in.
	/// </summary>
	private ShapeLockEditor lockEditor;
	private IContainer components;
	private System.Windows.Forms.TableLayoutPanel tableLayoutPanelMain;
	private XCheckBox checkBoxLocked;
	private XCheckBox checkBoxLockText;
	private System.Windows.Forms.Label labelNotes;
	public PanelShapeRangeProtection() : this(null) {}
	internal PanelShapeRangeProtection(PanelShapeRuntime runtime) : base(runtime)
	{
		InitializeComponent();
		OnPostConstructor();

		this.lockEditor = new ShapeLockEditor(this.GetRuntime(), this, this.checkBoxLocked, this.checkBoxLockText);
	}
	/// <summary>
	/// This panel has no logic of its own here; the lock editor alone refreshes the check boxes.
	/// </summary>
	internal override void OnPeeUpdate()
	{
		this.lockEditor.OnPeeUpdate();
	}

	internal override string TitleText
	{
		get { return "Select protection options"; }
	}

	/// <summary> 
	/// Clean up any resisources being used.
	/// </summary>
	protected override void Dispose( bool disposing )
	{
		// The components container is disposed only when disposing is true and it was created.
		if( disposing && (components != null) )
			components.Dispose();
		base.Dispose( disposing );
	}

	#region Component Designer generated code
	/// <summary> 
	/// Required method for Designer support - do not modify 
	/// the contents of this method with the code editor.
	/// </summary>
	private void InitializeComponent()
	{
		this.tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
		this.checkBoxLocked = new XCheckBox();
		this.labelNotes = new System.Windows.Forms.Label();
		this.checkBoxLockText = new XCheckBox();
		this.tableLayoutPanelMain.SuspendLayout();
		this.SuspendLayout();
		this.tableLayoutPanelMain.ColumnCount = 1;
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
		this.tableLayoutPanelMain.Controls.Add(this.checkBoxLocked, 0, 0);
		this.tableLayoutPanelMain.Controls.Add(this.labelNotes, 0, 3);
		this.tableLayoutPanelMain.Controls.Add(this.checkBoxLockText, 0, 1);
		this.tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Fill;
		this.tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
		this.tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0);
		this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		this.tableLayoutPanelMain.Padding = new System.Windows.Forms.Padding(8);
		this.tableLayoutPanelMain.RowCount = 4;
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40F));
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.Size = new System.Drawing.Size(480, 480);
		this.tableLayoutPanelMain.TabIndex = 0;
		this.checkBoxLocked.AutoSize = true;
		this.checkBoxLocked.Dock = System.Windows.Forms.DockStyle.Fill;
		this.checkBoxLocked.Location = new System.Drawing.Point(11, 11);
		this.checkBoxLocked.Name = "checkBoxLocked";
		this.checkBoxLocked.Size = new System.Drawing.Size(458, 17);
		this.checkBoxLocked.TabIndex = 0;
		this.checkBoxLocked.Text = "&Locked";
		this.checkBoxLocked.UseVisualStyleBackColor = true;
		this.labelNotes.AutoSize = true;
		this.labelNotes.Location = new System.Drawing.Point(11, 97);
		this.labelNotes.Margin = new System.Windows.Forms.Padding(3);
		this.labelNotes.Name = "labelNotes";
		this.labelNotes.Size = new System.Drawing.Size(319, 39);
		this.labelNotes.TabIndex = 2;
		this.labelNotes.Text = "You must enable worksheet protection in order for these options to\r\ntake affect." +
			"  Use the Workbook Explorer to enable and disable \r\nworksheet protection for any w" +
			"orksheet in a workbook.";
		this.checkBoxLockText.AutoSize = true;
		this.checkBoxLockText.Dock = System.Windows.Forms.DockStyle.Fill;
		this.checkBoxLockText.Location = new System.Drawing.Point(11, 34);
		this.checkBoxLockText.Name = "checkBoxLockText";
		this.checkBoxLockText.Size = new System.Drawing.Size(458, 17);
		this.checkBoxLockText.TabIndex = 1;
		this.checkBoxLockText.Text = "Lock &text";
		this.checkBoxLockText.UseVisualStyleBackColor = true;
		this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.Controls.Add(this.tableLayoutPanelMain);
		this.Name = "PanelShapeRangeProtection";
		this.Size = new System.Drawing.Size(480, 480);
		this.tableLayoutPanelMain.ResumeLayout(false);
		this.tableLayoutPanelMain.PerformLayout();
		this.ResumeLayout(false);
		this.PerformLayout();
	}
	#endregion
}

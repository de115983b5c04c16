/// <summary>
/// Summary description for TrialDialog.
/// </summary>
class TrialDialog : System.Windows.Forms.Form
{
	private System.ComponentModel.IContainer components;
	private System.Windows.Forms.TableLayoutPanel tableLayoutPanelMain;
	private System.Windows.Forms.TableLayoutPanel tableLayoutPanelButtons;
	private System.Windows.Forms.Button buttonBuyNow;
	private System.Windows.Forms.Button buttonContinue;
	private System.Windows.Forms.Label labelEvalMessage;

	internal TrialDialog(SpreadsheetGear.IWorkbookSet workbookSet)
	{
		// The wrapper is built from the caller's workbook set before the controls exist and is
		// kept only so OnLoad can pass it to the resize helper.
		this._sampleWorkbookSet = SampleWorkbookSet.Create(workbookSet);
		InitializeComponent();
		Utility.HookupThemingForPre_Vista_Support(this);
		// This replaces the placeholder text the designer puts on the auto-sizing label, so the
		// table cell and the whole auto-sizing dialog grow to fit the message.
		labelEvalMessage.Text = FormatContext.EvaluationMessage;
	}
	private SampleWorkbookSet WorkbookSet { get { return _sampleWorkbookSet; } }
	private SampleWorkbookSet _sampleWorkbookSet;

	protected override void OnLoad(System.EventArgs e)
	{
		base.OnLoad(e);
		// This runs after base.OnLoad, when the message text set in the constructor is already in
		// place.
		Utility.AutoResizeForLargerLocalizedStrings(this.WorkbookSet, this, true);
	}

	void buttonBuyNow_Click(object sender, System.EventArgs e)
	{
		// Enter also lands here, because this button is the form's AcceptButton. The button sets
		// no DialogResult, so the dialog stays open, and only Continue (DialogResult.Cancel, also
		// the CancelButton) closes it.
		TrialSupport.OpenPurchasePage();
	}
    protected override void Dispose(bool disposing)
    {
      if (disposing && components != null)
        components.Dispose();
      base.Dispose( disposing );
    }
    #region Windows Form Designer generated code
    private void InitializeComponent()
	{
		this.tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
		this.tableLayoutPanelButtons = new System.Windows.Forms.TableLayoutPanel();
		this.buttonBuyNow = new System.Windows.Forms.Button();
		this.buttonContinue = new System.Windows.Forms.Button();
		this.labelEvalMessage = new System.Windows.Forms.Label();
		this.tableLayoutPanelMain.SuspendLayout();
		this.tableLayoutPanelButtons.SuspendLayout();
		this.SuspendLayout();
		// 
		// tableLayoutPanelMain
		// 
		this.tableLayoutPanelMain.AutoSize = true;
		this.tableLayoutPanelMain.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelMain.ColumnCount = 1;
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelButtons, 0, 1);
		this.tableLayoutPanelMain.Controls.Add(this.labelEvalMessage, 0, 0);
		this.tableLayoutPanelMain.Location = new System.Drawing.Point(10, 10);
		this.tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(10);
		this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		this.tableLayoutPanelMain.RowCount = 2;
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.Size = new System.Drawing.Size(165, 68);
		this.tableLayoutPanelMain.TabIndex = 0;
		// 
		// tableLayoutPanelButtons
		// 
		this.tableLayoutPanelButtons.Anchor = (System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right);
		this.tableLayoutPanelButtons.AutoSize = true;
		this.tableLayoutPanelButtons.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelButtons.ColumnCount = 3;
		this.tableLayoutPanelButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelButtons.Controls.Add(this.buttonBuyNow, 0, 0);
		this.tableLayoutPanelButtons.Controls.Add(this.buttonContinue, 2, 0);
		this.tableLayoutPanelButtons.Location = new System.Drawing.Point(3, 36);
		this.tableLayoutPanelButtons.Margin = new System.Windows.Forms.Padding(3, 3, 0, 3);
		this.tableLayoutPanelButtons.Name = "tableLayoutPanelButtons";
		this.tableLayoutPanelButtons.RowCount = 1;
		this.tableLayoutPanelButtons.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelButtons.Size = new System.Drawing.Size(162, 29);
		this.tableLayoutPanelButtons.TabIndex = 1;
		// 
		// buttonBuyNow
		// 
		this.buttonBuyNow.AutoSize = true;
		this.buttonBuyNow.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.buttonBuyNow.Location = new System.Drawing.Point(3, 3);
		this.buttonBuyNow.MinimumSize = new System.Drawing.Size(75, 0);
		this.buttonBuyNow.Name = "buttonBuyNow";
		this.buttonBuyNow.Size = new System.Drawing.Size(75, 23);
		this.buttonBuyNow.TabIndex = 0;
		this.buttonBuyNow.Text = "&Buy Now";
		this.buttonBuyNow.UseVisualStyleBackColor = true;
		this.buttonBuyNow.Click += new System.EventHandler(this.buttonBuyNow_Click);
		// 
		// buttonContinue
		// 
		this.buttonContinue.AutoSize = true;
		this.buttonContinue.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.buttonContinue.DialogResult = System.Windows.Forms.DialogResult.Cancel;
		this.buttonContinue.Location = new System.Drawing.Point(84, 3);
		this.buttonContinue.MinimumSize = new System.Drawing.Size(75, 0);
		this.buttonContinue.Name = "buttonContinue";
		this.buttonContinue.Size = new System.Drawing.Size(75, 23);
		this.buttonContinue.TabIndex = 1;
		this.buttonContinue.Text = "&Continue";
		this.buttonContinue.UseVisualStyleBackColor = true;
		// 
		// labelEvalMessage
		// 
		this.labelEvalMessage.AutoSize = true;
		this.labelEvalMessage.Location = new System.Drawing.Point(3, 10);
		this.labelEvalMessage.Margin = new System.Windows.Forms.Padding(3, 10, 3, 10);
		this.labelEvalMessage.Name = "labelEvalMessage";
		this.labelEvalMessage.Size = new System.Drawing.Size(100, 13);
		this.labelEvalMessage.TabIndex = 0;
		this.labelEvalMessage.Text = "Eval Message Here";
		// 
		// TrialDialog
		// 
		this.AcceptButton = this.buttonBuyNow;
		this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.AutoSize = true;
		this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.CancelButton = this.buttonContinue;
		this.ClientSize = new System.Drawing.Size(321, 206);
		this.Controls.Add(this.tableLayoutPanelMain);
		this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
		this.MaximizeBox = false;
		this.MinimizeBox = false;
		this.Name = "TrialDialog";
		this.ShowIcon = false;
		this.ShowInTaskbar = false;
		this.Text = "SpreadsheetGear Evaluation Version";
		this.tableLayoutPanelMain.ResumeLayout(false);
		this.tableLayoutPanelMain.PerformLayout();
		this.tableLayoutPanelButtons.ResumeLayout(false);
		this.tableLayoutPanelButtons.PerformLayout();
		this.ResumeLayout(false);
		this.PerformLayout();

	}
	#endregion
}

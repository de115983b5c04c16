/*
 * Lets the user choose one of the given forms by title. The constructor fills the list box with
 * each form's Text, in array order, and selects the active window's title. After OK or a
 * double-click closes the dialog, SelectedWindow maps the selected list index back to the same
 * position in the forms array. That mapping works only because items are added in the same order
 * as the array.
 */
using System.Windows.Forms;

/// <summary>
/// Summary description for WindowsDialog.
/// </summary>
internal class WindowsDialog : System.Windows.Forms.Form
{
    private readonly SampleWorkbookSet _sampleWorkbookSet;
    /// <summary>
    /// Indexes in this array match the list box items one for one.
    /// </summary>
    private readonly System.Windows.Forms.Form[] _forms;
    private System.ComponentModel.IContainer components;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanelMain;
    private System.Windows.Forms.Label labelBasicShapes;
    private System.Windows.Forms.Button buttonCancel;
    private System.Windows.Forms.ListBox listBoxWindow;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanelButtons;
    private System.Windows.Forms.Button buttonOK;

    internal WindowsDialog(SpreadsheetGear.IWorkbookSet workbookSet, System.Windows.Forms.Form[] forms,
        Form activeWindow)
    {
        this._sampleWorkbookSet = SampleWorkbookSet.Create(workbookSet);
        this._forms = forms;

        InitializeComponent();
        Utility.HookupThemingForPre_Vista_Support(this);

        foreach (System.Windows.Forms.Form form in forms)
            listBoxWindow.Items.Add(form.Text);

        // Selection matches by text, so with duplicate titles the first match wins. If no title
        // matches, SelectedIndex stays -1 and SelectedWindow throws.
        listBoxWindow.SelectedItem = activeWindow.Text;
    }

    internal System.Windows.Forms.Form SelectedWindow { get { return _forms[listBoxWindow.SelectedIndex]; } }
    private SampleWorkbookSet WorkbookSet { get { return _sampleWorkbookSet; } }

    protected override void OnLoad(System.EventArgs e)
    {
        base.OnLoad(e);
        // Starting nine rows above the selection keeps it in view: index 15 gives TopIndex 6, and
        // index 4 gives 0.
        Utility.AutoResizeForLargerLocalizedStrings(this.WorkbookSet, this, true);

        // Make sure the selected item is visible
        listBoxWindow.TopIndex = System.Math.Max(0, listBoxWindow.SelectedIndex - 9);
    }
    /// <summary>
    /// Setting DialogResult closes the modal dialog with OK, like the OK button.
    /// </summary>
    private void listBoxWindow_DoubleClick(object sender, System.EventArgs e)
    {
        DialogResult = System.Windows.Forms.DialogResult.OK;
    }
    /// <summary>
    /// The OK button sets no DialogResult of its own, so this handler is what closes the dialog.
    /// </summary>
    private void OKButton_Click(object sender, System.EventArgs e)
    {
        DialogResult = System.Windows.Forms.DialogResult.OK;
    }
    protected override void Dispose(bool disposing)
    {
        if (disposing && components != null)
            components.Dispose();
        base.Dispose(disposing);
    }

    #region Windows Form Designer generated code

    /// <summary>
    /// The buttons sit in row 3, while row 2 stays empty and serves as a 10-pixel spacer above
    /// them.
    /// </summary>
    private void InitializeComponent()
    {
        this.tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
        this.labelBasicShapes = new System.Windows.Forms.Label();
        this.listBoxWindow = new System.Windows.Forms.ListBox();
        this.tableLayoutPanelButtons = new System.Windows.Forms.TableLayoutPanel();
        this.buttonCancel = new System.Windows.Forms.Button();
        this.buttonOK = new System.Windows.Forms.Button();
        this.tableLayoutPanelMain.SuspendLayout();
        this.tableLayoutPanelButtons.SuspendLayout();
        this.SuspendLayout();
        // 
        // tableLayoutPanelMain
        // 
        this.tableLayoutPanelMain.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
        this.tableLayoutPanelMain.AutoSize = true;
        this.tableLayoutPanelMain.ColumnCount = 1;
        this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.tableLayoutPanelMain.Controls.Add(this.labelBasicShapes, 0, 0);
        this.tableLayoutPanelMain.Controls.Add(this.listBoxWindow, 0, 1);
        this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelButtons, 0, 3);
        this.tableLayoutPanelMain.Location = new System.Drawing.Point(10, 10);
        this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
        this.tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(10);
        this.tableLayoutPanelMain.RowCount = 4;
        this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(
            new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
        this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(
            new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
        this.tableLayoutPanelMain.Size = new System.Drawing.Size(301, 198);
        this.tableLayoutPanelMain.TabIndex = 0;
        // 
        // labelBasicShapes
        // 
        this.labelBasicShapes.AutoSize = true;
        this.labelBasicShapes.Location = new System.Drawing.Point(3, 0);
        this.labelBasicShapes.Name = "labelBasicShapes";
        this.labelBasicShapes.Size = new System.Drawing.Size(129, 13);
        this.labelBasicShapes.TabIndex = 0;
        this.labelBasicShapes.Text = "&Select window to activate";
        // 
        // listBoxWindow
        // 
        this.listBoxWindow.FormattingEnabled = true;
        this.listBoxWindow.Location = new System.Drawing.Point(3, 16);
        this.listBoxWindow.Name = "listBoxWindow";
        this.listBoxWindow.Size = new System.Drawing.Size(295, 134);
        this.listBoxWindow.TabIndex = 1;
        this.listBoxWindow.DoubleClick += new System.EventHandler(this.listBoxWindow_DoubleClick);
        // 
        // tableLayoutPanelButtons
        // 
        this.tableLayoutPanelButtons.Anchor = (System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right);
        this.tableLayoutPanelButtons.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
        this.tableLayoutPanelButtons.AutoSize = true;
        this.tableLayoutPanelButtons.ColumnCount = 2;
        this.tableLayoutPanelButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.tableLayoutPanelButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.tableLayoutPanelButtons.Controls.Add(this.buttonCancel, 1, 0);
        this.tableLayoutPanelButtons.Controls.Add(this.buttonOK, 0, 0);
        this.tableLayoutPanelButtons.Location = new System.Drawing.Point(136, 166);
        this.tableLayoutPanelButtons.Name = "tableLayoutPanelButtons";
        this.tableLayoutPanelButtons.RowCount = 1;
        this.tableLayoutPanelButtons.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelButtons.Size = new System.Drawing.Size(162, 29);
        this.tableLayoutPanelButtons.TabIndex = 2;
        // 
        // buttonCancel
        // 
        this.buttonCancel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
        this.buttonCancel.AutoSize = true;
        this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
        this.buttonCancel.Location = new System.Drawing.Point(84, 3);
        this.buttonCancel.MinimumSize = new System.Drawing.Size(75, 0);
        this.buttonCancel.Name = "buttonCancel";
        this.buttonCancel.Size = new System.Drawing.Size(75, 23);
        this.buttonCancel.TabIndex = 1;
        this.buttonCancel.Text = "Cancel";
        this.buttonCancel.UseVisualStyleBackColor = true;
        // 
        // buttonOK
        // 
        this.buttonOK.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
        this.buttonOK.AutoSize = true;
        this.buttonOK.Location = new System.Drawing.Point(3, 3);
        this.buttonOK.MinimumSize = new System.Drawing.Size(75, 0);
        this.buttonOK.Name = "buttonOK";
        this.buttonOK.Size = new System.Drawing.Size(75, 23);
        this.buttonOK.TabIndex = 0;
        this.buttonOK.Text = "OK";
        this.buttonOK.UseVisualStyleBackColor = true;
        this.buttonOK.Click += new System.EventHandler(this.OKButton_Click);
        // 
        // WindowsDialog
        // 
        this.AcceptButton = this.buttonOK;
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.AutoSize = true;
        this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
        this.CancelButton = this.buttonCancel;
        this.ClientSize = new System.Drawing.Size(330, 235);
        this.Controls.Add(this.tableLayoutPanelMain);
        this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
        this.MaximizeBox = false;
        this.MinimizeBox = false;
        this.Name = "WindowsDialog";
        this.ShowIcon = false;
        this.ShowInTaskbar = false;
        this.Text = "Windows";
        this.tableLayoutPanelMain.ResumeLayout(false);
        this.tableLayoutPanelMain.PerformLayout();
        this.tableLayoutPanelButtons.ResumeLayout(false);
        this.tableLayoutPanelButtons.PerformLayout();
        this.ResumeLayout(false);
        this.PerformLayout();
    }

    #endregion
}

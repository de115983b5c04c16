/// <summary>
/// Shows and edits the RefersTo formula of a single defined name in one text box. SetName stores
/// the name and refreshes the panel. LoadControls copies RefersTo into the box, and ApplyChange and
/// ValidateControl write edited text back to the name. LoadControls and Title read definedName
/// without a check, so SetName must come first.
/// </summary>
internal class PanelName : PanelBase {
    private SpreadsheetGear.IName definedName;
    private TextBoxHandler refersToHandler;
    private System.ComponentModel.IContainer components;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanelMain;
    private LabelSeparatorControl lineLabelFormula;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanelFormula;
    private System.Windows.Forms.Label labelRefersTo;
    private System.Windows.Forms.TextBox textBoxRefersTo;

    public PanelName() : this((SplPanel)null) {
    }

    /// <summary>
    /// Constructor for internal use</summary>
    internal PanelName(SplPanel panel) : base(panel) {
        InitializeComponent();
        this.InitializeAsMicrosoftStyle();
        refersToHandler = AddTextBoxHandler(this.textBoxRefersTo, true);
    }

    internal void SetName(SpreadsheetGear.IName name) {
        definedName = name;
        base.RefreshPanel();
    }

    internal override void LoadControls() {
        // After this programmatic load, ResetModified is called on the handler so the loaded text
        // starts out unmodified.
        this.textBoxRefersTo.Text = definedName.RefersTo;
        ((IControlHandler)this.refersToHandler).ResetModified();
    }

    internal override void ApplyChange(object source) {
        if (source == this.textBoxRefersTo) {
            definedName.RefersTo = this.textBoxRefersTo.Text;
        }
    }

    internal override bool ValidateControl(object control) {
        // The text is written only when it differs from RefersTo. Any exception makes the result
        // false, whether it comes from the RefersTo setter or from a control that is not a
        // TextBox, which leaves textBox null.
        bool result = true;
        try {
            System.Windows.Forms.TextBox textBox = control as System.Windows.Forms.TextBox;
            string text = textBox.Text;
            if (textBox == this.textBoxRefersTo && !string.Equals(definedName.RefersTo, text)) {
                definedName.RefersTo = text;
            }
        }
        catch (System.Exception)
        {
            result = false;
        }
        return result;
    }

    /// <summary>
    /// Get a user friendly title.</summary>
    internal override string Title {
        get {
            return string.Format("Set defined name options, or right click {0} for available actions", definedName.Name);
        }
    }

    /// <summary>
    /// Dispose on panel.</summary>
    protected override void Dispose(bool disposing) {
        if (disposing && components != null) {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    /// <summary>
    /// Initialize designer items.</summary>
    private void InitializeComponent() {
        this.tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
        this.lineLabelFormula = new LabelSeparatorControl();
        this.tableLayoutPanelFormula = new System.Windows.Forms.TableLayoutPanel();
        this.labelRefersTo = new System.Windows.Forms.Label();
        this.textBoxRefersTo = new System.Windows.Forms.TextBox();
        this.tableLayoutPanelMain.SuspendLayout();
        this.tableLayoutPanelFormula.SuspendLayout();
        this.SuspendLayout();
        // 
        // tableLayoutPanelMain
        // 
        this.tableLayoutPanelMain.ColumnCount = 1;
        this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
        this.tableLayoutPanelMain.Controls.Add(this.lineLabelFormula, 0, 0);
        this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelFormula, 0, 1);
        this.tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Fill;
        this.tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
        this.tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0);
        this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
        this.tableLayoutPanelMain.Padding = new System.Windows.Forms.Padding(8, 5, 8, 8);
        this.tableLayoutPanelMain.RowCount = 2;
        this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelMain.Size = new System.Drawing.Size(480, 480);
        this.tableLayoutPanelMain.TabIndex = 0;
        // 
        // lineLabelFormula
        // 
        this.lineLabelFormula.Dock = System.Windows.Forms.DockStyle.Top;
        this.lineLabelFormula.Location = new System.Drawing.Point(11, 8);
        this.lineLabelFormula.Name = "lineLabelFormula";
        this.lineLabelFormula.Size = new System.Drawing.Size(458, 15);
        this.lineLabelFormula.TabIndex = 0;
        this.lineLabelFormula.TabStop = false;
        this.lineLabelFormula.Text = "Defined name formula";
        // 
        // tableLayoutPanelFormula
        // 
        this.tableLayoutPanelFormula.ColumnCount = 2;
        this.tableLayoutPanelFormula.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.tableLayoutPanelFormula.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
        this.tableLayoutPanelFormula.Controls.Add(this.labelRefersTo, 0, 0);
        this.tableLayoutPanelFormula.Controls.Add(this.textBoxRefersTo, 1, 0);
        this.tableLayoutPanelFormula.Dock = System.Windows.Forms.DockStyle.Fill;
        this.tableLayoutPanelFormula.Location = new System.Drawing.Point(11, 29);
        this.tableLayoutPanelFormula.Name = "tableLayoutPanelFormula";
        this.tableLayoutPanelFormula.RowCount = 2;
        this.tableLayoutPanelFormula.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelFormula.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
        this.tableLayoutPanelFormula.Size = new System.Drawing.Size(458, 440);
        this.tableLayoutPanelFormula.TabIndex = 1;
        // 
        // labelRefersTo
        // 
        this.labelRefersTo.Anchor = System.Windows.Forms.AnchorStyles.Left;
        this.labelRefersTo.AutoSize = true;
        this.labelRefersTo.Location = new System.Drawing.Point(3, 6);
        this.labelRefersTo.Name = "labelRefersTo";
        this.labelRefersTo.Size = new System.Drawing.Size(53, 13);
        this.labelRefersTo.TabIndex = 0;
        this.labelRefersTo.Text = "&Refers to:";
        // 
        // textBoxRefersTo
        // 
        this.textBoxRefersTo.Dock = System.Windows.Forms.DockStyle.Fill;
        this.textBoxRefersTo.Location = new System.Drawing.Point(62, 3);
        this.textBoxRefersTo.Name = "textBoxRefersTo";
        this.textBoxRefersTo.Size = new System.Drawing.Size(393, 20);
        this.textBoxRefersTo.TabIndex = 1;
        // 
        // PanelName
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.Controls.Add(this.tableLayoutPanelMain);
        this.Name = "PanelName";
        this.Size = new System.Drawing.Size(480, 480);
        this.tableLayoutPanelMain.ResumeLayout(false);
        this.tableLayoutPanelFormula.ResumeLayout(false);
        this.tableLayoutPanelFormula.PerformLayout();
        this.ResumeLayout(false);

    }
}

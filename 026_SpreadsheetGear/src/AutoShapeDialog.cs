/*
 * Shows three AutoShapePicker grids (basic shapes, arrows, flowchart) in a fixed dialog and
 * records the shape type the user clicks. The constructor builds the layout and then gives each
 * picker its group. It wires all three pickers to one click handler. A click stores the clicked
 * picker's type and sets DialogResult to OK, which closes a form shown with ShowDialog. Cancel
 * closes through the button's own DialogResult and leaves SelectedShapeType at the NoShape
 * sentinel.
 */
using System.Drawing;
using System.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Shapes;
using SpreadsheetGear.Windows.Forms;
using System.ComponentModel;

internal class AutoShapeDialog : Form
{
    #region Private Members

    private WorkbookSetContext context;
    private SpreadsheetGear.Shapes.AutoShapeType selectedShapeType;
    private IContainer components = null;
    private TableLayoutPanel tableLayoutPanelMain;
    private Label labelBasicShapes;
    private System.Windows.Forms.Label labelFlowchart;
    private AutoShapePicker autoShapePickerBasicShapes;
    private AutoShapePicker autoShapePickerFlowchart;
    private System.Windows.Forms.Button buttonCancel;
    private AutoShapePicker autoShapePickerArrows;
    private System.Windows.Forms.Label labelArrows;

    #endregion

    #region Constructor

    internal AutoShapeDialog(SpreadsheetGear.IWorkbookSet workbookSet)
    {
        context = WorkbookSetContext.Get(workbookSet);
        InitializeComponent();
        UIHelper.ApplyDialogStyle(this);
        // Starts at the sentinel so HasSelectedShape stays false until an item is clicked.
        selectedShapeType = AutoShapePicker.NoShape;
        // Configure the pickers so only their AutoShapeTypes show.
        autoShapePickerBasicShapes.ShapeGroup = AutoShapeGroup.BasicShapes;
        // All three pickers share one handler; the sender tells it which picker was clicked.
        autoShapePickerBasicShapes.AddItemClickHandler(this.OnAutoShapeClick);
        autoShapePickerArrows.ShapeGroup = AutoShapeGroup.Arrows;
        autoShapePickerArrows.AddItemClickHandler(this.OnAutoShapeClick);
        this.autoShapePickerFlowchart.ShapeGroup = AutoShapeGroup.Flowchart;
        this.autoShapePickerFlowchart.AddItemClickHandler(this.OnAutoShapeClick);
    }

    #endregion

    #region Internal Properties

    internal SpreadsheetGear.Shapes.AutoShapeType SelectedShapeType
    {
        get { return this.selectedShapeType; }
    }

    internal bool HasSelectedShape
    {
        // True only after OnAutoShapeClick has stored a type; closing with Cancel keeps the
        // sentinel.
        get { return (this.SelectedShapeType != AutoShapePicker.NoShape); }
    }

    #endregion

    #region Private Properties

    private WorkbookSetContext Context
    {
        get { return this.context; }
    }

    #endregion

    #region Protected/Internal/Private Members

    protected override void OnLoad(System.EventArgs e)
    {
        base.OnLoad(e);

        // Runs after base.OnLoad, so Load event handlers have already run.
        UIHelper.InitializeDialog(this.Context, this, true);
    }

    private void OnAutoShapeClick(object sender, System.EventArgs e)
    {
        AutoShapePicker autoShapePicker = sender as AutoShapePicker;
        // Save the selected AutoShape and close the dialog.
        this.selectedShapeType = autoShapePicker.SelectedShapeType;
        // Setting DialogResult closes the dialog; buttonCancel gives Cancel on its own.
        this.DialogResult = DialogResult.OK;
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing && (this.components != null))
            this.components.Dispose();
        base.Dispose(disposing);
    }
       
    #region Windows Form Designer generated code

    /// <summary>
    /// Column 1 and row 2 are fixed 10-pixel gaps between the picker groups, and Cancel shares row
    /// 4 with the flowchart picker.
    /// </summary>
    private void InitializeComponent()
    {
        this.tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
        this.buttonCancel = new System.Windows.Forms.Button();
        this.labelBasicShapes = new System.Windows.Forms.Label();
        this.autoShapePickerBasicShapes = new AutoShapePicker();
        this.labelArrows = new System.Windows.Forms.Label();
        this.autoShapePickerArrows = new AutoShapePicker();
        this.labelFlowchart = new System.Windows.Forms.Label();
        this.autoShapePickerFlowchart = new AutoShapePicker();
        this.tableLayoutPanelMain.SuspendLayout();
        this.SuspendLayout();
        // 
        // tableLayoutPanelMain
        // 
        this.tableLayoutPanelMain.AutoSize = true;
        this.tableLayoutPanelMain.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        this.tableLayoutPanelMain.ColumnCount = 3;
        this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 10F));
        this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        this.tableLayoutPanelMain.Controls.Add(this.buttonCancel, 2, 4);
        this.tableLayoutPanelMain.Controls.Add(this.labelBasicShapes, 0, 0);
        this.tableLayoutPanelMain.Controls.Add(this.autoShapePickerBasicShapes, 0, 1);
        this.tableLayoutPanelMain.Controls.Add(this.labelArrows, 2, 0);
        this.tableLayoutPanelMain.Controls.Add(this.autoShapePickerArrows, 2, 1);
        this.tableLayoutPanelMain.Controls.Add(this.labelFlowchart, 0, 3);
        this.tableLayoutPanelMain.Controls.Add(this.autoShapePickerFlowchart, 0, 4);
        this.tableLayoutPanelMain.Location = new System.Drawing.Point(10, 10);
        this.tableLayoutPanelMain.Margin = new Padding(10);
        this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
        this.tableLayoutPanelMain.RowCount = 5;
        this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
        this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
        this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
        this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
        this.tableLayoutPanelMain.Size = new System.Drawing.Size(318, 272);
        this.tableLayoutPanelMain.TabIndex = 0;
        // 
        // buttonCancel
        // 
        this.buttonCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
        this.buttonCancel.AutoSize = true;
        this.buttonCancel.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        this.buttonCancel.DialogResult = DialogResult.Cancel;
        this.buttonCancel.Location = new System.Drawing.Point(240, 246);
        this.buttonCancel.MinimumSize = new System.Drawing.Size(75, 0);
        this.buttonCancel.Name = "buttonCancel";
        this.buttonCancel.Size = new System.Drawing.Size(75, 23);
        this.buttonCancel.TabIndex = 0;
        this.buttonCancel.Text = "Cancel";
        this.buttonCancel.UseVisualStyleBackColor = true;
        // 
        // labelBasicShapes
        // 
        this.labelBasicShapes.AutoSize = true;
        this.labelBasicShapes.Location = new System.Drawing.Point(3, 0);
        this.labelBasicShapes.Name = "labelBasicShapes";
        this.labelBasicShapes.Size = new System.Drawing.Size(73, 13);
        this.labelBasicShapes.TabIndex = 0;
        this.labelBasicShapes.Text = "&Basic shapes:";
        // 
        // autoShapePickerBasicShapes
        // 
        this.autoShapePickerBasicShapes.Location = new System.Drawing.Point(3, 16);
        this.autoShapePickerBasicShapes.Name = "autoShapePickerBasicShapes";
        this.autoShapePickerBasicShapes.Size = new System.Drawing.Size(148, 112);
        this.autoShapePickerBasicShapes.TabIndex = 1;
        this.autoShapePickerBasicShapes.Text = "autoShapePicker1";
        // 
        // labelArrows
        // 
        this.labelArrows.AutoSize = true;
        this.labelArrows.Location = new System.Drawing.Point(167, 0);
        this.labelArrows.Name = "labelArrows";
        this.labelArrows.Size = new System.Drawing.Size(42, 13);
        this.labelArrows.TabIndex = 2;
        this.labelArrows.Text = "&Arrows:";
        // 
        // autoShapePickerArrows
        // 
        this.autoShapePickerArrows.Location = new System.Drawing.Point(167, 16);
        this.autoShapePickerArrows.Name = "autoShapePickerArrows";
        this.autoShapePickerArrows.Size = new System.Drawing.Size(148, 112);
        this.autoShapePickerArrows.TabIndex = 3;
        this.autoShapePickerArrows.Text = "autoShapePicker1";
        // 
        // labelFlowchart
        // 
        this.labelFlowchart.AutoSize = true;
        this.labelFlowchart.Location = new System.Drawing.Point(3, 141);
        this.labelFlowchart.Name = "labelFlowchart";
        this.labelFlowchart.Size = new System.Drawing.Size(56, 13);
        this.labelFlowchart.TabIndex = 4;
        this.labelFlowchart.Text = "&Flowchart:";
        // 
        // autoShapePickerFlowchart
        // 
        this.autoShapePickerFlowchart.Location = new System.Drawing.Point(3, 157);
        this.autoShapePickerFlowchart.Name = "autoShapePickerFlowchart";
        this.autoShapePickerFlowchart.Size = new System.Drawing.Size(148, 112);
        this.autoShapePickerFlowchart.TabIndex = 5;
        this.autoShapePickerFlowchart.Text = "autoShapePicker2";
        // 
        // AutoShapeDialog
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.AutoSize = true;
        this.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        this.CancelButton = this.buttonCancel;
        this.ClientSize = new System.Drawing.Size(352, 315);
        this.Controls.Add(this.tableLayoutPanelMain);
        this.FormBorderStyle = FormBorderStyle.FixedDialog;
        this.MaximizeBox = false;
        this.MinimizeBox = false;
        this.Name = "AutoShapeDialog";
        this.ShowIcon = false;
        this.ShowInTaskbar = false;
        this.Text = "Insert AutoShape";
        this.tableLayoutPanelMain.ResumeLayout(false);
        this.tableLayoutPanelMain.PerformLayout();
        this.ResumeLayout(false);
        this.PerformLayout();

    }

    #endregion
    #endregion
}

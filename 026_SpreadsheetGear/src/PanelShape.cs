/*
 * Displays the string form of one shape in a borderless multiline text box that fills the panel
 * and has both scroll bars. SetShape stores the shape and then calls base 周. The 佅 override copies
 * shape.ToString() into the box, so a shape must be set before 佅 runs. Selections passed to 偌 are
 * ignored.
 */
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;

using SpreadsheetGear.Shapes;
#pragma warning disable 0618
#pragma warning disable 1591
internal class PanelShape : 䨢
{
    private IShape shape;
    private TextBox textBoxShapeInfo;
    private System.ComponentModel.IContainer components;

    public PanelShape() : this(null)
    {
    }

    internal PanelShape(絜 document) : base(document)
    {
        InitializeComponent();
        // Built in code after InitializeComponent and docked to fill the panel.
        this.textBoxShapeInfo = new TextBox();
        this.textBoxShapeInfo.Multiline = true;
        this.textBoxShapeInfo.ScrollBars = ScrollBars.Both;
        this.textBoxShapeInfo.BorderStyle = BorderStyle.None;
        this.textBoxShapeInfo.Dock = DockStyle.Fill;
        this.Controls.Add(this.textBoxShapeInfo);
    }

    internal void SetShape(IShape newShape)
    {
        shape = newShape;
        base.周();
    }

    internal override void 佅()
    {
        // Throws NullReferenceException when no shape has been set.
        this.textBoxShapeInfo.Text = shape.ToString();
    }

    internal override void 偌(object selection)
    {
    }

    internal override string 䰰()
    {
        return "Shape information (Debug Build Only)";
    }

    /// <param name="disposing"><c>true</c> if managed resources should be disposed; otherwise, <c>false</c>.</param>
    protected override void Dispose(bool disposing)
    {
        if (disposing && (components != null))
            components.Dispose();
        base.Dispose(disposing);
    }

    #region Component Designer generated code

    private void InitializeComponent()
    {
            this.SuspendLayout();
            // 
            // PanelShape
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoScroll = true;
            this.Name = "PanelShape";
            this.Size = new System.Drawing.Size(271, 286);
            this.ResumeLayout(false);
    }
    #endregion
}
#pragma warning restore 0618
#pragma warning restore 1591

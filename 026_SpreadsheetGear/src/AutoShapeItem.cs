/*
 * Represents one AutoShape type as an item in a picker. Each time ShapeType is read, the item
 * turns its index into a type through the shared ShapeProvider. Draw shrinks the item cell by 18%
 * of its width on each side. It fits the shape outline into what is left, strokes the outline,
 * then draws the item text in the shrunk box.
 */
using System.Drawing;
using System.Windows.Forms;
using SpreadsheetGear.Shapes;

internal class AutoShapeItem : MenuItemBase
{
    #region Private Members

    private ShapeProvider shapeProvider;

    #endregion

    #region Constructor

    internal AutoShapeItem(ShapeProvider provider, int index)
        : base(index)
    {
        this.shapeProvider = provider;  
    }

    #endregion

    #region Internal Methods

    internal AutoShapeType ShapeType
    {
        // The type is looked up each time, so a change to the provider's group shows without
        // rebuilding the items.
        get { return this.shapeProvider.GetShapeType(this.GetIndex()); }
    }

    internal override string DisplayText
    {
        get { return this.ShapeType.ToString(); }
    }

    internal override void Draw(ItemPainter painter, Graphics graphics, ScaleMetrics metrics, Rectangle bounds, bool selected, bool highlighted)
    {
        // Get the rectangle used to draw the autoshape.
        int inset = bounds.Width * 18 / 100;
        // Example: a 40-pixel-wide cell gives inset 40*18/100 = 7 and shrink 15, so the shape box
        // starts 7 pixels in and is 25 wide. The height loses the same 15, because the inset comes
        // from the width alone.
        int shrink = inset*2 + 1;
        bounds.X += inset; bounds.Y += inset; bounds.Width -= shrink; bounds.Height -= shrink;
       
        // Get the autoshape as a GraphicsPath.
        System.Drawing.Drawing2D.GraphicsPath path = (AutoShapeInfo.HasSpecialPath(this.ShapeType)) 
            ? ShapePath.Create(this.ShapeType, false) 
            : ShapePath.Create(this.ShapeType);
        ShapePath.FitToBounds(path, bounds, 0d, false, false);

        using (path)
        {
            // Pen color adjusts for highlight.
            Pen pen = (highlighted) ? SystemPens.ControlText : SystemPens.ControlDark;
            // The path is disposed right after it is stroked.
            graphics.DrawPath(pen, path);
        }

        // Inherited code that renders the text.
        this.DrawText(graphics, bounds, selected, highlighted);
    }

    #endregion
}

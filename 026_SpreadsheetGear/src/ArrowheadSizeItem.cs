/*
 * A menu item that stands for one arrowhead size and paints a sample arrow drawn at that size.
 * Style and color are read from the owning ArrowheadSizeLayout at paint time, so changing either
 * on the layout changes every item's sample on the next paint.
 */
using System.Drawing;

using SpreadsheetGear;
using SpreadsheetGear.Shapes;

internal class ArrowheadSizeItem : MenuItemBase
{
 private ArrowheadSizeLayout layout;
 private ArrowheadSize size;
 internal ArrowheadSizeItem(ArrowheadSizeLayout layout, int index, ArrowheadSize size) : base(index)
 {
  this.layout = layout;
  this.size = size;
 }
 internal ArrowheadSize GetSize()
 {
  return size;
 }
 internal override string GetDescription()
 {
  // The description uses the enum's numeric value, not its name.
  return "Arrowhead size " + ((int) size).ToString();
 }
 internal override void PaintContent(嘊 renderer, Graphics graphics, 숱 metrics, Rectangle bounds, bool inEditArea, bool active)
 {
  if (renderer != null)
  {
   ArrowheadWidth width;
   ArrowheadLength length;
   int inset;
   int left;
   int right;
   int middle;
   ArrowheadStyle style;
   慗 pen;
   ArrowOutlinePen outlinePen;
   ArrowDrawer drawer;
   SpreadsheetGear.Color color;
   int lineWidth;
   // The arrow spans the middle half of the cell because 25% is cut from each side: bounds 40 wide
   // at X=0 give a line from 10 to 30 at the vertical center.
   inset = (int)( (bounds.Width * 25) / 100 );
   left = bounds.X + inset;
   right = bounds.Right - inset;
   middle = (int)( bounds.Y + bounds.Height / 2 );
   style = layout.GetStyle();
   // None and Mixed are drawn as Triangle so that each sample still shows a head.
   if ( style == ArrowheadStyle.None || style == ArrowheadStyle.Mixed )
    style = ArrowheadStyle.Triangle;
   ArrowheadTables.謮.訧(GetSize(), out width, out length);
   color = layout.GetColor();
   lineWidth = metrics.謮(3);
   pen = renderer.䰌(color, lineWidth);
   outlinePen = renderer.䟰(color, false);
   drawer = new ArrowDrawer(style, width, length, true, false);
   drawer.謮(new 扞(left, middle), new 扞(right, middle));
   drawer.訧(renderer, outlinePen, pen);
  }
  // The border step runs even when no renderer is supplied.
  DrawBorder(graphics, bounds, inEditArea, active);
 }
}

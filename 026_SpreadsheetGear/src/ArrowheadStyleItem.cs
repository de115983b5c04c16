/*
 * A menu item that stands for one arrowhead style and paints a sample arrow in that style. Every
 * item uses the MediumMedium size so that only the head shape differs between samples. The color
 * is read from the layout at paint time.
 */
using System.Drawing;

using SpreadsheetGear;
using SpreadsheetGear.Shapes;

internal class ArrowheadStyleItem : MenuItemBase
{
 private 齃 layout;
 private ArrowheadStyle style;
 public ArrowheadStyleItem(齃 layout, int index, ArrowheadStyle style) : base(index)
 {
  this.layout = layout;
  this.style = style;
 }
 internal ArrowheadStyle GetStyle()
 {
  return this.style;
 }
 internal override string GetDescription()
 {
  return "Arrowhead type "+style.ToString();
 }
 internal override void PaintContent(嘊 renderer, Graphics graphics, 숱 metrics, Rectangle bounds, bool inEditArea, bool active)
 {
  if ( renderer != null )
  {
   Rectangle rLine;
   int slop;

   // Inset line by 25%.
   slop = (int)( (bounds.Width * 25) / 100 );
   rLine = bounds;
   rLine.X += slop;
   rLine.Width -= slop * 2;

   ArrowheadWidth w;
   ArrowheadLength l;
   SpreadsheetGear.Color color;
   int widthOfLinesInQuads;
   慗 pen;
   ArrowOutlinePen outlinePen;

   ArrowheadTables.謮.訧(ArrowheadSize.MediumMedium, out w, out l);
   color = this.layout.謮();
   widthOfLinesInQuads = metrics.謮(3);
   pen = renderer.䰌(color, widthOfLinesInQuads);
   outlinePen = renderer.䟰(color, false);
   ArrowDrawer drawer = new ArrowDrawer(this.GetStyle(), w, l, true, false);
   // Both end points sit on the vertical center of the inset rectangle, so the arrow is horizontal
   // and spans, for example, 10 to 30 of a cell 40 wide.
   drawer.謮( new 扞(rLine.X, rLine.Y + (rLine.Height / 2)), new 扞(rLine.Right, rLine.Y + (rLine.Height / 2)) );
   drawer.訧( renderer, outlinePen, pen );
  }
  // The border step runs whether or not a renderer was supplied, and inEditArea decides whether
  // DrawBorder draws anything.
  this.DrawBorder(graphics, bounds, inEditArea, active);
 }
}

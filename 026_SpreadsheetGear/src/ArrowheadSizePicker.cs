/*
 * Drop-down picker for arrowhead sizes whose color, size, style and worksheet accessors all
 * forward to the panel created in CreatePanel. The color, style and worksheet setters repaint the
 * picker only when the value actually differs, so repeated calls with the same value cause no
 * redraw.
 */
using System.Drawing;
using System.Windows.Forms;

using SpreadsheetGear;
using SpreadsheetGear.Shapes;

internal class ArrowheadSizePicker : DropDownPicker<ArrowheadSizeItem>
{
 private 餙 panel;
 public ArrowheadSizePicker()
 {
 }
 public override Size GetPreferredSize(Size proposedSize)
 {
  Size size;
  
  size = base.GetPreferredSize(proposedSize);
  // The base preferred size is scaled to half the width and 125% of the height, so 200 by 20
  // becomes 100 by 25.
  size.Width = (int)( (size.Width * 50) / 100 );
  size.Height = (int)( (size.Height * 125) / 100 );

  return size;
 }
 internal override 鹠<ArrowheadSizeItem> CreatePanel()
 {
  // CreatePanel runs from the DropDownPicker constructor, so panel is already set when this
  // class's constructor body runs.
  return panel = new 餙();
 }
 internal 餙 GetSizePanel()
 {
  return panel;
 }
 internal SpreadsheetGear.Color GetColor()
 {
  return GetSizePanel().蹃();
 }
 internal void SetColor(SpreadsheetGear.Color color)
 {
  if ( GetSizePanel().蹃() != color )
  {
   GetSizePanel().訧(color);
   Invalidate();
  }
 }
 internal ArrowheadSize GetArrowheadSize()
 {
  return GetSizePanel().謮();
 }
 internal void SetArrowheadSize(ArrowheadSize size)
 {
  GetSizePanel().訧(size);
 }
 internal ArrowheadStyle GetStyle()
 {
  return GetSizePanel().贼();
 }
 internal void SetStyle(ArrowheadStyle style)
 {
  if ( GetSizePanel().贼() != style )
  {
   GetSizePanel().訧(style);
   Invalidate();
  }
 }
 internal IWorksheet GetWorksheet()
 {
  return GetSizePanel().谵();
 }
 internal void SetWorksheet(IWorksheet worksheet)
 {
  if ( GetWorksheet() != worksheet )
  {
   GetSizePanel().訧(worksheet);
   Invalidate();
  }
 }
}

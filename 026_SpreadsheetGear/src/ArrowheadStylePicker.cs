/*
 * Color, style and worksheet accessors forward to the ArrowheadStylePanel, which CreatePanel
 * builds during the base constructor.
 */
using System.Drawing;
using System.Windows.Forms;

using SpreadsheetGear;
using SpreadsheetGear.Shapes;

/// <summary>
/// Drop-down control to select an arrowhead style.
/// </summary>
internal class ArrowheadStylePicker : DropDownPicker<ArrowheadStyleItem>
{
 private ArrowheadStylePanel panel;
 public ArrowheadStylePicker()
 {
 }
 public override Size GetPreferredSize(Size proposedSize)
 {
  Size size;

  size = base.GetPreferredSize(proposedSize);
  // Half the base width and 125% of its height, so 180 by 24 becomes 90 by 30.
  size.Width = (int)( (size.Width * 50) / 100 );
  size.Height = (int)( (size.Height * 125) / 100 );

  return size;
 }
 internal override 鹠<ArrowheadStyleItem> CreatePanel()
 {
  return panel = new ArrowheadStylePanel();
 }
 internal ArrowheadStylePanel GetStylePanel()
 {
  return this.panel;
 }
 internal SpreadsheetGear.Color GetColor()
 {
  return GetStylePanel().GetColor();
 }
 internal void SetColor(SpreadsheetGear.Color color)
 {
  // The picker repaints only when the color changes, and the panel also compares and repaints
  // itself.
  if ( GetStylePanel().GetColor() != color )
  {
   GetStylePanel().SetColor(color);
   Invalidate();
  }
 }
 internal ArrowheadStyle GetStyle()
 {
  return GetStylePanel().GetStyle();
 }
 internal void SetStyle(ArrowheadStyle style)
 {
  GetStylePanel().SetStyle(style);
 }
 internal IWorksheet GetWorksheet()
 {
  return GetStylePanel().GetWorksheet();
 }
 internal void SetWorksheet(IWorksheet worksheet)
 {
  if ( GetWorksheet() != worksheet )
  {
   GetStylePanel().SetWorksheet(worksheet);
   Invalidate();
  }
 }
}

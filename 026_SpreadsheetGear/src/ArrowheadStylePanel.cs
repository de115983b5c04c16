/*
 * Panel that owns the layout of arrowhead style items, forwards color and worksheet to that
 * layout, and repaints only when a value changes. The current style is read from the item the base
 * panel reports, and setting a style hands the base a predicate that matches items by style.
 */
using SpreadsheetGear;
using SpreadsheetGear.Shapes;

internal class ArrowheadStylePanel : 鹠<ArrowheadStyleItem>
{
 private 齃 layout;
 public ArrowheadStylePanel()
 {
 }
 internal override ItemLayout<ArrowheadStyleItem> 薔()
 {
  // The layout is created here and kept in the field, so every color and worksheet accessor
  // depends on this having run first.
  return layout = new 齃(this);
 }
 internal SpreadsheetGear.Color GetColor()
 {
  return layout.謮();
 }
 internal void SetColor(SpreadsheetGear.Color color)
 {
  if ( layout.謮() != color )
  {
   layout.訧(color);
   Invalidate();
  }
 }
 internal IWorksheet GetWorksheet()
 {
  return layout.訧();
 }
 internal void SetWorksheet(IWorksheet worksheet)
 {
  if ( this.GetWorksheet() != worksheet )
  {
   layout.訧(worksheet);
   Invalidate();
  }
 }
 internal ArrowheadStyle GetStyle()
 {
  ArrowheadStyleItem item;

  item = GetCurrentItem();
  // With no current item the style reads as None.
  if ( item == null )
   return ArrowheadStyle.None;

  return item.GetStyle();
 }
 internal void SetStyle(ArrowheadStyle style)
 {
  base.訧( delegate(ArrowheadStyleItem item) { return item.GetStyle() == style; } );
 }
 private ArrowheadStyleItem GetCurrentItem()
 {
  return 骗();
 }
}

/*
 * Lays out the nine arrowhead size items in a three by three grid and holds the shared color,
 * style and worksheet that the items read when they paint. Items are built by CreateItems and
 * positioned by CalculateSize. They are drawn with a renderer from CreateRenderer, which uses the
 * worksheet when it and its WorkbookSet are present and otherwise falls back to the base class,
 * which returns null.
 */
using System.Collections.Generic;
using System.Drawing;

using SpreadsheetGear;
using SpreadsheetGear.Shapes;

internal class ArrowheadSizeLayout : ItemLayout<ArrowheadSizeItem>
{
 private const int Columns = 3;
 private const int Rows = 3;

 private IWorksheet worksheet;
 private SpreadsheetGear.Color color = SpreadsheetGear.SystemColors.WindowText;
 private ArrowheadStyle style = ArrowheadStyle.Triangle;

 internal ArrowheadSizeLayout(IMetricsSource source) : base(source)
 {
 }
 internal override 嘊 CreateRenderer(Graphics graphics, 숱 metrics)
 {
  if ( this.GetWorksheet() != null && this.GetWorksheet().WorkbookSet != null )
   return metrics.訧( graphics, this.GetWorksheet() );

  return base.CreateRenderer(graphics, metrics);
 }
 internal override List<ArrowheadSizeItem> CreateItems()
 {
  int count;
  List<ArrowheadSizeItem> list;

  // Index i maps to row i/3 (short, medium, long) and column i%3 (narrow, medium, wide). Index 5
  // has no case and takes the default, MediumWide.
  count = 9;
  list = new List<ArrowheadSizeItem>(count);
  for ( int i = 0; i < count; ++i )
  {
   ArrowheadSize size;

   switch ( i )
   {
   case 0:
    size = ArrowheadSize.ShortNarrow;
    break;
   case 1:
    size = ArrowheadSize.ShortMedium;
    break;
   case 2:
    size = ArrowheadSize.ShortWide;
    break;
   case 3:
    size = ArrowheadSize.MediumNarrow;
    break;
   case 4:
    size = ArrowheadSize.MediumMedium;
    break;
   case 6:
    size = ArrowheadSize.LongNarrow;
    break;
   case 7:
    size = ArrowheadSize.LongMedium;
    break;
   case 8:
    size = ArrowheadSize.LongWide;
    break;
   default:
    size = ArrowheadSize.MediumWide;
    break;
   }
   list.Add(new ArrowheadSizeItem(this, i, size));
  }
  return list;
 }
 internal override Size CalculateSize(숱 metrics)
 {
  int x;
  int y;
  int row;
  int col;
  int n;
  int i;

  x = (int)( metrics.鑭() );
  y = (int)( metrics.ꇈ() );
  row = x;
  col = x;
  n = 0;
  i = 0;

  // Items are placed left to right and wrap after three. Here row holds the X coordinate and col
  // the Y. With a margin of 2 and a cell of 20, items land at X 2, 22 and 42, first at Y 2, then
  // at Y 22, then at Y 42.
  for ( i = 0; i < GetCount(); ++i )
  {
   GetItems()[i].SetBounds( new Rectangle(row, col, y, y) );
   row += y;
   if ( ++n >= 3 )
   {
    n = 0;
    row = x;
    col += y;
   }
  }
  // The result is three cells plus a margin on each side, which is 3*20+2*2 = 64 square in the
  // example above.
  return new Size( (y * 3) + (x * 2), (y * 3) + (x * 2) );
 }
 internal SpreadsheetGear.Color GetColor()
 {
  return this.color;
 }
 internal void SetColor(SpreadsheetGear.Color color)
 {
  this.color = color;
 }
 internal ArrowheadStyle GetStyle()
 {
  return this.style;
 }
 internal void SetStyle(ArrowheadStyle style)
 {
  this.style = style;
 }
 internal IWorksheet GetWorksheet()
 {
  return this.worksheet;
 }
 internal void SetWorksheet(IWorksheet worksheet)
 {
  this.worksheet = worksheet;
 }
 #region ItemLayout<ArrowheadSizeItem> Members
 /// <summary>
 /// Keyboard movement is computed for the fixed 3 by 3 grid given by Columns and Rows.
 /// </summary>
 internal override int GetAdjacentIndex(int index, bool horizontal, bool forward)
 {
  return 쌸.訧(index, Columns, Rows, horizontal, forward);
 }
 #endregion
}

/*
 * Holds an item's index, bounds and selected, hot and visible flags, hit-tests points against the
 * bounds, and paints the item. Derived classes draw their content in PaintContent, then Paint
 * frames it with a thin border and, when the item is selected or hot, a heavier highlight frame.
 * Items whose UsesInnerBounds returns false draw content on the full bounds with the thin frame
 * one pixel outside them; otherwise content and frame sit inside a metrics-based inset.
 */
using System;
using System.Drawing;
using System.Security.Permissions;

/// <summary>
/// Base class that represents an item within the drop-down portion of a
/// DropDownPicker&lt;TItem&gt;.
/// </summary>
internal abstract class MenuItemBase
{
 private int index;
 private bool selected;
 private bool hot;
 internal MenuItemBase(int index)
 {
  this.index = index;
 }
 internal abstract string GetDescription();
 internal virtual bool UsesInnerBounds()
 {
  return true;
 }
 internal int GetIndex()
 {
  return this.index;
 }
 internal void SetIndex(int index)
 {
  this.index = index;
 }
 internal bool IsHot()
 {
  return this.hot;
 }
 internal void SetHot(bool value)
 {
  this.hot = value;
 }
 internal virtual bool IsSelectable()
 {
  return true;
 }
 internal bool IsSelected()
 {
  return this.selected;
 }
 internal void SetSelected(bool value)
 {
  this.selected = value;
 }
 private bool visible = true;
 internal bool IsVisible()
 {
  return this.visible;
 }
 internal void SetVisible(bool value)
 {
  this.visible = value;
 }
 internal virtual bool ShowsSelection()
 {
  return true;
 }
 private Rectangle bounds = Rectangle.Empty;
 internal Rectangle GetBounds()
 {
  return this.bounds;
 }
 internal void SetBounds(Rectangle value)
 {
  this.bounds = value;
 }
 internal int GetLeft()
 {
  return this.bounds.X;
 }
 internal void SetLeft(int value)
 {
  this.bounds.X = value;
 }
 internal int GetWidth()
 {
  return this.bounds.Width;
 }
 /// <summary>
 /// Hidden items never hit.
 /// </summary>
 internal bool HitTest(int x, int y)
 {
  if ( this.IsVisible() )
  {
   if ( this.UsesInnerBounds() )
    return this.bounds.Contains(x, y);
   else
   {
    // For outer bounds the rectangle grows one pixel left and up only, because Width and Height
    // grow by the same pixel that X and Y move. Bounds (10,10,20,20) then accept X from 9 to 29
    // instead of 10 to 29.
    Rectangle rect = this.bounds;
    rect.X -= 1;
    rect.Y -= 1;
    rect.Width += 1;
    rect.Height += 1;
    return rect.Contains(x, y);
   }
  }
  return false;
 }
 internal abstract void PaintContent(嘊 renderer, Graphics graphics, 숱 metrics, Rectangle bounds, bool inEditArea, bool active);
 internal virtual void Release()
 {
 }
 internal void Paint(嘊 renderer, Graphics graphics, 숱 metrics, bool active)
 {
  if ( this.IsVisible() )
  {
   Rectangle rect;
   int rectBorderIsInset;
   int x;
   int y;
   int right;
   int bottom;

   rect = this.bounds;
   if ( this.UsesInnerBounds() )
   {
    // The inset amount comes from the metrics object, and both the content and the thin frame use
    // the shrunk rectangle.
    rectBorderIsInset = metrics.謮(1);
    rect.Inflate(-rectBorderIsInset, -rectBorderIsInset);
   }
   this.PaintContent(renderer, graphics, metrics, rect, false, active);
   x = rect.X;
   y = rect.Y;
   // Right and Bottom are one past the last pixel, so 1 is subtracted to draw on the item's own
   // edge pixels.
   right = rect.Right - 1;
   bottom = rect.Bottom - 1;
   // With outer bounds the thin frame is pushed one pixel outward on every side.
   if ( !this.UsesInnerBounds() )
   {
    x--;
    y--;
    right++;
    bottom++;
   }
   graphics.DrawLine(SystemPens.ControlDark, x, y, x, bottom);
   graphics.DrawLine(SystemPens.ControlDark, right, y, right, bottom);
   graphics.DrawLine(SystemPens.ControlDark, x, y, right, y);
   graphics.DrawLine(SystemPens.ControlDark, x, bottom, right, bottom);
   // Selection shows only if ShowsSelection allows it, and hot tracking shows only while active is
   // true.
   if ( (this.IsSelected() && this.ShowsSelection()) || (active && this.IsHot()) )
   {
    // Re-draw border, offset 1 pixel to accomodate focus rect
    int x2;
    int y2;
    int right2;
    int bottom2;

    x2 = rect.X;
    y2 = rect.Y;
    right2 = rect.Right - 1;
    bottom2 = rect.Bottom - 1;
    // With outer bounds the highlight moves one pixel inward, the opposite of the thin frame.
    if ( !this.UsesInnerBounds() )
    {
     x2++;
     y2++;
     right2--;
     bottom2--;
    }
    // A 3 pixel WindowText line is drawn first and a 1 pixel Window line over its center, leaving
    // a light line between two dark ones. The vertical strokes run one pixel above and two below
    // so that they reach the corners of the thick horizontal strokes.
    using ( Pen p = new Pen(SystemColors.WindowText, 3) )
    {
     graphics.DrawLine(p, x2, y2 - 1, x2, bottom2 + 2);
     graphics.DrawLine(p, right2, y2 - 1, right2, bottom2 + 2);
     graphics.DrawLine(p, x2, y2, right2, y2);
     graphics.DrawLine(p, x2, bottom2, right2, bottom2);
    }
    graphics.DrawLine(SystemPens.Window, x2, y2, x2, bottom2);
    graphics.DrawLine(SystemPens.Window, right2, y2, right2, bottom2);
    graphics.DrawLine(SystemPens.Window, x2, y2, right2, y2);
    graphics.DrawLine(SystemPens.Window, x2, bottom2, right2, bottom2);
   }
  }
 }
 protected void DrawBorder(Graphics graphics, Rectangle rect, bool drawBorder, bool active)
 {
  if ( drawBorder )
  {
   // GDI+ DrawRectangle covers Width+1 by Height+1 pixels, so shrinking by one keeps the outline
   // inside rect. The items pass inEditArea as drawBorder.
   rect.Width--;
   rect.Height--;
   graphics.DrawRectangle(SystemPens.ControlDark, rect);
  }
 }
}

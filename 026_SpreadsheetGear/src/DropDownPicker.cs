/*
 * Combo-box-like control that paints the current item in its edit area beside a drop-down button
 * and hosts an item panel inside a ToolStripDropDown. The panel comes from the abstract
 * CreatePanel in the constructor. A mouse press, Up, Down or Return shows the drop-down below the
 * control, and choosing an item closes it, raises SelectionChanged and repaints. The droppedDown
 * flag mirrors the drop-down's Opened and Closed events and drives the pressed button look and the
 * focus rectangle. After a close, allowOpen blocks opening by mouse press until the mouse next
 * enters or is released over the control.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;

/// <summary>
/// Base class for controls that have a drop-down that can accept the 
/// keyboard, mouse or other input, and render content within that drop-down.
/// </summary>
internal abstract class DropDownPicker<TItem> : Control where TItem : MenuItemBase
{
 private IContainer components;
 private 鹠<TItem> panel;
 private PickerDropDown dropDown;
 private bool allowOpen;
 private bool droppedDown;
 private EventHandler selectionChanged;
 internal abstract 鹠<TItem> CreatePanel();
 public DropDownPicker()
 {
  components = new Container();
  droppedDown = false;
  allowOpen = true;

  // CreatePanel is called from this base constructor, so derived constructor bodies have not run
  // yet and it must not depend on state they set.
  this.panel = this.CreatePanel();
  // Adding the panel to components ties its disposal to this control's Dispose.
  this.components.Add(this.panel);
  this.panel.訧(this);
  this.panel.謮(new EventHandler(OnPanelItemChosen));
  this.panel.MouseDown += new MouseEventHandler(OnPanelMouseDown);

  this.dropDown = new PickerDropDown(this);
  this.dropDown.BackColor = ProfessionalColors.ToolStripDropDownBackground;

  this.AutoSize = true;
  this.DoubleBuffered = true;
  this.SetStyle(ControlStyles.AllPaintingInWmPaint, true);
  this.SetStyle(ControlStyles.UserPaint, true);
  this.SetStyle(ControlStyles.ResizeRedraw, true);
  this.SetStyle(ControlStyles.FixedHeight, true);
 }
 public void AddSelectionChanged(EventHandler handler)
 {
  EventHandler o, n;
  // Lock-free add: the combined delegate is stored only if the field still holds the value that
  // was read, otherwise the loop retries with the new value. Delegates are immutable, so each
  // attempt builds a fresh one.
  do
  {
   o = this.selectionChanged;
   n = (EventHandler) Delegate.Combine(o, handler);
  } while ( System.Threading.Interlocked.CompareExchange( ref this.selectionChanged, n, o ) != o );
 }
 public void RemoveSelectionChanged(EventHandler handler)
 {
  EventHandler o, n;
  // This is the same compare-and-swap loop as in AddSelectionChanged, but it removes the handler.
  do
  {
   o = this.selectionChanged;
   n = (EventHandler) Delegate.Remove(o, handler);
  } while ( System.Threading.Interlocked.CompareExchange( ref this.selectionChanged, n, o ) != o );
 }
 internal 鹠<TItem> GetPanel()
 {
  return this.panel;
 }
 internal void UpdatePanel()
 {
  this.GetPanel().鶬();
 }
 internal virtual TItem GetDisplayItem()
 {
  return this.GetSelectedItem();
 }
 internal bool HasPanelSelection()
 {
  return this.GetPanel().鲥();
 }
 internal virtual bool UsesFullEditArea()
 {
  return false;
 }
 internal int GetSelectedIndex()
 {
  return this.GetPanel().鮞();
 }
 internal TItem GetSelectedItem()
 {
  return this.GetPanel().骗();
 }
 protected override void Dispose(bool disposing)
 {
  if ( disposing && (this.components != null) )
  {
   this.components.Dispose();
  }
  base.Dispose(disposing);
 }
 public override Size GetPreferredSize(Size proposedSize)
 {
  // The preferred size comes from the panel's metrics object and ignores proposedSize.
  숱 metrics = GetPanel().訧(true);
  return new Size(metrics.陻(), metrics.镴());
 }
 protected override void OnEnabledChanged(EventArgs e)
 {
  base.OnEnabledChanged(e);
  this.Invalidate();
 }
 protected override void OnGotFocus(EventArgs e)
 {
  base.OnGotFocus(e);
  this.Invalidate();
 }
 protected override void OnLostFocus(EventArgs e)
 {
  base.OnLostFocus(e);
  this.Invalidate();
 }
 /// <summary>
 /// Up, Down and Return are claimed as input keys so that they reach OnKeyDown instead of being
 /// used for dialog navigation.
 /// </summary>
 protected override bool IsInputKey(Keys key)
 {
  switch ( (key & Keys.KeyCode) )
  {
  case Keys.Up:
  case Keys.Down:
  case Keys.Return:
   return true;
  }
  return base.IsInputKey(key);
 }
 protected override void OnKeyDown(KeyEventArgs e)
 {
  base.OnKeyDown(e);

  if ( this.Enabled )
  {
   // Handled is set first and cleared again for any key that does not open the drop-down, so other
   // keys still reach default handling.
   e.Handled = true;
   switch ( e.KeyCode )
   {
   case Keys.Up:
   case Keys.Down:
   case Keys.Return:
    this.ShowDropDown(true);
    return;
   }
   e.Handled = false;
  }
  else
    e.Handled = false;
 }
 protected override void OnMouseEnter(EventArgs e)
 {
  // Entering or releasing the mouse over the control re-enables the opening that a close disabled.
  this.allowOpen = true;
 }
 protected override void OnMouseDown(MouseEventArgs e)
 {
  base.OnMouseDown(e);
  if ( this.Enabled )
  {
   this.Focus();
   // allowOpen is false after the drop-down closes, so this press does not reopen it until a mouse
   // up or mouse enter resets the flag.
   if ( this.allowOpen )
    this.ShowDropDown(true);
  }
 }
 protected override void OnMouseUp(MouseEventArgs e)
 {
  this.allowOpen = true;
 }
 protected override void OnPaint(PaintEventArgs e)
 {
  bool enabled;
  Graphics g;
  숱 metrics;
  int w;
  int h;
  Rectangle rClient;
  Rectangle rDropDown;
  Rectangle rItemArea;

  enabled = this.Enabled;
  g = e.Graphics;
  metrics = this.GetPanel().訧();
  // Worked example with w = 2, a height metric of 22 and a client of 100 by 22: h = 18, the button
  // sits at X 80 and is 18 square, and the item area is X 2, Y 2, 76 wide and 18 high.
  w = metrics.鑭();
  h = metrics.馐() - (w * 2);
  rClient = ClientRectangle;
  rDropDown = Rectangle.Empty;
  rItemArea = Rectangle.Empty;

  rDropDown.X = (rClient.Right - h) - w;
  rDropDown.Width = h;
  rDropDown.Height = h;
  if ( UsesFullEditArea() )
  {
   rItemArea.X = 0;
   rItemArea.Y = 0;
   rItemArea.Width = rDropDown.X;
   rItemArea.Height = rClient.Height;
  }
  else
  {
   rItemArea.X = w;
   rItemArea.Y = w;
   rItemArea.Width = (rDropDown.X - w) - rItemArea.X;
   rItemArea.Height = (rClient.Height - (w * 2));
  }
  // The button is centered vertically on the item area; in the example, (18-18)/2 = 0 leaves it at
  // Y 2.
  rDropDown.Y = rItemArea.Y + ((rItemArea.Height - rDropDown.Height) / 2);

  g.FillRectangle(enabled ? SystemBrushes.Window : SystemBrushes.Control, rClient);
  // Without visual styles the classic combo button is drawn in the matching state instead.
  if ( ComboBoxRenderer.IsSupported )
  {
   ComboBoxState state;

   state = (enabled ? (IsDroppedDown() ? ComboBoxState.Pressed : ComboBoxState.Normal) : ComboBoxState.Disabled);
   ComboBoxRenderer.DrawDropDownButton(g, rDropDown, state);
  }
  else
  {
   ButtonState state;
   
   state = (enabled ? (IsDroppedDown() ? ButtonState.Pushed : ButtonState.Normal) : ButtonState.Inactive);
   ControlPaint.DrawComboButton(g, rDropDown, state);
  }
  
  // Draw border around item area
  쌸.訧(g, rClient, false);

  // Draw edit item
  rItemArea.Inflate(-1, -1);
  this.PaintEditItem(g, metrics, rItemArea, enabled);

  // Draw focus rectangle around edit item if focused or DroppedDown
  if ( enabled )
  {
   if ( this.Focused || IsDroppedDown() )
   {
    // The full edit area was never offset by w, so its focus rectangle stays on the shrunken area.
    // Otherwise the area is grown back by the pixel removed before painting.
    if ( !this.UsesFullEditArea() )
     rItemArea.Inflate(1, 1);
    ControlPaint.DrawFocusRectangle(g, rItemArea);
   }
  }
 }
 internal virtual void PaintEditItem(Graphics graphics, 숱 metrics, Rectangle bounds, bool enabled)
 {
  TItem item;

  item = this.GetDisplayItem();
  if ( item != null )
  {
   // A renderer is made for each paint and disposed in finally, even if painting the item throws.
   嘊 format = this.GetPanel().鞂().CreateRenderer(graphics, metrics);
   try
   {
    // inEditArea is passed as true so that the item's DrawBorder draws here, and enabled is passed
    // as the active flag.
    item.PaintContent(format, graphics, metrics, bounds, true, enabled);
   }
   finally
   {
    if ( format != null )
     format.Dispose();
   }
  }
 }
 /// <summary>
 /// Left empty because OnPaint fills the whole client rectangle itself, so no separate background
 /// erase happens.
 /// </summary>
 protected override void OnPaintBackground(PaintEventArgs pe)
 {
 }
 private bool IsDroppedDown()
 {
  return this.droppedDown;
 }
 private void SetDroppedDown(bool value)
 {
  // Only a real transition acts. Closing also disables reopening by mouse, removes the panel host
  // from the drop-down and notifies the panel, and both directions repaint the button state.
  if ( this.droppedDown != value )
  {
   this.droppedDown = value;
   if ( !this.droppedDown )
   {
    this.allowOpen = false;
    this.dropDown.Items.Clear();
    this.GetPanel().麳();
   }
   this.Invalidate();
  }
 }
 private void ShowDropDown(bool show)
 {
  // droppedDown is not set here; it changes when the drop-down raises Opened or Closed.
  if ( this.IsDroppedDown() != show )
  {
   if ( show )
   {
    // The host is added again on each open because closing clears the items.
    if ( this.dropDown.Items.Count == 0 )
     this.dropDown.Items.Add( new ToolStripControlHost(this.panel) );
    // Showing at (0, Height) puts the drop-down's top-left corner at the control's bottom-left
    // corner.
    this.dropDown.Show(this, new Point(0, this.Height), ToolStripDropDownDirection.BelowRight);
   }
   else
    this.dropDown.Close();
  }
 }
 private void OnPanelMouseDown(object sender, MouseEventArgs e)
 {
  // Pressing on the item that is already selected closes the drop-down directly.
  if ( this.GetPanel().谵(e.X, e.Y) == this.GetSelectedItem() )
   this.ShowDropDown(false);
 }
 private void OnPanelItemChosen(object sender, EventArgs e)
 {
  // The drop-down is closed before handlers run, so they see the picker closed.
  this.ShowDropDown(false);
  this.RaiseSelectionChanged();
  this.Invalidate();
 }
 protected virtual void OnSelectionChanged(EventArgs e)
 {
  if ( this.selectionChanged != null )
   this.selectionChanged(this, e);
 }
 private void RaiseSelectionChanged()
 {
  this.OnSelectionChanged( EventArgs.Empty );
 }
 private class PickerDropDown : ToolStripDropDown
 {
  private DropDownPicker<TItem> owner;
  internal PickerDropDown(DropDownPicker<TItem> owner)
  {
   this.owner = owner;
  }
  /// <summary>
  /// Tab and the arrow keys are claimed so that they reach OnKeyDown and the panel instead of
  /// moving focus.
  /// </summary>
  protected override bool IsInputKey(Keys key)
  {
   switch ( (key & Keys.KeyCode) )
   {
   case Keys.Tab:
   case Keys.Up:
   case Keys.Down:
   case Keys.Left:
   case Keys.Right:
    return true;
   }
   return base.IsInputKey(key);
  }
  protected override void OnKeyDown(KeyEventArgs e)
  {
   // The panel sees the key first, and only keys it leaves unhandled get the treatment below.
   this.GetPanel().訧(e);

   if ( !e.Handled )
   {
    Keys key;

    key = e.KeyCode;

    e.Handled = true;
    // Unhandled navigation keys are swallowed and do nothing, Return or Space closes the
    // drop-down, and any other key is passed on.
    switch ( key )
    {
    case Keys.Tab:
    case Keys.Up:
    case Keys.Down:
    case Keys.Left:
    case Keys.Right:
     return;
    case Keys.Return:
    case Keys.Space:
     this.ShowDropDown(false);
     return;
    }

    e.Handled = false;
   }
  }
  /// <summary>
  /// Opened and Closed keep the owner's droppedDown flag in step with the real drop-down, whatever
  /// closed it.
  /// </summary>
  protected override void OnClosed(ToolStripDropDownClosedEventArgs e)
  {
   base.OnClosed(e);
   this.owner.SetDroppedDown(false);
  }
  protected override void OnOpened(EventArgs e)
  {
   base.OnOpened(e);
   this.owner.SetDroppedDown(true);
  }
  private 鹠<TItem> GetPanel()
  {
   return this.owner.GetPanel();
  }
  private void ShowDropDown(bool show)
  {
   this.owner.ShowDropDown(show);
  }
 }
}

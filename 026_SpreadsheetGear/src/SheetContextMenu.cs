using System;
using System.Collections.Generic;
using System.Collections;
using System.Windows.Forms;
using System.ComponentModel;
using System.Drawing;
using SpreadsheetGear;
using SpreadsheetGear.Windows.Forms.Properties;


/// <summary>
/// Hosts the sheet's right-click menu in a ContextMenuStrip. The base class decides the items, and
/// clicks are routed to the command invoker.
/// </summary>
class SheetContextMenu : ToolStripItemHost
{
  /// <summary>
  /// The hosted context menu strip.
  /// </summary>
  private ContextMenuStrip _contextMenuStrip;

  /// <summary>
  /// Constructor.
  /// </summary>
  /// <param name="source">The source of the menu commands.</param>
  internal SheetContextMenu(CommandSource source) : base(source)
  {
  }

  /// <summary>
  /// The context menu strip.
  /// </summary>
  internal ContextMenuStrip contextMenuStrip
  {
    get
    {
      return _contextMenuStrip;
    }
    set
    {
      _contextMenuStrip = value;
    }
  }

  /// <summary>
  /// Releases the context menu strip.
  /// </summary>
  internal override void Dispose2()
  {
    // The base releases its part first. The strip is then disposed and the field cleared, so a
    // second call skips it.
    base.Dispose2();
    if (contextMenuStrip != null)
    {
      contextMenuStrip.Dispose();
      contextMenuStrip = null;
    }
  }

  /// <summary>
  /// Builds the menu.
  /// </summary>
  /// <param name="components">The container that owns the menu strip.</param>
  internal void BuildMenu(IContainer components)
  {
    //
    // contextMenuStrip
    //
    _contextMenuStrip = new ContextMenuStrip(components);
    contextMenuStrip.Name = "contextMenuStrip";
    contextMenuStrip.Opened += new EventHandler(_contextMenuStrip_Opened);
    contextMenuStrip.Opening += new System.ComponentModel.CancelEventHandler(_contextMenuStrip_Opening);
  }

  /// <summary>
  /// Replaces the items of the menu strip.
  /// </summary>
  /// <param name="items">The new items.</param>
  protected override void SetItems(IHostedItem[] items)
  {
    // Layout is suspended while the whole item list is replaced, so the strip lays itself out once
    // at the end rather than after each item.
    contextMenuStrip.SuspendLayout();
    ToolStripItemsHelper.SetItems((IList)contextMenuStrip.Items, items);
    contextMenuStrip.ResumeLayout();
  }

  /// <summary>
  /// Creates a menu item, with an image for cut, copy and paste.
  /// </summary>
  protected override IHostedItem CreateItem(CommandKind command, ItemOptions options, string name, string text)
  {
    HostedMenuItem item = new HostedMenuItem();
    item.Name = name;
    item.Text = text;
    switch (name)
    {
      case "cutMenuItem":
        item.Image = Resources.editCut_Image;
        // Black pixels in the cut, copy and paste images are drawn as transparent.
        item.ImageTransparentColor = Color.Black;
        break;
      case "copyMenuItem":
        item.Image = Resources.editCopy_Image;
        item.ImageTransparentColor = Color.Black;
        break;
      case "pasteMenuItem":
        item.Image = Resources.editPaste_Image;
        item.ImageTransparentColor = Color.Black;
        break;
    }
    // Only items flagged HandlesClick invoke a command when clicked. Other items get no click
    // handler.
    if ((options & ItemOptions.HandlesClick) != 0)
    {
      item.Click += new EventHandler(menuItem_Click);
    }
    return item;
  }

  /// <summary>
  /// Creates a container item.
  /// </summary>
  protected override IHostedItem CreateContainer()
  {
    return new HostedMenuContainer();
  }

  private void menuItem_Click(object sender, EventArgs e)
  {
    CommandInvoker.Invoke(GetItemCommand(sender));
  }

  private void _contextMenuStrip_Opened(object sender, EventArgs e)
  {
    OnMenuOpened();
  }

  private void _contextMenuStrip_Opening(object sender, CancelEventArgs e)
  {
    // OnMenuOpening runs before the items are refreshed for this opening.
    OnMenuOpening();
    GetView().Run(ViewContext.Operation.ContextMenuOpening, delegate(ViewContext context)
    {
      // The opening is cancelled when refreshing the items reports false, so the menu is not shown
      // at all.
      e.Cancel = !CommandInvoker.Invoke<bool>(context, RefreshItems(context));
    });
  }
}

/*
 * Builds the root node for a range selection. It adds one child per category flag set on the
 * owning RangeExplorer, wires the number format, font, borders and interior children to their
 * targets, and then adds itself to the explorer's tree view. It also answers queries about the
 * conditional formats child, which it finds by the key ConditionalFormats. From 쾌 it returns its
 * first child when not all categories are shown.
 */
using System;
using SpreadsheetGear;
using SpreadsheetGear.Windows.Forms;

internal partial class RangeExplorerNode
{
  internal class RangeSelectionNode : RangeExplorerNode
  {
    internal RangeSelectionNode(RENNOTIA.Windows.Forms.ExplorerBase explorer) : base(explorer)
      { this.BuildNodes(); }
    internal override string 챷()
      { return "Range"; }
    /// <summary>
    /// Returns false when the ConditionalFormats category is off, because no such child exists
    /// then.
    /// </summary>
    internal bool IsConditionalFormatsModified()
      { ConditionalFormatsNode node = this.GetConditionalFormatsNode(); return node != null && node.HasPendingChanges(); }
    internal void BuildNodes()
    {
      this.Text = "RangeSelection";
      this.Nodes.Clear();
      // Children are added in a fixed order whatever the flags are: number format, alignment,
      // font, borders, interior, protection, hyperlink, validation, then conditional formats.
      RangeExplorerCategoryFlags flags = this.GetRangeExplorer().CategoryFlags;
      if ((flags & RangeExplorerCategoryFlags.NumberFormat) != 0)
        this.Nodes.Add(new NumberFormatNode(this.鍦(), new NumberFormatTarget.訧.谵(this.鉟())));
      if ((flags & RangeExplorerCategoryFlags.Alignment) != 0)
        this.Nodes.Add(new AlignmentNode(this.鍦()));
      if ((flags & RangeExplorerCategoryFlags.Font) != 0)
        this.Nodes.Add(new FontNode(this.鍦(), new __n85e1f66f88c8e8c1a7442146.訧.谵(this.鍦().UIManager)));
      // The range's borders node is given BorderEdge.All, whereas a condition's borders node is
      // given Outside.
      if ((flags & RangeExplorerCategoryFlags.Borders) != 0)
        this.Nodes.Add(new BordersNode(this.鍦(), BorderEdge.All, new __ne6f1a6a72055b7627a152f3c.訧.謮(this.鍦().UIManager)));
      if ((flags & RangeExplorerCategoryFlags.Interior) != 0)
        this.Nodes.Add(new InteriorNode(this.鍦(), new __n25dfdac88b8b144d17b0e95c.訧.謮(this.鍦().UIManager)));
      if ((flags & RangeExplorerCategoryFlags.Protection) != 0)
        this.Nodes.Add(new ProtectionNode(this.鍦()));
      if ((flags & RangeExplorerCategoryFlags.Hyperlink) != 0)
        this.Nodes.Add(new HyperlinkNode(this.鍦()));
      if ((flags & RangeExplorerCategoryFlags.Validation) != 0)
        this.Nodes.Add(new ValidationNode(this.鍦()));
      if ((flags & RangeExplorerCategoryFlags.FormatConditions) != 0)
        this.Nodes.Add(new ConditionalFormatsNode(this.鍦()));
      // The node adds itself to the tree view last, after all of its children exist.
      this.鍦().TreeView.Nodes.Add(this);
    }
    internal override ExplorerNode 쵾(object value)
    {
      // Any IRange value maps to this node; other values go to the base lookup.
      if (value is SpreadsheetGear.IRange)
        return this;
      return base.쵾(value);
    }
    internal override 䨢 캅(祤 pages)
    {
      䨢 page = pages.訧(typeof(蚿));
      if (page == null)
      {
        page = new 蚿(this.鉟(), this.GetRangeExplorer().CategoryFlags);
        pages.訧(page);
      }
      this.쭰(page);
      return page;
    }
    internal override ExplorerNode 쾌()
    {
      // When only a subset of categories is shown, the first child replaces the base result. With
      // all categories shown, or with no children, the base result stands.
      if (!this.ShowsAllCategories() && this.Nodes.Count > 0)
        return (ExplorerNode)this.FirstNode;
      return base.쾌();
    }
    internal void RefreshConditionalFormats()
    {
      ConditionalFormatsNode node = this.GetConditionalFormatsNode();
      if (node != null)
        node.RefreshConditions();
    }
    private bool ShowsAllCategories()
    {
      return this.GetRangeExplorer().CategoryFlags == RangeExplorerCategoryFlags.All;
    }
    private ConditionalFormatsNode GetConditionalFormatsNode()
    {
      // Looks the child up by the key ConditionalFormats, and the cast assumes that any node found
      // under that key is a ConditionalFormatsNode.
      var node = this.Nodes["ConditionalFormats"];
      if (node != null)
        return (ConditionalFormatsNode)node;
      return null;
    }
  }
}

/*
 * Provides two tree nodes for conditional formats. ConditionalFormatsNode is a group whose
 * children mirror, one per entry, the format conditions available when this.贼() holds. Each
 * ConditionalFormatNode child shows one condition and builds sub-nodes for its editable parts.
 * RefreshConditions adds or removes children until the counts match, then calls SetCondition on
 * each child with its zero-based index. The group's Tag carries state across an add: OnAddFormat
 * sets a string marker, and RefreshConditions replaces it with the newest node or with the node
 * whose condition matches a pending 澕.龺.贼 object.
 */
using System;
using SpreadsheetGear;

internal partial class RangeExplorerNode
{
  private class ConditionalFormatNode : RangeExplorerNode
  {
    /// <summary>
    /// The condition this node shows. It is set only through SetCondition and read by
    /// GetFormatCondition, 쭰 and 햶.
    /// </summary>
    private IFormatCondition condition;
    /// <summary>
    /// These cached child references belong to the current child layout and are replaced whenever
    /// SetCondition rebuilds the children.
    /// </summary>
    private NumberFormatNode numberFormatNode;
    private FontNode fontNode;
    private BordersNode bordersNode;
    private InteriorNode interiorNode;
    private AxisNode axisNode;
    internal ConditionalFormatNode(RENNOTIA.Windows.Forms.ExplorerBase explorer) : base(explorer)
      { this.Initialize(); }
    internal override string 챷()
      { return "ConditionalFormat"; }
    internal override bool 펨()
      { return true; }
    internal override bool 풯()
      { return this.蹃(); }
    internal SpreadsheetGear.IFormatCondition GetFormatCondition()
      { return this.condition; }
    internal override void 햶()
    {
      this.訧(new 铙.鍦(this.谵(), this.condition));
    }
    internal void Initialize()
    {
      this.Nodes.Clear();
    }
    internal override 䨢 캅(祤 pages)
    {
      䨢 page = pages.訧(typeof(洐));
      if (page == null)
      {
        page = new 洐(this.鉟());
        pages.訧(page);
      }
      this.쭰(page);
      return page;
    }
    internal override void 쭰(䨢 page)
    {
      (page as 洐).訧(this.condition);
    }
    /// <summary>
    /// Updates the label and the children for value. The index is zero-based, so index 0 gives the
    /// text Condition 1, and Text is written only when it changes.
    /// </summary>
    internal void SetCondition(IFormatCondition value, int index)
    {
      this.condition = value;
      string text = "Condition " + (index + 1).ToString();
      if (!string.Equals(this.Text, text))
        this.Text = text;
      // The child layout follows the condition type. Most types get number format, font, borders
      // and interior nodes; color scales and icon sets get none; data bars get a single axis node.
      switch (this.condition.Type)
      {
        case FormatConditionType.CellValue:
        case FormatConditionType.Expression:
        case FormatConditionType.Top10:
        case FormatConditionType.UniqueValues:
        case FormatConditionType.TextString:
        case FormatConditionType.BlanksCondition:
        case FormatConditionType.TimePeriod:
        case FormatConditionType.AboveAverageCondition:
        case FormatConditionType.NoBlanksCondition:
        case FormatConditionType.ErrorsCondition:
        case FormatConditionType.NoErrorsCondition:
          // A NumberFormatNode in first place shows this layout already exists, so the four nodes
          // are kept and only retargeted. Otherwise any other layout is cleared and the four nodes
          // are rebuilt.
          if (this.Nodes.Count == 0 || !(this.Nodes[0] is NumberFormatNode))
          {
            if (this.Nodes.Count > 0)
              this.Nodes.Clear();
            this.Nodes.Add(numberFormatNode = new NumberFormatNode(this.鍦()));
            this.Nodes.Add(fontNode = new FontNode(this.鍦()));
            // For a condition the borders node covers only the Outside edge.
            this.Nodes.Add(bordersNode = new BordersNode(this.鍦(), BorderEdge.Outside));
            this.Nodes.Add(interiorNode = new InteriorNode(this.鍦()));
          }
          // Targets are rebuilt on every call, even when the nodes are reused, so they point at
          // the condition just passed in.
          numberFormatNode.SetTarget(new NumberFormatTarget.訧.謮(this.鉟(), this.condition));
          fontNode.SetTarget(new __n85e1f66f88c8e8c1a7442146.訧.謮(this.鉟(), this.condition));
          bordersNode.SetTarget(new __ne6f1a6a72055b7627a152f3c.訧.訧(this.鉟(), this.condition));
          interiorNode.SetTarget(new __n25dfdac88b8b144d17b0e95c.訧.訧(this.鉟(), this.condition));
          break;
        case FormatConditionType.ColorScale:
        case FormatConditionType.IconSets:
          // Color scales and icon sets have no sub-nodes, so any children left from an earlier
          // type are removed.
          if (this.Nodes.Count <= 0)
            break;
          this.Nodes.Clear();
          break;
        case FormatConditionType.DataBar:
          // Reuses the axis node when it is already first; otherwise it clears the children and
          // adds a new one. In both cases it then passes in the current condition.
          if (this.Nodes.Count == 0 || !(this.Nodes[0] is AxisNode))
          {
            if (this.Nodes.Count > 0)
              this.Nodes.Clear();
            this.Nodes.Add(axisNode = new AxisNode(this.鍦()));
          }
          axisNode.SetCondition(this.condition);
          break;
      }
    }
  }
  /// <summary>
  /// Group node whose children are ConditionalFormatNode instances, one per format condition, kept
  /// in step by RefreshConditions.
  /// </summary>
  private class ConditionalFormatsNode : RangeExplorerNode
  {
    internal ConditionalFormatsNode(RENNOTIA.Windows.Forms.ExplorerBase explorer) : base(explorer)
      { this.Initialize(); }
    internal override string 챷()
      { return "ConditionalFormats"; }
    internal override bool IsGroup()
      { return true; }
    internal override bool IsModified()
      { return base.蹃(); }
    /// <summary>
    /// Reports changes not yet reflected in the tree: either the child count differs from the
    /// condition count, or Tag still holds a pending 澕.龺.贼.
    /// </summary>
    internal bool HasPendingChanges()
      { return this.GetConditionCount() != this.Nodes.Count || this.Tag is 澕.龺.贼; }
    /// <summary>
    /// Sets the Tag marker before issuing the command, so a RefreshConditions run while it is set
    /// treats the last new child as the added one. The marker is cleared when this.訧 returns false.
    /// </summary>
    internal override void OnAddFormat()
    {
      this.Tag = "AddConditionalFormat";
      // Requests a new CellValue condition with the Between operator and null for both remaining
      // arguments.
      铙.謮 command = new 铙.謮(this.谵(), this.轊(), FormatConditionType.CellValue, FormatConditionOperator.Between, null, null);
      if (!this.訧(command))
        this.Tag = null;
    }
    internal void Initialize()
    {
      this.Text = "Conditional Formats";
      this.RefreshConditions();
    }
    internal override 䨢 캅(祤 pages)
    {
      䨢 page = pages.訧(typeof(渗));
      if (page == null)
      {
        page = new 渗(this.鉟());
        pages.訧(page);
      }
      this.쭰(page);
      return page;
    }
    internal override void 쭰(䨢 page)
    {
      (page as 渗).周();
    }
    internal void RefreshConditions()
    {
      IFormatConditions conditions = this.GetFormatConditions();
      // Having no conditions, for example when this.贼() is false, counts as zero, which removes
      // every child.
      int count = (conditions != null ? conditions.Count : 0);
      int nodeCount = this.Nodes.Count;
      if (count > nodeCount)
      {
        for (int i = nodeCount; i < count; i++)
        {
          ConditionalFormatNode node = new ConditionalFormatNode(this.鍦());
          this.Nodes.Add(node);
          // With any Tag set, the last node added replaces it. For example, growing from 2 to 3
          // conditions tags the node at index 2.
          if (this.Tag != null && i == count - 1)
            this.Tag = node;
        }
        this.訧(true, false);
      }
      else if (count < nodeCount)
      {
        // Removes from the end backwards, so the indexes still to remove stay valid. Going from 5
        // nodes to 3 removes index 4, then index 3.
        for (int i = nodeCount; i-- > count; )
          this.Nodes.RemoveAt(i);
      }
      if (conditions != null)
      {
        for (int i = 0; i < count; i++)
        {
          // Each condition is cast to 김, because the pending check below calls 謮 on it before the
          // match is made.
          김 condition = conditions[i] as 김;
          ConditionalFormatNode node = this.Nodes[i] as ConditionalFormatNode;
          node.SetCondition(condition, i);
          澕.龺.贼 pending = this.Tag as 澕.龺.贼;
          // When Tag holds the same object this condition's 謮 returns, that node takes the Tag,
          // which ends the pending state that HasPendingChanges reports.
          if (pending != null && object.ReferenceEquals(pending, condition.謮()))
          {
            this.Tag = node;
            this.訧(false, false);
          }
        }
      }
    }
    /// <summary>
    /// Returns null when this.贼() is false, so both callers treat that case as no conditions.
    /// </summary>
    private IFormatConditions GetFormatConditions()
    {
      if (!this.贼())
        return null;
      return this.谵().FormatConditions;
    }
    private int GetConditionCount()
    {
      IFormatConditions conditions = this.GetFormatConditions();
      if (conditions == null)
        return 0;
      return conditions.Count;
    }
  }
}

/*
 * Builds a Borders node that lists one BordersEdgeNode child for each border edge in its flag
 * value, plus the BordersEdgeNode leaf for a single edge. Both node types share the 䬩 page. The
 * parent passes its whole edge set to the page, while each child passes only its own edge, and
 * both also pass the target from SetTarget. The parent's SetTarget copies its target to every
 * current child, so the target reaches the whole subtree as long as the children are the ones
 * Initialize built.
 */
using SpreadsheetGear;

internal partial class RangeExplorerNode
{
  private partial class BordersNode : RangeExplorerNode
  {
    /// <summary>
    /// Combination of BorderEdge flags this node edits. Initialize derives the child list from it,
    /// and 쭰 hands it to the page unchanged.
    /// </summary>
    private BorderEdge edges;
    internal BordersNode(RENNOTIA.Windows.Forms.ExplorerBase explorer, BorderEdge edges) : base(explorer)
    {
      this.edges = edges;
      this.Initialize();
    }
    /// <summary>
    /// Chains to the two-argument constructor first, so Initialize has already created the children
    /// before SetTarget copies the target to them.
    /// </summary>
    internal BordersNode(RENNOTIA.Windows.Forms.ExplorerBase explorer, BorderEdge edges, __ne6f1a6a72055b7627a152f3c.訧 target) :
      this(explorer, edges)
      { this.SetTarget(target); }
    internal override string 챷()
      { return "Borders"; }
    internal void Initialize()
    {
      this.Text = "Borders";
      this.Nodes.Clear();
      // Outside and Inside get a child only when the set also holds other bits. A set that is
      // exactly Outside or exactly Inside therefore adds no child for that same edge.
      if ((this.edges & BorderEdge.Outside) != 0 && this.edges != BorderEdge.Outside)
        this.Nodes.Add(new BordersEdgeNode(this.鍦(), BorderEdge.Outside));
      if ((this.edges & BorderEdge.Inside) != 0 && this.edges != BorderEdge.Inside)
        this.Nodes.Add(new BordersEdgeNode(this.鍦(), BorderEdge.Inside));
      // The single edges are tested one by one, each adding one child, so the children appear in
      // the order Top, Left, Bottom, Right, InsideVertical, InsideHorizontal.
      if ((this.edges & BorderEdge.Top) != 0)
        this.Nodes.Add(new BordersEdgeNode(this.鍦(), BorderEdge.Top));
      if ((this.edges & BorderEdge.Left) != 0)
        this.Nodes.Add(new BordersEdgeNode(this.鍦(), BorderEdge.Left));
      if ((this.edges & BorderEdge.Bottom) != 0)
        this.Nodes.Add(new BordersEdgeNode(this.鍦(), BorderEdge.Bottom));
      if ((this.edges & BorderEdge.Right) != 0)
        this.Nodes.Add(new BordersEdgeNode(this.鍦(), BorderEdge.Right));
      if ((this.edges & BorderEdge.InsideVertical) != 0)
        this.Nodes.Add(new BordersEdgeNode(this.鍦(), BorderEdge.InsideVertical));
      if ((this.edges & BorderEdge.InsideHorizontal) != 0)
        this.Nodes.Add(new BordersEdgeNode(this.鍦(), BorderEdge.InsideHorizontal));
    }
    internal override 䨢 캅(祤 pages)
    {
      䨢 page = pages.訧(typeof(䬩));
      if (page == null)
      {
        page = new 䬩(this.鉟());
        pages.訧(page);
      }
      this.쭰(page);
      return page;
    }
    /// <summary>
    /// Passes the target in um with the full edge set, unlike the children, which pass a single
    /// edge to the same page type.
    /// </summary>
    internal override void 쭰(䨢 page)
    {
      (page as 䬩).訧(this.um, this.edges);
    }
    /// <summary>
    /// Stores the target in um and copies it to every child. The cast assumes all children are
    /// BordersEdgeNode, as Initialize creates them.
    /// </summary>
    internal void SetTarget(__ne6f1a6a72055b7627a152f3c.訧 target)
    {
      this.um = target;
      for (int i = 0; i < this.Nodes.Count; i++)
        ((BordersEdgeNode)this.Nodes[i]).SetTarget(this.um);
    }
  }
  private partial class BordersEdgeNode : RangeExplorerNode
  {
    /// <summary>
    /// The one BorderEdge this child stands for. It selects the display text and is passed to the
    /// page.
    /// </summary>
    private BorderEdge edge;
    internal BordersEdgeNode(RENNOTIA.Windows.Forms.ExplorerBase explorer, BorderEdge edge) : base(explorer)
    {
      this.edge = edge;
      this.Initialize();
    }
    internal override string 챷()
      { return "BordersEdge"; }
    internal void Initialize()
    {
      // An edge value not named in any case leaves Text as it was.
      switch (this.edge)
      {
        case BorderEdge.Outside:
          this.Text = "Outside";
          break;
        case BorderEdge.Inside:
          this.Text = "Inside";
          break;
        case BorderEdge.Top:
          this.Text = "Top";
          break;
        case BorderEdge.Left:
          this.Text = "Left";
          break;
        case BorderEdge.Bottom:
          this.Text = "Bottom";
          break;
        case BorderEdge.Right:
          this.Text = "Right";
          break;
        case BorderEdge.InsideVertical:
          this.Text = "Inside Vertical";
          break;
        case BorderEdge.InsideHorizontal:
          this.Text = "Inside Horizontal";
          break;
      }
      this.Nodes.Clear();
    }
    internal override 䨢 캅(祤 pages)
    {
      䨢 page = pages.訧(typeof(䬩));
      if (page == null)
      {
        page = new 䬩(this.鉟());
        pages.訧(page);
      }
      this.쭰(page);
      return page;
    }
    /// <summary>
    /// Sends the target in un together with this node's one edge, so the shared page edits just
    /// that edge.
    /// </summary>
    internal override void 쭰(䨢 page)
    {
      (page as 䬩).訧(this.un, this.edge);
    }
    /// <summary>
    /// Called by the parent's SetTarget; un stays unset until then.
    /// </summary>
    internal void SetTarget(__ne6f1a6a72055b7627a152f3c.訧 target)
    {
      this.un = target;
    }
  }
}

/*
 * Defines the Font leaf node, which shows a 瑁 page and passes it the target held in ur. 캅 reuses
 * the page of that type in pages or creates and registers one, then loads it through 쭰.
 */
using SpreadsheetGear;

internal partial class RangeExplorerNode
{
  private partial class FontNode : RangeExplorerNode
  {
    internal FontNode(RENNOTIA.Windows.Forms.ExplorerBase explorer) : base(explorer)
    {
      this.Initialize();
    }
    /// <summary>
    /// Runs the one-argument constructor first, so Initialize has set the text and cleared the
    /// children before the target is stored.
    /// </summary>
    internal FontNode(RENNOTIA.Windows.Forms.ExplorerBase explorer, __n85e1f66f88c8e8c1a7442146.訧 target) :
      this(explorer)
      { this.SetTarget(target); }
    internal override string 챷()
      { return "Font"; }
    internal void Initialize()
    {
      this.Text = "Font";
      this.Nodes.Clear();
    }
    internal override 䨢 캅(祤 pages)
    {
      䨢 page = pages.訧(typeof(瑁));
      if (page == null)
      {
        page = new 瑁(this.鉟());
        pages.訧(page);
      }
      this.쭰(page);
      return page;
    }
    internal override void 쭰(䨢 page)
    {
      (page as 瑁).訧(this.ur);
    }
    internal void SetTarget(__n85e1f66f88c8e8c1a7442146.訧 target)
    {
      this.ur = target;
    }
  }
}

/*
 * Defines the Interior leaf node, which shows a 睖 page and passes it the target held in us. 캅
 * reuses the page of that type in pages or creates and registers one, then loads it through 쭰.
 */
using SpreadsheetGear;

internal partial class RangeExplorerNode
{
  private partial class InteriorNode : RangeExplorerNode
  {
    internal InteriorNode(RENNOTIA.Windows.Forms.ExplorerBase explorer) : base(explorer)
    {
      this.Initialize();
    }
    /// <summary>
    /// Runs the one-argument constructor first, so Initialize has set the text and cleared the
    /// children before the target is stored.
    /// </summary>
    internal InteriorNode(RENNOTIA.Windows.Forms.ExplorerBase explorer, __n25dfdac88b8b144d17b0e95c.訧 target) :
      this(explorer)
      { this.SetTarget(target); }
    internal override string 챷()
      { return "Interior"; }
    internal void Initialize()
    {
      this.Text = "Interior";
      this.Nodes.Clear();
    }
    internal override 䨢 캅(祤 pages)
    {
      䨢 page = pages.訧(typeof(睖));
      if (page == null)
      {
        page = new 睖(this.鉟());
        pages.訧(page);
      }
      this.쭰(page);
      return page;
    }
    internal override void 쭰(䨢 page)
    {
      (page as 睖).訧(this.us);
    }
    internal void SetTarget(__n25dfdac88b8b144d17b0e95c.訧 target)
    {
      this.us = target;
    }
  }
}

/*
 * Defines the Hyperlink leaf node. 캅 reuses the 癏 page in pages or creates and registers one, and
 * because 쭰 is not overridden here, the base version only calls 周 on it.
 */
using SpreadsheetGear;

internal partial class RangeExplorerNode
{
  private class HyperlinkNode : RangeExplorerNode
  {
    internal HyperlinkNode(RENNOTIA.Windows.Forms.ExplorerBase explorer) : base(explorer)
      { this.Initialize(); }
    internal override string 챷()
      { return "Hyperlink"; }
    internal void Initialize()
    {
      this.Text = "Hyperlink";
      this.Nodes.Clear();
    }
    internal override 䨢 캅(祤 pages)
    {
      䨢 page = pages.訧(typeof(癏));
      if (page == null)
      {
        page = new 癏(this.鉟());
        pages.訧(page);
      }
      this.쭰(page);
      return page;
    }
  }
}

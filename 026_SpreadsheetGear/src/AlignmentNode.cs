/*
 * Adds an Alignment node with no children. Its constructor stores in ul an object built from
 * this.鉟(). 캅 reuses the 䤛 page in the given collection or creates one, then 쭰 passes ul to that
 * page.
 */
using SpreadsheetGear;

internal partial class RangeExplorerNode
{
  private partial class AlignmentNode : RangeExplorerNode
  {
    internal AlignmentNode(RENNOTIA.Windows.Forms.ExplorerBase explorer) : base(explorer)
    {
      this.ul = new __n26e3102f546644303ae602d5.訧.謮(this.鉟());
      this.Initialize();
    }
    internal override string 챷()
      { return "Alignment"; }
    internal void Initialize()
    {
      this.Text = "Alignment";
      this.Nodes.Clear();
    }
    internal override 䨢 캅(祤 pages)
    {
      䨢 page = pages.訧(typeof(䤛));
      if (page == null)
      {
        page = new 䤛(this.鉟());
        pages.訧(page);
      }
      this.쭰(page);
      return page;
    }
    internal override void 쭰(䨢 page)
    {
      (page as 䤛).訧(this.ul);
    }
  }
}

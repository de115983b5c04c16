/*
 * Defines the Validation leaf node. 캅 reuses the 鄅 page in pages or creates and registers one, and
 * because 쭰 is not overridden here, the base version only calls 周 on it.
 */
using SpreadsheetGear;

internal partial class RangeExplorerNode
{
  private class ValidationNode : RangeExplorerNode
  {
    internal ValidationNode(RENNOTIA.Windows.Forms.ExplorerBase explorer) : base(explorer)
      { this.Initialize(); }
    internal override string 챷()
      { return "Validation"; }
    internal void Initialize()
    {
      this.Text = "Validation";
      this.Nodes.Clear();
    }
    internal override 䨢 캅(祤 pages)
    {
      䨢 page = pages.訧(typeof(鄅));
      if (page == null)
      {
        page = new 鄅(this.鉟());
        pages.訧(page);
      }
      this.쭰(page);
      return page;
    }
  }
}

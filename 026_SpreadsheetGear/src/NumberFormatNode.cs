/*
 * Defines the Number Format leaf node, which shows a 籹 page and passes it the stored target. 캅
 * reuses the page of that type in pages or creates and registers one, then loads it through 쭰.
 */
using SpreadsheetGear;

internal partial class RangeExplorerNode
{
  private class NumberFormatNode : RangeExplorerNode
  {
    /// <summary>
    /// Stays null unless SetTarget is called or the two-argument constructor is used, and 쭰
    /// forwards it as is.
    /// </summary>
    private NumberFormatTarget.訧 target;
    internal NumberFormatNode(RENNOTIA.Windows.Forms.ExplorerBase explorer) : base(explorer)
    {
      this.Initialize();
    }
    internal NumberFormatNode(RENNOTIA.Windows.Forms.ExplorerBase explorer, NumberFormatTarget.訧 value) : this(explorer)
    { this.SetTarget(value); }
    internal override string 챷()
      { return "NumberFormat"; }
    internal void Initialize()
    {
      this.Text = "Number Format";
      this.Nodes.Clear();
    }
    internal override 䨢 캅(祤 pages)
    {
      䨢 page = pages.訧(typeof(籹));
      if (page == null)
      {
        page = new 籹(this.鉟());
        pages.訧(page);
      }
      this.쭰(page);
      return page;
    }
    internal override void 쭰(䨢 page)
    {
      (page as 籹).訧(this.target);
    }
    internal void SetTarget(NumberFormatTarget.訧 value)
    {
      this.target = value;
    }
  }
}

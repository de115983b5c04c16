/*
 * Defines the Axis leaf node. Its condition is set from outside through SetCondition and passed to
 * a 兓 page whenever 쭰 runs.
 */
using SpreadsheetGear;

internal partial class RangeExplorerNode
{
  private class AxisNode : RangeExplorerNode
  {
    /// <summary>
    /// Stays null until SetCondition is called, and 쭰 forwards whatever it holds at that moment.
    /// </summary>
    private IFormatCondition condition;
    internal AxisNode(RENNOTIA.Windows.Forms.ExplorerBase explorer) : base(explorer)
      { this.Initialize(); }
    internal override string 챷()
      { return "Axis"; }
    internal void Initialize()
    {
      this.Nodes.Clear();
      this.Text = "Axis";
    }
    internal override 䨢 캅(祤 pages)
    {
      䨢 page = pages.訧(typeof(兓));
      if (page == null)
      {
        page = new 兓(this.鉟());
        pages.訧(page);
      }
      this.쭰(page);
      return page;
    }
    internal override void 쭰(䨢 page)
    {
      (page as 兓).訧(this.condition);
    }
    internal void SetCondition(IFormatCondition value)
    {
      this.condition = value;
    }
  }
}

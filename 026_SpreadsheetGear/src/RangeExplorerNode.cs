/*
 * Base class for the range explorer's tree nodes, giving defaults that subclasses override. By
 * default a node is not a group, reports no modification, has no add-format action, and has a 쭰
 * that only calls 周 on the page.
 */
using SpreadsheetGear;
using SpreadsheetGear.Windows.Forms;

internal abstract partial class RangeExplorerNode : ExplorerNode
{
  internal RangeExplorerNode(RENNOTIA.Windows.Forms.ExplorerBase explorer) : base(explorer)
    { }
  internal virtual bool IsGroup()
    { return false; }
  internal virtual bool IsModified()
    { return false; }
  internal SpreadsheetGear.Windows.Forms.RangeExplorer GetRangeExplorer()
    { return (SpreadsheetGear.Windows.Forms.RangeExplorer)this.鍦(); }
  internal virtual void OnAddFormat()
    { }
  internal override void 쭰(䨢 page)
    { page.周(); }
}

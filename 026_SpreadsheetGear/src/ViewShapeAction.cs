/*
 * Raises the WorkbookView shape action for a shape, as Highlight when A_2 is false and Unhighlight
 * when it is true, then returns 蝾.訧 without awaiting anything.
 */
using System.Threading.Tasks;
using SpreadsheetGear;
using SpreadsheetGear.Shapes;
using SpreadsheetGear.Windows.Forms;
using 橧;
using 虷 = 橧.虷;

internal class ViewShapeAction : 屼 {
	internal ViewShapeAction(棐 A_0, 猖 A_1)
		: base(A_0, A_1)
	{
	}

	internal override Task 쐿(虷 A_0, IShape A_1, bool A_2)
	{
		GetWorkbookView().FireShapeAction(A_1, A_2 ? ShapeActionType.Unhighlight : ShapeActionType.Highlight, null);
		return 蝾.訧;
	}

	private WorkbookView GetWorkbookView()
	{
		return (WorkbookView)(object)base.訧();
	}
}

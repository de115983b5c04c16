/*
 * Passes its 䴓 and 繣 arguments unchanged to the 䰌 base constructor.
 */
using 橧;

internal class SheetCommandCell : 䰌 {
	internal SheetCommandCell(䴓 A_0, 繣 A_1)
		: base(A_0, A_1)
	{
	}
}

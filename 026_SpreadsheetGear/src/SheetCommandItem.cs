/*
 * Passes its 䴓 and 躯 arguments unchanged to the 䣷 base constructor.
 */
using 橧;

internal class SheetCommandItem : 䣷 {
	internal SheetCommandItem(䴓 A_0, 躯 A_1)
		: base(A_0, A_1)
	{
	}
}

/*
 * Passes its 䴓 and 猖 arguments unchanged to the 䬅 base constructor.
 */
using 橧;

internal class SheetCommandAction : 䬅 {
	internal SheetCommandAction(䴓 A_0, 猖 A_1)
		: base(A_0, A_1)
	{
	}
}

/*
 * Passes its 棐 and 猖 arguments unchanged to the 嶃 base constructor.
 */
using 橧;

internal class ViewCommandAction : 嶃 {
	internal ViewCommandAction(棐 A_0, 猖 A_1)
		: base(A_0, A_1)
	{
	}
}

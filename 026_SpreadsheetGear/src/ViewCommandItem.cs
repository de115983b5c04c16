/*
 * Passes its 棐 and 躯 arguments unchanged to the 奧 base constructor.
 */
using 橧;

internal class ViewCommandItem : 奧 {
	internal ViewCommandItem(棐 A_0, 躯 A_1)
		: base(A_0, A_1)
	{
	}
}

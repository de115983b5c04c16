/*
 * Passes its 棐 and 繣 arguments unchanged to the 抦 base constructor.
 */
using 橧;

internal class ViewCellCommandA : 抦 {
	internal ViewCellCommandA(棐 A_0, 繣 A_1)
		: base(A_0, A_1)
	{
	}
}

/*
 * Passes its 棐 and 繣 arguments unchanged to the 曂 base constructor.
 */
using 橧;

internal class ViewCellCommandD : 曂 {
	internal ViewCellCommandD(棐 A_0, 繣 A_1)
		: base(A_0, A_1)
	{
	}
}

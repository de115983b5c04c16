/*
 * Passes its 棐 and 繣 arguments unchanged to the 斻 base constructor.
 */
using 橧;

internal class ViewCellCommandC : 斻 {
	internal ViewCellCommandC(棐 A_0, 繣 A_1)
		: base(A_0, A_1)
	{
	}
}

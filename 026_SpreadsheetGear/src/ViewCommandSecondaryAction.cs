/*
 * Passes its 棐 and 猖 arguments unchanged to the 床 base constructor.
 */
using 橧;

internal class ViewCommandSecondaryAction : 床 {
	internal ViewCommandSecondaryAction(棐 A_0, 猖 A_1)
		: base(A_0, A_1)
	{
	}
}

/// <summary>
/// Passes its single 棐 argument unchanged to the 徑 base constructor.
/// </summary>
internal class ViewCommandState : 徑 {
	internal ViewCommandState(棐 A_0)
		: base(A_0)
	{
	}
}

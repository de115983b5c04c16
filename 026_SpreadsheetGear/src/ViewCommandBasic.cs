/// <summary>
/// Passes its single 棐 argument unchanged to the 婮 base constructor.
/// </summary>
internal class ViewCommandBasic : 婮 {
	internal ViewCommandBasic(棐 A_0)
		: base(A_0)
	{
	}
}

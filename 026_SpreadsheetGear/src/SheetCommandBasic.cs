/// <summary>
/// Passes its single 䴓 argument unchanged to the 䧾 base constructor.
/// </summary>
internal class SheetCommandBasic : 䧾 {
	internal SheetCommandBasic(䴓 A_0)
		: base(A_0)
	{
	}
}

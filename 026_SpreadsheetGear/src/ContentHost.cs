/// <summary>
/// Wraps an operation context for grid content, passing it unchanged to ContentHostBase.
/// </summary>
internal class ContentHost : ContentHostBase
{
	internal ContentHost(OperationContext context) : base(context)
	{
	}
}

/// <summary>
/// On finish, moves a command that is still pending to the done state.
/// </summary>
internal class SaveCommand : CommandBase
{
	internal SaveCommand(OperationContext context) : base(context)
	{
	}

	protected override void OnFinished()
	{
		if (base.IsPending)
		{
			base.SetState(RenderState.Done);
		}
	}
}

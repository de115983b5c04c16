/*
 * An expression whose enabled flag is fixed at construction and which reports that it cannot
 * execute for any context or arguments.
 */
using System.Threading.Tasks;

internal class function_token_expr : expr
{
	private bool enabled;

	public function_token_expr(illegal_character_reference_exception owner, bool enabled)
		: base(owner)
	{
		this.enabled = enabled;
	}

	internal override bool IsEnabled()
	{
		return enabled;
	}

	internal override Task<bool> CanExecuteAsync(OperationContext context, CommandArgs args)
	{
		return TaskHelper.FromResult(false);
	}
}

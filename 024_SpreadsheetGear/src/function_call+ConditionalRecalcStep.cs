/*
 * Makes a recalculation step that never reports itself active and uses the general function-call
 * execute and complete logic only for Calculate operations; any other kind gets the completed null
 * task.
 */
using System.Threading.Tasks;

internal abstract partial class function_call
{
	internal abstract class ConditionalRecalcStep : function_call
	{
		internal ConditionalRecalcStep(illegal_character_reference_exception owner)
			: base(owner)
		{
		}

		internal override CommandStatus GetStatus(CommandArgs args)
		{
			return CommandStatus.Inactive;
		}

		internal override Task<expr> ExecuteAsync(OperationContext context, CommandArgs args)
		{
			if (args.GetKind() == OperationContext.OperationKind.Calculate)
			{
				return base.ExecuteAsync(context, args);
			}
			return expr.CompletedNullTask;
		}

		internal override Task<expr> CompleteAsync(OperationContext context, CommandArgs args)
		{
			Task<expr> result = ((args.GetKind() == OperationContext.OperationKind.Calculate) ? base.CompleteAsync(context, args) : expr.CompletedNullTask);
			// Reset runs for every kind, so the value evaluator is cleared even when the Calculate
			// path was skipped.
			GetValueEvaluator().Reset();
			return result;
		}
	}
}

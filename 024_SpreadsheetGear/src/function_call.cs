/*
 * Runs a function-call command against its view's function, which both evaluator getters cast to
 * EvaluatedFunction. Status and execution consult the value evaluator before the formula
 * evaluator, and execution may then confirm with the recalc controller and activate a sheet.
 * Prepare, complete, cancel and close each reset or invalidate the value evaluator.
 */
using System;
using System.Threading.Tasks;

internal abstract partial class function_call : expr
{
	internal function_call(illegal_character_reference_exception owner)
		: base(owner)
	{
	}

	internal EvaluatedFunction.ValueEvaluator GetValueEvaluator()
	{
		return ((EvaluatedFunction)GetFunction()).GetValueEvaluator();
	}

	internal FunctionInfo GetFunction()
	{
		return GetView().GetFunction();
	}

	internal EvaluatedFunction.FormulaEvaluator GetFormulaEvaluator()
	{
		return ((EvaluatedFunction)GetFunction()).GetFormulaEvaluator();
	}

	internal override CommandStatus GetStatus(CommandArgs args)
	{
		// A match wins over a pending formula, so a command that is both matched and pending
		// reports Active.
		if (GetValueEvaluator().Matches(args.GetSource(), args.GetTarget()))
		{
			return CommandStatus.Active;
		}
		if (GetFormulaEvaluator().IsPending(args.GetSource(), args.GetTarget()))
		{
			return CommandStatus.Pending;
		}
		return CommandStatus.Inactive;
	}

	internal override Task<bool> CanExecuteAsync(OperationContext context, CommandArgs args)
	{
		// Executable only when the function is volatile and its dependencies contain this source
		// and target pair.
		return TaskHelper.FromResult(GetFunction().IsVolatile() && GetFunction().GetDependencies().Contains(args.GetSource(), args.GetTarget()));
	}

	internal override async Task<expr> ExecuteAsync(OperationContext context, CommandArgs args)
	{
		expr result = await TaskHelper.Track(context, base.ExecuteAsync(context, args));
		// The base result is returned on every path; the steps below only add side effects such as
		// sheet activation.
		if (!RequiresSheet() && !RequiresRefresh())
		{
			return result;
		}
		if (GetValueEvaluator().TryRefresh(args.GetSource(), args.GetTarget()))
		{
			return result;
		}
		SheetState sheet = GetFormulaEvaluator().FindSheet(args.GetSource(), args.GetTarget());
		if (sheet == null)
		{
			return result;
		}
		// A locked recalc controller blocks only sheets outside the workbook; the user is notified
		// and nothing is activated.
		if (GetRecalcController().IsLocked() && !sheet.IsInWorkbook())
		{
			CommandUtil.NotifyBlocked();
			return result;
		}
		if (!await TaskHelper.Track(context, GetRecalcController().ConfirmAsync(context)))
		{
			return result;
		}
		bool wasHidden = sheet.IsHidden();
		await TaskHelper.TrackTask(context, sheet.ActivateAsync(context, true));
		// The explorer opens only for a sheet that was hidden before activation, when exactly two
		// arguments were given.
		if (wasHidden && args.GetCount() == 2 && RequiresSheet() && GetView().AllowWorkbookExplorer)
		{
			GetView().GetExplorer().Show(GetView().GetOwner(), sheet.GetHandle(), null, false, true);
		}
		return result;
	}

	internal override Task ProgressAsync(OperationContext context, CommandArgs args, int step)
	{
		// Steps below 5 do nothing; from 5 on, each progress call retries the refresh and ignores
		// whether it succeeded.
		if (step >= 5)
		{
			GetValueEvaluator().TryRefresh(args.GetSource(), args.GetTarget());
		}
		return TaskHelper.CompletedTask;
	}

	internal override void OnClosed(EventArgs e)
	{
		base.OnClosed(e);
		GetValueEvaluator().Reset();
	}

	internal override Task PrepareAsync(OperationContext context, CommandArgs args)
	{
		GetValueEvaluator().Invalidate(args.GetSource(), args.GetTarget());
		return TaskHelper.CompletedTask;
	}

	internal override Task<expr> CompleteAsync(OperationContext context, CommandArgs args)
	{
		Task<expr> result = TaskHelper.Observe(base.CompleteAsync(context, args));
		// Reset comes before Invalidate, and the args are marked handled even though the base
		// completion may still be running.
		GetValueEvaluator().Reset();
		GetValueEvaluator().Invalidate(args.GetSource(), args.GetTarget());
		args.SetHandled(true);
		return result;
	}

	internal override Task CancelAsync(OperationContext context, bool force)
	{
		GetValueEvaluator().Reset();
		return TaskHelper.CompletedTask;
	}
}

/*
 * Wraps a CommandHost supplied at construction and forwards nearly every query to it or to its
 * current view state, so results reflect whatever the host holds at call time. After the base
 * execution finishes, it stores the host's view state for later reads. Session and active-sheet
 * accessors cast the host to SessionCommandHost.
 */
using System.Threading.Tasks;

internal abstract class python_function_call : expr
{
	private CommandHost host;

	/// <summary>
	/// Null until an ExecuteAsync call completes; each later execution overwrites it.
	/// </summary>
	private ViewState executedViewState;

	internal python_function_call(illegal_character_reference_exception owner, CommandHost host)
		: base(owner)
	{
		this.host = host;
	}

	/// <summary>
	/// Unavailable whenever the host is read-only.
	/// </summary>
	internal override bool IsAvailable()
	{
		return !GetHost().IsReadOnly();
	}

	internal override async Task<expr> ExecuteAsync(OperationContext context, CommandArgs args)
	{
		expr result = await TaskHelper.Track(context, base.ExecuteAsync(context, args));
		executedViewState = GetViewState();
		return result;
	}

	/// <summary>
	/// Translation uses the current view region; TranslateToInitial below uses the region of the
	/// host's initial view state instead.
	/// </summary>
	internal override CommandArgs TranslateArgs(CommandArgs args)
	{
		return CommandUtil.Translate(GetRegion(), args);
	}

	internal CommandArgs TranslateToInitial(CommandArgs args)
	{
		return CommandUtil.Translate(GetInitialViewState().GetRegion(), args);
	}

	internal override bool Accepts(CommandArgs args)
	{
		return GetHost().Accepts(args);
	}

	internal CommandOptions GetOptions()
	{
		return GetHost().GetOptions();
	}

	internal LayoutInfo GetLayout()
	{
		return GetViewState().GetLayout();
	}

	internal ViewState GetExecutedViewState()
	{
		return executedViewState;
	}

	internal ViewState GetInitialViewState()
	{
		return GetHost().GetInitialViewState();
	}

	internal ViewState GetViewState()
	{
		return GetHost().GetViewState();
	}

	internal ScrollInfo GetScroll()
	{
		return GetViewState().GetScroll();
	}

	internal SpreadsheetGear.IRange GetRange()
	{
		return GetHost().GetRange();
	}

	internal CellRegion GetRegion()
	{
		return GetViewState().GetRegion();
	}

	internal RunTable GetRuns()
	{
		return GetViewState().GetRuns();
	}

	internal ModeController GetModeController()
	{
		return GetHost().GetModeController();
	}

	internal EdgeInfo GetEdge()
	{
		return GetViewState().GetBounds().GetEdge();
	}

	internal SheetState GetSheetState()
	{
		// The direct cast throws InvalidCastException when the host is not a SessionCommandHost;
		// GetActiveWorksheet and the session members rely on the same cast.
		return ((SessionCommandHost)GetHost()).GetActiveSheetState();
	}

	internal SpreadsheetGear.IWorksheet GetWorksheet()
	{
		return GetHost().GetWorksheet();
	}

	internal SheetSettings GetSettings()
	{
		return GetHost().GetSettings();
	}

	internal SpreadsheetGear.IWorksheet GetActiveWorksheet()
	{
		return GetSheetState().GetWorksheet();
	}

	internal CommandHost GetHost()
	{
		return host;
	}

	internal CommandSession GetSession()
	{
		return ((SessionCommandHost)GetHost()).GetSession();
	}

	internal void EndSession()
	{
		((SessionCommandHost)GetHost()).EndSession();
	}
}

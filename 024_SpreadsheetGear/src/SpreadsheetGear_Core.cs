/// <summary>
/// Forwards view input to the spreadsheet's selection and panes. SelectionCoordinator finds the
/// active sheet window through its ViewHost on every call, awaits that window's selection, and
/// passes updates, commits and applies to it; after updates and applies it refreshes the editor
/// context. ManipulationHandler runs a touch gesture through three handlers in order: start, then
/// repeated deltas, then completion. Each handler commits any pending cell edit, moves the state
/// from Started to Active and back to None, and reports each change to the host; it pans the active
/// pane on each delta and snaps one pane at the end. The abstract argument classes carry the event
/// data, and InputHandler is the base for pointer handlers that can be linked in a chain through
/// their next reference.
/// </summary>
internal class SelectionCoordinator {
	private ViewHost host;
	internal SelectionCoordinator(ViewHost host) {
		this.host = host;
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal EditorContext GetContext() {
		return this.GetHost().GetContext();
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal ViewSettings GetSettings() {
		return this.GetHost().GetSettings();
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal SheetWindow GetSheetWindow() {
		return this.GetWindow().GetActiveSheetWindow();
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal ViewWindow GetWindow() {
		return this.GetHost().GetWindow();
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal ViewHost GetHost() {
		return this.host;
	}
	internal void Reset() {
	}
	/// <summary>
	/// The selection update is awaited before Refresh runs, so the editor context redraws from the
	/// range after it has changed.
	/// </summary>
	internal async System.Threading.Tasks.Task UpdateAsync(AsyncContext context, RangeInfo info) {
		SheetSelection selection = await TaskHelper.Track<SheetSelection>(context, this.GetSelectionAsync(context));
		await TaskHelper.Track(context, selection.UpdateAsync(context, info));
		this.GetContext().Refresh(info);
	}
	/// <summary>
	/// Unlike UpdateAsync and ApplyAsync, this does not call Refresh on the editor context
	/// afterwards.
	/// </summary>
	internal async System.Threading.Tasks.Task CommitAsync(AsyncContext context, RangeChange change) {
		SheetSelection selection = await TaskHelper.Track<SheetSelection>(context, this.GetSelectionAsync(context));
		await TaskHelper.Track(context, selection.CommitAsync(context, change));
	}
	internal async System.Threading.Tasks.Task ApplyAsync(AsyncContext context, RangeInfo info) {
		SheetSelection selection = await TaskHelper.Track<SheetSelection>(context, this.GetSelectionAsync(context));
		await TaskHelper.Track(context, selection.ApplyAsync(context, info));
		this.GetContext().Refresh(info);
	}
	/// <summary>
	/// The active sheet window is looked up again on each call, so if the active sheet changes
	/// between calls, the next call works on the new sheet's selection.
	/// </summary>
	private System.Threading.Tasks.Task<SheetSelection> GetSelectionAsync(AsyncContext context) {
		return this.GetSheetWindow().GetSelectionAsync(context);
	}
}
/// <summary>
/// Base for touch pan and zoom handling; subclasses provide pane activation, the completion step
/// and resetting visual feedback.
/// </summary>
internal abstract class ManipulationHandler {
	internal readonly ViewHost host;
	/// <summary>
	/// These flags record whether panning along each axis has begun in the current gesture. Each is
	/// set on the first nonzero delta for its axis and cleared only when ApplyAsync takes its reset
	/// path.
	/// </summary>
	private bool horizontalPanStarted;
	private bool verticalPanStarted;
	private ManipulationState state;
	private ManipulationModes modes;
	internal abstract System.Threading.Tasks.Task ActivatePaneAsync(AsyncContext context, Pane pane);
	protected abstract void OnManipulationCompleted(object sender, ManipulationCompletedArgs args);
	protected abstract void ResetFeedback();
	internal ManipulationHandler(ViewHost host) {
		this.host = host;
		// By default, translation on both axes, rail-constrained translation, scaling and inertia
		// are all enabled.
		this.SetModes(ManipulationModes.TranslateX | ManipulationModes.TranslateY | ManipulationModes.TranslateRailsX | ManipulationModes.TranslateRailsY | ManipulationModes.Scale | ManipulationModes.TranslateInertia);
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal bool GetHorizontalPanStarted() {
		return this.horizontalPanStarted;
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal void SetHorizontalPanStarted(bool value) {
		this.horizontalPanStarted = value;
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal bool GetVerticalPanStarted() {
		return this.verticalPanStarted;
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal void SetVerticalPanStarted(bool value) {
		this.verticalPanStarted = value;
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal Pane GetActivePane() {
		return this.GetWorksheetWindow().GetActivePane();
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal WorksheetWindow GetWorksheetWindow() {
		return this.GetWindow().GetActiveSheetWindow() as WorksheetWindow;
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal SheetWindow GetSheetWindow() {
		return this.GetWindow().GetActiveSheetWindow();
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal ViewWindow GetWindow() {
		return this.host.GetWindow();
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal WorkbookSetContext GetWorkbookSet() {
		return this.host.GetWorkbookSet();
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal ManipulationState GetState() {
		return this.state;
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal void SetState(ManipulationState value) {
		// The host is notified only on a real change, so ChangeStateAsync can set Active on every
		// delta and the host still receives only one Active notification.
		if (this.state != value) {
			this.state = value;
			this.host.OnManipulationStateChanged(this.state);
		}
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal ManipulationModes GetModes() {
		return this.modes;
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal void SetModes(ManipulationModes value) {
		this.modes = value;
	}
	/// <summary>
	/// Events outside the Active drag phase, or arriving while the editor context is disabled, are
	/// ignored. Otherwise the event is marked handled before the await, so that happens without
	/// waiting for the pending edit to commit.
	/// </summary>
	internal async System.Threading.Tasks.Task ActivateAsync(AsyncContext context, object sender, ManipulationStartingArgs args) {
		if (args.GetPhase() != DragPhase.Active || !this.GetContext().IsEnabled()) {
			return;
		}
		this.ResetFeedback();
		this.SetState(ManipulationState.Started);
		args.SetHandled(true);
		await TaskHelper.Track(context, ((IApplicationObject)this.host).CommitPendingEditAsync(context));
	}
	internal async System.Threading.Tasks.Task ChangeStateAsync(AsyncContext context, object sender, ManipulationDeltaArgs args) {
		if (args.GetPhase() != DragPhase.Active || !this.GetContext().IsEnabled()) {
			return;
		}
		this.SetState(ManipulationState.Active);
		ManipulationDelta delta = args.GetDelta();
		await TaskHelper.Track(context, ((IApplicationObject)this.host).CommitPendingEditAsync(context));
		Pane pane = this.GetActivePane();
		// An axis the pane cannot pan along is zeroed. For example, a translation of (12, -5) on a
		// pane that only pans vertically gives deltaX 0 and deltaY -5.
		float deltaX = pane.CanPanHorizontally() ? delta.Translation.GetX() : 0f;
		float deltaY = pane.CanPanVertically() ? delta.Translation.GetY() : 0f;
		float scale = delta.Scale;
		// panStarted is true only on the delta where an axis first moves. Example: a first delta
		// of (0,0) sets neither flag; then (3,0) sets horizontal and gives true; then (4,2) sets
		// vertical and gives true again; later deltas give false.
		bool panStarted = false;
		if (!this.GetHorizontalPanStarted()) {
			this.SetHorizontalPanStarted(deltaX != 0f);
			panStarted |= this.GetHorizontalPanStarted();
		}
		if (!this.GetVerticalPanStarted()) {
			this.SetVerticalPanStarted(deltaY != 0f);
			panStarted |= this.GetVerticalPanStarted();
		}
		// When PanAsync returns true during an inertial delta, the manipulation is completed
		// early; for non-inertial deltas the result only affects nothing here.
		if (await pane.PanAsync(context, deltaX, deltaY, scale, this) && args.IsInertial()) {
			args.Complete();
		}
		this.host.OnManipulationDelta(panStarted);
		args.SetHandled(true);
	}
	/// <summary>
	/// Snapping happens only when the state is Active, meaning at least one delta was processed. A
	/// gesture that only reached Started goes straight to the reset path.
	/// </summary>
	internal async System.Threading.Tasks.Task ApplyAsync(AsyncContext context, object sender, ManipulationCompletedArgs args) {
		if (args.GetPhase() != DragPhase.Active || !this.GetContext().IsEnabled()) {
			return;
		}
		bool unhandled = true;
		if (this.GetState() == ManipulationState.Active) {
			await TaskHelper.Track(context, ((IApplicationObject)this.host).CommitPendingEditAsync(context));
			// The first pass looks for a pane that is both visible and active; the second accepts
			// a pane that is either. The first match is snapped and the search stops. Example:
			// with panes [active but hidden, visible but inactive], pass 0 finds nothing and pass
			// 1 picks the first pane.
			for (int pass = 0; pass < 2 && unhandled; pass++) {
				bool requireBoth = pass == 0;
				// The pane list is read again from the worksheet window on every iteration.
				// GetWorksheetWindow uses an "as" cast, so it returns null when the active sheet
				// window is not a WorksheetWindow.
				for (int i = 0; i < this.GetWorksheetWindow().GetPanes().Count; i++) {
					Pane pane = this.GetWorksheetWindow().GetPanes()[i];
					bool visible = pane.IsVisible();
					bool active = pane.IsActive();
					bool matches = requireBoth ? (visible & active) : (visible | active);
					if (matches) {
						await TaskHelper.Track(context, pane.SnapAsync(context, this));
						unhandled = false;
						break;
					}
				}
			}
			args.SetHandled(true);
		}
		// The reset path runs when no pane was snapped, either because the state was not Active or
		// because no pane matched. It clears feedback, stops inertia on the active pane, clears
		// both axis flags and returns to None. Otherwise the subclass completion handler runs and
		// the flags and state are left unchanged.
		if (unhandled) {
			this.ResetFeedback();
			this.GetActivePane().StopInertia();
			this.SetVerticalPanStarted(false);
			this.SetHorizontalPanStarted(false);
			this.SetState(ManipulationState.None);
		}
		else {
			this.OnManipulationCompleted(sender, args);
		}
	}
	[System.Runtime.CompilerServices.SpecialName]
	private EditorContext GetContext() {
		return this.host.GetContext();
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal virtual bool IsManipulating() {
		ManipulationState current = this.GetState();
		return current == ManipulationState.Started || current == ManipulationState.Active;
	}
	/// <summary>
	/// The default marks inertia starting as handled and does nothing else.
	/// </summary>
	internal virtual System.Threading.Tasks.Task OnInertiaStartingAsync(AsyncContext context, object sender, InertiaStartingArgs args) {
		args.SetHandled(true);
		return TaskHelper.CompletedTask;
	}
}
internal abstract class RoutedInputArgs {
	[System.Runtime.CompilerServices.SpecialName]
	internal abstract bool GetHandled();
	[System.Runtime.CompilerServices.SpecialName]
	internal abstract void SetHandled(bool value);
}
/// <summary>
/// Abstract wrappers for gesture event data; the concrete classes supply the values through these
/// members.
/// </summary>
internal abstract class ManipulationStartingArgs {
	[System.Runtime.CompilerServices.SpecialName]
	internal abstract bool GetHandled();
	[System.Runtime.CompilerServices.SpecialName]
	internal abstract void SetHandled(bool value);
	[System.Runtime.CompilerServices.SpecialName]
	internal abstract DragPhase GetPhase();
	internal abstract void Complete();
}
internal abstract class ManipulationDeltaArgs {
	[System.Runtime.CompilerServices.SpecialName]
	internal abstract ManipulationDelta GetCumulative();
	[System.Runtime.CompilerServices.SpecialName]
	internal abstract ManipulationDelta GetDelta();
	[System.Runtime.CompilerServices.SpecialName]
	internal abstract bool GetHandled();
	[System.Runtime.CompilerServices.SpecialName]
	internal abstract void SetHandled(bool value);
	[System.Runtime.CompilerServices.SpecialName]
	internal abstract bool IsInertial();
	[System.Runtime.CompilerServices.SpecialName]
	internal abstract DragPhase GetPhase();
	internal abstract void Complete();
}
internal abstract class ManipulationCompletedArgs {
	/// <summary>
	/// Fixed at construction and read-only afterwards.
	/// </summary>
	internal readonly bool allowUndo;
	[System.Runtime.CompilerServices.SpecialName]
	internal abstract ManipulationDelta GetTotal();
	[System.Runtime.CompilerServices.SpecialName]
	internal abstract bool GetHandled();
	[System.Runtime.CompilerServices.SpecialName]
	internal abstract void SetHandled(bool value);
	[System.Runtime.CompilerServices.SpecialName]
	internal abstract bool IsInertial();
	[System.Runtime.CompilerServices.SpecialName]
	internal abstract DragPhase GetPhase();
	internal ManipulationCompletedArgs(bool allowUndo) {
		this.allowUndo = allowUndo;
	}
}
internal abstract class InertiaStartingArgs {
	[System.Runtime.CompilerServices.SpecialName]
	internal abstract bool GetHandled();
	[System.Runtime.CompilerServices.SpecialName]
	internal abstract void SetHandled(bool value);
}
/// <summary>
/// Base class for pointer handlers. Each pointer event has a default that does nothing or returns a
/// null handler, and most accessors go through the EditorContext given at construction.
/// </summary>
internal abstract class InputHandler {
	private EditorContext context;
	/// <summary>
	/// The following handler in the chain, set through SetNext; this class only stores it and
	/// returns it.
	/// </summary>
	private InputHandler next;
	internal abstract System.Threading.Tasks.Task<bool> HandleAsync(AsyncContext context, PointerArgs args);
	internal InputHandler(EditorContext context) {
		this.context = context;
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal SpreadsheetGear.Commands.CommandManager GetCommandManager() {
		return this.GetWorkbookSet().GetCommandManager();
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal virtual bool IsModal() {
		return false;
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal void SetCursor(CursorKind cursor) {
		this.GetContext().SetCursor(cursor);
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal int GetScaledPointerX() {
		return DpiScaling.Scale(this.GetPointerX());
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal int GetScaledPointerY() {
		return DpiScaling.Scale(this.GetPointerY());
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal int GetPointerX() {
		return this.GetContext().GetPointerX();
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal int GetPointerY() {
		return this.GetContext().GetPointerY();
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal CommandHost GetCommandHost() {
		return this.GetContext().GetCommandHost();
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal virtual bool CapturesPointer() {
		return false;
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal bool IsFocused() {
		return this.GetContext().IsFocused();
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal EditorContext GetContext() {
		return this.context;
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal InputHandler GetNext() {
		return this.next;
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal void SetNext(InputHandler value) {
		this.next = value;
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal bool IsEditing() {
		return this.GetContext().IsEditing();
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal ViewWindow GetWindow() {
		return this.GetContext().GetWindow();
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal WorkbookSetContext GetWorkbookSet() {
		return this.GetContext().GetWorkbookSet();
	}
	[System.Runtime.CompilerServices.SpecialName]
	internal ViewHost GetHost() {
		return this.GetContext().GetHost();
	}
	internal System.Threading.Tasks.Task<CommandValidator> GetActiveValidatorAsync(AsyncContext context) {
		return TaskHelper.Track<CommandValidator>(context, this.GetCommandManager().GetActiveValidatorAsync(context));
	}
	internal System.Threading.Tasks.Task<bool> ExecuteAsync(AsyncContext context, SpreadsheetGear.Commands.Command command, bool flag) {
		return this.GetWindow().ExecuteAsync(context, command, flag);
	}
	internal virtual CursorKind GetCursor(PointerArgs args) {
		return CursorKind.Default;
	}
	/// <summary>
	/// Only hits on cells or on the selection use the single-argument GetCursor that subclasses
	/// override; every other area shows an arrow.
	/// </summary>
	internal virtual CursorKind GetCursor(PointerArgs args, HitArea area) {
		if (area == HitArea.Cells || area == HitArea.Selection) {
			return this.GetCursor(args);
		}
		return CursorKind.Arrow;
	}
	internal void ShowFeedback(Feedback feedback) {
		this.GetWindow().ShowFeedback(feedback);
	}
	internal void ShowFeedback(Feedback feedback, FeedbackPlacement placement) {
		this.GetWindow().ShowFeedback(feedback, placement);
	}
	internal virtual System.Threading.Tasks.Task OnPointerDownAsync(AsyncContext context, PointerArgs args) {
		return TaskHelper.CompletedTask;
	}
	internal virtual System.Threading.Tasks.Task OnPointerUpAsync(AsyncContext context, PointerArgs args) {
		return TaskHelper.CompletedTask;
	}
	/// <summary>
	/// Returns the shared completed task whose result is null, so a new task is not allocated on
	/// each call.
	/// </summary>
	internal virtual System.Threading.Tasks.Task<InputHandler> GetDownHandlerAsync(AsyncContext context, PointerArgs args) {
		return InputHandler.CompletedNullTask;
	}
	internal virtual System.Threading.Tasks.Task OnPointerWheelAsync(AsyncContext context, PointerArgs args, int delta) {
		return TaskHelper.CompletedTask;
	}
	internal virtual System.Threading.Tasks.Task OnPointerMoveAsync(AsyncContext context, PointerArgs args) {
		return TaskHelper.CompletedTask;
	}
	internal virtual System.Threading.Tasks.Task OnPointerEnterAsync(AsyncContext context, PointerArgs args) {
		return TaskHelper.CompletedTask;
	}
	internal virtual void OnPointerLeave(System.EventArgs args) {
	}
	internal virtual System.Threading.Tasks.Task OnDoubleClickAsync(AsyncContext context, PointerArgs args) {
		return TaskHelper.CompletedTask;
	}
	/// <summary>
	/// By default the handler accepts down, move and up events; subclasses narrow this.
	/// </summary>
	internal virtual bool CanHandleDown(PointerArgs args) {
		return true;
	}
	internal virtual bool CanHandleMove(PointerArgs args) {
		return true;
	}
	internal virtual System.Threading.Tasks.Task<InputHandler> GetMoveHandlerAsync(AsyncContext context, PointerArgs args) {
		return InputHandler.CompletedNullTask;
	}
	internal virtual bool CanHandleUp(PointerArgs args) {
		return true;
	}
	/// <summary>
	/// By default the arguments are returned unchanged.
	/// </summary>
	internal virtual PointerArgs TransformArgs(PointerArgs args) {
		return args;
	}
	internal virtual System.Threading.Tasks.Task OnCaptureLostAsync(AsyncContext context, bool cancelled) {
		return TaskHelper.CompletedTask;
	}
	/// <summary>
	/// Looks up the name in the workbook set, scoped to the host's workbook.
	/// </summary>
	internal DefinedName FindName(string name) {
		return this.GetWorkbookSet().FindName(this.GetHost().GetWorkbook(), name);
	}
	internal int ScaleHorizontal(int value) {
		return this.GetWindow().ScaleHorizontal(value);
	}
	internal int ScaleVertical(int value) {
		return this.GetWindow().ScaleVertical(value);
	}
	/// <summary>
	/// Created once and shared by every handler that returns a null InputHandler.
	/// </summary>
	protected static readonly System.Threading.Tasks.Task<InputHandler> CompletedNullTask = TaskHelper.FromResult<InputHandler>(null);
}

/*
 * Routes a view's pointer press, move, release and wheel input to a tracker chosen by hit testing,
 * first against the overlay and then against the sheet. It keeps the held button and the press,
 * current and previous positions, which trackers and subclasses read through the accessors. Each
 * entry point runs its async work through the host's operation runner. Press can hand control to a
 * chain of successor trackers, and release to one. Subclasses own the drag-repeat and hover
 * timers; generation counters make a queued tick do nothing once the pointer state has moved on.
 */
using System;
using System.Threading.Tasks;

internal abstract class PointerInputController
{
	private ViewHost host;

	private PointerTracker tracker;

	/// <summary>
	/// None means no press is in progress. It is set only in PointerDownAsync and cleared by
	/// ResetState.
	/// </summary>
	private PointerButton buttonState;

	/// <summary>
	/// Positions are in tracker-translated coordinates; DeltaX and DeltaY measure from the press
	/// point to the current point.
	/// </summary>
	private int startX;

	private int startY;

	private int currentX;

	private int currentY;

	/// <summary>
	/// Holds the position before the latest move, so PointerMoveAsync can tell whether the pointer
	/// really moved before it restarts the hover timer.
	/// </summary>
	private int previousX;

	private int previousY;

	/// <summary>
	/// Running zoom-wheel delta; it restarts when the wheel reverses direction and keeps only the
	/// part below one notch after a step is applied.
	/// </summary>
	private int wheelAccumulator;

	/// <summary>
	/// Set on press when a secondary or context press lands on a tracker that can zoom.
	/// </summary>
	private bool zoomPending;

	private bool persistentTracker;

	/// <summary>
	/// Bumped on release and on every tracker change; a repeat tick does work only while
	/// dragRepeatGeneration still equals it.
	/// </summary>
	private int dragGeneration;

	private int dragRepeatGeneration;

	/// <summary>
	/// Counts repeat ticks since the drag began, passed to RepeatAsync starting at 1.
	/// </summary>
	private int dragRepeatCount;

	/// <summary>
	/// Bumped on press and tracker change; a hover refresh runs only while hoverRefreshGeneration
	/// still equals it.
	/// </summary>
	private int hoverGeneration;

	private int hoverRefreshGeneration;

	internal abstract void SetCursor(PointerCursor cursor);

	internal abstract void StartRepeatTimer();

	internal abstract void StopRepeatTimer();

	internal abstract void StartHoverTimer();

	internal abstract void StopHoverTimer();

	internal PointerInputController(ViewHost host)
	{
		this.host = host;
	}

	internal PointerButton GetState()
	{
		return buttonState;
	}

	/// <summary>
	/// A button can be recorded while no tracker exists, so both conditions are needed.
	/// </summary>
	internal bool IsInteracting()
	{
		return this.HasTracker() && buttonState != PointerButton.None;
	}

	internal bool IsZoomPending()
	{
		return zoomPending;
	}

	internal int DeltaX()
	{
		return currentX - startX;
	}

	internal int DeltaY()
	{
		return currentY - startY;
	}

	internal CommandHost Commands()
	{
		return this.Context().GetCommandHost();
	}

	internal bool HasTracker()
	{
		return this.Tracker() != null;
	}

	internal bool IsTrackerPersistent()
	{
		return persistentTracker;
	}

	internal bool IsMouseCaptured()
	{
		return this.Host().IsMouseCaptured;
	}

	internal ViewPresenter Presenter()
	{
		return this.Host().GetPresenter();
	}

	internal bool IsPrimaryButton()
	{
		return buttonState == PointerButton.Primary;
	}

	internal PointerTracker Tracker()
	{
		return tracker;
	}

	internal bool IsSecondaryButton()
	{
		return buttonState == PointerButton.Secondary;
	}

	internal ViewScroller Scroller()
	{
		return this.Host().GetScroller();
	}

	internal CellHitTester SheetHitTester()
	{
		return this.SheetWindow().GetHitTester();
	}

	internal SheetWindowState SheetWindow()
	{
		return this.Host().GetSheetWindow();
	}

	internal ViewContext Context()
	{
		return this.Host().GetContext();
	}

	internal ViewHost Host()
	{
		return host;
	}

	internal virtual void OnAttached()
	{
	}

	/// <summary>
	/// Refreshes the hover cursor when Shift or Alt is down, using synthetic args with no button
	/// and position 0,0 that carry only the modifier flags.
	/// </summary>
	internal void HandleModifierKeys(KeyStateArgs keys)
	{
		if (keys.Shift() || keys.Alt())
		{
			if (this.HasTracker())
			{
				PointerArgs args = new PointerArgs(PointerButton.None, 0, 0, 0, 0, keys.Shift(), keys.Control(), keys.Alt());
				this.UpdateCursor(args, CursorPhase.Hover);
			}
		}
	}

	internal async Task ProcessTrackerAsync(UiOperation operation, PointerArgs args)
	{
		if (this.HasTracker())
		{
			await TaskUtil.Track(operation, this.Tracker().ProcessAsync(operation, this.Tracker().Translate(args)));
		}
		// The event is marked handled even when there is no tracker to forward it to.
		args.SetHandled(true);
	}

	internal async Task CommitTrackerAsync(UiOperation operation, PointerArgs args)
	{
		if (this.HasTracker())
		{
			await TaskUtil.Track(operation, this.Tracker().CommitAsync(operation, this.Tracker().Translate(args)));
		}
		args.SetHandled(true);
	}

	internal Task PointerDown(PointerArgs args)
	{
		return this.Host().RunOperation(UiOperation.OperationKind.PointerDown, (UiOperation operation) => this.PointerDownAsync(operation, args));
	}

	internal async Task PointerDownAsync(UiOperation operation, PointerArgs args)
	{
		// A ClickCount of 2 clears buttonState first, so IsInteracting is false and the press
		// below starts a new interaction.
		if (args.ClickCount() == 2)
		{
			this.ResetState();
		}
		// Stops the hover timer and invalidates any hover refresh already queued.
		this.AdvanceHoverCounter(true);
		await TaskUtil.Track(operation, this.ResolveTrackerAsync(operation, args));
		if (this.HasTracker())
		{
			if (args.IsDragButton())
			{
				// A press of another button while one is already held is ignored.
				if (!this.IsInteracting())
				{
					this.buttonState = args.Button();
					PointerArgs translated = this.Tracker().Translate(args);
					// Chained assignment puts the press, current and previous points together, so
					// DeltaX and DeltaY start at 0.
					this.previousX = (this.currentX = (this.startX = translated.X()));
					this.previousY = (this.currentY = (this.startY = translated.Y()));
					PointerTracker next = await TaskUtil.Track(operation, this.Tracker().PressAsync(operation, translated));
					// Tracker() is still the first tracker here, so CanZoom is asked of it and not
					// of a successor.
					this.zoomPending = (this.IsSecondaryButton() || args.IsContextGesture()) && this.HasTracker() && this.Tracker().CanZoom();
					// Each successor returned by PressAsync replaces the current tracker, which is
					// deactivated with true; the successor gets freshly translated args and its
					// own press. The loop stops when no successor comes back or the tracker has
					// been cleared.
					while (this.HasTracker() && next != null)
					{
						await TaskUtil.Track(operation, this.Tracker().DeactivateAsync(operation, true));
						this.tracker = next;
						translated = this.Tracker().Translate(args);
						this.UpdateCursor(translated, CursorPhase.Press);
						this.previousX = (this.currentX = (this.startX = translated.X()));
						this.previousY = (this.currentY = (this.startY = translated.Y()));
						next = await TaskUtil.Track(operation, this.Tracker().PressAsync(operation, translated));
					}
					this.persistentTracker = this.HasTracker() && this.Tracker().IsPersistent();
					this.SyncDragCounter();
				}
			}
			else
			{
				// A button that does not drag ends tracking, but first records whether the
				// successor, or else the current tracker, is persistent; ClearTrackerAsync leaves
				// that flag alone.
				if (this.HasTracker())
				{
					PointerTracker successor = this.Tracker().NextTracker();
					await TaskUtil.Track(operation, this.Tracker().DeactivateAsync(operation, false));
					this.persistentTracker = ((successor != null) ? successor.IsPersistent() : this.Tracker().IsPersistent());
				}
				await TaskUtil.Track(operation, this.ClearTrackerAsync(operation));
			}
		}
		args.SetHandled(true);
	}

	internal async Task HandleHostEventAsync(UiOperation operation, EventArgs e)
	{
		if (this.HasTracker())
		{
			this.Tracker().HandleHostEvent(e);
		}
		// Without a held button, any host event drops the tracker.
		if (!this.IsInteracting())
		{
			await TaskUtil.Track(operation, this.ClearTrackerAsync(operation));
		}
	}

	internal Task PointerMove(PointerArgs args)
	{
		return this.Host().RunCoalescedOperation(UiOperation.OperationKind.PointerMove, (UiOperation operation) => this.PointerMoveAsync(operation, args));
	}

	internal async Task PointerMoveAsync(UiOperation operation, PointerArgs args)
	{
		// A move whose button differs from the recorded one, or that arrives after capture was
		// lost, ends the press.
		this.ValidateState(args);
		if (!this.Host().CanInteract())
		{
			return;
		}
		// The early return above comes before BeginUpdate, so every path that reaches here also
		// reaches EndUpdate.
		bool updateState = this.Host().BeginUpdate();
		await TaskUtil.Guard(this.ResolveTrackerAsync(operation, args), updateState);
		if (this.HasTracker())
		{
			args = this.Tracker().Translate(args);
			this.previousX = this.currentX;
			this.previousY = this.currentY;
			this.currentX = args.X();
			this.currentY = args.Y();
			// A tracker that rejects the move is cleared, and the next move hit tests afresh.
			if (this.Tracker().AcceptsMove(args))
			{
				await TaskUtil.Guard(this.Tracker().MoveAsync(operation, args), updateState);
				// While a button is held, DragAsync follows MoveAsync and the cursor uses the Drag
				// phase; otherwise the Move phase applies and the hover timer restarts only when
				// the position has changed.
				if (this.IsInteracting())
				{
					if (this.HasTracker())
					{
						await TaskUtil.Guard(this.Tracker().DragAsync(operation, args), updateState);
						this.UpdateCursor(args, CursorPhase.Drag);
					}
				}
				else
				{
					this.UpdateCursor(args, CursorPhase.Move);
					if (this.previousX != this.currentX || this.previousY != this.currentY)
					{
						this.SyncHoverCounter();
					}
				}
			}
			else
			{
				await TaskUtil.Guard(this.ClearTrackerAsync(operation), updateState);
			}
		}
		args.SetHandled(true);
		this.Host().EndUpdate(updateState);
	}

	internal Task PointerUp(PointerArgs args)
	{
		return this.Host().RunOperation(UiOperation.OperationKind.PointerUp, (UiOperation operation) => this.PointerUpAsync(operation, args));
	}

	internal async Task PointerUpAsync(UiOperation operation, PointerArgs args)
	{
		// Stops the repeat timer and invalidates any queued repeat tick before the first await.
		this.AdvanceDragCounter();
		await TaskUtil.Track(operation, this.ResolveTrackerAsync(operation, args));
		if (this.HasTracker())
		{
			PointerArgs translated = this.Tracker().Translate(args);
			if (this.Tracker().AcceptsRelease(translated))
			{
				// Only a release of the pressed button reaches ReleaseAsync; a different button
				// just resets the state below.
				if (this.IsInteracting() && this.GetState() == args.Button())
				{
					PointerTracker next = await TaskUtil.Track(operation, this.Tracker().ReleaseAsync(operation, translated));
					// At most one handoff: the successor is released too, and whatever it returns
					// is ignored.
					if (this.HasTracker() && next != null)
					{
						await TaskUtil.Track(operation, this.Tracker().DeactivateAsync(operation, true));
						this.tracker = next;
						translated = this.Tracker().Translate(args);
						this.UpdateCursor(translated, CursorPhase.Press);
						await TaskUtil.Track(operation, this.Tracker().ReleaseAsync(operation, translated));
					}
				}
				this.ResetState();
			}
			else
			{
				await TaskUtil.Track(operation, this.ClearTrackerAsync(operation));
			}
		}
	}

	internal async Task PointerWheelAsync(UiOperation operation, PointerArgs args)
	{
		// Pending host work is flushed before the zoom or scroll position is read.
		await ((IApplicationObject)this.Host()).FlushAsync(operation);
		if (!this.Host().CanInteract() || this.IsInteracting())
		{
			return;
		}
		if (args.IsZoomGesture())
		{
			if (this.Commands().IsBusy())
			{
				return;
			}
			SpreadsheetGear.IWorksheetWindowInfo worksheetWindow = this.Host().GetWorksheetWindowInfo();
			SpreadsheetGear.IChartSheetWindowInfo chartWindow = this.Host().GetChartSheetWindowInfo();
			if (worksheetWindow == null && chartWindow == null)
			{
				return;
			}
			const int wheelNotch = 120;
			int delta = args.WheelDelta();
			int zoom = (worksheetWindow != null) ? worksheetWindow.Zoom : chartWindow.Zoom;
			const int minZoom = 10;
			const int maxZoom = 400;
			const int zoomStep = 15;
			// Reversal restarts the sum: an accumulator of 60 followed by a delta of -120 becomes
			// -120.
			if ((this.wheelAccumulator > 0 && delta < 0) || (this.wheelAccumulator < 0 && delta > 0))
			{
				this.wheelAccumulator = delta;
			}
			else
			{
				this.wheelAccumulator += delta;
			}
			if (MathUtil.Abs(this.wheelAccumulator) < wheelNotch)
			{
				return;
			}
			// Integer division toward zero: 120 gives 120/8 = 15, then 15/15*15 = 15, and 240
			// gives 30; -130 gives -16, then -15. Once the sum reaches one notch the step is at
			// least 15 either way.
			int change = this.wheelAccumulator / 8 / zoomStep * zoomStep;
			int newZoom = zoom + change;
			// Skips a step that pushes past a limit the zoom already sits at, such as 10 going
			// down; then the event stays unhandled.
			if ((newZoom > zoom || zoom != minZoom) && (newZoom < zoom || zoom != maxZoom))
			{
				args.SetHandled(true);
				// 395 plus 15 clamps to 400.
				newZoom = RangeUtil.Clamp(minZoom, newZoom, maxZoom);
				if (zoom != newZoom)
				{
					if (worksheetWindow != null)
					{
						worksheetWindow.Zoom = newZoom;
					}
					else
					{
						chartWindow.Zoom = newZoom;
					}
				}
			}
			// C# remainder keeps the sign: 130 leaves 10 and -130 leaves -10.
			this.wheelAccumulator %= wheelNotch;
			return;
		}
		// The direction follows the sign of the delta, and the line count is delta/40, so 120
		// gives 3 lines. The event is handled only when ScrollAsync reports true.
		if (await TaskUtil.Track(operation, this.Scroller().ScrollAsync(operation, true, (args.WheelDelta() < 0) ? Direction.Down : Direction.Up, false, ScrollSpeed.FromLines(args.WheelDelta() / 40))))
		{
			args.SetHandled(true);
		}
	}

	protected void RepeatDrag()
	{
		// Called on a subclass repeat-timer tick; the operation runs detached.
		TaskUtil.RunDetached(false, this.Host().RunOperation<Task>(UiOperation.OperationKind.RepeatDrag, this.RepeatDragAsync));
	}

	protected void RefreshHover()
	{
		// Stops the timer without bumping the generation, so the refresh queued next still
		// matches.
		this.AdvanceHoverCounter(false);
		TaskUtil.RunDetached(false, this.Host().RunOperation(UiOperation.OperationKind.RefreshHover, new Func<UiOperation, Task>(this.RefreshHoverAsync)));
	}

	internal void ValidateState(PointerArgs args)
	{
		if (args.Button() != this.GetState() || !this.IsMouseCaptured())
		{
			this.ResetState();
		}
	}

	internal Task ResolveTracker(PointerArgs args)
	{
		return this.Host().RunCoalescedOperation(UiOperation.OperationKind.ResolveTracker, (UiOperation operation) => this.ResolveTrackerAsync(operation, args));
	}

	internal async Task ResolveTrackerAsync(UiOperation operation, PointerArgs args)
	{
		// A held drag that the tracker still captures keeps its tracker without hit testing.
		if (this.HasTracker() && this.IsInteracting() && this.Tracker().IsCapturing(args))
		{
			return;
		}
		PointerTracker candidate = await TaskUtil.Track(operation, this.Host().GetOverlayHitTester().HitTestAsync(operation, args));
		if (candidate == null)
		{
			candidate = await TaskUtil.Track(operation, this.SheetHitTester().HitTestAsync(operation, args));
		}
		// On a change, timers stop and pending ticks are invalidated before the old tracker is
		// deactivated with false. A null candidate leaves no tracker and does not reset the
		// cursor.
		if (this.tracker != candidate)
		{
			this.AdvanceCounters();
			if (this.HasTracker())
			{
				await TaskUtil.Track(operation, this.tracker.DeactivateAsync(operation, false));
			}
			this.tracker = candidate;
		}
	}

	internal async Task ClearTrackerAsync(UiOperation operation)
	{
		this.AdvanceCounters();
		if (this.HasTracker())
		{
			await TaskUtil.Track(operation, this.Tracker().DeactivateAsync(operation, false));
			this.tracker = null;
			// The cursor is reset only when a tracker was actually dropped.
			this.SetCursor(PointerCursor.Default);
		}
		this.ResetState();
		this.startX = (this.startY = (this.currentX = (this.currentY = (this.previousX = (this.previousY = 0)))));
	}

	internal void ResetState()
	{
		buttonState = PointerButton.None;
	}

	/// <summary>
	/// Starts a repeat sequence for the current generation with the count back at zero.
	/// </summary>
	private void SyncDragCounter()
	{
		this.dragRepeatCount = 0;
		this.dragRepeatGeneration = this.dragGeneration;
		this.StartRepeatTimer();
	}

	private void AdvanceDragCounter()
	{
		this.dragGeneration++;
		this.StopRepeatTimer();
		this.dragRepeatCount = 0;
	}

	private void SyncHoverCounter()
	{
		this.hoverRefreshGeneration = this.hoverGeneration;
		this.StartHoverTimer();
	}

	/// <summary>
	/// When invalidate is false the hover timer only stops, and a refresh already queued can still
	/// run.
	/// </summary>
	private void AdvanceHoverCounter(bool invalidate)
	{
		if (invalidate)
		{
			this.hoverGeneration++;
		}
		this.StopHoverTimer();
	}

	private void AdvanceCounters()
	{
		this.AdvanceDragCounter();
		this.AdvanceHoverCounter(true);
	}

	private void UpdateCursor(PointerArgs args, CursorPhase phase)
	{
		this.SetCursor(this.Tracker().GetCursor(args, phase));
	}

	private async Task<Task> RepeatDragAsync(UiOperation operation)
	{
		// A tick queued before a release or tracker change does nothing.
		if (this.dragRepeatGeneration != this.dragGeneration)
		{
			return TaskUtil.Completed;
		}
		await TaskUtil.Track(operation, ((IApplicationObject)this.Host()).FlushAsync(operation));
		// Synthetic args repeat the held button at the last known position with a click count of
		// 1.
		PointerArgs args = new PointerArgs(this.GetState(), 1, this.currentX, this.currentY, 0, false, false, false);
		await TaskUtil.Track(operation, this.ResolveTrackerAsync(operation, args));
		if (this.HasTracker() && this.IsInteracting())
		{
			args = this.Tracker().Translate(args);
			// The prefix increment makes the first tick pass 1. The RepeatAsync task is returned
			// to the runner and not awaited here.
			return this.Tracker().RepeatAsync(operation, args, ++this.dragRepeatCount);
		}
		return TaskUtil.Completed;
	}

	private async Task RefreshHoverAsync(UiOperation operation)
	{
		// A refresh queued before a press or tracker change does nothing.
		if (this.hoverRefreshGeneration != this.hoverGeneration)
		{
			return;
		}
		await TaskUtil.Track(operation, ((IApplicationObject)this.Host()).FlushAsync(operation));
		// Synthetic args with no button at the last known position let the tracker recompute hover
		// state.
		PointerArgs args = new PointerArgs(PointerButton.None, 0, this.currentX, this.currentY, 0, false, false, false);
		await TaskUtil.Track(operation, this.ResolveTrackerAsync(operation, args));
		if (this.HasTracker())
		{
			args = this.Tracker().Translate(args);
			await this.Tracker().RefreshAsync(operation, args);
		}
	}
}

/*
 * Handles dragging a row header edge to resize a row. UpdateBounds turns the drag offset into a
 * target row position. CommitAsync converts the distance from the drag position into a
 * SetRowHeight command, either auto-fit or a pixel height converted to points. The nested subclass
 * sends operations to an executor and passes only some operation kinds to the base hooks.
 */
using System;
using System.Threading.Tasks;

abstract class RowResizeDrag : AnchoredDrag
{
	internal RowResizeDrag(InteractionContext context, HeaderRegion region) : base(context, region, false)
	{
	}

	internal override void UpdateBounds()
	{
		int target = DragPosition() + ((GestureState)this).Offset();
		// Sets a floor of DragPosition minus the anchor size, so Anchor.Size() + delta stays
		// non-negative before clamping; e.g. size 20 at position 100 gives a floor of 80.
		target = Math.Max(target, DragPosition() - Anchor.Size());
		target = ((IRowRegion)Region()).ClampRow(target);

		PrimaryBounds = new GridPoint(Region().FirstRow(), target);
		SecondaryBounds = new GridPoint(((IRowRegion)Region()).ColumnOffset(),  target);
	}

	internal override Task<bool> CommitAsync(OperationContext operation, bool autoFit)
	{
		// Auto-fit ignores the drag distance and sends height 0 with the true flag for the entire
		// rows.
		if (autoFit)
			return ExecuteAsync(operation, new RowCommands.SetRowHeight(TargetRange().EntireRow, 0, true) {ReselectOnUndoRedo=TargetRange().IsEntireRows}, true);

		int delta = PrimaryBounds.Row() - DragPosition();
		// A zero delta means the row was not resized, so no command runs and the task yields
		// false.
		if (delta == 0)
			return CompletedTasks.FromResult(false);

		RowMetrics band = Metrics();
		try
		{
			// E.g. anchor size 20 with delta 5 gives 25 pixels, then converted to points.
			int height = Anchor.Size() + delta;
			double pts = band.PixelsToPoints(height);

			RowCommands.SetRowHeight command = new RowCommands.SetRowHeight(TargetRange(), pts, false) {ReselectOnUndoRedo=TargetRange().IsEntireRows};
			return ExecuteAsync(operation, command, true);
		}
		finally
		{
			// Releases the metrics from Metrics() even if the conversion or command creation
			// throws.
			ReleaseMetrics();
		}
	}

	internal override EditSupport GetEditSupport(OperationRequest request)
	{
		if (!SpansEntireRows())
			return EditSupport.Restricted;
		return EditSupport.Full;
	}

	internal override Task<OperationResult> PerformAsync(OperationContext operation, OperationRequest request)
	{
		return CellSearchHelpers.FindAsync(Host(), operation, OriginIndex(), request.Start(), request.End(), this);
	}

	private SpreadsheetGear.IRange TargetRange()
	{
		// Uses the whole selection only when it is entire rows containing the anchor row;
		// otherwise only the anchor row's first cell.
		if (SelectedRange().IsEntireRows && Selection().ContainsRow(Anchor.Row()))
			return SelectedRange();
		return Sheet().Cells[Anchor.Row(), 0];
	}

	internal abstract class DirectCellCommand : RowResizeDrag
	{
		internal DirectCellCommand(InteractionContext context, HeaderRegion region) : base(context, region) { }

		internal override EditSupport GetEditSupport(OperationRequest request) { return EditSupport.Direct; }

		internal override Task<OperationResult> PerformAsync(OperationContext operation, OperationRequest request)
		{
			return Executor().RunAsync(operation, request.Start(), request.End(), true, this);
		}

		/// <summary>
		/// Only Insert and Delete reach the base hook; every other kind gets a completed null task.
		/// </summary>
		internal override Task<GestureState> BeforeOperationAsync(OperationContext operation, OperationRequest request) { switch (request.Kind()) { case OperationContext.OperationKind.Insert: case OperationContext.OperationKind.Delete: return base.BeforeOperationAsync(operation, request); } return GestureState.CompletedNullTask; }
		/// <summary>
		/// Only Clear and Delete reach the base after-hook.
		/// </summary>
		internal override Task<GestureState> AfterOperationAsync(OperationContext operation, OperationRequest request) { switch (request.Kind()) { case OperationContext.OperationKind.Clear: case OperationContext.OperationKind.Delete: return base.AfterOperationAsync(operation, request); } return GestureState.CompletedNullTask; }
	}
}

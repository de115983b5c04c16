/*
 * Turns scroll-bar events into scrolling for the view of its owning host. Subclasses supply how a
 * bar is updated or reset and how a scroll step runs. View, editor, window and services are all
 * reached through the owner's context. OnScrollAsync maps each event type: thumb drags scroll to
 * an absolute position and set a tracking flag, a thumb release or EndScroll clears the flag and
 * resets that bar, and arrow or page clicks step one unit. While the flag is set, ResetScrollBars
 * does nothing.
 */
using System;
using System.Threading.Tasks;
using SpreadsheetGear;

internal abstract class Scroller
{
	private ViewHost owner;
	private bool enabled;
	/// <summary>
	/// Set after a ThumbTrack step and cleared by the next ThumbPosition, or by EndScroll if it was
	/// set.
	/// </summary>
	private bool tracking;

	internal abstract void UpdateScrollBar(double value, int minimum, int maximum, bool horizontal, bool primary, bool visible);

	internal abstract void ResetScrollBar(bool horizontal, bool primary);

	internal abstract Task<bool> ScrollAsync(UiContext context, bool horizontal, Direction direction, bool byPage, int amount, bool update = true);

	internal abstract Task<bool> ScrollStepAsync(UiContext context, bool horizontal, bool primary, Direction direction, bool byPage, int amount, bool update = true, bool refresh = true);

	internal Scroller(ViewHost owner)
	{
		this.owner = owner;
		enabled = true;
	}

	internal virtual bool CanScroll
	{
		get { return true; }
	}

	internal CommandHost CommandHost
	{
		get { return Services.CommandHost; }
	}

	internal CellEditor Editor
	{
		get { return View.Editor; }
	}

	internal ViewHost Owner
	{
		get { return owner; }
	}

	internal WindowInfo Window
	{
		get { return View.Window; }
	}

	internal ActiveView View
	{
		get { return Context.View; }
	}

	internal bool Enabled
	{
		get { return enabled; }
		set { enabled = value; }
	}

	internal bool IsTracking
	{
		get { return tracking; }
	}

	internal HostServices Services
	{
		get { return Context.Services; }
	}

	internal ViewContext Context
	{
		get { return Owner.Context; }
	}

	internal void EndEditing()
	{
		if (Editor.IsEditing)
		{
			ResetScrollBars();
			Editor.EndEdit(EditEndMode.Commit);
		}
	}

	/// <summary>
	/// Returns the dragged position unchanged; a subclass can remap it, for example when beyondEnd
	/// reports that the thumb passed the bar's Maximum.
	/// </summary>
	internal virtual int AdjustThumbPosition(bool horizontal, bool primary, bool beyondEnd, int position)
	{
		return position;
	}

	internal async Task OnScrollAsync(UiContext context, object sender, DataSource e, bool horizontal, bool primary)
	{
		// Math.Round uses banker's rounding here, so a value of 2.5 gives 2 and 3.5 gives 4.
		int position = (int)Math.Round(e.Value);
		switch (e.Type)
		{
			case ScrollEventType.EndScroll:
				if (tracking)
				{
					tracking = false;
					ResetScrollBar(horizontal, primary);
				}
				break;
			case ScrollEventType.ThumbPosition:
				// The step is awaited before tracking is cleared and the bar reset, so the reset
				// follows the final position.
				await TaskRunner.Run<bool>(context, ScrollStepAsync(context, horizontal, primary, Direction.Absolute, false, position, true, true));
				tracking = false;
				ResetScrollBar(horizontal, primary);
				break;
			case ScrollEventType.ThumbTrack:
				// For example, a position of 120 on a bar whose Maximum is 100 gives beyondEnd =
				// true.
				bool beyondEnd = position > Context.GetScrollBar(horizontal, primary).Maximum;
				position = AdjustThumbPosition(horizontal, primary, beyondEnd, position);
				await TaskRunner.Run<bool>(context, ScrollStepAsync(context, horizontal, primary, Direction.Absolute, false, position, true, true));
				// Set only after the step finishes, so a ResetScrollBars call made during that
				// step still resets the bars.
				tracking = true;
				break;
			case ScrollEventType.LargeDecrement:
			case ScrollEventType.LargeIncrement:
			case ScrollEventType.SmallDecrement:
			case ScrollEventType.SmallIncrement:
				ScrollEventType type = e.Type;
				bool smallIncrement = type == ScrollEventType.SmallIncrement;
				bool smallDecrement = type == ScrollEventType.SmallDecrement;
				bool largeIncrement = type == ScrollEventType.LargeIncrement;
				bool largeDecrement = type == ScrollEventType.LargeDecrement;
				if (smallIncrement || smallDecrement || largeIncrement || largeDecrement)
				{
					// Moves one unit: increments go Forward and decrements Backward, and the Large
					// types set byPage so the unit is a page instead of a line.
					await TaskRunner.Run<bool>(context, ScrollStepAsync(context, horizontal, primary, smallIncrement || largeIncrement ? Direction.Forward : Direction.Backward, largeIncrement || largeDecrement, 1, true, true));
				}
				break;
		}
	}

	internal void ApplyChange(ViewChange change)
	{
		View.Apply(change);
	}

	/// <summary>
	/// Resets the horizontal and vertical bars of both the primary and the secondary set, but only
	/// when no thumb drag is active.
	/// </summary>
	internal void ResetScrollBars()
	{
		if (!tracking)
		{
			ResetScrollBar(true, true);
			ResetScrollBar(false, true);
			ResetScrollBar(true, false);
			ResetScrollBar(false, false);
		}
	}
}

/*
 * Manages a WorkbookView's cursor and two WinForms timers for the 棐 base: a 50 ms timer whose
 * ticks call base.遑 while enabled, and a 250 ms timer whose ticks call base.轊. The overrides
 * start, stop or restart them, and 왍 disposes both and nulls the fields, after which every timer
 * call is skipped.
 */
using SpreadsheetGear.Windows.Forms;

internal class WorkbookViewHost : 棐 {
	private System.Windows.Forms.Timer innerScrollTimer;

	private System.Windows.Forms.Timer toolTipTimer;

	internal WorkbookViewHost(䓛 A_0)
		: base(A_0)
	{
		innerScrollTimer = new System.Windows.Forms.Timer();
		innerScrollTimer.Interval = 50;
		innerScrollTimer.Tick += OnInnerScrollTick;
		toolTipTimer = new System.Windows.Forms.Timer();
		toolTipTimer.Interval = 250;
		toolTipTimer.Tick += OnToolTipTick;
	}

	internal override void 앆(낖 A_0)
	{
		System.Windows.Forms.Cursor cursor = 쌸.訧(A_0);
		// Only a non-null cursor that differs from the current one is assigned; otherwise the view
		// keeps its cursor.
		if (cursor != null && cursor != GetWorkbookView().Cursor)
		{
			GetWorkbookView().Cursor = cursor;
		}
	}

	internal override void 왍()
	{
		if (innerScrollTimer != null)
		{
			innerScrollTimer.Enabled = false;
			innerScrollTimer.Dispose();
			innerScrollTimer = null;
		}
		if (toolTipTimer != null)
		{
			toolTipTimer.Enabled = false;
			toolTipTimer.Dispose();
			toolTipTimer = null;
		}
	}

	internal override void 읔()
	{
		if (toolTipTimer != null)
		{
			if (!toolTipTimer.Enabled)
			{
				toolTipTimer.Enabled = true;
			}
			// Stop then Start resets the countdown, so the next tick comes 250 ms after the latest
			// call rather than the first.
			toolTipTimer.Stop();
			toolTipTimer.Start();
		}
	}

	internal override void 졛()
	{
		if (innerScrollTimer != null)
		{
			innerScrollTimer.Enabled = true;
		}
	}

	internal override void 쥢()
	{
		if (innerScrollTimer != null)
		{
			innerScrollTimer.Enabled = false;
		}
	}

	internal override void 쩩()
	{
		if (toolTipTimer != null)
		{
			toolTipTimer.Enabled = false;
		}
	}

	private WorkbookView GetWorkbookView()
	{
		return (WorkbookView)(object)base.酘();
	}

	private void OnInnerScrollTick(object A_0, System.EventArgs A_1)
	{
		base.遑();
	}

	private void OnToolTipTick(object A_0, System.EventArgs A_1)
	{
		base.轊();
	}
}

/*
 * Wraps the standard print preview dialog so it reopens the way the user left it. Column, row and
 * zoom choices live in static fields, so they carry over between dialogs for the life of the
 * process. Location, size and window state go to application settings. Load restores both sets of
 * values, FormClosed saves them, and move and resize events keep the stored bounds current.
 */
using System;
using System.Windows.Forms;

using SpreadsheetGear.Windows.Forms.Properties;

/// <summary>
/// Workbook print preview dialog.
/// </summary>
internal class PrintPreviewForm : System.Windows.Forms.PrintPreviewDialog
{
	// Make these static so the zoom settings are remembered throughout 
	// an
	// application session.
	private static int _columns = 1;
	private static int _rows = 1;
	private static double _zoom = 1.0;
	private static bool _autoZoom = true;

	private System.Windows.Forms.Control _topLevelControl;

	/// <summary>
	/// Create a new instance of <see cref="PrintPreviewForm"/>.
	/// </summary>
	internal PrintPreviewForm(System.Windows.Forms.Control topLevelControl)
	{
		this._topLevelControl = topLevelControl;
		// The given control's top-level ancestor, when there is one, becomes the positioning
		// anchor; otherwise the control passed in is kept.
		if (this._topLevelControl != null)
		{
			System.Windows.Forms.Control topLevel = this._topLevelControl.TopLevelControl;
			if (topLevel != null)
				this._topLevelControl = topLevel;
		}

		// A manual start position lets RestoreSettings place the window itself.
		this.StartPosition = FormStartPosition.Manual;
		this.Text = "Print Preview";

		this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.PrintPreviewForm_FormClosed);
		this.Load += new System.EventHandler(this.PrintPreviewForm_Load);
		this.LocationChanged += new System.EventHandler(this.PrintPreviewForm_LocationChanged);
		this.SizeChanged += new System.EventHandler(this.PrintPreviewForm_SizeChanged);
	}

	/// <summary>
	/// Overridden to handle <see cref="Keys.Escape"/>
	/// </summary>
	protected override bool ProcessDialogKey(Keys keyData)
	{
		bool handled = false;
		// Escape closes the preview and is reported as handled; other keys go to the base
		// handling.
		if (keyData == Keys.Escape)
		{
			this.Close();
			handled = true;
		}

		return handled || base.ProcessDialogKey(keyData);
	}

	/// <summary>
	/// Restore persisted user settings.
	/// </summary>
	private void RestoreSettings()
	{
		// syncronize zoom ui with our zoom static vars.
		PrintPreviewControl previewControl = this.PrintPreviewControl;
		previewControl.Columns = _columns;
		previewControl.Rows = _rows;
		previewControl.AutoZoom = _autoZoom;
		// Zoom is set only when auto zoom is off, because setting Zoom on PrintPreviewControl
		// turns AutoZoom off.
		if (!_autoZoom)
			previewControl.Zoom = _zoom;

		UiUtils.InitFormLocation(this, _topLevelControl, Settings.Default.PrintPreviewLocation, new System.Drawing.Point(100, 100), Settings.Default.PrintPreviewSize, new System.Drawing.Size(720, 540), Settings.Default.PrintPreviewWindowState);
	}

	/// <summary>
	/// Save persisted user settings.
	/// </summary>
	private void SaveSettings()
	{
		// Any failure while saving is swallowed, so a settings error does not propagate out of the
		// close event.
		try
		{
			PrintPreviewControl previewControl = this.PrintPreviewControl;
			_columns = previewControl.Columns;
			_rows = previewControl.Rows;
			_zoom = previewControl.Zoom;
			_autoZoom = previewControl.AutoZoom;
			Settings.Default.PrintPreviewWindowState = this.WindowState;
			Settings.Default.Save();
		}
		catch //Ignore exceptions
		{
		}
	}

	private void PrintPreviewForm_FormClosed(object sender, System.Windows.Forms.FormClosedEventArgs e)
	{
		this.SaveSettings();
	}

	private void PrintPreviewForm_Load(object sender, System.EventArgs e)
	{
		this.RestoreSettings();
	}

	private void PrintPreviewForm_LocationChanged(object sender, System.EventArgs e)
	{
		// Bounds are recorded only in the normal state, so maximized or minimized bounds never
		// replace the restored position.
		if (this.WindowState == FormWindowState.Normal)
			Settings.Default.PrintPreviewLocation = this.Location;
	}

	private void PrintPreviewForm_SizeChanged(object sender, System.EventArgs e)
	{
		if (this.WindowState == FormWindowState.Normal)
			Settings.Default.PrintPreviewSize = this.Size;
	}
}

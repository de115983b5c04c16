/*
 * Hosts one workbook as an MDI child of the workbook designer. Its client area is filled with
 * either a spreadsheet control or a plain WorkbookView, with designer access and UI turned off. On
 * closing it checks with the UIManager: it shows a save prompt when the user or the MDI parent
 * closes it, and a close query only for the last window of its workbook. When other windows of the
 * same workbook remain, the designer's window list is invalidated and revalidated after the close.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.Versioning;
using System.Windows.Forms;
using System.Runtime.CompilerServices;

using SG = SpreadsheetGear;
using SGD = SpreadsheetGear.Drawing;
using SGWF = SpreadsheetGear.Windows.Forms;
using SGP = SpreadsheetGear.Windows.Forms.Properties;

namespace SpreadsheetGear.Windows.Forms
{
	/// <summary>
	/// This is the window that represents a workbook in the MDI workbook designer.
	/// </summary>
	class WorkbookWindow : Form, IWorkbookDesignerWindow
	{
		#region Constructor
		internal WorkbookWindow(WorkbookDesigner workbookDesigner, SG.IWorkbook workbook, int index, int count)
		{
			this.workbookDesigner = workbookDesigner;
			Name = "WorkbookWindow";
			MdiParent = workbookDesigner;
			Text = WindowText(workbook, index, count);
			SuspendLayout();
			Size = new Size(0, 0);
			Icon = Icon.FromHandle(SGP.Resources.document_Image.GetHicon());
			CreateWorkbookView(workbook);
			ResumeLayout(false);
		}

		/// <summary>
		/// Appends the window index only when the workbook has more than one window. A FullName of
		/// Book1 with index 2 of 3 gives Book1:2; with a single window it gives just Book1.
		/// </summary>
		internal static string WindowText(SG.IWorkbook workbook, int index, int workbookWindows)
		{
			string windowText = workbook.FullName;
			if (workbookWindows > 1)
				windowText += ":" + index;
			return windowText;
		}
		#endregion

		#region Properties
		internal SG.IRange Range => View.Range;
		internal SG.ISheet Sheet => View.Sheet;
		internal SG.IWorkbook Workbook => View.Workbook;
		internal SG.IWorksheet Worksheet => View.Worksheet;
		internal SG.IRange SelectedRange => View.SelectedRange;
		internal SG.Shapes.IShapeRange SelectedShapes => View.SelectedShapes;
		internal IWorkbookView View => workbookView;
		private bool ItemIsSelected => (object)View == SelectedWindow;
		private Control SelectedWindow => WorkbookViewControl;
		private UIManager UIManager => workbookDesigner.UIManager;
		#endregion

		#region IWorkbookDesignerWindow
		SG.IRange IWorkbookDesignerWindow.ItemRange => Range;
		SG.ISheet IWorkbookDesignerWindow.ItemSheet => Sheet;
		SG.IWorkbook IWorkbookDesignerWindow.ItemWorkbook => Workbook;
		SG.IWorksheet IWorkbookDesignerWindow.ItemWorksheet => Worksheet;
		SG.IRange IWorkbookDesignerWindow.SelectedRange => SelectedRange;
		SG.Shapes.IShapeRange IWorkbookDesignerWindow.SelectedShapes => SelectedShapes;
		bool IWorkbookDesignerWindow.IsClosed => isClosed;
		IWorkbookView IWorkbookDesignerWindow.WorkbookView => View;
		void IWorkbookDesignerWindow.Activate() => Activate();
		void IWorkbookDesignerWindow.Close() => Close();
		#endregion

		#region Methods
		protected override void Dispose(bool disposing)
		{
			base.Dispose(disposing);
		}

		/// <summary>
		/// The spreadsheet control is tried only for the SpreadsheetControl type. If creating it
		/// throws, the designer is switched to WorkbookView for later windows. This window then
		/// falls back to a new WorkbookView, as it also does when nothing was created.
		/// </summary>
		private void CreateWorkbookView(SG.IWorkbook workbook)
		{
			object workbookView = null;
			try
			{
				WorkbookDesignerControlType workbookDesignerControlType = workbookDesigner.ControlType;
				if (workbookDesignerControlType == WorkbookDesignerControlType.SpreadsheetControl)
					UIManager.Internals.CreateSpreadsheetControl(workbookDesignerControlType, true, workbook, out this.workbookView, out workbookView);
			}
			catch
			{
				workbookDesigner.ControlType = WorkbookDesignerControlType.WorkbookView;
			}
			if (workbookView == null)
			{
				WorkbookView wv = new WorkbookView(workbook);
				this.workbookView = wv;
				workbookView = wv;
			}
			WorkbookViewControl = workbookView as Control;
			WorkbookViewControl.Name = "workbookView";
			WorkbookViewControl.TabIndex = 0;
			View.AllowWorkbookDesigner = false;
			View.UIEnabled = false;
			Controls.Add(WorkbookViewControl);
		}
		#endregion

		#region Overrides
		protected override void OnActivated(EventArgs e)
		{
			base.OnActivated(e);
			isActivated = true;
		}

		protected override void OnDeactivate(EventArgs e)
		{
			base.OnDeactivate(e);
			isActivated = false;
		}

		protected override void OnFormClosing(FormClosingEventArgs e)
		{
			CloseReason closeReason = e.CloseReason;
			// The save prompt runs only for user or MDI-parent closes when prompting is enabled,
			// and declining it cancels the close.
			if ((closeReason == CloseReason.MdiFormClosing || closeReason == CloseReason.UserClosing) && ((IUIManagerServices)UIManager).PromptToSaveOnClose())
				DoCommand(command => e.Cancel = !ResultHelper.GetResult<bool>(command, UIManager.SavePrompt.QuerySaveChanges(command)));
			// A close driven by the MDI parent skips the per-workbook check. Otherwise the last
			// window asks UIManager.QueryClose and may cancel, while closing one of several
			// windows only flags the window list for refresh.
			if (e.Cancel == false && e.CloseReason != CloseReason.MdiFormClosing)
			{
				SG.IWorkbook workbook = Workbook;
				List<IWorkbookDesignerWindow> windows = workbookDesigner.GetWindows(workbook);
				if (windows.Count == 1)
					e.Cancel = !ResultHelper.GetResult<bool>(UIManager.QueryClose(workbook));
				else if (windows.Count > 1)
					sendInvalidateWindowsAfterClose = true;
			}
			base.OnFormClosing(e);
		}

		protected override void OnFormClosed(FormClosedEventArgs e)
		{
			base.OnFormClosed(e);
			isClosed = true;
			if (sendInvalidateWindowsAfterClose)
			{
				// The flag is cleared first, and the designer lock is released in finally even if
				// revalidation throws.
				sendInvalidateWindowsAfterClose = false;
				workbookDesigner.GetLock();
				try
				{
					workbookDesigner.InvalidateWindows();
					workbookDesigner.ValidateWindows();
				}
				finally { workbookDesigner.ReleaseLock(); }
			}
		}

		protected override void OnShown(EventArgs e)
		{
			base.OnShown(e);
			((IChangeTracker)View).OnWindowOpened();
		}

		protected override void OnLayout(LayoutEventArgs levent)
		{
			base.OnLayout(levent);
			if (WorkbookViewControl != null)
				WorkbookViewControl.Size = ClientRectangle.Size;
			// Only the active window stores its state, so layout passes in background windows do
			// not overwrite the saved setting.
			if (isActivated)
				SGWF.Properties.Settings.Default.WorkbookWindowWindowState = WindowState;
		}

		/// <summary>
		/// Runs the callback through the view with an unknown undo/redo type, which supplies the
		/// CommandContext that the save prompt needs.
		/// </summary>
		private void DoCommand(Action<CommandContext> doCommand)
		{
			View.ExecuteCallback(CommandContext.UndoRedoType.Unknown, doCommand);
		}
		#endregion

		#region Fields
		WorkbookDesigner workbookDesigner;
		Control WorkbookViewControl;
		IWorkbookView workbookView;
		bool isActivated, sendInvalidateWindowsAfterClose, isClosed;
		#endregion
	}
}

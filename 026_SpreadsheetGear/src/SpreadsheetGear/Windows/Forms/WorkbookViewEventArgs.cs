/*
 * Event args that temporarily point a UI job at the view raising the event, and give the job back
 * its earlier view when disposed.
 */
using System;
using System.Threading.Tasks;

using SpreadsheetGear;

namespace SpreadsheetGear.Windows.Forms
{
	/// <summary>
	/// Provides event information for all <see cref="WorkbookView">WorkbookView</see> events.
	/// </summary>
	public partial class WorkbookViewEventArgs : EventArgs, IDisposable
	{
		internal WorkbookViewEventArgs(
			UIJobBase uiJob,
			WorkbookView workbookView)
		{
			_uiJob = (UIJob)uiJob;
			// Saves the job's current view before replacing it, so Dispose can restore it
			// afterwards.
			_savedWorkbookView = uiJob.WorkbookView;
			uiJob.WorkbookView = workbookView;
		}

		internal WorkbookViewCore WorkbookView
		{
			get { return _uiJob.GetWorkbookViewCore(); }
		}

		internal UIJob UIJob
		{
			get { return _uiJob; }
		}

		void IDisposable.Dispose()
		{
			if (_uiJob != null)
			{
				// A saved view that is already disposed or disposing is put back as null instead.
				if (_savedWorkbookView != null && _savedWorkbookView.IsDisposedOrDisposing())
					_savedWorkbookView = null;
				((UIJobBase)_uiJob).WorkbookView = _savedWorkbookView;
				// Clearing the job makes any later Dispose call do nothing.
				_uiJob = null;
				_savedWorkbookView = null;
			}
		}

		internal Task WaitForCompletionAsync()
		{
			return TaskUtility.CompletedTask;
		}

		private UIJob _uiJob;
	}
}

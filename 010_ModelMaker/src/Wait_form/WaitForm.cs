using System;
using System.Threading;
using System.Windows.Forms;
using FenbeRo;

namespace ModelMaker
{
	/// <summary>
	/// Static, thread-safe front for PleaseWaitForm. The form runs on its own thread with its own
	/// message loop, so it keeps painting (and its Cancel button keeps working) while the caller's
	/// thread does the long job. Every member may be called from any thread; calls while no form
	/// is shown only update the state the next form starts with. Where no form can be made (no
	/// display), the progress state is still kept.
	/// </summary>
	public static class WaitForm
	{
		private static readonly object _lock = new object();
		private static PleaseWaitForm _form;
		private static Thread _thread;
		private static volatile bool _cancellationRequested;

		/// <summary>True once the user pressed Cancel on the form shown last.</summary>
		public static bool CancellationRequested => _cancellationRequested;

		/// <summary>When true, every message shown is also written to the log.</summary>
		public static bool LogAllMessages { get; set; }

		public static string Message { get; private set; } = "";
		public static int ProgressValue { get; private set; }
		public static int ProgressMinimum { get; private set; }
		public static int ProgressMaximum { get; private set; } = 100;
		public static bool IsShown { get { lock (_lock) { return _form != null; } } }

		/// <summary>
		/// Shows the form (or resets the one shown) with the message and a progress range;
		/// showCancel shows its Cancel button; keepOnTop keeps it above every other window
		/// (the form's own setting stays otherwise).
		/// Clears CancellationRequested.
		/// </summary>
		public static void ShowWaitForm(string message, int min, int max, bool showCancel = false, bool keepOnTop = false)
		{
			_cancellationRequested = false;
			ProgressMinimum = min;
			ProgressMaximum = Math.Max(min, max);
			ProgressValue = min;
			setMessage(message);
			PleaseWaitForm form;
			lock (_lock)
			{
				form = _form;
				if (form == null)
				{
					startForm(showCancel, keepOnTop);
					return;
				}
			}
			onForm(form, f =>
			{
				f.InitProgressBar(message, ProgressMinimum, ProgressMaximum);
				f.SetProgressValue(ProgressValue);
				f.SetAllowCancellation(showCancel);
				if (keepOnTop) { f.TopMost = true; }
			});
		}

		public static void SetProgressValueAndMessage(int value, string message)
		{
			SetProgressValue(value);
			SetMessage(message);
		}

		public static void SetMessage(string message)
		{
			setMessage(message);
			onForm(currentForm(), f => f.SetLabelMessage(message));
		}

		public static void SetProgressValue(int value)
		{
			ProgressValue = value;
			onForm(currentForm(), f => f.SetProgressValue(value));
		}

		/// <summary>Hides the form (e.g. while a question is asked) or shows it again.</summary>
		public static void SetWaitFormVisible(bool visible)
		{
			onForm(currentForm(), f => f.Visible = visible);
		}

		/// <summary>Closes the form and ends its thread; does nothing when none is shown.</summary>
		public static void CloseWaitForm()
		{
			PleaseWaitForm form;
			Thread thread;
			lock (_lock)
			{
				form = _form;
				thread = _thread;
				_form = null;
				_thread = null;
			}
			onForm(form, f => f.Close());
			if (thread != null && thread != Thread.CurrentThread)
			{
				thread.Join(2000);
			}
		}

		private static void setMessage(string message)
		{
			Message = message ?? "";
			if (LogAllMessages)
			{
				Telemetry.SubmitLog(Message);
			}
		}

		private static PleaseWaitForm currentForm()
		{
			lock (_lock) { return _form; }
		}

		/// <summary>Runs the action on the form's thread, waiting for it; no form, no action.</summary>
		private static void onForm(PleaseWaitForm form, Action<PleaseWaitForm> action)
		{
			if (form == null) { return; }
			try
			{
				if (form.IsDisposed) { return; }
				if (form.InvokeRequired)
				{
					form.Invoke(new Action(() => { if (!form.IsDisposed) action(form); }));
				}
				else
				{
					action(form);
				}
			}
			catch (ObjectDisposedException)
			{
			}
			catch (InvalidOperationException)
			{
				// The form's handle went away while closing.
			}
		}

		/// <summary>
		/// Starts the form's thread and waits until the form is shown (or could not be made).
		/// Called under _lock.
		/// </summary>
		private static void startForm(bool showCancel, bool keepOnTop)
		{
			var ready = new ManualResetEventSlim(false);
			PleaseWaitForm made = null;
			var thread = new Thread(() =>
			{
				try
				{
					var form = new PleaseWaitForm();
					form.InitProgressBar(Message, ProgressMinimum, ProgressMaximum);
					form.SetProgressValue(ProgressValue);
					form.SetAllowCancellation(showCancel);
					if (keepOnTop) { form.TopMost = true; }
					form.StartPosition = FormStartPosition.CenterScreen;
					form.CancellationRequested += (s, e) => _cancellationRequested = true;
					form.Shown += (s, e) => ready.Set();
					made = form;
					Application.Run(form);
				}
				catch (Exception ex)
				{
					Telemetry.SubmitLog("The wait form could not be shown: " + ex.Message);
					made = null;
				}
				finally
				{
					ready.Set();
				}
			});
			thread.IsBackground = true;
			thread.SetApartmentState(ApartmentState.STA);
			thread.Start();
			ready.Wait(5000);
			if (made != null && thread.IsAlive)
			{
				_form = made;
				_thread = thread;
			}
		}
	}
}

/// <summary>
/// Adapts either a WorkbookView or a WorkbookDesigner to the host-services interface. It covers
/// measuring default form-control sizes, forwarding integration requests, showing messages and
/// errors, and executing jobs. Each constructor sets only one of the two fields, and every private
/// helper checks for the view first and otherwise uses the designer. The task-returning members
/// compute their result synchronously before wrapping it, so no work is still pending when they
/// return.
/// </summary>
internal class FormsHostServices : 㞀 {
	private SpreadsheetGear.Windows.Forms.WorkbookView workbookView;
	private SpreadsheetGear.Windows.Forms.WorkbookDesigner workbookDesigner;
	internal FormsHostServices(SpreadsheetGear.Windows.Forms.WorkbookView view) {
		workbookView = view;
	}
	internal FormsHostServices(SpreadsheetGear.Windows.Forms.WorkbookDesigner designer) {
		workbookDesigner = designer;
	}
	/// <summary>
	/// Builds a throwaway WinForms control of the requested type, finds its pixel size, and
	/// converts that to points. The control is disposed in the finally block even when measuring
	/// throws.
	/// </summary>
	void 㞀.谵(SpreadsheetGear.Shapes.FormControlType controlType, out double width, out double height) {
		global::System.Windows.Forms.Control control = null;
		try {
			FormControlInfo info = ((륩)GetUIManager()).訧;
			string fontName = info.띛();
			// The stored size is scaled by 0.05; a stored 200 becomes a 10-point font.
			float fontSize = info.뙔() * 0.05F;
			global::System.Drawing.Size size = global::System.Drawing.Size.Empty;
			숱 metrics = null;
			switch (controlType) {
				case SpreadsheetGear.Shapes.FormControlType.Button: {
						control = new ButtonControl();
						control.Text = "Button 100";
						// Buttons ignore the info's font name and size and use its default font
						// instead.
						fontName = info.DefaultFontName;
						fontSize = (float)info.DefaultFontSize;
						break;
					}
				case SpreadsheetGear.Shapes.FormControlType.CheckBox: {
						control = new global::System.Windows.Forms.CheckBox();
						control.Text = "Check Box 100";
						break;
					}
				case SpreadsheetGear.Shapes.FormControlType.ComboBox: {
						control = new global::System.Windows.Forms.ComboBox();
						control.Font = new global::System.Drawing.Font(fontName, fontSize);
						metrics = 숱.谵(control);
						size.Width = metrics.陻();
						size.Height = metrics.镴();
						break;
					}
				case SpreadsheetGear.Shapes.FormControlType.GroupBox: {
						control = new global::System.Windows.Forms.GroupBox();
						metrics = 숱.谵(control);
						// Width and height both take the value the metrics derive from 120, so the
						// group box is square.
						size.Width = size.Height = metrics.謮(120);
						break;
					}
				case SpreadsheetGear.Shapes.FormControlType.Label: {
						control = new global::System.Windows.Forms.Label();
						control.Text = "Label 100";
						break;
					}
				case SpreadsheetGear.Shapes.FormControlType.ListBox: {
						control = new global::System.Windows.Forms.ListBox();
						control.Font = new global::System.Drawing.Font(fontName, fontSize);
						// Height comes from the list box's preferred size, while width is
						// overwritten from the metrics.
						size = control.PreferredSize;
						metrics = 숱.谵(control);
						size.Width = metrics.陻();
						break;
					}
				case SpreadsheetGear.Shapes.FormControlType.RadioButton: {
						control = new global::System.Windows.Forms.RadioButton();
						control.Text = "Radio Button 100";
						break;
					}
				case SpreadsheetGear.Shapes.FormControlType.ScrollBar: {
						control = new global::System.Windows.Forms.VScrollBar();
						control.Font = new global::System.Drawing.Font(fontName, fontSize);
						size = control.PreferredSize;
						break;
					}
				case SpreadsheetGear.Shapes.FormControlType.Spinner: {
						control = new global::System.Windows.Forms.NumericUpDown();
						control.Font = new global::System.Drawing.Font(fontName, fontSize);
						size = control.PreferredSize;
						break;
					}
			}
			// Cases that did not create metrics get them here, from the control just built.
			if (metrics == null) {
				metrics = 숱.谵(control);
			}
			// Check box, label, radio button and button leave the size empty, so they are sized
			// here. Padding and font are applied first, so the preferred size reflects them and
			// the sample text set above.
			if (size.IsEmpty) {
				control.Padding = new global::System.Windows.Forms.Padding(metrics.謮(5));
				control.Font = new global::System.Drawing.Font(fontName, fontSize);
				size = control.PreferredSize;
			}
			// Points equal pixels times 72 divided by ꋏ(). With ꋏ() returning 96, a 64-pixel width
			// gives 48.
			width = size.Width * 72.0 / metrics.ꋏ();
			height = size.Height * 72.0 / metrics.ꋏ();
		}
		finally {
			if (control != null) {
				control.Dispose();
			}
		}
	}
	global::System.Threading.Tasks.Task<CalcValue> 㞀.谵(虷 job, 둆 request) {
		return 蝾.訧<CalcValue>(GetIntegration().訧(request));
	}
	void 㞀.谵(object target) {
		// A null target falls back to the host object of whichever control this instance wraps.
		if (target == null) {
			target = GetHostObject();
		}
		GetIntegration().訧(target);
	}
	CalcValue 㞀.谵(string text, 괕 buttons) {
		return ShowMessage(text, buttons);
	}
	global::System.Threading.Tasks.Task<CalcValue> 㞀.谵(虷 job, string text, 괕 buttons) {
		return 蝾.訧<CalcValue>(ShowMessage(text, buttons));
	}
	void 㞀.谵(string message) {
		ShowError(message);
	}
	global::System.Threading.Tasks.Task 㞀.谵(虷 job, string message) {
		ShowError(message);
		return 蝾.訧;
	}
	CalcValue 㞀.贼(鏒 dialog) {
		return 쌸.訧(dialog);
	}
	global::System.Threading.Tasks.Task<CalcValue> 㞀.谵(鏒 dialog) {
		return 蝾.訧<CalcValue>(쌸.訧(dialog));
	}
	/// <summary>
	/// The out text from the integration call is paired with its result in a tuple, because a task
	/// cannot return an out parameter.
	/// </summary>
	global::System.Threading.Tasks.Task<global::System.Tuple<CalcValue, string>> 㞀.谵(虷 job, object target, ExecutionHint hint, string text, bool flag) {
		if (target == null) {
			target = GetHostObject();
		}
		string resultText;
		return 蝾.訧<global::System.Tuple<CalcValue, string>>(new global::System.Tuple<CalcValue, string>(GetIntegration().訧(job, target, hint, text, flag, out resultText), resultText));
	}
	䏔 㞀.谵(虷 job, object argument) {
		return Execute(job, GetHostObject(), argument);
	}
	䏔 㞀.谵(虷 job, object target, object argument) {
		return Execute(job, target, argument);
	}
	[global::System.Runtime.CompilerServices.SpecialName]
	private bool HasWorkbookView() {
		return GetWorkbookView() != null;
	}
	[global::System.Runtime.CompilerServices.SpecialName]
	private 인 GetIntegration() {
		// Since only one field is set, this branch decides between the view and designer for the
		// whole lifetime of the instance.
		if (this.HasWorkbookView()) {
			return GetWorkbookView().Integration;
		}
		return GetWorkbookDesigner().Integration;
	}
	[global::System.Runtime.CompilerServices.SpecialName]
	private object GetHostObject() {
		if (this.HasWorkbookView()) {
			return GetIntegration().謮((object)GetWorkbookView());
		}
		return GetIntegration().謮((object)GetWorkbookDesigner());
	}
	[global::System.Runtime.CompilerServices.SpecialName]
	private 絜 GetUIManager() {
		if (this.HasWorkbookView()) {
			return GetWorkbookView().ActiveUIManagerInternal;
		}
		return GetWorkbookDesigner().UIManager;
	}
	[global::System.Runtime.CompilerServices.SpecialName]
	private SpreadsheetGear.Windows.Forms.WorkbookDesigner GetWorkbookDesigner() {
		return workbookDesigner;
	}
	[global::System.Runtime.CompilerServices.SpecialName]
	private SpreadsheetGear.Windows.Forms.WorkbookView GetWorkbookView() {
		return workbookView;
	}
	private void AcquireLock() {
		if (this.HasWorkbookView()) {
			GetWorkbookView().GetLock();
		}
		else {
			GetWorkbookDesigner().GetLock();
		}
	}
	private void ReleaseLock() {
		if (this.HasWorkbookView()) {
			GetWorkbookView().ReleaseLock();
		}
		else {
			GetWorkbookDesigner().ReleaseLock();
		}
	}
	private CalcValue ShowMessage(string text, 괕 buttons) {
		// The view or designer lock is held while the message box is open and is released in
		// finally, even if showing it throws.
		this.AcquireLock();
		CalcValue result;
		try {
			string caption = "SpreadsheetGear";
			result = 쌸.訧(text, caption, buttons);
		}
		finally {
			this.ReleaseLock();
		}
		return result;
	}
	private void ShowError(string message) {
		FormsHostServices.ErrorContext context = new FormsHostServices.ErrorContext();
		context.owner = this;
		context.message = message;
		context.caption = "SpreadsheetGear";
		SpreadsheetGear.Windows.Forms.ShowErrorEventArgs showErrorEventArgs = null;
		// Only a view raises the ShowError event, run through its UI job and lock. Handlers may
		// replace caption and message, and setting Handled suppresses the default box. With a
		// designer the default box always shows.
		if (this.HasWorkbookView()) {
			showErrorEventArgs = GetWorkbookView().WithUIJobAndLock<SpreadsheetGear.Windows.Forms.ShowErrorEventArgs>(虷.訧.謮, new global::System.Func<虷, SpreadsheetGear.Windows.Forms.ShowErrorEventArgs>(context.FireShowError));
			if (showErrorEventArgs != null) {
				context.caption = showErrorEventArgs.Caption;
				context.message = showErrorEventArgs.Message;
			}
		}
		if (showErrorEventArgs == null || !showErrorEventArgs.Handled) {
			쌸.訧(context.message, context.caption);
		}
	}
	private 䏔 Execute(虷 job, object target, object argument) {
		((籕)job).訧(虷.謮.谵);
		// The job is always finished with 訧(true) in finally, whether or not the integration call
		// throws.
		䏔 result;
		try {
			result = GetIntegration().訧(job, (䓛)GetWorkbookView(), target, argument, false, true, false);
		}
		finally {
			job.訧(true);
		}
		return result;
	}
	/// <summary>
	/// Carries owner, caption and message into the delegate passed to WithUIJobAndLock, since that
	/// delegate receives only the job.
	/// </summary>
	private sealed class ErrorContext {
		internal FormsHostServices owner;
		internal string caption;
		internal string message;
		public ErrorContext() {
		}
		internal SpreadsheetGear.Windows.Forms.ShowErrorEventArgs FireShowError(虷 job) {
			return 袅.訧<SpreadsheetGear.Windows.Forms.ShowErrorEventArgs>(job, owner.GetWorkbookView().FireShowErrorAsync(job, this.caption, this.message));
		}
	}
}

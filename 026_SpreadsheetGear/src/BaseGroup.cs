/*
 * Keeps groups of formatting controls (alignment, borders, font, fill pattern and number format)
 * in step with a command definition, in both directions. Each binder's Set...CommandDefinition
 * stores the definition and calls HandleInitialize. HandleInitialize writes the current state into
 * the controls through InitializeControl, then sets their Enabled state through InitializeCommand.
 * A user change raises a control event that reaches HandleCommand. HandleCommand calls the
 * binder's HandleAction, which fills a compound performer from the changed control and executes
 * the command; a failed command triggers another HandleInitialize. The shared flags initializing,
 * handlingEvent, passingEvent, isValidating and commandFailed keep these paths from running into
 * each other.
 */
using SpreadsheetGear.Commands;

internal abstract partial class BaseGroup
{
	/// <summary>
	/// The group's container. The InitializeCommand overrides set its Enabled state, and each of
	/// them checks it for null first.
	/// </summary>
	private System.Windows.Forms.Control control;
	/// <summary>
	/// Stays null when the two-argument constructor is used. It is handed as is to the
	/// error-handling helpers made by BeginCompoundErrorHandling.
	/// </summary>
	private System.Windows.Forms.ErrorProvider errorProvider;
	private IWorkbookViewHost workbookView;
	/// <summary>
	/// True only while HandleInitialize runs. HandleCommand returns at once while it is set, so
	/// events raised by writing values into controls do not execute commands.
	/// </summary>
	private bool initializing;
	/// <summary>
	/// True only inside HandleValidating. HandleInitialize returns without refreshing while it is
	/// set.
	/// </summary>
	private bool isValidating;
	/// <summary>
	/// True for the span of HandleCommand. NumberFormatBinder.SelectCategoryForCode reads it to
	/// decide whether to move the category selection.
	/// </summary>
	private bool handlingEvent;
	/// <summary>
	/// True only while ExplicitlyHandleCommand forwards to HandleCommand. This lets code tell an
	/// explicit call apart from a control-driven one while handlingEvent is also set.
	/// </summary>
	private bool passingEvent;
	/// <summary>
	/// Holds the negated result of the last ExecuteCommand. The binders' InitializeControl treat it
	/// as a reason to rewrite every control even when the cached values look unchanged.
	/// HandleInitialize resets it in its finally block.
	/// </summary>
	private bool commandFailed;

	internal BaseGroup(IWorkbookViewHost workbookView, System.Windows.Forms.Control control)
	{
		this.control = control;
		this.workbookView = workbookView;
	}
	internal BaseGroup(IWorkbookViewHost workbookView, System.Windows.Forms.Control control, System.Windows.Forms.ErrorProvider errorProvider) : this(workbookView, control)
	{
		this.errorProvider = errorProvider;
	}
	/// <summary>
	/// These accessors are looked up through WorkbookView on every read, with nothing cached, so
	/// they always follow whatever workbook and validator are active at that moment.
	/// </summary>
	internal CommandValidator ActiveValidator { get {return this.CommandManager.ActiveValidator;}}
	internal CommandManager CommandManager { get {return this.WorkbookView.GetCommandManager();}}
	internal bool CommandFailed { get {return this.commandFailed;}}
	internal bool HandlingEvent { get {return this.handlingEvent;}}
	internal bool PassingEvent { get {return this.passingEvent;}}
	internal bool Initializing { get {return this.initializing;}}
	internal System.Windows.Forms.Control Control { get {return this.control;}}
	internal IWorkbookViewHost WorkbookView { get {return this.workbookView;}}
	/// <summary>
	/// Casts the host to the concrete WorkbookViewHost. Any other IWorkbookViewHost implementation
	/// throws InvalidCastException here and in the busy-cursor helpers.
	/// </summary>
	internal CultureSettings CultureSettings { get {return ((WorkbookViewHost)this.WorkbookView).GetCultureSettings();}}
	internal bool IsValidating { get {return this.isValidating;}}
	internal SpreadsheetGear.IWorkbook ActiveWorkbook { get {return this.ActiveValidator.GetActiveWorkbook();}}
	/// <summary>
	/// Null when there is no active workbook or when it is not a WorkbookImpl, because of the as
	/// cast.
	/// </summary>
	internal WorkbookImpl ActiveWorkbookImpl { get {return this.ActiveWorkbook as WorkbookImpl;}}
	internal SpreadsheetGear.IColors Colors { get {return this.ActiveValidator.GetColors();}}
	internal SpreadsheetGear.IWorksheet ActiveWorksheet { get {return this.ActiveValidator.GetActiveWorksheet();}}

	/// <summary>
	/// Passed to the error-handling helpers below as both the update callback and the must-revert
	/// callback. Its empty body means those callbacks take no action in this class.
	/// </summary>
	internal void Change(object sender, ErrorHandlingEventArgs e)
	{
	}

	/// <summary>
	/// The same control is passed twice, once as the control that shows the error and once as the
	/// control that is checked.
	/// </summary>
	internal CompoundErrorHandlingHelper BeginCompoundErrorHandling(System.Windows.Forms.Control errorControl, bool export)
	{
		return new CompoundErrorHandlingHelper(this.WorkbookView, this.errorProvider, errorControl, errorControl, new UpdateHandler(this.Change), new MustRevertHandler(this.Change), export);
	}

	/// <summary>
	/// Numeric variant of the helper. The range and data type bound what GetData may return;
	/// AlignmentBinder, for example, passes Integer with -90 and 90.
	/// </summary>
	internal NumericErrorHandling BeginCompoundErrorHandling(System.Windows.Forms.Control errorControl, DataType dataType, double minDouble, double maxDouble)
	{
		return new NumericErrorHandling(this.WorkbookView, this.errorProvider, errorControl, errorControl, new NumericUpdateHandler(this.Change), new MustRevertHandler(this.Change), dataType, minDouble, maxDouble);
	}

	/// <summary>
	/// Default handler for ComboBox.DropDown, hooked up by TrySetMaxDropDownItems. It passes a null
	/// list to CBoxHelper.Append, and the sender becomes null if it is not a ComboBox.
	/// </summary>
	internal virtual void EditValueChanged(object sender, System.EventArgs e)
	{
		CBoxHelper.Append(sender as System.Windows.Forms.ComboBox, null);
	}
	internal virtual void InitializeCommand()
	{
	}

	/// <summary>
	/// Records the failure so that the following HandleInitialize redraws the controls even if the
	/// document state matches the cached values.
	/// </summary>
	internal bool ExecuteCommand(SpreadsheetGear.Commands.Command command)
	{
		bool ret = this.CommandManager.Execute(command);
		this.commandFailed = !ret;
		return ret;
	}

	/// <summary>
	/// Only a ComboBox receives the item limit and the DropDown hook; a ListBox or other
	/// ListControl is left as is. Calling this twice for the same combo subscribes EditValueChanged
	/// twice.
	/// </summary>
	internal void TrySetMaxDropDownItems(System.Windows.Forms.ListControl listControl, int maxDropDownItems)
	{
		System.Windows.Forms.ComboBox comboBox = listControl as System.Windows.Forms.ComboBox;
		if(comboBox != null)
		{
			comboBox.MaxDropDownItems = maxDropDownItems;
			comboBox.DropDown += new System.EventHandler(this.EditValueChanged);
		}
	}

	/// <summary>
	/// Refresh entry point. It marks initializing, shows the busy cursor, then reads the document
	/// state into the controls before updating their enabled state.
	/// </summary>
	internal void HandleInitialize()
	{
		if(this.IsValidating)
			return;
		this.initializing = true;
		PushBusyCursor();
		try
		{
			// InitializeControl runs first so that values are in place before InitializeCommand
			// may disable the group.
			this.InitializeControl();
			this.InitializeCommand();
		}
		catch(System.Exception e)
		{
			// Exceptions go to the host. The finally block still clears the flags and pops the
			// cursor, so a throwing refresh cannot leave events blocked.
			this.WorkbookView.HandleException(e);
		}
		finally
		{
			this.initializing = false;
			// Cleared here so that only the refresh right after a failure is forced; later
			// refreshes go back to comparing values.
			this.commandFailed = false;
			PopBusyCursor();
		}
	}

	internal virtual void InitializeControl()
	{
	}

	/// <summary>
	/// Runs one user action. It marks handlingEvent, lets the binder's HandleAction build and
	/// execute the command, then refreshes the enabled state.
	/// </summary>
	internal void HandleCommand(object commandDefinition)
	{
		// A programmatic change, such as CBoxHelper.Select changing a combo's selection during
		// InitializeControl, raises SelectedValueChanged and arrives here. It is dropped, so
		// refreshing never executes a command.
		if(this.Initializing)
			return;
		this.handlingEvent = true;
		PushBusyCursor();
		try
		{
			// HandleAction may itself call HandleInitialize when the command fails. That nested
			// call still runs, because HandleInitialize checks only isValidating.
			HandleAction(commandDefinition);
			this.InitializeCommand();
		}
		catch(System.Exception e)
		{
			this.WorkbookView.HandleException(e);
		}
		finally
		{
			this.handlingEvent = false;
			PopBusyCursor();
		}
	}
	internal virtual void HandleAction(object commandDefinition)
	{
	}
	/// <summary>
	/// Adapter with an event-handler signature: the sender serves as the command definition, and
	/// passingEvent is set around the call.
	/// </summary>
	internal void ExplicitlyHandleCommand(object sender, System.EventArgs e)
	{
		this.passingEvent = true;
		try
		{
			HandleCommand(sender);
		}
		finally
		{
			this.passingEvent = false;
		}
	}
	/// <summary>
	/// Runs the binder's Validated check for a control's Validating event. When the check returns
	/// false, e.Cancel is set to true. If the check throws, the exception goes to the host and
	/// e.Cancel is left unchanged.
	/// </summary>
	internal void HandleValidating(object sender, System.ComponentModel.CancelEventArgs e)
	{
		this.isValidating = true;
		PushBusyCursor();
		try
		{
			e.Cancel = !this.Validated(sender);
		}
		catch(System.Exception exception)
		{
			this.WorkbookView.HandleException(exception);
		}
		finally
		{
			this.isValidating = false;
			PopBusyCursor();
		}
	}
	/// <summary>
	/// Default check, which accepts any input. NumberFormatBinder overrides it to check the format
	/// code.
	/// </summary>
	internal virtual bool Validated(object sender)
	{
		return true;
	}

	/// <summary>
	/// Each push is matched by a pop in a finally block in HandleInitialize, HandleCommand and
	/// HandleValidating, so the cursor stack stays balanced even when an exception is thrown.
	/// </summary>
	private void PushBusyCursor()
	{
		((WorkbookViewHost)this.WorkbookView).PushCursor();
	}
	private void PopBusyCursor()
	{
		((WorkbookViewHost)this.WorkbookView).PopCursor();
	}

	internal partial class AlignmentBinder : BaseGroup
	{
		/// <summary>
		/// The two alignment lists are filled from the definition on every InitializeControl. The
		/// horizontal list has its drop-down limited to 8 items when it is a ComboBox.
		/// </summary>
		private System.Windows.Forms.ListControl hAlignComboBox;
		private System.Windows.Forms.ListControl vAlignComboBox;
		private RibbonCheckBox wrapTextCheckBox;
		private RibbonCheckBox mergeCellsCheckBox;
		private RibbonCheckBox shrinkToFitCheckBox;
		/// <summary>
		/// Four radio buttons stand for orientations 0, 90, -90 and 255. Only the newly checked
		/// button issues a command.
		/// </summary>
		private RibbonRadioButton horizontalRadioButton;
		private RibbonRadioButton rotateUpRadioButton;
		private RibbonRadioButton rotateDownRadioButton;
		private RibbonRadioButton verticalRadioButton;
		private System.Windows.Forms.NumericUpDown orientationNumericUpDown;
		/// <summary>
		/// Numeric helper for the free orientation box, limited to integers from -90 to 90.
		/// </summary>
		private NumericErrorHandling orientationErrorHandling;
		/// <summary>
		/// The fields from here on cache the last values written into the controls, each paired
		/// with its Defined flag. InitializeControl compares new values against them to skip
		/// redundant control updates.
		/// </summary>
		private SpreadsheetGear.HAlign hAlign;
		private bool hAlignDefined;
		private SpreadsheetGear.VAlign vAlign;
		private bool vAlignDefined;
		private bool wrapText;
		private bool wrapTextDefined;
		private bool mergeCells;
		private bool mergeCellsDefined;
		private bool shrinkToFit;
		private bool shrinkToFitDefined;
		private int orientation;
		private bool orientationDefined;
		/// <summary>
		/// Wires every control to the shared handlers. The orientation helper is created last, once
		/// the NumericUpDown field is set.
		/// </summary>
		internal AlignmentBinder(IWorkbookViewHost workbookView, System.Windows.Forms.Control control, System.Windows.Forms.ErrorProvider errorProvider, System.Windows.Forms.ListControl hAlignComboBox, System.Windows.Forms.ListControl vAlignComboBox, RibbonRadioButton horizontalRadioButton, RibbonRadioButton rotateUpRadioButton, RibbonRadioButton rotateDownRadioButton, RibbonRadioButton verticalRadioButton, System.Windows.Forms.NumericUpDown orientationNumericUpDown, RibbonCheckBox wrapTextCheckBox, RibbonCheckBox mergeCellsCheckBox, RibbonCheckBox shrinkToFitCheckBox) : base(workbookView, control, errorProvider)
		{
			this.hAlignComboBox = hAlignComboBox;
			this.vAlignComboBox = vAlignComboBox;
			this.wrapTextCheckBox = wrapTextCheckBox;
			this.mergeCellsCheckBox = mergeCellsCheckBox;
			this.shrinkToFitCheckBox = shrinkToFitCheckBox;
			this.horizontalRadioButton = horizontalRadioButton;
			this.rotateUpRadioButton = rotateUpRadioButton;
			this.rotateDownRadioButton = rotateDownRadioButton;
			this.verticalRadioButton = verticalRadioButton;
			this.orientationNumericUpDown = orientationNumericUpDown;
			TrySetMaxDropDownItems(this.hAlignComboBox, 8);
			TrySetMaxDropDownItems(this.vAlignComboBox, 8);
			this.hAlignComboBox.SelectedValueChanged += new System.EventHandler(this.HandleListChanged);
			this.vAlignComboBox.SelectedValueChanged += new System.EventHandler(this.HandleListChanged);
			this.wrapTextCheckBox.CheckStateChanged += new System.EventHandler(this.HandleCheckBoxChanged);
			this.mergeCellsCheckBox.CheckStateChanged += new System.EventHandler(this.HandleCheckBoxChanged);
			this.shrinkToFitCheckBox.CheckStateChanged += new System.EventHandler(this.HandleCheckBoxChanged);
			this.horizontalRadioButton.CheckedChanged += new System.EventHandler(this.HandleButtonChanged);
			this.rotateUpRadioButton.CheckedChanged += new System.EventHandler(this.HandleButtonChanged);
			this.rotateDownRadioButton.CheckedChanged += new System.EventHandler(this.HandleButtonChanged);
			this.verticalRadioButton.CheckedChanged += new System.EventHandler(this.HandleButtonChanged);
			this.orientationErrorHandling = BeginCompoundErrorHandling(orientationNumericUpDown, DataType.Integer, -90, 90);
		}

		/// <summary>
		/// Enables the whole group only when the definition reports that alignment is available.
		/// </summary>
		internal override void InitializeCommand()
		{
			if(this.Control != null)
				this.Control.Enabled = this.AlignmentCommandDefinition.AlignmentEnabled();
		}

		/// <summary>
		/// Stores the definition before HandleInitialize, because InitializeControl and
		/// InitializeCommand both read it.
		/// </summary>
		internal void SetAlignmentCommandDefinition(AlignmentTarget.Definition alignmentCommandDefinition)
		{
			this.AlignmentCommandDefinition = alignmentCommandDefinition;
			this.HandleInitialize();
		}

		/// <summary>
		/// Reloads both alignment lists first, then works out the values to show, then writes them
		/// only if something differs from the cache.
		/// </summary>
		internal override void InitializeControl()
		{
			SpreadsheetGear.HAlign[] hAligns = this.AlignmentCommandDefinition.GetHAligns();
			CBoxHelper.InitializeList(this.hAlignComboBox, CBoxHelper.ToObjects(hAligns));
			SpreadsheetGear.VAlign[] vAligns = this.AlignmentCommandDefinition.GetVAligns();
			CBoxHelper.InitializeList(this.vAlignComboBox, CBoxHelper.ToObjects(vAligns));

			SpreadsheetGear.HAlign hAlign;
			bool hAlignDefined;
			SpreadsheetGear.VAlign vAlign;
			bool vAlignDefined;
			bool wrapText;
			bool wrapTextDefined;
			bool mergeCells;
			bool mergeCellsDefined;
			bool shrinkToFit;
			bool shrinkToFitDefined;
			int orientation;
			bool orientationDefined;
			// Without a compound command there is no selection state to read, so fixed defaults
			// are used, all marked defined: General, Bottom, no wrap, no merge, no shrink,
			// orientation 0.
			if(this.AlignmentCommandDefinition.PerformsCompoundCommand())
			{
				hAlign = this.AlignmentCommandDefinition.GetHAlign();
				hAlignDefined = this.AlignmentCommandDefinition.GetHAlignDefined();
				vAlign = this.AlignmentCommandDefinition.GetVAlign();
				vAlignDefined = this.AlignmentCommandDefinition.GetVAlignDefined();
				wrapText = this.AlignmentCommandDefinition.GetWrapText();
				wrapTextDefined = this.AlignmentCommandDefinition.GetWrapTextDefined();
				mergeCells = this.AlignmentCommandDefinition.GetMergeCells();
				mergeCellsDefined = this.AlignmentCommandDefinition.GetMergeCellsDefined();
				shrinkToFit = this.AlignmentCommandDefinition.GetShrinkToFit();
				shrinkToFitDefined = this.AlignmentCommandDefinition.GetShrinkToFitDefined();
				orientation = this.AlignmentCommandDefinition.GetOrientation();
				orientationDefined = this.AlignmentCommandDefinition.GetOrientationDefined();
			}
			else
			{
				hAlign = SpreadsheetGear.HAlign.General;
				hAlignDefined = true;
				vAlign = SpreadsheetGear.VAlign.Bottom;
				vAlignDefined = true;
				wrapText = false;
				wrapTextDefined = true;
				mergeCells = false;
				mergeCellsDefined = true;
				shrinkToFit = false;
				shrinkToFitDefined = true;
				orientation = 0;
				orientationDefined = true;
			}
			// After a failed command, HandleAction has left the user's rejected value in a
			// control, while the cache still equals the document state, because only this method
			// updates the cache. Without CommandFailed this branch would be skipped and the
			// control would keep showing the rejected value.
			if(this.CommandFailed || this.hAlign != hAlign || this.hAlignDefined != hAlignDefined || this.vAlign != vAlign || this.vAlignDefined != vAlignDefined || this.wrapText != wrapText || this.wrapTextDefined != wrapTextDefined || this.mergeCells != mergeCells || this.mergeCellsDefined != mergeCellsDefined || this.shrinkToFit != shrinkToFit || this.shrinkToFitDefined != shrinkToFitDefined || this.orientation != orientation || this.orientationDefined != orientationDefined)
			{
				this.hAlign = hAlign;
				this.hAlignDefined = hAlignDefined;
				this.vAlign = vAlign;
				this.vAlignDefined = vAlignDefined;
				this.wrapText = wrapText;
				this.wrapTextDefined = wrapTextDefined;
				this.mergeCells = mergeCells;
				this.mergeCellsDefined = mergeCellsDefined;
				this.shrinkToFit = shrinkToFit;
				this.shrinkToFitDefined = shrinkToFitDefined;
				this.orientation = orientation;
				this.orientationDefined = orientationDefined;
				// The Defined flag travels with each value to CBoxHelper, which receives both so
				// the control can reflect a value that is not defined.
				CBoxHelper.Select(this.hAlignComboBox, CBoxHelper.ToObject(hAlign), hAlignDefined);
				CBoxHelper.Select(this.vAlignComboBox, CBoxHelper.ToObject(vAlign), vAlignDefined);
				CBoxHelper.SetViewAndData(this.wrapTextCheckBox, wrapText, wrapTextDefined, true);
				CBoxHelper.SetViewAndData(this.mergeCellsCheckBox, mergeCells, mergeCellsDefined, true);
				CBoxHelper.SetViewAndData(this.shrinkToFitCheckBox, shrinkToFit, shrinkToFitDefined, true);
				// A radio button is checked only when the orientation matches it exactly. A value
				// such as 45 checks none of the four and appears only in the numeric box.
				CBoxHelper.SetViewAndData(this.horizontalRadioButton, (orientation == 0), orientationDefined);
				CBoxHelper.SetViewAndData(this.rotateUpRadioButton, (orientation == 90), orientationDefined);
				CBoxHelper.SetViewAndData(this.rotateDownRadioButton, (orientation == -90), orientationDefined);
				CBoxHelper.SetViewAndData(this.verticalRadioButton, (orientation == 255), orientationDefined);
				// The text stays empty when the orientation is undefined or equals int.MinValue.
				// The vertical value 255 is shown as 0, and 45 becomes "45".
				string text = "";
				if(orientationDefined && orientation != int.MinValue)
				{
					if(orientation == 255)
						orientation = 0;
					text = orientation.ToString();
				}
				// Writes the text into the helper, then clears any leftover error mark, since the
				// text now comes from the document.
				this.orientationErrorHandling.SetViewAndData(text);
				((ErrorHandlingBase)this.orientationErrorHandling).ClearError();
			}
		}

		/// <summary>
		/// The sender picks which single property the performer receives. An unknown sender leaves
		/// the performer untouched, but the command is still executed.
		/// </summary>
		internal override void HandleAction(object commandDefinition)
		{
			if(this.AlignmentCommandDefinition.PerformsCompoundCommand())
			{
				SpreadsheetGear.Commands.Command command;
				AlignmentTarget.Performer compoundPerformer;
				this.AlignmentCommandDefinition.GetCompoundCommandPerformer(out command, out compoundPerformer);
				// Senders are matched by reference against the stored controls, not by type or
				// name.
				if(commandDefinition == (object)this.hAlignComboBox)
				{
					compoundPerformer.SetHAlign(CBoxHelper.ToHAlign(this.hAlignComboBox.Text));
				}
				else if(commandDefinition == (object)this.vAlignComboBox)
				{
					compoundPerformer.SetVAlign(CBoxHelper.ToVAlign(this.vAlignComboBox.Text));
				}
				else if(commandDefinition == (object)this.wrapTextCheckBox)
				{
					compoundPerformer.SetWrapText(this.wrapTextCheckBox.Checked);
				}
				else if(commandDefinition == (object)this.mergeCellsCheckBox)
				{
					compoundPerformer.SetMergeCells(this.mergeCellsCheckBox.Checked);
				}
				else if(commandDefinition == (object)this.shrinkToFitCheckBox)
				{
					compoundPerformer.SetShrinkToFit(this.shrinkToFitCheckBox.Checked);
				}
				else if(commandDefinition == (object)this.horizontalRadioButton)
				{
					compoundPerformer.SetOrientation(0);
				}
				else if(commandDefinition == (object)this.rotateUpRadioButton)
				{
					compoundPerformer.SetOrientation(90);
				}
				else if(commandDefinition == (object)this.rotateDownRadioButton)
				{
					compoundPerformer.SetOrientation(-90);
				}
				else if(commandDefinition == (object)this.verticalRadioButton)
				{
					// The vertical button sends 255, the same value that InitializeControl maps
					// back to the vertical button and to a 0 in the text box.
					compoundPerformer.SetOrientation(255);
				}
				else if(commandDefinition == (object)this.orientationNumericUpDown)
				{
					// The value is taken from the error helper rather than read from the control
					// directly, so the helper's parsed result within -90..90 is used.
					compoundPerformer.SetOrientation(this.orientationErrorHandling.GetData());
				}
				// On failure the controls are reread so they show the real state again;
				// CommandFailed forces that redraw.
				if(!ExecuteCommand(command))
					HandleInitialize();
			}
		}

		private void HandleListChanged(object sender, System.EventArgs e)
		{
			HandleCommand(sender);
		}

		private void HandleCheckBoxChanged(object sender, System.EventArgs e)
		{
			HandleCommand(sender);
		}

		/// <summary>
		/// CheckedChanged fires both for the button losing its check and for the one gaining it.
		/// Filtering on Checked means one click executes exactly one command.
		/// </summary>
		private void HandleButtonChanged(object sender, System.EventArgs e)
		{
			if(((RibbonRadioButton)sender).Checked)
				HandleCommand(sender);
		}
	}

	internal partial class BorderBinder : BaseGroup
	{
		/// <summary>
		/// Holds the combined color and line style over the edges in view, plus whether each is the
		/// same across all of them.
		/// </summary>
		private BorderState stateStruct;
		private ColorSwatch lineStyleSwatch;
		private ColorPickerButton colorButton;
		/// <summary>
		/// The edges this group edits. It defaults to All and is replaced by
		/// SetBordersCommandDefinition.
		/// </summary>
		private BorderEdge edges;
		/// <summary>
		/// Only the base constructor without an error provider is used, so this binder has no error
		/// icons.
		/// </summary>
		internal BorderBinder(IWorkbookViewHost workbookView, System.Windows.Forms.Control control, ColorSwatch lineStyleSwatch, ColorPickerButton colorButton) : base(workbookView, control)
		{
			this.stateStruct = new BorderState();
			this.lineStyleSwatch = lineStyleSwatch;
			this.lineStyleSwatch.SetChangedHandler(new System.EventHandler(this.HandleChanged));
			this.colorButton = colorButton;
			this.colorButton.SetColorAllowed(false);
			this.colorButton.SetEmptyAllowed(true);
			this.colorButton.SetChangedHandler(new System.EventHandler(this.HandleChanged));
			this.edges = BorderEdge.All;
		}

		internal override void InitializeCommand()
		{
			if (Control != null)
			{
				Control.Enabled = this.BordersCommandDefinition.BordersEnabled();
			}
		}

		/// <summary>
		/// Updates the edges and the color button's workbook before refreshing, so the refresh
		/// reads state for the new edge set.
		/// </summary>
		internal void SetBordersCommandDefinition(BorderTarget.Definition bordersCommandDefinition, BorderEdge edges)
		{
			this.BordersCommandDefinition = bordersCommandDefinition;
			this.edges = edges;
			this.colorButton.SetWorkbook(this.ActiveWorkbookImpl, true);
			this.HandleInitialize();
		}

		/// <summary>
		/// There is no cache comparison here: every refresh rewrites both controls and then
		/// recomputes enabling.
		/// </summary>
		internal override void InitializeControl()
		{
			if(this.BordersCommandDefinition.PerformsCompoundCommand())
			{
				SpreadsheetGear.IBorders borders = this.BordersCommandDefinition.GetBorders();
				// Inside edges that the definition cannot show are removed before reading, so they
				// do not take part in the combined state.
				BorderEdge showEdges = this.GetEdges(true);
				this.stateStruct.Set(borders, showEdges);
			}
			else
			{
				// With no edges, both Defined flags become false and no border is indexed, which
				// is why null borders are accepted here.
				this.stateStruct.Set(null, BorderEdge.None);
			}

			if(this.stateStruct.ColorDefined)
			{
				// Any automatic color is replaced by the canonical DrawingColor.Automatic before
				// it reaches the button.
				if(this.stateStruct.ColorState.IsAutomatic())
					this.colorButton.SetColor(DrawingColor.Automatic);
				else
					this.colorButton.SetColor(this.stateStruct.ColorState);
			}
			else
			{
				this.colorButton.ClearColor();
			}

			if(this.stateStruct.LineStyleDefined)
			{
				this.lineStyleSwatch.SetLineStyle(this.stateStruct.CurrentLineStyle);
			}
			else
			{
				this.lineStyleSwatch.ClearLineStyle();
			}

			EnableUI();
		}

		/// <summary>
		/// Copies both controls' current values into the state, marks as defined the part the
		/// sender changed, then sends only the defined parts for the allowed edges.
		/// </summary>
		internal override void HandleAction(object commandDefinition)
		{
			if(this.BordersCommandDefinition.PerformsCompoundCommand())
			{
				this.stateStruct.ColorState = this.colorButton.GetColor();
				this.stateStruct.CurrentLineStyle = this.lineStyleSwatch.GetLineStyle();
				if(commandDefinition == (object)this.colorButton)
				{
					this.stateStruct.ColorDefined = true;
					// Choosing a color while the edges share the line style None switches them to
					// Thin. Otherwise the command would apply a color to edges with no line.
					if(this.stateStruct.LineStyleDefined && this.stateStruct.CurrentLineStyle == LineStyleValue.None)
						this.stateStruct.CurrentLineStyle = LineStyleValue.Thin;
				}
				else if(commandDefinition == (object)this.lineStyleSwatch)
				{
					this.stateStruct.LineStyleDefined = true;
				}

				SpreadsheetGear.Commands.Command command;
				BorderTarget.Performer compoundPerformer;
				this.BordersCommandDefinition.GetCompoundCommandPerformer(out command, out compoundPerformer);

				compoundPerformer.SetEdges(GetEdges(true));

				// A part that is still undefined, such as a color mixed across edges, is not sent,
				// so each edge keeps its own value for it.
				if(this.stateStruct.ColorDefined)
					compoundPerformer.SetColor(this.stateStruct.ColorState);

				if(this.stateStruct.LineStyleDefined)
				{
					// The swatch holds one combined value, which Weight splits into the separate
					// line style and weight the performer takes.
					compoundPerformer.SetLineStyle(Weight.GetLineStyle(this.stateStruct.CurrentLineStyle));
					compoundPerformer.SetWeight(Weight.GetWeight(this.stateStruct.CurrentLineStyle));
				}

				if(!this.ExecuteCommand(command))
					this.HandleInitialize();
			}
		}

		private void HandleChanged(object sender, System.EventArgs e)
		{
			this.HandleCommand(sender);
		}

		/// <summary>
		/// Colors the swatch's sample line from the button's color and falls back to the default
		/// border color when that color is empty or transparent. It then decides whether the
		/// controls are usable.
		/// </summary>
		private void EnableUI()
		{
			SpreadsheetGear.Color color = this.ActiveWorkbook != null ? this.colorButton.GetColor().ToColor(this.ActiveWorkbookImpl, true) : SpreadsheetGear.Colors.Transparent;
			if(color.IsEmptyOrTransparent)
				color = DefaultColors.BorderColor;
			this.lineStyleSwatch.SetLineColor(SpreadsheetGear.Drawing.Color.GetDrawingColor(color));

			bool enabled = this.BordersCommandDefinition.BordersEnabled();
			BorderEdge showEdges = GetEdges(false);

			// The controls are disabled only when every requested edge is an inside edge the
			// definition cannot show. For example, InsideHorizontal alone with
			// CanShowInsideHorizontal false disables them, while both inside edges stay enabled as
			// long as one of them can be shown.
			if(showEdges != BorderEdge.All)
			{
				if(showEdges == (BorderEdge.InsideHorizontal | BorderEdge.InsideVertical))
				{
					if(!this.BordersCommandDefinition.CanShowInsideVertical() && !this.BordersCommandDefinition.CanShowInsideHorizontal())
						enabled = false;
				}
				else if(showEdges == BorderEdge.InsideHorizontal)
				{
					if(!this.BordersCommandDefinition.CanShowInsideHorizontal())
						enabled = false;
				}
				else if(showEdges == BorderEdge.InsideVertical && !this.BordersCommandDefinition.CanShowInsideVertical())
				{
					enabled = false;
				}
			}
			this.colorButton.Enabled = enabled;
			this.lineStyleSwatch.Enabled = enabled;
		}

		/// <summary>
		/// With applyAllowed set, the inside edges the definition cannot show are removed. For
		/// example, All with CanShowInsideVertical false returns All without InsideVertical.
		/// </summary>
		private BorderEdge GetEdges(bool applyAllowed)
		{
			BorderEdge showEdges = this.edges;
			if(applyAllowed)
			{
				if(!this.BordersCommandDefinition.CanShowInsideVertical())
					showEdges &= ~BorderEdge.InsideVertical;
				if(!this.BordersCommandDefinition.CanShowInsideHorizontal())
					showEdges &= ~BorderEdge.InsideHorizontal;
			}
			return showEdges;
		}

		/// <summary>
		/// Combines several borders into one color and one line style. Each Defined flag stays true
		/// only while every edge read so far agrees.
		/// </summary>
		private class BorderState
		{
			internal LineStyleValue CurrentLineStyle;

			internal DrawingColor ColorState;

			internal bool ColorDefined;

			internal bool LineStyleDefined;

			private bool fromFirst;

			/// <summary>
			/// Resets the state, then reads the shown edges in the order Top, Right, Left, Bottom,
			/// InsideHorizontal, InsideVertical. For example, a thin red top and a thin blue bottom
			/// end with ColorDefined false and LineStyleDefined true.
			/// </summary>
			internal void Set(SpreadsheetGear.IBorders borders, BorderEdge showEdges)
			{
				this.ColorState = DrawingColor.Automatic;
				this.CurrentLineStyle = LineStyleValue.None;
				// Both flags start true if any edge is shown. Once an Update sets a flag to false,
				// later Updates do not read that part again, so it stays false.
				this.ColorDefined = this.LineStyleDefined = (showEdges != BorderEdge.None);
				this.fromFirst = true;

				if((showEdges & BorderEdge.Top) != 0)
					this.Update(borders[SpreadsheetGear.BordersIndex.EdgeTop]);
				if((showEdges & BorderEdge.Right) != 0)
					this.Update(borders[SpreadsheetGear.BordersIndex.EdgeRight]);
				if((showEdges & BorderEdge.Left) != 0)
					this.Update(borders[SpreadsheetGear.BordersIndex.EdgeLeft]);
				if((showEdges & BorderEdge.Bottom) != 0)
					this.Update(borders[SpreadsheetGear.BordersIndex.EdgeBottom]);
				if((showEdges & BorderEdge.InsideHorizontal) != 0)
					this.Update(borders[SpreadsheetGear.BordersIndex.InsideHorizontal]);
				if((showEdges & BorderEdge.InsideVertical) != 0)
					this.Update(borders[SpreadsheetGear.BordersIndex.InsideVertical]);
			}

			/// <summary>
			/// The cast to BorderItem is needed for GetColor. A border of another IBorder type
			/// throws InvalidCastException.
			/// </summary>
			private void Update(SpreadsheetGear.IBorder border)
			{
				this.Update((BorderItem)border);
			}

			/// <summary>
			/// The first edge sets the values. Each later edge keeps a flag true only if it is
			/// defined on that edge and equal to the value so far.
			/// </summary>
			private void Update(BorderItem border)
			{
				if (this.ColorDefined)
				{
					DrawingColor c = border.GetColor();
					this.ColorDefined = ((SpreadsheetGear.IBorder)border).ColorDefined;
					if (!this.fromFirst && this.ColorDefined)
						this.ColorDefined = DrawingColor.AreEqual(this.ColorState, c);
					// The latest edge's color is kept even on a mismatch, but it is shown only
					// while ColorDefined is true.
					this.ColorState = c;
				}
				else
					this.ColorState = DrawingColor.Automatic;

				if (this.LineStyleDefined)
				{
					// Line style and weight are folded into one value, so two edges match only if
					// both style and weight agree.
					LineStyleValue ls = Weight.ToLineStyleValue(((SpreadsheetGear.IBorder)border).LineStyle, ((SpreadsheetGear.IBorder)border).Weight);
					this.LineStyleDefined = ((SpreadsheetGear.IBorder)border).LineStyleDefined && ((SpreadsheetGear.IBorder)border).WeightDefined;
					if((!this.fromFirst) && this.LineStyleDefined)
						this.LineStyleDefined = (this.CurrentLineStyle == ls);
					this.CurrentLineStyle = ls;
				}
				else
					this.CurrentLineStyle = LineStyleValue.None;

				// Cleared after the first edge, so every later edge is compared instead of simply
				// adopted.
				this.fromFirst = false;
			}
		}
	}

	internal partial class FontBinder : BaseGroup
	{
		/// <summary>
		/// The labels are enabled and disabled together with the name and size lists in
		/// InitializeCommand.
		/// </summary>
		private System.Windows.Forms.Label nameLabel;
		private System.Windows.Forms.Label sizeLabel;
		private System.Windows.Forms.ListControl fontListBox;
		private System.Windows.Forms.ListControl styleList;
		private System.Windows.Forms.ListControl sizeList;
		private System.Windows.Forms.ListControl underlineTypeList;
		private FontColorButton fontColorButton;
		private RibbonCheckBox strikethroughCheckBox;
		private RibbonCheckBox superscriptCheckBox;
		private RibbonCheckBox subscriptCheckBox;
		/// <summary>
		/// The fields from here on cache the last font state shown, each paired with its Defined
		/// flag, for change detection in InitializeControl.
		/// </summary>
		private string name;
		private bool nameDefined;
		private double size;
		private bool sizeDefined;
		private bool bold;
		private bool boldDefined;
		private bool italic;
		private bool italicDefined;
		private SpreadsheetGear.UnderlineStyle underlineStyle;
		private bool underlineStyleDefined;
		private DrawingColor color;
		private bool colorDefined;
		private bool strikethrough;
		private bool strikethroughDefined;

		/// <summary>
		/// Loads the fixed name, style and size lists once. The style drop-down is sized to
		/// FontStyles.Count so all styles show without scrolling.
		/// </summary>
		internal FontBinder(IWorkbookViewHost workbookView, System.Windows.Forms.Control control, System.Windows.Forms.Label label1, System.Windows.Forms.Label label2, System.Windows.Forms.ListControl fontListBox, System.Windows.Forms.ListControl styleList, System.Windows.Forms.ListControl sizeList, System.Windows.Forms.ListControl underlineTypeList, FontColorButton fontColorButton, RibbonCheckBox strikethroughCheckBox, RibbonCheckBox superscriptCheckBox, RibbonCheckBox subscriptCheckBox) : base(workbookView, control)
		{
			this.nameLabel = label1;
			this.sizeLabel = label2;
			this.fontListBox = fontListBox;
			this.styleList = styleList;
			this.sizeList = sizeList;
			this.underlineTypeList = underlineTypeList;
			this.fontColorButton = fontColorButton;
			this.strikethroughCheckBox = strikethroughCheckBox;
			this.superscriptCheckBox = superscriptCheckBox;
			this.subscriptCheckBox = subscriptCheckBox;
			CBoxHelper.AssignList(this.fontListBox, CBoxHelper.FontNames);
			TrySetMaxDropDownItems(this.fontListBox, 12);
			CBoxHelper.AssignList(this.styleList, CBoxHelper.FontStyles);
			TrySetMaxDropDownItems(this.styleList, CBoxHelper.FontStyles.Count);
			CBoxHelper.AssignList(this.sizeList, CBoxHelper.FontSizes);
			TrySetMaxDropDownItems(this.sizeList, 8);
			TrySetMaxDropDownItems(this.underlineTypeList, 8);
			this.fontColorButton.SetColorAllowed(false);
			this.fontListBox.SelectedValueChanged += new System.EventHandler(this.HandleListChanged);
			this.styleList.SelectedValueChanged += new System.EventHandler(this.HandleListChanged);
			this.sizeList.SelectedValueChanged += new System.EventHandler(this.HandleListChanged);
			this.underlineTypeList.SelectedValueChanged += new System.EventHandler(this.HandleListChanged);
			this.fontColorButton.SetChangedHandler(new System.EventHandler(this.HandleColorChanged));
			this.strikethroughCheckBox.CheckStateChanged += new System.EventHandler(this.HandleCheckBoxChanged);
			this.superscriptCheckBox.CheckStateChanged += new System.EventHandler(this.HandleCheckBoxChanged);
			this.subscriptCheckBox.CheckStateChanged += new System.EventHandler(this.HandleCheckBoxChanged);
		}

		/// <summary>
		/// The name and size parts are enabled separately, and only when the group as a whole is
		/// enabled.
		/// </summary>
		internal override void InitializeCommand()
		{
			if (Control != null)
			{
				Control.Enabled = this.FontCommandDefinition.FontEnabled();
				if (Control.Enabled)
				{
					this.nameLabel.Enabled = this.FontCommandDefinition.FontNameEnabled();
					this.fontListBox.Enabled = this.FontCommandDefinition.FontNameEnabled();
					this.sizeLabel.Enabled = this.FontCommandDefinition.FontSizeEnabled();
					this.sizeList.Enabled = this.FontCommandDefinition.FontSizeEnabled();
				}
			}
		}

		internal void SetFontCommandDefinition(FontTarget.Definition fontCommandDefinition)
		{
			this.FontCommandDefinition = fontCommandDefinition;
			this.fontColorButton.SetWorkbook(this.ActiveWorkbookImpl, true);
			this.HandleInitialize();
		}

		/// <summary>
		/// The underline list is reloaded first. Name and size are read only when they are enabled;
		/// otherwise they count as undefined, and null or 0 is cached for them.
		/// </summary>
		internal override void InitializeControl()
		{
			SpreadsheetGear.UnderlineStyle[] underlineStyles = this.FontCommandDefinition.GetUnderlineStyles();
			CBoxHelper.InitializeList(this.underlineTypeList, CBoxHelper.ToObjects(underlineStyles));
			string name;
			bool nameDefined;
			double size;
			bool sizeDefined,doBold,boldDefined,italic,italicDefined;
			SpreadsheetGear.UnderlineStyle underlineStyle;
			bool underlineDefined;
			DrawingColor colorState;
			bool colorDefined,strikethrough,strikethroughDefined;
			if(this.FontCommandDefinition.PerformsCompoundCommand())
			{
				SpreadsheetGear.IFont font = this.FontCommandDefinition.GetFont();
				// The concrete FontImpl is needed for GetDrawingColor; a font of another type
				// would leave font2 null.
				FontImpl font2 = font as FontImpl;
				if(this.FontCommandDefinition.FontNameEnabled())
				{
					name = font.Name;
					nameDefined = font.NameDefined;
				}
				else
				{
					name = null;
					nameDefined = false;
				}

				if(this.FontCommandDefinition.FontSizeEnabled())
				{
					size = font.Size;
					sizeDefined = font.SizeDefined;
				}
				else
				{
					size = 0;
					sizeDefined = false;
				}

				doBold = font.Bold;
				boldDefined = font.BoldDefined;
				italic = font.Italic;
				italicDefined = font.ItalicDefined;
				underlineStyle = font.Underline;
				underlineDefined = font.UnderlineDefined;
				colorState = font2.GetDrawingColor();
				colorDefined = font.ColorDefined;
				strikethrough = font.Strikethrough;
				strikethroughDefined = font.StrikethroughDefined;
			}
			else
			{
				// Fixed defaults used when there is no compound command, all marked defined.
				name = "Calibri";
				nameDefined = true;
				size = 10;
				sizeDefined = true;
				doBold = false;
				boldDefined = true;
				italic = false;
				italicDefined = true;
				underlineStyle = SpreadsheetGear.UnderlineStyle.None;
				underlineDefined = true;
				colorState = DrawingColor.Automatic;
				colorDefined = true;
				strikethrough = false;
				strikethroughDefined = true;
			}

			// As in the other binders, a failed command forces the rewrite even when nothing
			// differs. Colors are compared with DrawingColor.AreDifferent rather than by operator.
			if(this.CommandFailed || name != this.name || nameDefined != this.nameDefined ||
				size != this.size || sizeDefined != this.sizeDefined ||
				doBold != this.bold || boldDefined != this.boldDefined ||
				italic != this.italic || italicDefined != this.italicDefined ||
				underlineStyle != this.underlineStyle || underlineDefined != this.underlineStyleDefined ||
				DrawingColor.AreDifferent(colorState, this.color) || colorDefined != this.colorDefined ||
				strikethrough != this.strikethrough || strikethroughDefined != this.strikethroughDefined)
			{
				this.name = name;
				this.nameDefined = nameDefined;
				this.size = size;
				this.sizeDefined = sizeDefined;
				this.bold = doBold;
				this.boldDefined = boldDefined;
				this.italic = italic;
				this.italicDefined = italicDefined;
				this.underlineStyle = underlineStyle;
				this.underlineStyleDefined = underlineDefined;
				this.color = colorState;
				this.colorDefined = colorDefined;
				this.strikethrough = strikethrough;
				this.strikethroughDefined = strikethroughDefined;

				CBoxHelper.Select(this.fontListBox, name, nameDefined);
				// size.ToString() uses the current culture, so 10.5 may appear as "10.5" or "10,5"
				// when matched against the list.
				CBoxHelper.Select(this.sizeList, size.ToString(), sizeDefined);
				// The non-short-circuit & makes the style defined only when both bold and italic
				// are defined.
				CBoxHelper.Select(this.styleList, CBoxHelper.ToFontStyle(doBold, italic), boldDefined & italicDefined);
				CBoxHelper.Select(this.underlineTypeList, CBoxHelper.ToObject(underlineStyle), underlineDefined);

				if(colorDefined)
					this.fontColorButton.SetColor(colorState);
				else
					this.fontColorButton.ClearColor();

				CBoxHelper.SetViewAndData(this.strikethroughCheckBox, strikethrough, strikethroughDefined, true);
			}
		}

		/// <summary>
		/// The sender picks the single property to change. Checkboxes other than strikethrough
		/// match no branch, so the command runs with nothing set.
		/// </summary>
		internal override void HandleAction(object commandDefinition)
		{
			if(this.FontCommandDefinition.PerformsCompoundCommand())
			{
				SpreadsheetGear.Commands.Command command;
				FontTarget.Performer compoundPerformer;
				this.FontCommandDefinition.GetCompoundCommandPerformer(out command, out compoundPerformer);

				if(commandDefinition == (object)this.fontListBox)
				{
					compoundPerformer.SetFontName(this.fontListBox.Text);
				}
				else if (commandDefinition == (object)this.styleList)
				{
					bool bold, italic;
					// One style entry carries both flags; for example, a bold-italic entry yields
					// bold true and italic true.
					CBoxHelper.ToBoldAndItalic(this.styleList.Text, out bold, out italic);
					compoundPerformer.SetBold(bold);
					compoundPerformer.SetItalic(italic);
				}
				else if (commandDefinition == (object)this.sizeList)
				{
					double fontSize;
					// The size text is parsed with the workbook view's culture settings. Text that
					// does not parse sets no size, but the command is still executed.
					if(CBoxHelper.TryParseFontSize(this.CultureSettings, this.sizeList.Text, out fontSize))
						compoundPerformer.SetFontSize(fontSize);
				}
				else if (commandDefinition == (object)this.underlineTypeList)
				{
					compoundPerformer.SetUnderlineStyle(CBoxHelper.ToUnderlineStyle(this.underlineTypeList.Text));
				}
				else if (commandDefinition == (object)this.fontColorButton)
				{
					compoundPerformer.SetColor(this.fontColorButton.GetColor());
				}
				else if (commandDefinition == (object)this.strikethroughCheckBox)
				{
					compoundPerformer.SetStrikethrough(this.strikethroughCheckBox.Checked);
				}

				if(!ExecuteCommand(command))
					HandleInitialize();
			}
		}

		private void HandleListChanged(object sender, System.EventArgs e)
		{
			HandleCommand(sender);
		}

		private void HandleColorChanged(object sender, System.EventArgs e)
		{
			HandleCommand(sender);
		}

		private void HandleCheckBoxChanged(object sender, System.EventArgs e)
		{
			HandleCommand(sender);
		}

		/// <summary>
		/// A drop-down on the font combo appends to the font-name list. Any other combo falls back
		/// to the base handler, which passes a null list.
		/// </summary>
		internal override void EditValueChanged(object sender, System.EventArgs e)
		{
			if (sender == (object)this.fontListBox)
			{
				CBoxHelper.Append(this.fontListBox as System.Windows.Forms.ComboBox, CBoxHelper.FontNames);
				return;
			}
			base.EditValueChanged(sender, e);
		}
	}

	internal partial class PatternBinder : BaseGroup
	{
		/// <summary>
		/// The tile color is the cell fill color; whether it may be set comes from the
		/// constructor's colorAllowed argument.
		/// </summary>
		private ColorPickerButton tileColorButton;
		private ColorPickerButton patternColorButton;
		private PatternMenu patternColorMenu;
		/// <summary>
		/// These flags record whether the fill color, pattern color and pattern are defined. They
		/// are set from the interior on refresh and forced true in HandleAction for whichever
		/// control changed. Only values whose flag is true are sent to the performer.
		/// </summary>
		private bool color;
		private bool patternColor;
		private bool pattern;
		internal PatternBinder(IWorkbookViewHost workbookView, System.Windows.Forms.Control control, ColorPickerButton tileColorButton, ColorPickerButton patternColorButton, PatternMenu patternColorMenu, bool colorAllowed) : base(workbookView, control)
		{
			this.tileColorButton = tileColorButton;
			this.tileColorButton.SetColorAllowed(colorAllowed);
			this.patternColorButton = patternColorButton;
			this.patternColorMenu = patternColorMenu;
			this.patternColorButton.SetColorAllowed(false);
			this.tileColorButton.SetChangedHandler(new System.EventHandler(this.HandleChanged));
			this.patternColorButton.SetChangedHandler(new System.EventHandler(this.HandleChanged));
			((DropDownMenu<PatternMenuItem>)this.patternColorMenu).SetChangedHandler(new System.EventHandler(this.HandleChanged));
		}

		internal override void InitializeCommand()
		{
			if (Control != null)
			{
				Control.Enabled = this.InteriorCommandDefinition.InteriorEnabled();
			}
		}

		/// <summary>
		/// Gives the buttons and the menu the current workbook and worksheet before refreshing, so
		/// previews and conversions match the new selection.
		/// </summary>
		internal void SetInteriorCommandDefinition(InteriorTarget.Definition interiorCommandDefinition)
		{
			this.InteriorCommandDefinition = interiorCommandDefinition;
			this.tileColorButton.SetWorkbook(this.ActiveWorkbookImpl, false);
			this.patternColorButton.SetWorkbook(this.ActiveWorkbookImpl, true);
			this.patternColorMenu.SetWorksheet(this.ActiveWorksheet);
			this.HandleInitialize();
		}

		/// <summary>
		/// This binder keeps no value cache, so every refresh rewrites all three controls and the
		/// preview.
		/// </summary>
		internal override void InitializeControl()
		{
			DrawingColor tileColorState, patternColorState;
			SpreadsheetGear.Pattern patternState;
			// The cast to InteriorImpl is needed for the DrawingColor getters.
			if(this.InteriorCommandDefinition.PerformsCompoundCommand())
			{
				SpreadsheetGear.IInterior interior = this.InteriorCommandDefinition.GetInterior();
				this.color = interior.ColorDefined;
				this.patternColor = interior.PatternColorDefined;
				this.pattern = interior.PatternDefined;
				tileColorState = ((InteriorImpl)interior).GetColor();
				patternColorState = ((InteriorImpl)interior).GetPatternColor();
				patternState = interior.Pattern;
			}
			else
			{
				this.color = this.patternColor = this.pattern = false;
				tileColorState = patternColorState = DrawingColor.NoColor;
				patternState = SpreadsheetGear.Pattern.None;
			}

			// A defined pattern of None means there is no fill, so the tile button shows NoColor
			// whatever color is stored.
			if(this.pattern && patternState == SpreadsheetGear.Pattern.None)
				tileColorState = DrawingColor.NoColor;

			if(this.color)
				this.tileColorButton.SetColor(tileColorState);
			else
				this.tileColorButton.ClearColor();

			if(this.patternColor)
			{
				// An automatic pattern color is replaced by the canonical DrawingColor.Automatic
				// before it is shown.
				if(patternColorState.IsAutomatic())
					patternColorState = DrawingColor.Automatic;
				this.patternColorButton.SetColor(patternColorState);
			}
			else
			{
				this.patternColorButton.ClearColor();
			}

			if(this.pattern)
				this.patternColorMenu.SetPattern(patternState);
			else
				this.patternColorMenu.ClearPattern();

			EnableUI();
		}

		/// <summary>
		/// Reads all three controls, adjusts them according to which one changed, then sends every
		/// part whose flag is set.
		/// </summary>
		internal override void HandleAction(object commandDefinition)
		{
			if(this.InteriorCommandDefinition.PerformsCompoundCommand())
			{
				DrawingColor tileColorState = this.tileColorButton.GetColor();
				DrawingColor patternColorState = this.patternColorButton.GetColor();
				SpreadsheetGear.Pattern patternState = this.patternColorMenu.GetPattern();

				if(commandDefinition == (object)this.tileColorButton)
				{
					this.color = true;
					// Choosing automatic for the fill also sets the pattern to None. Choosing a
					// real color while the pattern is None sets Solid; for example, picking a
					// color on a pattern-free cell sends that color with Solid, so it becomes
					// visible.
					if(tileColorState.IsAutomatic())
					{
						this.pattern = true;
						patternState = SpreadsheetGear.Pattern.None;
						tileColorState = DrawingColor.Automatic;
					}
					else if(this.pattern && patternState == SpreadsheetGear.Pattern.None)
						patternState = SpreadsheetGear.Pattern.Solid;
				}
				else if(commandDefinition == (object)this.patternColorButton)
				{
					this.patternColor = true;
				}
				else if(commandDefinition == (object)this.patternColorMenu)
				{
					// Picking a pattern marks it defined, and a defined automatic fill is sent as
					// the canonical Automatic.
					this.pattern = true;
					if(this.color && tileColorState.IsAutomatic())
						tileColorState = DrawingColor.Automatic;
				}

				SpreadsheetGear.Commands.Command command;
				IInteriorPerformer compoundPerformer;
				this.InteriorCommandDefinition.GetCompoundCommandPerformer(out command, out compoundPerformer);
				if(this.color)
					compoundPerformer.SetColor(tileColorState);
				if(this.patternColor)
				{
					compoundPerformer.SetPatternColor(patternColorState);
				}
				if(this.pattern)
					compoundPerformer.SetPattern(patternState);

				if(!ExecuteCommand(command))
					HandleInitialize();
			}
		}

		private void HandleChanged(object sender, System.EventArgs e)
		{
			HandleCommand(sender);
		}

		/// <summary>
		/// Turns the two button colors into preview colors and falls back to default button colors
		/// when a color is empty or transparent. Without an active workbook both fall back.
		/// </summary>
		private void EnableUI()
		{
			SpreadsheetGear.Color backColor = this.ActiveWorkbook == null ? SpreadsheetGear.Colors.Transparent : this.tileColorButton.GetColor().ToColor(this.ActiveWorkbookImpl, false);
			if(backColor.IsEmptyOrTransparent)
				backColor = DefaultColors.ButtonBackColor;

			SpreadsheetGear.Color foreColor = this.ActiveWorkbook == null ? SpreadsheetGear.Colors.Transparent : this.patternColorButton.GetColor().ToColor(this.ActiveWorkbookImpl, true);
			if(foreColor.IsEmptyOrTransparent)
				foreColor = DefaultColors.ButtonForeColor;

			// When the menu has a preview, the colors and the pattern-defined flag go to the
			// preview and the menu itself is left unchanged. Otherwise the menu receives the
			// colors.
			if (this.patternColorMenu.HasPreview())
			{
				IHasTwoColorsPattern twoColorPattern = (IHasTwoColorsPattern)this.patternColorMenu.GetPreview();
				twoColorPattern.SetBackColor(backColor);
				twoColorPattern.SetForeColor(foreColor);
				twoColorPattern.SetPatternDefined(this.pattern);
				return;
			}
			this.patternColorMenu.SetBackColor(backColor);
			this.patternColorMenu.SetForeColor(foreColor);
		}
	}

	internal class NumberFormatBinder : BaseGroup
	{
		private NumberFormatTarget.Definition NumberFormatCommandDefinition;
		private System.Windows.Forms.ListControl category;
		private System.Windows.Forms.ListControl format;
		private System.Windows.Forms.TextBox editor;
		private RibbonCheckBox culture;
		private CompoundErrorHandlingHelper errorHandling;
		/// <summary>
		/// Slot count of the built-in format table the categories were last filled from. The
		/// categories are rebuilt only when this number changes.
		/// </summary>
		private int formatCount;
		private bool formatSystem;
		private bool formatCodeDefined;
		/// <summary>
		/// Filled by GetCategoryItemDetails. Index 0 is All, which SelectCategoryForCode skips when
		/// searching.
		/// </summary>
		private System.Collections.Generic.List<NumberFormatCategory> categoryItems;
		private string formatCode = string.Empty;

		/// <summary>
		/// GetCategoryItemDetails must run before TrySetMaxDropDownItems, because it creates
		/// categoryItems, whose Count (10) sizes the drop-down.
		/// </summary>
		internal NumberFormatBinder(IWorkbookViewHost workbookView, System.Windows.Forms.Control control, System.Windows.Forms.ErrorProvider errorProvider, System.Windows.Forms.ListControl category, System.Windows.Forms.ListControl format, System.Windows.Forms.TextBox editor, RibbonCheckBox culture) : base(workbookView, control, errorProvider)
		{
			this.category = category;
			this.category.DataSource = this.GetCategoryItemDetails();
			this.category.DisplayMember = "Text";
			TrySetMaxDropDownItems(this.category, this.categoryItems.Count);

			this.format = format;
			TrySetMaxDropDownItems(this.format, 12);

			// Clears the selection before the handlers are attached, so the change does not reach
			// FormatCodeChanged.
			this.ClearSelection();

			this.category.SelectedValueChanged += new System.EventHandler(this.FormatCodeChanged);
			this.format.SelectedValueChanged += new System.EventHandler(this.FormatCodeChanged);
			this.editor = editor;
			this.culture = culture;
			this.culture.CheckStateChanged += new System.EventHandler(this.HandleCheckBoxChanged);

			// The editor's error helper accepts an empty text, and its icon sits to the left of
			// the editor.
			this.errorHandling = BeginCompoundErrorHandling(this.editor, true);
			this.errorHandling.SetAllowEmpty(true);
			((ErrorHandlingBase)this.errorHandling).SetIconAlignment(System.Windows.Forms.ErrorIconAlignment.MiddleLeft);
		}

		internal override void InitializeCommand()
		{
			if (Control != null)
			{
				Control.Enabled = this.NumberFormatCommandDefinition.NumberFormatEnabled();
			}
		}

		internal void SetNumberFormatCommandDefinition(NumberFormatTarget.Definition numberFormatCommandDefinition)
		{
			this.NumberFormatCommandDefinition = numberFormatCommandDefinition;
			this.HandleInitialize();
		}

		/// <summary>
		/// Reads the format code, its format-system flag and whether it is defined. The controls
		/// are rewritten only on a change or after a failed command.
		/// </summary>
		internal override void InitializeControl()
		{
			string formatCode;
			bool formatSystem;
			bool formatCodeDefined;
			if(this.NumberFormatCommandDefinition.PerformsCompoundCommand())
			{
				this.NumberFormatCommandDefinition.GetFormatCodeState(out formatCode, out formatSystem, out formatCodeDefined);
			}
			else
			{
				formatCode = "General";
				formatSystem = true;
				formatCodeDefined = true;
			}

			if(this.CommandFailed || formatCode != this.formatCode || formatSystem != this.formatSystem || formatCodeDefined != this.formatCodeDefined)
			{
				this.formatCode = formatCode;
				this.formatSystem = formatSystem;
				this.formatCodeDefined = formatCodeDefined;

				// The categories are rebuilt before the code is looked up in them, because the
				// built-in table may have changed with the workbook.
				UpdateCategoryItems();

				if(formatCodeDefined)
				{
					// The EditorText setter also clears any error mark.
					this.EditorText = formatCode;
					SelectCategoryForCode();
				}
				else
				{
					// An undefined code, such as one mixed across the selection, empties the
					// editor and leaves no category selected.
					this.EditorText = null;
					this.ClearSelection();
				}
				CBoxHelper.SetViewAndData(this.culture, formatSystem, formatCodeDefined, true);
			}
		}

		/// <summary>
		/// The culture checkbox sends the format-system flag. The list or the editor sends the
		/// editor's text, which FormatCodeChanged has already copied from the list. A category
		/// change never reaches this method.
		/// </summary>
		internal override void HandleAction(object commandDefinition)
		{
			if(this.NumberFormatCommandDefinition.PerformsCompoundCommand())
			{
				SpreadsheetGear.Commands.Command command;
				NumberFormatTarget.Performer compoundPerformer;
				this.NumberFormatCommandDefinition.GetCompoundCommandPerformer(out command, out compoundPerformer);

				if (commandDefinition == (object)this.culture)
				{
					compoundPerformer.SetFormatSystem(this.culture.Checked);
				}
				else if(commandDefinition == (object)this.format || commandDefinition == (object)this.editor)
				{
					compoundPerformer.SetFormatCode(this.EditorText);
				}

				if(!ExecuteCommand(command))
					HandleInitialize();
			}
		}

		/// <summary>
		/// Accepts any text when there is no active workbook, and therefore no table; otherwise the
		/// table decides.
		/// </summary>
		internal override bool Validated(object sender)
		{
			BuiltInFormat.Table formats = this.BuiltInFormats;
			return formats == null || formats.Validate(this.EditorText);
		}

		private void HandleCheckBoxChanged(object sender, System.EventArgs e)
		{
			HandleCommand(sender);
		}

		/// <summary>
		/// Ignored while initializing. A category change only refills the format list. A format
		/// pick copies its text into the editor and then executes it.
		/// </summary>
		private void FormatCodeChanged(object sender, System.EventArgs e)
		{
			if(!Initializing)
			{
				if(sender == (object)this.category)
				{
					this.UpdateFormatList();
					return;
				}
				if(sender == (object)this.format)
				{
					this.EditorText = this.format.Text;
					this.HandleCommand(sender);
				}
			}
		}

		/// <summary>
		/// Clears every category and refills it from the built-in table. Each code is offered to
		/// all categories, and each category keeps the codes whose kind it accepts.
		/// </summary>
		private void UpdateCategoryItems()
		{
			BuiltInFormat.Table formats = this.BuiltInFormats;
			// With no workbook the count is 0 and every category ends up empty. Otherwise at least
			// 164 slots are visited, and slots that return null or an empty code are skipped.
			int count = formats == null ? 0 : System.Math.Max(164, formats.Count());
			if(count != this.formatCount)
			{
				this.formatCount = count;
				for(int i = 0 ; i < this.categoryItems.Count ; i++)
					this.categoryItems[i].ClearFormats();

				for(int j = 0 ; j < count ; j++)
				{
					BuiltInFormat section = formats.Get(j);
					if(section != null)
					{
						BuiltInFormat.Kind section_format_type = section.GetKind();
						string code_text = section.GetFormatCode(false);
						if(code_text != null && code_text.Length > 0)
						{
							for(int i = 0 ; i < this.categoryItems.Count ; i++)
							{
								this.categoryItems[i].AddCode(code_text, section_format_type);
							}
						}
					}
				}
			}
		}

		private BuiltInFormat.Table BuiltInFormats
		{
			get
			{
				WorkbookImpl workbook = this.ActiveWorkbookImpl;
				if(workbook != null)
					return workbook.GetBuiltInFormats();
				return null;
			}
		}

		private void ClearSelection()
		{
			this.category.SelectedIndex = -1;
			this.format.SelectedIndex = -1;
		}

		/// <summary>
		/// Skipped while a control event is being handled, unless that event was passed explicitly,
		/// so that a user's category choice is not overwritten by the refresh after their own
		/// command.
		/// </summary>
		private void SelectCategoryForCode()
		{
			if(!this.HandlingEvent || this.PassingEvent)
			{
				int i = -1;
				NumberFormatCategory item = this.SelectedCategory;
				// The current category is kept if it already holds the code. Otherwise the first
				// other category in list order that holds it is chosen, and the search starts at 1
				// so All is never chosen; with no match the index becomes -1.
				if(item != null && item.ContainsCode(this.EditorText))
				{
					i = this.SelectedCategoryIndex;
				}
				else
				{
					for(int j = 1; j < this.categoryItems.Count; j++)
					{
						if(this.categoryItems[j].ContainsCode(this.EditorText))
						{
							i = j;
							break;
						}
					}
				}
				// Setting SelectedIndex raises SelectedValueChanged, which FormatCodeChanged
				// ignores during initialization. That is why the format list is refreshed
				// explicitly next.
				this.category.SelectedIndex = i;
				this.UpdateFormatList();
			}
		}

		private NumberFormatCategory SelectedCategory { get{ return (NumberFormatCategory)this.category.SelectedValue;}}
		private int SelectedCategoryIndex { get{ return this.category.SelectedIndex;}}

		private System.Collections.Generic.List<string> SelectedCategoryFormats
		{
			get
			{
				if(this.SelectedCategory == null)
					return null;
				return this.SelectedCategory.Formats;
			}
		}

		/// <summary>
		/// Works only when the format control is a ListBox. Setting Text afterwards selects the
		/// item equal to the editor's code, if there is one.
		/// </summary>
		private void UpdateFormatList()
		{
			System.Collections.Generic.List<string> items = this.SelectedCategoryFormats;
			System.Windows.Forms.ListBox listBox = this.format as System.Windows.Forms.ListBox;
			if(listBox != null)
			{
				listBox.BeginUpdate();
				listBox.Items.Clear();
				if(items != null)
				{
					listBox.Items.AddRange(items.ToArray());
					listBox.Text = this.EditorText;
				}
				listBox.EndUpdate();
			}
		}

		/// <summary>
		/// The editor text is the one source for the format code: HandleAction, Validated and the
		/// category search all read it.
		/// </summary>
		private string EditorText
		{
			get
			{
				return this.editor.Text;
			}
			set
			{
				this.editor.Text = value;
				this.errorHandling.ClearError();
			}
		}

		/// <summary>
		/// Capacity 10 matches the ten categories added. All must stay first, because the search in
		/// SelectCategoryForCode starts at index 1.
		/// </summary>
		private System.Collections.Generic.List<NumberFormatCategory> GetCategoryItemDetails()
		{
			this.categoryItems = new System.Collections.Generic.List<NumberFormatCategory>(10);
			this.categoryItems.Add(new NumberFormatCategory("All", BuiltInFormat.Kind.All));
			this.categoryItems.Add(new NumberFormatCategory("General", BuiltInFormat.Kind.General));
			this.categoryItems.Add(new NumberFormatCategory("Number", BuiltInFormat.Kind.Number));
			this.categoryItems.Add(new NumberFormatCategory("Currency", BuiltInFormat.Kind.Currency));
			this.categoryItems.Add(new NumberFormatCategory("Date", BuiltInFormat.Kind.Date));
			this.categoryItems.Add(new NumberFormatCategory("Time", BuiltInFormat.Kind.Time));
			this.categoryItems.Add(new NumberFormatCategory("Percentage", BuiltInFormat.Kind.Percentage));
			this.categoryItems.Add(new NumberFormatCategory("Fraction", BuiltInFormat.Kind.Fraction));
			this.categoryItems.Add(new NumberFormatCategory("Scientific", BuiltInFormat.Kind.Scientific));
			this.categoryItems.Add(new NumberFormatCategory("Text", BuiltInFormat.Kind.Text));
			return this.categoryItems;
		}

		/// <summary>
		/// One category entry pairs its display text and kind with the codes gathered for it by
		/// UpdateCategoryItems.
		/// </summary>
		private class NumberFormatCategory : RENNOTIA.Windows.Forms.EnumDetail<BuiltInFormat.Kind>
		{
			private System.Collections.Generic.List<string> formats;

			internal NumberFormatCategory(string text, BuiltInFormat.Kind kind) : base(text, kind)
			{
				this.formats = new System.Collections.Generic.List<string>();
			}

			/// <summary>
			/// All takes every code, and Number takes only codes of exactly that kind. Any other
			/// category takes a code whose kind shares at least one bit with its own.
			/// </summary>
			internal void AddCode(string code, BuiltInFormat.Kind kind)
			{
				bool matches;
				if(Value == BuiltInFormat.Kind.All)
				{
					matches = true;
				}
				else if(Value == BuiltInFormat.Kind.Number)
				{
					matches = kind == Value;
				}
				else
				{
					matches = (kind & Value) != 0;
				}
				if(matches)
				{
					this.Formats.Add(code);
				}
			}

			internal void ClearFormats()
			{
				this.Formats.Clear();
			}

			/// <summary>
			/// An exact, case-sensitive string match, so a code differing only in letter case is
			/// not found.
			/// </summary>
			internal bool ContainsCode(string code)
			{
				return this.Formats.Contains(code);
			}

			internal System.Collections.Generic.List<string> Formats
			{
				get { return this.formats; }
			}
		}
	}
}

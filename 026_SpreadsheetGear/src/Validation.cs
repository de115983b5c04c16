/*
 * Attaches input checking to a TextBox or NumericUpDown. The base class hooks the control's focus,
 * key, Validating and change events. Its DoValidation runs the subclass check, stores the result
 * in Valid, then shows the message next to PrimaryControl through an ErrorProvider or, when there
 * is none, in a message box, and refocuses the control. StringInputValidatorProvider hands the
 * check to a caller delegate and reports accepted text either on every change or on Enter.
 * NumberValidatorProvider lets its delegate rewrite type and range through
 * NumericUpDownValidationEventArgs before parsing and range-testing the value.
 * NumericUpDownValidatorProvider also reports accepted values on Enter or on spin.
 */
using System;
using System.Windows.Forms;

/// <summary>
/// Provides validation services for string controls.
/// </summary>
abstract class ValidatorProviderBase
{

	/// <summary>
	/// Used only to show the message box when no ErrorProvider was supplied.
	/// </summary>
	SampleWorkbookSet _sampleWorkbookSet;

	ErrorProvider ErrorProvider { get { return _errorProvider; } }
	/// <summary>
	/// A null provider switches DoValidation to message-box reporting.
	/// </summary>
	ErrorProvider _errorProvider;

	internal System.Windows.Forms.Control InvalidEditingControl { get { return _editingControl; } }
	/// <summary>
	/// The control whose events are hooked and whose text is checked, exposed as
	/// InvalidEditingControl.
	/// </summary>
	System.Windows.Forms.Control _editingControl;

	/// <summary>
	/// The error icon and message attach to this control, which may differ from the editing
	/// control, for example a surrounding panel.
	/// </summary>
	System.Windows.Forms.Control _primaryControl;

	/// <summary>
	/// Null means the getter falls back to the subclass's DefaultValidationMessage.
	/// </summary>
	string _validationMessage = null;

	/// <summary>
	/// Holds the result of the last DoValidation call and stays false until the first one.
	/// </summary>
	bool _valid = false;
	bool _validateBehaviorShouldCancel = false;
	bool _validateEmpty = false;
	/// <summary>
	/// While true, the Validating handler skips validation entirely.
	/// </summary>
	bool _synchronizingUpDownTextValue = false;

	protected abstract string DefaultValidationMessage { get; }
	/// <summary>
	/// Returns true for a valid entry. It is called only from DoValidation, and only when the
	/// empty-input shortcut does not apply.
	/// </summary>
	protected abstract bool DoTheActualValidation();

	internal ValidatorProviderBase(SampleWorkbookSet sampleWorkbookSet, ErrorProvider errorProvider, Control editingControl, Control primaryControl)
	{
		_sampleWorkbookSet = sampleWorkbookSet;
		_errorProvider = errorProvider;
		_editingControl = editingControl;
		_primaryControl = primaryControl;

		_valid = false;
		_validateBehaviorShouldCancel = false;
		_validateEmpty = false;
		_validationMessage = null;
		_synchronizingUpDownTextValue = false;

		// Handlers are attached before the derived constructor stores its delegates. They run only
		// when the control later raises events, by which time those delegates are set.
		HookupEventHandlers(_editingControl);
	}

	/// <summary>
	/// The WorkbookSet used for error messages.
	/// </summary>
	internal SampleWorkbookSet WorkbookSet { get { return _sampleWorkbookSet; } }

	/// <summary>
	/// The control next to which the error provider shows its errors.
	/// </summary>
	internal System.Windows.Forms.Control PrimaryControl { get { return _primaryControl; } set { _primaryControl = value; } }

	/// <summary>
	/// Read/write.  Get returns the default message if no message was set.
	/// </summary>
	internal string ValidationMessage { get { return _validationMessage == null ? DefaultValidationMessage : _validationMessage; } set { _validationMessage = value; } }

	/// <summary>
	/// When true, a failed check cancels the Validating event, so focus stays on the control.
	/// </summary>
	internal bool ValidateBehaviorShouldCancel { get { return _validateBehaviorShouldCancel; } set { _validateBehaviorShouldCancel = value; } }

	internal bool ErrorProviderIsBeingUsed { get { return this.ErrorProvider != null; } }

	internal bool IsTextBox { get { return InvalidEditingControl is TextBox; } }
	internal bool IsNumericUpDown { get { return InvalidEditingControl is NumericUpDown; } }

	/// <summary>
	/// When true, an empty edit control counts as valid.
	/// </summary>
	internal bool ValidateEmpty { get { return _validateEmpty; } set { _validateEmpty = value; } }
	internal bool SynchronizingUpDownTextValue { get { return _synchronizingUpDownTextValue; } set { _synchronizingUpDownTextValue = value; } }

	/// <summary>
	/// Whitespace-only text counts as empty: "  " trims to a length of 0.
	/// </summary>
	internal bool EditControlIsEmpty { get { return InvalidEditingControl.Text.Trim().Length == 0; } }


	/// <summary>
	/// This property is write-only and does nothing when no ErrorProvider is in use.
	/// </summary>
	internal ErrorIconAlignment ErrorIconAlignment
	{
		set
		{
			if (ErrorProviderIsBeingUsed)
				ErrorProvider.SetIconAlignment(PrimaryControl, value);
		}
	}

	internal bool Valid { get { return _valid; } }

	internal TextBox TextBox { get { return InvalidEditingControl as TextBox; } }
	internal NumericUpDown NumericUpDown { get { return InvalidEditingControl as NumericUpDown; } }

	/// <summary>
	/// The setter skips the assignment when the text is unchanged, so a same-value write never
	/// reaches the control or its TextChanged handler.
	/// </summary>
	internal string Text { get { return InvalidEditingControl.Text; } set { if (!string.Equals(InvalidEditingControl.Text, value)) InvalidEditingControl.Text = value; } }


	#region Implementation


	/// <summary>
	/// Every control gets the four common handlers, and the type tests add TextChanged only for a
	/// TextBox and ValueChanged only for a NumericUpDown. Calling this twice on one control
	/// attaches each handler twice.
	/// </summary>
	internal void HookupEventHandlers(System.Windows.Forms.Control edit)
	{
		edit.KeyDown += new KeyEventHandler(InvalidEditingControl_KeyDown);

		edit.GotFocus += new System.EventHandler(InvalidEditingControl_GotFocus);
		edit.LostFocus += new System.EventHandler(InvalidEditingControl_LostFocus);
		edit.Validating += new System.ComponentModel.CancelEventHandler(InvalidEditingControl_Validating);


		TextBox textBox = edit as TextBox;
		if (textBox != null)
			textBox.TextChanged += new EventHandler(textBox_TextChanged);

		NumericUpDown numericUpDown = edit as NumericUpDown;
		if (numericUpDown != null)
			numericUpDown.ValueChanged += new EventHandler(numericUpDown_ValueChanged);
	}

	/// <summary>
	/// Selects all the text in the edit control.
	/// </summary>
	internal void ActivateForEntry()
	{
		// Any control that is not a TextBox is treated as a NumericUpDown, so the editing control
		// must be one of the two.
		if (IsTextBox)
			TextBox.SelectAll();
		else
			NumericUpDown.Select(0, NumericUpDown.Text.Length);
	}

	/// <summary>
	/// Clears the error provider.
	/// </summary>
	internal void ClearError()
	{
		// Setting an empty string removes the icon from PrimaryControl.
		if (ErrorProviderIsBeingUsed)
			ErrorProvider.SetError(PrimaryControl, "");
	}

	/// <summary>
	/// Displays the error in the error provider if an error provider is being used.
	/// </summary>
	internal void DisplayError()
	{
		if (ErrorProviderIsBeingUsed)
			ErrorProvider.SetError(PrimaryControl, ValidationMessage);
	}

	/// <summary>
	/// Asks the validator provider to validate.
	/// </summary>
	/// <returns>True if the validation was successful.</returns>
	internal bool DoValidation()
	{

		// The empty shortcut bypasses the subclass check, so the delegate is not invoked. For
		// example, "   " with ValidateEmpty true is valid and leaves NumberValidatorProvider's
		// stored value unchanged.
		if (EditControlIsEmpty && ValidateEmpty)
			_valid = true;
		else
			_valid = DoTheActualValidation();

		if (ErrorProviderIsBeingUsed)
		{
			if (Valid)
				ClearError();
			else
				DisplayError();
		}
		else
		{
			// Message box information
			if (!_valid)
			{
				WorkbookSet.ShowMessageBox(ValidationMessage);
				// Focus returns to the control after the box is dismissed, so the user can correct
				// the entry.
				InvalidEditingControl.Focus();
			}
		}
		return _valid;
	}

  internal virtual void InvalidEditingControl_KeyDown(object sender, KeyEventArgs e)
	{
	}

  internal virtual void InvalidEditingControl_GotFocus(object sender, System.EventArgs e)
	{
		// All text is selected on focus, so typing replaces the old entry.
		ActivateForEntry();
	}

  internal virtual void InvalidEditingControl_LostFocus(object sender, System.EventArgs e)
	{
	}

  internal virtual void InvalidEditingControl_Validating(object sender, System.ComponentModel.CancelEventArgs e)
	{
		// Validation runs, and shows its error, even when ValidateBehaviorShouldCancel is false.
		// Only the cancellation depends on that flag.
		if (!SynchronizingUpDownTextValue && !DoValidation() && this.ValidateBehaviorShouldCancel)
			e.Cancel = true;
	}

  internal virtual  void textBox_TextChanged(object sender, System.EventArgs e)
	{
	}

  internal virtual void numericUpDown_ValueChanged(object sender, System.EventArgs e)
	{
	}

	#endregion Implementation

}

/// <summary>
/// Validates text entries through a delegate supplied by the caller.
/// </summary>
class StringInputValidatorProvider : ValidatorProviderBase
{
	#region Constructors

	internal StringInputValidatorProvider(SampleWorkbookSet sampleWorkbookSet, ErrorProvider errorProvider, Control editingControl, Control primaryControl, 
		Chaptered_IsEntryValid entryDelegate, Chaptered_EntryKeyPressed keyPressedHandler, bool catchingDialogEntries) :
		base(sampleWorkbookSet, errorProvider, editingControl, primaryControl)
	{
		// Using += on the unassigned field simply stores the delegate.
		_processEntry += entryDelegate;
		_keyPressedHandler += keyPressedHandler;

		// This flag picks the reporting mode: true reports on Enter, false reports on every text
		// change.
		_catchingDialogEntry = catchingDialogEntries;
	}
	#endregion Constructors

	#region Implementation

	Chaptered_IsEntryValid _processEntry;
	Chaptered_EntryKeyPressed _keyPressedHandler;
	bool _catchingDialogEntry;

	/// <summary>
	/// When true, values are applied with the Enter key.
	/// </summary>
	internal bool CatchingDialogEntry { get { return _catchingDialogEntry; } set { _catchingDialogEntry = value; } }

	protected override string DefaultValidationMessage
	{
		get { return "You have entered an invalid value."; }
	}

	/// <summary>
	/// CancelEventArgs starts with Cancel false, so the delegate must set Cancel to reject the
	/// entry.
	/// </summary>
	protected override bool DoTheActualValidation()
	{
		System.ComponentModel.CancelEventArgs e = new System.ComponentModel.CancelEventArgs();
		_processEntry.Invoke(this.InvalidEditingControl, e);

		return !e.Cancel;
	}

	/// <summary>
	/// In live mode, each keystroke re-validates, so the error shows at once and the handler fires
	/// on every valid intermediate text.
	/// </summary>
	internal override void textBox_TextChanged(object sender, System.EventArgs e)
	{
		base.textBox_TextChanged(sender, e);
		if (!CatchingDialogEntry)
		{
			if (DoValidation())
				_keyPressedHandler.Invoke(sender, System.EventArgs.Empty);
		}
	}

	/// <summary>
	/// In Enter mode, Return is consumed whether or not the entry is valid. The handler fires only
	/// on success, and the text is reselected either way for the next entry.
	/// </summary>
	internal override void InvalidEditingControl_KeyDown(object sender, KeyEventArgs e)
	{
		base.InvalidEditingControl_KeyDown(sender, e);
		if (CatchingDialogEntry)
		{
			if (e.KeyCode == Keys.Return)
			{
				e.Handled = true;
				e.SuppressKeyPress = true;
				if (DoValidation())
				{
					_keyPressedHandler.Invoke(sender, System.EventArgs.Empty);
				}
				ActivateForEntry();
			}
		}
	}

	internal override void InvalidEditingControl_GotFocus(object sender, System.EventArgs e)
	{
		base.InvalidEditingControl_GotFocus(sender, e);
		if (CatchingDialogEntry)
		{
			// The hint shows only while the Enter-to-apply control has focus. LostFocus puts back
			// the command tooltip.
			Utility.SetToolTipForError(this.WorkbookSet, this.InvalidEditingControl, 
				new ToolTipParameters("Use the Enter key to apply the value", ToolTipKind.Normal));
		}
	}

	internal override void InvalidEditingControl_LostFocus(object sender, System.EventArgs e)
	{
		base.InvalidEditingControl_LostFocus(sender, e);
		if (CatchingDialogEntry)
		{
			Utility.SetToolTipForError(this.WorkbookSet, this.InvalidEditingControl, ToolTipParameters.CommandToolTip);
		}
	}

	#endregion Implementation
}

/// <summary>
/// Validates numeric entries against a number type and a range.
/// </summary>
class NumberValidatorProvider : ValidatorProviderBase
{
	#region Constructors

	internal NumberValidatorProvider(SampleWorkbookSet sampleWorkbookSet, ErrorProvider errorProvider, Control editingControl, Control primaryControl, NumericUpDownValidationDelegate entryDelegate, NumberType dataType, double min, double max) :
		base(sampleWorkbookSet, errorProvider, editingControl, primaryControl)
	{
		this._processEntry += entryDelegate;
		_dataType = dataType;
		_minimum = min;
		_maximum = max;
	}

	#endregion Constructors

	#region Properties


	/// <summary>
	/// Open-ended types ignore the stored maximum. PositiveInt caps at int.MaxValue. DoubleRange
	/// and other types use _maximum.
	/// </summary>
	internal double Maximum
	{
		get
		{
			switch (_dataType)
			{
				case NumberType.AnyDouble:
				case NumberType.DoubleAboveMinimum:
				case NumberType.PositiveNonZeroDouble:
				case NumberType.PositiveDouble:
					return double.MaxValue;
				case NumberType.PositiveInt:
					return int.MaxValue;
				default:
					return _maximum;
			}
		}
	}

	/// <summary>
	/// AnyDouble has no lower bound, and the positive types use 0. DoubleAboveMinimum is not listed
	/// here, so it falls to the stored _minimum.
	/// </summary>
	internal double Minimum
	{
		get
		{
			switch (_dataType)
			{
				case NumberType.AnyDouble:
					return double.MinValue;
				case NumberType.PositiveNonZeroDouble:
				case NumberType.PositiveDouble:
				case NumberType.PositiveInt:
					return 0;
				default:
					return _minimum;
			}
		}
	}

	internal double Value { get { return _value; } }

	/// <summary>
	/// The cast truncates toward zero: 2.9 becomes 2 and -2.9 becomes -2.
	/// </summary>
	internal int ValueAsInt { get { return (int)_value; } }

	#endregion Properties

	#region DerivedClass

	protected override string DefaultValidationMessage
	{
		get
		{
			switch (_dataType)
			{
				case NumberType.AnyDouble:
					return "The value is not a valid number.";
				case NumberType.DoubleAboveMinimum:
					return "The value must be greater than " + Minimum.ToString() + ".";
				case NumberType.PositiveNonZeroDouble:
					return "The value must be greater than zero.";
				case NumberType.PositiveDouble:
				case NumberType.PositiveInt:
					return "The value must be greater than or equal to zero.";
				default:
					return "The value must be between " + Minimum.ToString() + " and " + Maximum.ToString() + ".";
			}
		}
	}

	/// <summary>
	/// The delegate may change the type and range on every call. They are written back, so later
	/// Minimum, Maximum and message text reflect them.
	/// </summary>
	protected override bool DoTheActualValidation()
	{
		try
		{
			// The raw stored bounds are passed, not the type-adjusted Minimum and Maximum.
			NumericUpDownValidationEventArgs args = new NumericUpDownValidationEventArgs(_dataType, _minimum, _maximum);
			this._processEntry.Invoke(this.InvalidEditingControl, args);
			_dataType = args.DataType;
			_minimum = args.Minimum;
			_maximum = args.Maximum;

			// Text is parsed with the current culture. Integer types use int.Parse, so "3.5" or
			// "3000000000" throws and falls into the catch as invalid.
			if (TextBox != null)
			{
				string stg = TextBox.Text.Trim();
				switch (_dataType)
				{
					case NumberType.AnyDouble:
					case NumberType.DoubleRange:
					case NumberType.DoubleAboveMinimum:
					case NumberType.PositiveNonZeroDouble:
					case NumberType.PositiveDouble:
						_value = double.Parse(stg);
						break;
					default:
						_value = int.Parse(stg);
						break;
				}
			}
			else
				_value = (double)this.NumericUpDown.Value;

			// For example, DoubleRange with bounds 0 and 10 accepts "10" and rejects "10.5".
			switch (_dataType)
			{
				case NumberType.AnyDouble:
					return true;
				case NumberType.PositiveNonZeroDouble:
					return _value > 0;
				case NumberType.PositiveDouble:
				case NumberType.PositiveInt:
					return _value >= 0;
				default:
					return _value >= Minimum && _value <= Maximum;
			}

		}
		catch
		{
			// Any exception counts as invalid, including empty text, bad format, overflow or a
			// missing delegate. _value keeps its last parsed value.
			return false;
		}
	}

	#endregion DerivedClass

	#region Fields

	/// <summary>
	/// This field is replaced on the first += in the constructor.
	/// </summary>
	NumericUpDownValidationDelegate _processEntry;
	double _minimum;
	double _maximum;
	double _value;
	NumberType _dataType;
	#endregion Fields
}

/// <summary>
/// Numeric validator that reports accepted values from the Enter key or the spin buttons.
/// </summary>
class NumericUpDownValidatorProvider : NumberValidatorProvider
{
	#region Constructors

	internal NumericUpDownValidatorProvider(SampleWorkbookSet sampleWorkbookSet, ErrorProvider errorProvider, Control editingControl, Control primaryControl, NumericUpDownValidationDelegate entryDelegate, Chaptered_EntryKeyPressed keyPressedHandler, NumberType dataType, double min, double max) :
		base(sampleWorkbookSet, errorProvider, editingControl, primaryControl, entryDelegate, dataType, min, max)
	{
		this._keyPressedHandler += keyPressedHandler;
	}

	#endregion Constructors

	#region DerivedClass

	/// <summary>
	/// Return is consumed for both control types, but only a TextBox validates here. A
	/// NumericUpDown reports through ValueChanged instead.
	/// </summary>
	internal override void InvalidEditingControl_KeyDown(object sender, KeyEventArgs e)
	{
		base.InvalidEditingControl_KeyDown(sender, e);
		if (e.KeyCode == Keys.Return)
		{
			e.Handled = true;
			e.SuppressKeyPress = true;
			if (this.IsTextBox && DoValidation())
			{
				_keyPressedHandler.Invoke(sender, EventArgs.Empty);
			}
			ActivateForEntry();
		}
	}

	/// <summary>
	/// Each spin or committed value re-validates, and the handler is notified only when the value
	/// passes.
	/// </summary>
	internal override void numericUpDown_ValueChanged(object sender, EventArgs e)
	{
		if (DoValidation())
		{
			_keyPressedHandler.Invoke(sender, EventArgs.Empty);
		}
		ActivateForEntry();
	}

	internal override void InvalidEditingControl_GotFocus(object sender, System.EventArgs e)
	{
		base.InvalidEditingControl_GotFocus(sender, e);
		// The hint text depends on whether the control is a TextBox or a spin control.
		string tipString = IsTextBox ? "Use the Enter key to apply the value" : "Use the spin buttons or Enter key to apply the value";
		Utility.SetToolTipForError(this.WorkbookSet, this.InvalidEditingControl, new ToolTipParameters(tipString, ToolTipKind.Normal));
	}

	internal override void InvalidEditingControl_LostFocus(object sender, System.EventArgs e)
	{
		base.InvalidEditingControl_LostFocus(sender, e);
		Utility.SetToolTipForError(this.WorkbookSet, this.InvalidEditingControl, ToolTipParameters.CommandToolTip);
	}


	#endregion DerivedClass

	#region Fields

	Chaptered_EntryKeyPressed _keyPressedHandler;
	#endregion Fields
}

  /// <summary>
  /// A mutable carrier whose three properties the validation delegate may rewrite.
  /// NumberValidatorProvider reads them back after the call.
  /// </summary>
  class NumericUpDownValidationEventArgs : System.EventArgs
  {
    internal NumericUpDownValidationEventArgs(NumberType dataType, double minimum, double maximum)
    {
      this._dataType = dataType;
      this._maximum = maximum;
      this._minimum = minimum;
    }

    internal NumberType DataType { get { return _dataType; } set { _dataType = value; } }
    internal double Maximum { get { return _maximum; } set { _maximum = value; } }
    internal double Minimum { get { return _minimum; } set { _minimum = value; } }

    double _maximum;
    double _minimum;
    NumberType _dataType;
  }

/*
 * A Windows Forms panel for the fill page of a cell formatting dialog: it shows a cell range's
 * interior as a choice of no fill, pattern or gradient, and sends each edit back as an interior
 * command. SetState stores the range, passes it to the pattern binder and calls Reload. LoadState
 * reads the interior into the radio buttons and gradient controls and caches the gradient's stops
 * in _gradientStops. Control events pass the changed control to ApplyChange as the sender, and
 * ApplyState uses that sender to decide which gradient action and properties to send.
 * _selectedStopIndex carries the stop selection from one apply to the next load.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Command = SpreadsheetGear.Commands.Command;
using IInterior = SpreadsheetGear.IInterior;
using Pattern = SpreadsheetGear.Pattern;
using PresetGradientType = SpreadsheetGear.Shapes.PresetGradientType;

/// <summary>
/// PanelInterior is a custom Panel that displays the UI which is shown when
/// the Interior (Fill) property page is selected in the FormatCellsDialog.
/// </summary>
class PanelInterior : CheckablePanel
{
	/// <summary>
	/// Binds the solid color, pattern color and pattern pickers to the range; it gets each new
	/// range in SetState, apart from _range.
	/// </summary>
	PatternBinder _patternBinder;
	/// <summary>
	/// Wraps the angle spinner, limited to 0..360 degrees.
	/// </summary>
	NumericMonitor _gradientAngle;
	/// <summary>
	/// Wraps the stop position spinner, which shows percent 0..100; GradientStopPosition turns it
	/// into the 0..1 fraction the stops use.
	/// </summary>
	NumericMonitor _gradientStopPosition;
	/// <summary>
	/// Stops of the loaded gradient, refilled by GetStops in LoadState and cleared when no gradient
	/// is defined; ApplyState sends this list for full and type changes, so it holds what was last
	/// loaded.
	/// </summary>
	List<GradientStop> _gradientStops;
	/// <summary>
	/// Stop to select on the next load, or -1 to keep the combo box's own selection; add, delete
	/// and successful stop edits set it, and each gradient load resets it to -1.
	/// </summary>
	int _selectedStopIndex;

	/// <summary>
	/// Chains to the internal constructor with a null context.
	/// </summary>
	public PanelInterior() : this(null)
	{
	}

	internal PanelInterior(DialogContext context) : base(context)
	{
		// InitializeComponent runs first because the binder and monitors below read controls it
		// creates.
		InitializeComponent();
		LocalizeControls();
		_patternBinder = new PatternBinder(GetContext(), this, colorPickerColor.GetPicker(), colorPickerPatternColor.GetPicker(), patternPicker.GetPicker(), false);
		// The type combo box is filled from a list of cells; SelectedGradientType parses its Text
		// back into a GradientType.
		DialogHelper.SetDataSource(comboBoxGradientType, DialogHelper.GetList(DialogHelper.GradientTypeListCells));
		// Stop colors offer neither the automatic nor the none choice.
		colorPickerGradientStop.SetShowAutomatic(false);
		colorPickerGradientStop.SetShowNone(false);

		_gradientAngle = CreateNumericMonitor(numericUpDownGradientAngle, NumericMonitorKind.Number, 0d, 360d);
		_gradientStopPosition = CreateNumericMonitor(numericUpDownGradientStopPosition, NumericMonitorKind.Number, 0d, 100d);

		// -1 means no pending stop selection.
		_selectedStopIndex = -1;
		_gradientStops = new List<GradientStop>();
	}

	internal override void UpdateEnabled()
	{
		// The panel is enabled exactly when the range reports IsEnabled.
		Enabled = _range.IsEnabled();
	}

	internal void SetState(CellsRange range)
	{
		// The range is stored before Reload because LoadState and ApplyState read _range.
		_range = range;
		_patternBinder.SetState(range);
		Reload();
	}

	internal override void LoadState()
	{
		// Stays Indeterminate for an invalid range, which leaves all three radio buttons unchecked
		// and disabled.
		FillType fillType = FillType.Indeterminate;

		if (_range.IsValid())
		{
			IInterior interior = _range.GetInterior();
			Pattern pattern = interior.Pattern;
			bool isPatternDefined = interior.PatternDefined;
			// Pattern.None counts as no fill only when PatternDefined is true; otherwise the
			// pattern radio button is chosen.
			if (pattern == Pattern.None)
			{
				if (isPatternDefined)
					fillType = FillType.None;
				else
					fillType = FillType.Pattern;
			}
			else if (pattern == Pattern.LinearGradient || pattern == Pattern.RectangularGradient)
			{
				fillType = FillType.Gradient;
				// Stops, direction, angle and stop colors come from the GradientFill of the
				// InteriorBase behind the interface.
				GradientFill gradientFill = (interior as InteriorBase).GetGradientFill();
				bool isLinear = pattern == Pattern.LinearGradient;
				bool gradientDefined = interior.GradientDefined;
				PresetGradientType preset;
				bool presetEnabled;
				GradientType gradientType;
				bool gradientTypeEnabled;
				GradientDirection gradientDirection;
				GradientDirectionMode directionMode;
				bool directionEnabled;
				double angle;
				bool angleEnabled;
				int stopIndex;
				bool stopsEnabled;
				bool addStopEnabled;
				bool deleteStopEnabled;
				double stopPosition;
				bool stopPositionEnabled;
				ColorValue stopColor;
				bool stopColorEnabled;

				// With a defined gradient every control gets its value; otherwise only preset and
				// type stay enabled and the rest are cleared.
				if (gradientDefined)
				{
					gradientFill.GetStops(_gradientStops);
					int stopCount = _gradientStops.Count;
					List<string> stopNames = new List<string>(stopCount);
					// One name per stop: "Stop 1" to "Stop n".
					for (int i = 0; i < stopCount; i++)
						stopNames.Add("Stop " + (i + 1));
					DialogHelper.SetItems(comboBoxGradientStops, stopNames);
					// The preset is found by matching the current stops.
					preset = GradientPresetHelper.GetPreset(_gradientStops);
					presetEnabled = true;
					gradientType = isLinear ? GradientType.Linear : GradientType.Path;
					gradientTypeEnabled = true;
					gradientDirection = gradientFill.GetDirection();
					// Linear gradients are edited by angle and path gradients by direction; the
					// angle spinner is enabled only for linear ones, and path gradients show 0.
					directionMode = isLinear ? GradientDirectionMode.Angle : GradientDirectionMode.Direction;
					directionEnabled = true;
					angle = isLinear ? gradientFill.GetAngle() : 0.0;
					angleEnabled = isLinear;
					// A pending selection wins over the combo box, then the index is clamped: with
					// 3 stops, -1 becomes 0 and 5 becomes 2.
					stopIndex = _selectedStopIndex != -1 ? _selectedStopIndex : GradientStopIndex;
					stopsEnabled = true;
					if (stopIndex < 0)
						stopIndex = 0;
					else if (stopIndex >= stopCount)
						stopIndex = stopCount - 1;
					// Add is allowed below 10 stops and delete above 2, so these buttons keep the
					// count between 2 and 10.
					addStopEnabled = stopCount < 10;
					deleteStopEnabled = stopCount > 2;
					stopColor = gradientFill.GetStopColor(stopIndex);
					// Position is a 0..1 fraction, shown times 100: 0.25 appears as 25.
					stopPosition = gradientFill.GetStopPosition(stopIndex);
					stopPositionEnabled = true;
					stopColorEnabled = true;
				}
				else
				{
					preset = default(PresetGradientType);
					presetEnabled = true;
					gradientType = GradientType.Linear;
					gradientTypeEnabled = true;
					gradientDirection = GradientDirection.FromCenter;
					directionMode = GradientDirectionMode.Angle;
					directionEnabled = false;
					angle = 0.0;
					angleEnabled = false;
					stopIndex = 0;
					stopsEnabled = false;
					addStopEnabled = false;
					deleteStopEnabled = false;
					stopPosition = 0.0;
					stopPositionEnabled = false;
					stopColor = null;
					stopColorEnabled = false;
					_gradientStops.Clear();
				}
				// Each control below is enabled first, then either given its value or cleared when
				// no gradient is defined.
				gradientPresetPicker.SetPropertySheet(PropertySheet);
				labelGradientPreset.Enabled = gradientPresetPicker.Enabled = presetEnabled;
				if (gradientDefined)
					gradientPresetPicker.SetPreset(preset);
				else
					gradientPresetPicker.ClearSelection();
				labelGradientType.Enabled = comboBoxGradientType.Enabled = gradientTypeEnabled;
				if (gradientDefined)
					comboBoxGradientType.Text = DialogHelper.GetGradientTypeText(gradientType);
				else
					comboBoxGradientType.SelectedIndex = -1;
				// The direction picker gets mode, type and the current stops before its value is
				// set.
				gradientDirectionPicker.SetState(PropertySheet, directionMode, gradientType, _gradientStops);
				labelGradientDirection.Enabled = gradientDirectionPicker.Enabled = directionEnabled;
				if (gradientDefined)
				{
					switch (directionMode)
					{
						case GradientDirectionMode.Angle:
							gradientDirectionPicker.SetAngle(angle);
							break;
						case GradientDirectionMode.Direction:
							gradientDirectionPicker.SetDirection(gradientDirection);
							break;
					}
				}
				else
					gradientDirectionPicker.ClearSelection();
				labelGradientAngle.Enabled = numericUpDownGradientAngle.Enabled = angleEnabled;
				if (gradientDefined)
					_gradientAngle.SetText(angle.ToString());
				else
					_gradientAngle.SetText("");
				comboBoxGradientStops.Enabled = stopsEnabled;
				// Setting SelectedIndex raises SelectedIndexChanged; that handler reloads only
				// when IsLoading is false.
				if (gradientDefined)
					comboBoxGradientStops.SelectedIndex = stopIndex;
				else
					comboBoxGradientStops.SelectedIndex = -1;
				buttonGradientStopAdd.Enabled = addStopEnabled;
				buttonGradientStopDelete.Enabled = deleteStopEnabled;
				labelGradientStopPosition.Enabled = numericUpDownGradientStopPosition.Enabled = stopPositionEnabled;
				if (gradientDefined)
					_gradientStopPosition.SetText((stopPosition * 100.0).ToString());
				else
					_gradientStopPosition.SetText("");
				labelGradientStopColor.Enabled = colorPickerGradientStop.Enabled = stopColorEnabled;
				colorPickerGradientStop.SetPropertySheet(PropertySheet, false);
				if (gradientDefined)
					colorPickerGradientStop.SetColor(stopColor);
				else
					colorPickerGradientStop.ClearSelection();
				((IValueMonitor)_gradientAngle).ResetModified();
				((IValueMonitor)_gradientStopPosition).ResetModified();
				// The pending selection has been used, so it is cleared.
				_selectedStopIndex = -1;
			}
			else
			{
				fillType = FillType.Pattern;
			}
		}
		// The fill type radio buttons are enabled only when the type is known; the visible options
		// area then follows the checked one.
		bool en = fillType != FillType.Indeterminate;
		DialogHelper.SetRadioButton(radioButtonFillNone, fillType == FillType.None, en);
		DialogHelper.SetRadioButton(radioButtonFillPattern, fillType == FillType.Pattern, en);
		DialogHelper.SetRadioButton(radioButtonFillGradient, fillType == FillType.Gradient, en);
		UpdatePanelVisibility();
	}

	internal override void ApplyState(object sender)
	{
		// Nothing is sent for an invalid range.
		if (_range.IsValid())
		{
			Command command;
			InteriorCommand interiorCommand;
			// interiorCommand is filled in by the switch; command is what ExecuteCommand runs.
			_range.CreateCommands(out command, out interiorCommand);
			switch (SelectedFillType)
			{
				case FillType.None:
					interiorCommand.SetNoFill();
					break;
				case FillType.Pattern:
					interiorCommand.SetPatternFill();
					break;
				case FillType.Gradient:
					if (sender == radioButtonFillGradient)
					{
						// Cached stops mean an existing gradient was loaded, so it is resent whole
						// with the current type, direction and angle; with no stops a default
						// gradient is requested.
						if (_gradientStops.Count > 0)
							interiorCommand.SetGradient(GradientAction.Full, GradientProperties.None, SelectedGradientType, SelectedGradientDirection, GradientAngle, _gradientStops);
						else
							interiorCommand.SetGradient(GradientAction.Default);
					}
					else if (sender == gradientPresetPicker)
						interiorCommand.SetGradient(GradientAction.Preset, SelectedGradientPreset);
					else if (sender == comboBoxGradientType || sender == gradientDirectionPicker || sender == numericUpDownGradientAngle)
					{
						// Modify changes only the flagged properties; the other arguments are
						// placeholders.
						GradientAction action = GradientAction.Modify;
						GradientProperties properties = GradientProperties.None;
						GradientType gradientType = GradientType.Linear;
						GradientDirection direction = GradientDirection.FromCenter;
						double angle = 0;
						List<GradientStop> stops = null;
						if (sender == comboBoxGradientType)
						{
							// Changing the type resends the cached stops and resets the shape:
							// linear gets a 90 degree angle, path gets FromCenter.
							properties |= GradientProperties.Type | GradientProperties.Stops;
							stops = _gradientStops;
							GradientType selectedType = gradientType = SelectedGradientType;
							switch (selectedType)
							{
								case GradientType.Linear:
									angle = 90.0;
									properties |= GradientProperties.Angle;
									break;
								case GradientType.Path:
									direction = GradientDirection.FromCenter;
									properties |= GradientProperties.Direction;
									break;
							}
						}
						else if (sender == gradientDirectionPicker)
						{
							// In angle mode the picker's angle is sent, otherwise its direction.
							switch (gradientDirectionPicker.GetMode())
							{
								case GradientDirectionMode.Angle:
									angle = PickerAngle;
									properties |= GradientProperties.Angle;
									break;
								case GradientDirectionMode.Direction:
									direction = SelectedGradientDirection;
									properties |= GradientProperties.Direction;
									break;
							}
						}
						else
						{
							angle = GradientAngle;
							properties |= GradientProperties.Angle;
						}
						interiorCommand.SetGradient(action, properties, gradientType, direction, angle, stops);
					}
					else if (sender == buttonGradientStopAdd || sender == buttonGradientStopDelete || sender == numericUpDownGradientStopPosition || sender == colorPickerGradientStop)
					{
						GradientAction action;
						GradientProperties properties = GradientProperties.None;
						// Index, position and color are read from the controls on every stop edit;
						// add and delete flag no properties.
						int stopIndex = GradientStopIndex;
						double position = GradientStopPosition;
						ColorChoice color = GradientStopColor;
						if (sender == buttonGradientStopAdd)
						{
							action = GradientAction.AddStop;
							// The new stop's index is one past the selection and becomes the
							// pending selection: with Stop 2 (index 1) selected, 2 is sent and
							// "Stop 3" is selected next.
							_selectedStopIndex = stopIndex = stopIndex + 1;
						}
						else if (sender == buttonGradientStopDelete)
						{
							action = GradientAction.DeleteStop;
							// Delete sends the current index but selects the one before it;
							// deleting index 0 gives -1, which LoadState treats as no pending
							// selection.
							_selectedStopIndex = stopIndex - 1;
						}
						else if (sender == numericUpDownGradientStopPosition)
						{
							action = GradientAction.ModifyStop;
							properties |= GradientProperties.StopPosition;
						}
						else
						{
							action = GradientAction.ModifyStop;
							properties |= GradientProperties.StopColor;
						}
						interiorCommand.SetGradient(action, properties, stopIndex, position, color);
					}
					break;
			}
			// After a successful stop edit, the command's stop index is kept for the next load; a
			// failed command reloads the controls from the range.
			if (ExecuteCommand(command))
			{
				if (interiorCommand.GetAction() == GradientAction.ModifyStop)
					_selectedStopIndex = interiorCommand.GetStopIndex();
			}
			else
				Reload();
		}
	}

	internal override string Description
	{
		get { return "Select interior options"; }
	}

	private FillType SelectedFillType
	{
		// The first checked button wins; Indeterminate when none is checked.
		get
		{
			if (radioButtonFillNone.Checked)
				return FillType.None;
			if (radioButtonFillPattern.Checked)
				return FillType.Pattern;
			if (radioButtonFillGradient.Checked)
				return FillType.Gradient;
			return FillType.Indeterminate;
		}
	}

	private double GradientAngle
	{
		get { return _gradientAngle.GetValue(); }
	}

	private double PickerAngle
	{
		get
		{
			// 0 when the picker is in direction mode.
			if (gradientDirectionPicker.GetMode() == GradientDirectionMode.Angle)
				return gradientDirectionPicker.GetAngle();
			return 0.0;
		}
	}

	private GradientDirection SelectedGradientDirection
	{
		get
		{
			// FromCenter when the picker is in angle mode.
			if (gradientDirectionPicker.GetMode() == GradientDirectionMode.Direction)
				return gradientDirectionPicker.GetDirection();
			return GradientDirection.FromCenter;
		}
	}

	private GradientType SelectedGradientType
	{
		get { return DialogHelper.ParseGradientType(comboBoxGradientType.Text); }
	}

	private PresetGradientType SelectedGradientPreset
	{
		get { return gradientPresetPicker.GetPreset(); }
	}

	private ColorChoice GradientStopColor
	{
		get { return colorPickerGradientStop.GetColor(); }
	}

	private int GradientStopIndex
	{
		get { return comboBoxGradientStops.SelectedIndex; }
	}

	private double GradientStopPosition
	{
		get
		{
			// Percent to fraction, clamped to 0..1: 150 gives 1.0 and -10 gives 0.0.
			double position = _gradientStopPosition.GetValue() / 100.0;
			if (position < 0.0)
				position = 0.0;
			else if (position > 1.0)
				position = 1.0;
			return position;
		}
	}

	private IDialogPropertySheet PropertySheet
	{
		// Null when the host's sheet is not an IDialogPropertySheet.
		get { return GetHost().GetSheet() as IDialogPropertySheet; }
	}

	private void UpdatePanelVisibility()
	{
		// Layout is suspended so visibility and column widths change together; for no fill or
		// Indeterminate both areas hide and the widths stay as they were.
		tableLayoutPanelMain.SuspendLayout();
		bool patternVisible = false;
		bool gradientVisible = false;

		switch (SelectedFillType)
		{
			case FillType.Pattern:
				patternVisible = true;
				break;
			case FillType.Gradient:
				gradientVisible = true;
				break;
		}

		// Visible is assigned only when it changes.
		if (tableLayoutPanelPattern.Visible != patternVisible)
			tableLayoutPanelPattern.Visible = patternVisible;
		if (tableLayoutPanelGradient.Visible != gradientVisible)
			tableLayoutPanelGradient.Visible = gradientVisible;
		if (patternVisible)
		{
			// Column 1 holds the pattern area and column 2 the gradient area; the shown one takes
			// width 100 and the other 0.
			tableLayoutPanelMain.ColumnStyles[2].Width = 0;
			tableLayoutPanelMain.ColumnStyles[1].Width = 100;
		}
		else if (gradientVisible)
		{
			tableLayoutPanelMain.ColumnStyles[1].Width = 0;
			tableLayoutPanelMain.ColumnStyles[2].Width = 100;
		}
		tableLayoutPanelMain.ResumeLayout();
	}

	private void buttonGradientStop_Click(object sender, EventArgs e)
	{
		ApplyChange(sender);
	}

	private void radioButtonFill_CheckedChanged(object sender, EventArgs e)
	{
		// CheckedChanged fires for both the button losing and the one gaining the check; only the
		// checked one applies a change, so a switch sends one command.
		if (((DialogRadioButton)sender).Checked)
			ApplyChange(sender);
	}

	private void picker_ValueChanged(object sender, EventArgs e)
	{
		ApplyChange(sender);
	}

	private void comboBox_SelectedIndexChanged(object sender, EventArgs e)
	{
		// Picking a stop changes no cells; it only reloads to show that stop's position and color,
		// and is skipped while loading.
		if (sender == comboBoxGradientStops)
		{
			if (!IsLoading())
				Reload();
		}
		else
			ApplyChange(sender);
	}

	/// <summary>
	/// Empty: this panel translates no control text here.
	/// </summary>
	protected override void LocalizeControls()
	{
	}

	protected override void Dispose(bool disposing)
	{
		// Designer components are disposed before the base class cleans up.
		if (disposing && (components != null))
			components.Dispose();

		base.Dispose(disposing);
	}

	#region Component Designer generated code

	/// <summary>
	/// Required method for Designer support - do not modify
	/// the contents of this method with the code editor.
	/// </summary>
	void InitializeComponent()
	{
		this.tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
		this.tableLayoutPanelFillType = new System.Windows.Forms.TableLayoutPanel();
		this.radioButtonFillNone = new DialogRadioButton();
		this.radioButtonFillPattern = new DialogRadioButton();
		this.radioButtonFillGradient = new DialogRadioButton();
		this.tableLayoutPanelGradient = new System.Windows.Forms.TableLayoutPanel();
		this.tableLayoutPanelGradientOptions = new System.Windows.Forms.TableLayoutPanel();
		this.labelGradientType = new System.Windows.Forms.Label();
		this.comboBoxGradientType = new System.Windows.Forms.ComboBox();
		this.labelGradientDirection = new System.Windows.Forms.Label();
		this.labelGradientAngle = new System.Windows.Forms.Label();
		this.numericUpDownGradientAngle = new System.Windows.Forms.NumericUpDown();
		this.labelGradientPreset = new System.Windows.Forms.Label();
		this.gradientPresetPicker = new GradientPresetPicker();
		this.gradientDirectionPicker = new GradientDirectionPicker();
		this.tableLayoutPanelGradientStops = new System.Windows.Forms.TableLayoutPanel();
		this.labelGradientStopColor = new System.Windows.Forms.Label();
		this.colorPickerGradientStop = new ColorPickerDropDown();
		this.labelGradientStopPosition = new System.Windows.Forms.Label();
		this.numericUpDownGradientStopPosition = new System.Windows.Forms.NumericUpDown();
		this.lineLabelGradientStops = new LabelSeparatorControl();
		this.tableLayoutPanelGradientStopButtons = new System.Windows.Forms.TableLayoutPanel();
		this.comboBoxGradientStops = new System.Windows.Forms.ComboBox();
		this.buttonGradientStopAdd = new System.Windows.Forms.Button();
		this.buttonGradientStopDelete = new System.Windows.Forms.Button();
		this.lineLabelGradientOptions = new LabelSeparatorControl();
		this.tableLayoutPanelPattern = new System.Windows.Forms.TableLayoutPanel();
		this.patternPicker = new PatternPickerDropDown();
		this.colorPickerPatternColor = new ColorPickerDropDown();
		this.labelColor = new System.Windows.Forms.Label();
		this.lineLabelPatternOptions = new LabelSeparatorControl();
		this.colorPickerColor = new ColorPickerDropDown();
		this.labelPatternColor = new System.Windows.Forms.Label();
		this.labelPattern = new System.Windows.Forms.Label();
		this.tableLayoutPanelMain.SuspendLayout();
		this.tableLayoutPanelFillType.SuspendLayout();
		this.tableLayoutPanelGradient.SuspendLayout();
		this.tableLayoutPanelGradientOptions.SuspendLayout();
		((System.ComponentModel.ISupportInitialize)(this.numericUpDownGradientAngle)).BeginInit();
		this.tableLayoutPanelGradientStops.SuspendLayout();
		((System.ComponentModel.ISupportInitialize)(this.numericUpDownGradientStopPosition)).BeginInit();
		this.tableLayoutPanelGradientStopButtons.SuspendLayout();
		this.tableLayoutPanelPattern.SuspendLayout();
		this.SuspendLayout();
		// 
		// tableLayoutPanelMain
		// 
		this.tableLayoutPanelMain.ColumnCount = 3;
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
		this.tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelFillType, 0, 0);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelGradient, 2, 0);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelPattern, 1, 0);
		this.tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Fill;
		this.tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
		this.tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0);
		this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		this.tableLayoutPanelMain.Padding = new System.Windows.Forms.Padding(8, 5, 8, 8);
		this.tableLayoutPanelMain.RowCount = 1;
		this.tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelMain.Size = new System.Drawing.Size(680, 480);
		this.tableLayoutPanelMain.TabIndex = 0;
		// 
		// tableLayoutPanelFillType
		// 
		this.tableLayoutPanelFillType.AutoSize = true;
		this.tableLayoutPanelFillType.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelFillType.ColumnCount = 1;
		this.tableLayoutPanelFillType.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelFillType.Controls.Add(this.radioButtonFillNone, 0, 0);
		this.tableLayoutPanelFillType.Controls.Add(this.radioButtonFillPattern, 0, 1);
		this.tableLayoutPanelFillType.Controls.Add(this.radioButtonFillGradient, 0, 2);
		this.tableLayoutPanelFillType.Location = new System.Drawing.Point(11, 8);
		this.tableLayoutPanelFillType.Name = "tableLayoutPanelFillType";
		this.tableLayoutPanelFillType.RowCount = 3;
		this.tableLayoutPanelFillType.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelFillType.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelFillType.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelFillType.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
		this.tableLayoutPanelFillType.Size = new System.Drawing.Size(71, 69);
		this.tableLayoutPanelFillType.TabIndex = 0;
		// 
		// radioButtonFillNone
		// 
		this.radioButtonFillNone.AutoSize = true;
		this.radioButtonFillNone.Location = new System.Drawing.Point(3, 3);
		this.radioButtonFillNone.Name = "radioButtonFillNone";
		this.radioButtonFillNone.Size = new System.Drawing.Size(51, 17);
		this.radioButtonFillNone.TabIndex = 0;
		this.radioButtonFillNone.TabStop = true;
		this.radioButtonFillNone.Text = "&None";
		this.radioButtonFillNone.UseVisualStyleBackColor = true;
		this.radioButtonFillNone.CheckedChanged += new System.EventHandler(this.radioButtonFill_CheckedChanged);
		// 
		// radioButtonFillPattern
		// 
		this.radioButtonFillPattern.AutoSize = true;
		this.radioButtonFillPattern.Location = new System.Drawing.Point(3, 26);
		this.radioButtonFillPattern.Name = "radioButtonFillPattern";
		this.radioButtonFillPattern.Size = new System.Drawing.Size(59, 17);
		this.radioButtonFillPattern.TabIndex = 1;
		this.radioButtonFillPattern.TabStop = true;
		this.radioButtonFillPattern.Text = "&Pattern";
		this.radioButtonFillPattern.UseVisualStyleBackColor = true;
		this.radioButtonFillPattern.CheckedChanged += new System.EventHandler(this.radioButtonFill_CheckedChanged);
		// 
		// radioButtonFillGradient
		// 
		this.radioButtonFillGradient.AutoSize = true;
		this.radioButtonFillGradient.Location = new System.Drawing.Point(3, 49);
		this.radioButtonFillGradient.Name = "radioButtonFillGradient";
		this.radioButtonFillGradient.Size = new System.Drawing.Size(65, 17);
		this.radioButtonFillGradient.TabIndex = 2;
		this.radioButtonFillGradient.TabStop = true;
		this.radioButtonFillGradient.Text = "&Gradient";
		this.radioButtonFillGradient.UseVisualStyleBackColor = true;
		this.radioButtonFillGradient.CheckedChanged += new System.EventHandler(this.radioButtonFill_CheckedChanged);
		// 
		// tableLayoutPanelGradient
		// 
		this.tableLayoutPanelGradient.ColumnCount = 2;
		this.tableLayoutPanelGradient.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelGradient.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
		this.tableLayoutPanelGradient.Controls.Add(this.tableLayoutPanelGradientOptions, 0, 1);
		this.tableLayoutPanelGradient.Controls.Add(this.tableLayoutPanelGradientStops, 0, 7);
		this.tableLayoutPanelGradient.Controls.Add(this.lineLabelGradientStops, 0, 3);
		this.tableLayoutPanelGradient.Controls.Add(this.tableLayoutPanelGradientStopButtons, 0, 5);
		this.tableLayoutPanelGradient.Controls.Add(this.lineLabelGradientOptions, 0, 0);
		this.tableLayoutPanelGradient.Dock = System.Windows.Forms.DockStyle.Fill;
		this.tableLayoutPanelGradient.Location = new System.Drawing.Point(381, 8);
		this.tableLayoutPanelGradient.Name = "tableLayoutPanelGradient";
		this.tableLayoutPanelGradient.RowCount = 8;
		this.tableLayoutPanelGradient.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelGradient.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelGradient.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
		this.tableLayoutPanelGradient.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelGradient.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
		this.tableLayoutPanelGradient.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelGradient.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
		this.tableLayoutPanelGradient.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelGradient.Size = new System.Drawing.Size(288, 461);
		this.tableLayoutPanelGradient.TabIndex = 2;
		// 
		// tableLayoutPanelGradientOptions
		// 
		this.tableLayoutPanelGradientOptions.AutoSize = true;
		this.tableLayoutPanelGradientOptions.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelGradientOptions.ColumnCount = 2;
		this.tableLayoutPanelGradientOptions.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelGradientOptions.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelGradientOptions.Controls.Add(this.labelGradientType, 0, 1);
		this.tableLayoutPanelGradientOptions.Controls.Add(this.comboBoxGradientType, 1, 1);
		this.tableLayoutPanelGradientOptions.Controls.Add(this.labelGradientDirection, 0, 2);
		this.tableLayoutPanelGradientOptions.Controls.Add(this.labelGradientAngle, 0, 3);
		this.tableLayoutPanelGradientOptions.Controls.Add(this.numericUpDownGradientAngle, 1, 3);
		this.tableLayoutPanelGradientOptions.Controls.Add(this.labelGradientPreset, 0, 0);
		this.tableLayoutPanelGradientOptions.Controls.Add(this.gradientPresetPicker, 1, 0);
		this.tableLayoutPanelGradientOptions.Controls.Add(this.gradientDirectionPicker, 1, 2);
		this.tableLayoutPanelGradientOptions.Location = new System.Drawing.Point(3, 24);
		this.tableLayoutPanelGradientOptions.Name = "tableLayoutPanelGradientOptions";
		this.tableLayoutPanelGradientOptions.RowCount = 4;
		this.tableLayoutPanelGradientOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelGradientOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelGradientOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelGradientOptions.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelGradientOptions.Size = new System.Drawing.Size(184, 107);
		this.tableLayoutPanelGradientOptions.TabIndex = 1;
		// 
		// labelGradientType
		// 
		this.labelGradientType.Anchor = System.Windows.Forms.AnchorStyles.Left;
		this.labelGradientType.AutoSize = true;
		this.labelGradientType.Location = new System.Drawing.Point(3, 34);
		this.labelGradientType.Name = "labelGradientType";
		this.labelGradientType.Size = new System.Drawing.Size(34, 13);
		this.labelGradientType.TabIndex = 2;
		this.labelGradientType.Text = "T&ype:";
		// 
		// comboBoxGradientType
		// 
		this.comboBoxGradientType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
		this.comboBoxGradientType.FormattingEnabled = true;
		this.comboBoxGradientType.Location = new System.Drawing.Point(61, 30);
		this.comboBoxGradientType.Name = "comboBoxGradientType";
		this.comboBoxGradientType.Size = new System.Drawing.Size(100, 21);
		this.comboBoxGradientType.TabIndex = 3;
		this.comboBoxGradientType.SelectedIndexChanged += new System.EventHandler(this.comboBox_SelectedIndexChanged);
		// 
		// labelGradientDirection
		// 
		this.labelGradientDirection.Anchor = System.Windows.Forms.AnchorStyles.Left;
		this.labelGradientDirection.AutoSize = true;
		this.labelGradientDirection.Location = new System.Drawing.Point(3, 61);
		this.labelGradientDirection.Name = "labelGradientDirection";
		this.labelGradientDirection.Size = new System.Drawing.Size(52, 13);
		this.labelGradientDirection.TabIndex = 4;
		this.labelGradientDirection.Text = "&Direction:";
		// 
		// labelGradientAngle
		// 
		this.labelGradientAngle.Anchor = System.Windows.Forms.AnchorStyles.Left;
		this.labelGradientAngle.AutoSize = true;
		this.labelGradientAngle.Location = new System.Drawing.Point(3, 87);
		this.labelGradientAngle.Name = "labelGradientAngle";
		this.labelGradientAngle.Size = new System.Drawing.Size(37, 13);
		this.labelGradientAngle.TabIndex = 6;
		this.labelGradientAngle.Text = "Angl&e:";
		// 
		// numericUpDownGradientAngle
		// 
		this.numericUpDownGradientAngle.Increment = new decimal(new int[] {
		10,
		0,
		0,
		0});
		this.numericUpDownGradientAngle.Location = new System.Drawing.Point(61, 84);
		this.numericUpDownGradientAngle.Maximum = new decimal(new int[] {
		360,
		0,
		0,
		0});
		this.numericUpDownGradientAngle.Name = "numericUpDownGradientAngle";
		this.numericUpDownGradientAngle.Size = new System.Drawing.Size(52, 20);
		this.numericUpDownGradientAngle.TabIndex = 7;
		// 
		// labelGradientPreset
		// 
		this.labelGradientPreset.Anchor = System.Windows.Forms.AnchorStyles.Left;
		this.labelGradientPreset.AutoSize = true;
		this.labelGradientPreset.Location = new System.Drawing.Point(3, 7);
		this.labelGradientPreset.Name = "labelGradientPreset";
		this.labelGradientPreset.Size = new System.Drawing.Size(33, 13);
		this.labelGradientPreset.TabIndex = 0;
		this.labelGradientPreset.Text = "Style:";
		// 
		// gradientPresetPicker
		// 
		this.gradientPresetPicker.Location = new System.Drawing.Point(61, 3);
		this.gradientPresetPicker.Name = "gradientPresetPicker";
		this.gradientPresetPicker.Size = new System.Drawing.Size(120, 21);
		this.gradientPresetPicker.TabIndex = 1;
		this.gradientPresetPicker.Text = "gradientPresetPickerDropDown1";
		this.gradientPresetPicker.AddValueChangedHandler(new System.EventHandler(this.picker_ValueChanged));
		// 
		// gradientDirectionPicker
		// 
		this.gradientDirectionPicker.Location = new System.Drawing.Point(61, 57);
		this.gradientDirectionPicker.Name = "gradientDirectionPicker";
		this.gradientDirectionPicker.Size = new System.Drawing.Size(120, 21);
		this.gradientDirectionPicker.TabIndex = 5;
		this.gradientDirectionPicker.Text = "gradientDirectionPickerDropDown1";
		this.gradientDirectionPicker.AddValueChangedHandler(new System.EventHandler(this.picker_ValueChanged));
		// 
		// tableLayoutPanelGradientStops
		// 
		this.tableLayoutPanelGradientStops.AutoSize = true;
		this.tableLayoutPanelGradientStops.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelGradientStops.ColumnCount = 4;
		this.tableLayoutPanelGradientStops.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelGradientStops.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 8F));
		this.tableLayoutPanelGradientStops.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelGradientStops.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 8F));
		this.tableLayoutPanelGradientStops.Controls.Add(this.labelGradientStopColor, 0, 1);
		this.tableLayoutPanelGradientStops.Controls.Add(this.colorPickerGradientStop, 2, 1);
		this.tableLayoutPanelGradientStops.Controls.Add(this.labelGradientStopPosition, 0, 0);
		this.tableLayoutPanelGradientStops.Controls.Add(this.numericUpDownGradientStopPosition, 2, 0);
		this.tableLayoutPanelGradientStops.Location = new System.Drawing.Point(3, 208);
		this.tableLayoutPanelGradientStops.Name = "tableLayoutPanelGradientStops";
		this.tableLayoutPanelGradientStops.RowCount = 2;
		this.tableLayoutPanelGradientStops.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelGradientStops.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelGradientStops.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
		this.tableLayoutPanelGradientStops.Size = new System.Drawing.Size(195, 53);
		this.tableLayoutPanelGradientStops.TabIndex = 4;
		// 
		// labelGradientStopColor
		// 
		this.labelGradientStopColor.Anchor = System.Windows.Forms.AnchorStyles.Left;
		this.labelGradientStopColor.AutoSize = true;
		this.labelGradientStopColor.Location = new System.Drawing.Point(3, 33);
		this.labelGradientStopColor.Name = "labelGradientStopColor";
		this.labelGradientStopColor.Size = new System.Drawing.Size(34, 13);
		this.labelGradientStopColor.TabIndex = 2;
		this.labelGradientStopColor.Text = "&Color:";
		// 
		// colorPickerGradientStop
		// 
		this.colorPickerGradientStop.Dock = System.Windows.Forms.DockStyle.Fill;
		this.colorPickerGradientStop.Location = new System.Drawing.Point(64, 29);
		this.colorPickerGradientStop.Name = "colorPickerGradientStop";
		this.colorPickerGradientStop.Size = new System.Drawing.Size(120, 21);
		this.colorPickerGradientStop.TabIndex = 3;
		this.colorPickerGradientStop.Text = "colorPickerDropDown1";
		this.colorPickerGradientStop.AddValueChangedHandler(new System.EventHandler(this.picker_ValueChanged));
		// 
		// labelGradientStopPosition
		// 
		this.labelGradientStopPosition.Anchor = System.Windows.Forms.AnchorStyles.Left;
		this.labelGradientStopPosition.AutoSize = true;
		this.labelGradientStopPosition.Location = new System.Drawing.Point(3, 6);
		this.labelGradientStopPosition.Name = "labelGradientStopPosition";
		this.labelGradientStopPosition.Size = new System.Drawing.Size(47, 13);
		this.labelGradientStopPosition.TabIndex = 0;
		this.labelGradientStopPosition.Text = "P&osition:";
		// 
		// numericUpDownGradientStopPosition
		// 
		this.numericUpDownGradientStopPosition.Location = new System.Drawing.Point(64, 3);
		this.numericUpDownGradientStopPosition.Name = "numericUpDownGradientStopPosition";
		this.numericUpDownGradientStopPosition.Size = new System.Drawing.Size(52, 20);
		this.numericUpDownGradientStopPosition.TabIndex = 1;
		// 
		// lineLabelGradientStops
		// 
		this.tableLayoutPanelGradient.SetColumnSpan(this.lineLabelGradientStops, 2);
		this.lineLabelGradientStops.Dock = System.Windows.Forms.DockStyle.Top;
		this.lineLabelGradientStops.Location = new System.Drawing.Point(3, 142);
		this.lineLabelGradientStops.Name = "lineLabelGradientStops";
		this.lineLabelGradientStops.Size = new System.Drawing.Size(282, 15);
		this.lineLabelGradientStops.TabIndex = 2;
		this.lineLabelGradientStops.Text = "Gradient stops";
		// 
		// tableLayoutPanelGradientStopButtons
		// 
		this.tableLayoutPanelGradientStopButtons.AutoSize = true;
		this.tableLayoutPanelGradientStopButtons.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelGradientStopButtons.ColumnCount = 4;
		this.tableLayoutPanelGradientStopButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelGradientStopButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 5F));
		this.tableLayoutPanelGradientStopButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelGradientStopButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelGradientStopButtons.Controls.Add(this.comboBoxGradientStops, 0, 0);
		this.tableLayoutPanelGradientStopButtons.Controls.Add(this.buttonGradientStopAdd, 2, 0);
		this.tableLayoutPanelGradientStopButtons.Controls.Add(this.buttonGradientStopDelete, 3, 0);
		this.tableLayoutPanelGradientStopButtons.Location = new System.Drawing.Point(3, 168);
		this.tableLayoutPanelGradientStopButtons.Name = "tableLayoutPanelGradientStopButtons";
		this.tableLayoutPanelGradientStopButtons.RowCount = 1;
		this.tableLayoutPanelGradientStopButtons.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelGradientStopButtons.Size = new System.Drawing.Size(248, 29);
		this.tableLayoutPanelGradientStopButtons.TabIndex = 3;
		// 
		// comboBoxGradientStops
		// 
		this.comboBoxGradientStops.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
		this.comboBoxGradientStops.FormattingEnabled = true;
		this.comboBoxGradientStops.Location = new System.Drawing.Point(3, 3);
		this.comboBoxGradientStops.Name = "comboBoxGradientStops";
		this.comboBoxGradientStops.Size = new System.Drawing.Size(75, 21);
		this.comboBoxGradientStops.TabIndex = 0;
		this.comboBoxGradientStops.SelectedIndexChanged += new System.EventHandler(this.comboBox_SelectedIndexChanged);
		// 
		// buttonGradientStopAdd
		// 
		this.buttonGradientStopAdd.AutoSize = true;
		this.buttonGradientStopAdd.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.buttonGradientStopAdd.Location = new System.Drawing.Point(89, 3);
		this.buttonGradientStopAdd.MinimumSize = new System.Drawing.Size(75, 0);
		this.buttonGradientStopAdd.Name = "buttonGradientStopAdd";
		this.buttonGradientStopAdd.Size = new System.Drawing.Size(75, 23);
		this.buttonGradientStopAdd.TabIndex = 1;
		this.buttonGradientStopAdd.Text = "&Add";
		this.buttonGradientStopAdd.UseVisualStyleBackColor = true;
		this.buttonGradientStopAdd.Click += new System.EventHandler(this.buttonGradientStop_Click);
		// 
		// buttonGradientStopDelete
		// 
		this.buttonGradientStopDelete.AutoSize = true;
		this.buttonGradientStopDelete.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.buttonGradientStopDelete.Location = new System.Drawing.Point(170, 3);
		this.buttonGradientStopDelete.MinimumSize = new System.Drawing.Size(75, 0);
		this.buttonGradientStopDelete.Name = "buttonGradientStopDelete";
		this.buttonGradientStopDelete.Size = new System.Drawing.Size(75, 23);
		this.buttonGradientStopDelete.TabIndex = 2;
		this.buttonGradientStopDelete.Text = "De&lete";
		this.buttonGradientStopDelete.UseVisualStyleBackColor = true;
		this.buttonGradientStopDelete.Click += new System.EventHandler(this.buttonGradientStop_Click);
		// 
		// lineLabelGradientOptions
		// 
		this.tableLayoutPanelGradient.SetColumnSpan(this.lineLabelGradientOptions, 2);
		this.lineLabelGradientOptions.Dock = System.Windows.Forms.DockStyle.Top;
		this.lineLabelGradientOptions.Location = new System.Drawing.Point(3, 3);
		this.lineLabelGradientOptions.Name = "lineLabelGradientOptions";
		this.lineLabelGradientOptions.Size = new System.Drawing.Size(282, 15);
		this.lineLabelGradientOptions.TabIndex = 0;
		this.lineLabelGradientOptions.Text = "Fill options";
		// 
		// tableLayoutPanelPattern
		// 
		this.tableLayoutPanelPattern.ColumnCount = 4;
		this.tableLayoutPanelPattern.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelPattern.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 8F));
		this.tableLayoutPanelPattern.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelPattern.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
		this.tableLayoutPanelPattern.Controls.Add(this.patternPicker, 2, 6);
		this.tableLayoutPanelPattern.Controls.Add(this.colorPickerPatternColor, 2, 4);
		this.tableLayoutPanelPattern.Controls.Add(this.labelColor, 0, 2);
		this.tableLayoutPanelPattern.Controls.Add(this.lineLabelPatternOptions, 0, 0);
		this.tableLayoutPanelPattern.Controls.Add(this.colorPickerColor, 2, 2);
		this.tableLayoutPanelPattern.Controls.Add(this.labelPatternColor, 0, 4);
		this.tableLayoutPanelPattern.Controls.Add(this.labelPattern, 0, 6);
		this.tableLayoutPanelPattern.Dock = System.Windows.Forms.DockStyle.Fill;
		this.tableLayoutPanelPattern.Location = new System.Drawing.Point(88, 8);
		this.tableLayoutPanelPattern.Name = "tableLayoutPanelPattern";
		this.tableLayoutPanelPattern.RowCount = 8;
		this.tableLayoutPanelPattern.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelPattern.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
		this.tableLayoutPanelPattern.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelPattern.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
		this.tableLayoutPanelPattern.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelPattern.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
		this.tableLayoutPanelPattern.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelPattern.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
		this.tableLayoutPanelPattern.Size = new System.Drawing.Size(287, 461);
		this.tableLayoutPanelPattern.TabIndex = 1;
		// 
		// patternPicker
		// 
		this.patternPicker.Dock = System.Windows.Forms.DockStyle.Fill;
		this.patternPicker.Location = new System.Drawing.Point(87, 93);
		this.patternPicker.Name = "patternPicker";
		this.patternPicker.Size = new System.Drawing.Size(120, 21);
		this.patternPicker.TabIndex = 6;
		this.patternPicker.Text = "themeColorPickerDropDown2";
		// 
		// colorPickerPatternColor
		// 
		this.colorPickerPatternColor.Dock = System.Windows.Forms.DockStyle.Fill;
		this.colorPickerPatternColor.Location = new System.Drawing.Point(87, 61);
		this.colorPickerPatternColor.Name = "colorPickerPatternColor";
		this.colorPickerPatternColor.Size = new System.Drawing.Size(120, 21);
		this.colorPickerPatternColor.TabIndex = 4;
		this.colorPickerPatternColor.Text = "colorPickerPatternColor";
		// 
		// labelColor
		// 
		this.labelColor.Anchor = System.Windows.Forms.AnchorStyles.Left;
		this.labelColor.AutoSize = true;
		this.labelColor.Location = new System.Drawing.Point(3, 33);
		this.labelColor.Name = "labelColor";
		this.labelColor.Size = new System.Drawing.Size(34, 13);
		this.labelColor.TabIndex = 1;
		this.labelColor.Text = "&Color:";
		// 
		// lineLabelPatternOptions
		// 
		this.tableLayoutPanelPattern.SetColumnSpan(this.lineLabelPatternOptions, 4);
		this.lineLabelPatternOptions.Dock = System.Windows.Forms.DockStyle.Top;
		this.lineLabelPatternOptions.Location = new System.Drawing.Point(3, 3);
		this.lineLabelPatternOptions.Name = "lineLabelPatternOptions";
		this.lineLabelPatternOptions.Size = new System.Drawing.Size(281, 15);
		this.lineLabelPatternOptions.TabIndex = 0;
		this.lineLabelPatternOptions.Text = "Fill options";
		// 
		// colorPickerColor
		// 
		this.colorPickerColor.Dock = System.Windows.Forms.DockStyle.Fill;
		this.colorPickerColor.Location = new System.Drawing.Point(87, 29);
		this.colorPickerColor.Name = "colorPickerColor";
		this.colorPickerColor.Size = new System.Drawing.Size(120, 21);
		this.colorPickerColor.TabIndex = 2;
		this.colorPickerColor.Text = "colorPickerSolid";
		// 
		// labelPatternColor
		// 
		this.labelPatternColor.Anchor = System.Windows.Forms.AnchorStyles.Left;
		this.labelPatternColor.AutoSize = true;
		this.labelPatternColor.Location = new System.Drawing.Point(3, 65);
		this.labelPatternColor.Name = "labelPatternColor";
		this.labelPatternColor.Size = new System.Drawing.Size(70, 13);
		this.labelPatternColor.TabIndex = 3;
		this.labelPatternColor.Text = "&Pattern color:";
		// 
		// labelPattern
		// 
		this.labelPattern.Anchor = System.Windows.Forms.AnchorStyles.Left;
		this.labelPattern.AutoSize = true;
		this.labelPattern.Location = new System.Drawing.Point(3, 97);
		this.labelPattern.Name = "labelPattern";
		this.labelPattern.Size = new System.Drawing.Size(44, 13);
		this.labelPattern.TabIndex = 5;
		this.labelPattern.Text = "&Pattern:";
		// 
		// PanelInterior
		// 
		this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.Controls.Add(this.tableLayoutPanelMain);
		this.Name = "PanelInterior";
		this.Size = new System.Drawing.Size(680, 480);
		this.tableLayoutPanelMain.ResumeLayout(false);
		this.tableLayoutPanelMain.PerformLayout();
		this.tableLayoutPanelFillType.ResumeLayout(false);
		this.tableLayoutPanelFillType.PerformLayout();
		this.tableLayoutPanelGradient.ResumeLayout(false);
		this.tableLayoutPanelGradient.PerformLayout();
		this.tableLayoutPanelGradientOptions.ResumeLayout(false);
		this.tableLayoutPanelGradientOptions.PerformLayout();
		((System.ComponentModel.ISupportInitialize)(this.numericUpDownGradientAngle)).EndInit();
		this.tableLayoutPanelGradientStops.ResumeLayout(false);
		this.tableLayoutPanelGradientStops.PerformLayout();
		((System.ComponentModel.ISupportInitialize)(this.numericUpDownGradientStopPosition)).EndInit();
		this.tableLayoutPanelGradientStopButtons.ResumeLayout(false);
		this.tableLayoutPanelGradientStopButtons.PerformLayout();
		this.tableLayoutPanelPattern.ResumeLayout(false);
		this.tableLayoutPanelPattern.PerformLayout();
		this.ResumeLayout(false);

	}

	#endregion

	/// <summary>
	/// Designer container; stays null unless the designer adds components to it.
	/// </summary>
	private System.ComponentModel.IContainer components = null;
	private System.Windows.Forms.TableLayoutPanel tableLayoutPanelMain;
	private System.Windows.Forms.TableLayoutPanel tableLayoutPanelFillType;
	private DialogRadioButton radioButtonFillNone;
	private DialogRadioButton radioButtonFillPattern;
	private DialogRadioButton radioButtonFillGradient;
	private System.Windows.Forms.TableLayoutPanel tableLayoutPanelGradient;
	private System.Windows.Forms.TableLayoutPanel tableLayoutPanelGradientOptions;
	private System.Windows.Forms.Label labelGradientType;
	private System.Windows.Forms.ComboBox comboBoxGradientType;
	private System.Windows.Forms.Label labelGradientDirection;
	private System.Windows.Forms.Label labelGradientAngle;
	private System.Windows.Forms.NumericUpDown numericUpDownGradientAngle;
	private System.Windows.Forms.TableLayoutPanel tableLayoutPanelGradientStops;
	private System.Windows.Forms.ComboBox comboBoxGradientStops;
	private System.Windows.Forms.TableLayoutPanel tableLayoutPanelGradientStopButtons;
	private System.Windows.Forms.Button buttonGradientStopAdd;
	private System.Windows.Forms.Button buttonGradientStopDelete;
	private System.Windows.Forms.Label labelGradientStopColor;
	private ColorPickerDropDown colorPickerGradientStop;
	private System.Windows.Forms.Label labelGradientStopPosition;
	private System.Windows.Forms.NumericUpDown numericUpDownGradientStopPosition;
	private LabelSeparatorControl lineLabelGradientStops;
	private LabelSeparatorControl lineLabelGradientOptions;
	private System.Windows.Forms.TableLayoutPanel tableLayoutPanelPattern;
	private System.Windows.Forms.Label labelColor;
	private LabelSeparatorControl lineLabelPatternOptions;
	private ColorPickerDropDown colorPickerColor;
	private System.Windows.Forms.Label labelGradientPreset;
	private GradientPresetPicker gradientPresetPicker;
	private GradientDirectionPicker gradientDirectionPicker;
	private PatternPickerDropDown patternPicker;
	private ColorPickerDropDown colorPickerPatternColor;
	private System.Windows.Forms.Label labelPatternColor;
	private System.Windows.Forms.Label labelPattern;
}

/*
 * Shows and edits the fill of the shapes reached through a FillController, as a Windows Forms
 * panel with four fill-kind radio buttons, a solid-colour section and a gradient section.
 * OnRefreshView reads the current fill from the controller and pushes it into every control.
 * OnApply reads the controls back and, depending on which control is passed as sender, tells a
 * FillChanger which parts changed before executing the command. The control event handlers hand
 * their sender to the base class's OnSelectionChanged. Set(FillController) must run before any
 * refresh or apply, because both use the controller. The gradientStops list and
 * targetGradientStopIndex carry state from one refresh to the next apply, and from an add or
 * delete to the following refresh.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;

using SpreadsheetGear.Shapes;
using SpreadsheetGear.Commands;

/// <summary>
/// Panel for editing the fill of the selected shapes.
/// </summary>
class PanelFill : PanelBase
{
	/// <summary>
	/// Chains to the internal constructor with a null FormatDialog.
	/// </summary>
	public PanelFill() : this((FormatDialog)null)
	{
	}

	internal PanelFill(FormatDialog dialog) : base(dialog) 
	{
		InitializeComponent();
		this.AfterInitializeComponent();
		// The combo holds display names, and GradientShape parses its Text back with
		// Utility.ParseGradientShape, so these names must round-trip.
		Utility.Fill(comboBoxGradientType, Utility.GetDisplayNames(Utility.GradientTypeListShapes));
		this.colorPickerSolid.AllowMixed = false;
		this.colorPickerSolid.AllowNoFill = false;
		this.colorPickerGradientStop.AllowMixed = false;
		this.colorPickerGradientStop.AllowNoFill = false;
		// The angle box accepts 0 to 360. Stop positions are stored from 0 to 1 but edited as 0 to
		// 100, so refresh multiplies by 100 and apply divides by 100.
		accumulatorGradientAngle = RegisterAccumulator(
			numericUpDownGradientAngle, NumberKind.Double, 0d, 360d);
		accumulatorGradientStopPosition = RegisterAccumulator(
			numericUpDownGradientStopPosition, NumberKind.Double, 0d, 100d);
		// The value -1 means no pending stop to select, so the next refresh falls back to the stop
		// combo's current selection.
		targetGradientStopIndex = -1;
		gradientStops = new List<GradientModel.Stop>();
	}

	internal override void OnPanelEnabledChanged()
	{
		Enabled = fillController.IsEnabled();
	}

	internal void Set(FillController fillController)
	{
		// Must be assigned before any refresh, apply or enabled-change call, since they all use
		// this controller. The Automatic and Gradient radio buttons are hidden when the controller
		// disallows them.
		this.fillController = fillController;
		radioButtonFillAuto.Visible = fillController.AllowAutomatic();
		radioButtonFillGradient.Visible = fillController.AllowGradient();
		base.RefreshView();
	}

	internal override void OnRefreshView()
	{
		// Stays Mixed when there is no selection, when more than one shape is selected, for
		// unhandled fill types, and for gradients when gradients are not allowed. In every Mixed
		// case all four radio buttons are marked undefined below.
		FillOption fillOption = FillOption.Mixed;
		if (fillController.HasSelection())
		{
			IFillFormat fillFormat;
			bool inherit;
			bool singleShape;
			fillController.GetFillInfo(out fillFormat, out inherit, out singleShape);
			if (singleShape)
			{
				// An inherited fill counts as Automatic whatever its visibility.
				if (inherit)
					fillOption = FillOption.Automatic;
				else if (fillFormat.Visible)
				{
					switch (fillFormat.Type)
					{
						case FillType.Gradient:
						{
							// With gradients disallowed, fillOption stays Mixed and the gradient
							// controls are left untouched.
							if (!fillController.AllowGradient())
								break;
							fillOption = FillOption.Gradient;
							GradientFillFormat gradientFormat = (GradientFillFormat)(object)fillFormat;
							PresetGradientType gradientPreset;
							bool hasGradientPreset;
							bool gradientPresetEnabled;
							GradientModel.ShapeType gradientShape;
							bool hasGradientShape;
							bool gradientShapeEnabled;
							GradientModel.Direction gradientDirection;
							DirectionMode directionMode;
							bool hasGradientDirection;
							bool gradientDirectionEnabled;
							double angle;
							bool hasAngle;
							bool angleEnabled;
							// Only the Linear shape uses an angle; other shapes use preset
							// directions. Direction is offered only for Linear, Radial and
							// Rectangular, and the angle box only for Linear. A Mixed preset
							// clears the preset picker's selection instead of selecting one.
							if (gradientFormat.HasGradientType())
							{
								gradientPreset = fillFormat.PresetGradientType;
								hasGradientPreset = gradientPreset != PresetGradientType.Mixed;
								gradientPresetEnabled = true;
								gradientShape = gradientFormat.GetGradientShape();
								hasGradientShape = true;
								gradientShapeEnabled = true;
								gradientDirection = gradientFormat.GetGradientDirection();
								directionMode = gradientShape == GradientModel.ShapeType.Linear
									? DirectionMode.Angle : DirectionMode.Preset;
								bool directionAvailable = gradientShape == GradientModel.ShapeType.Linear ||
									gradientShape == GradientModel.ShapeType.Radial ||
									gradientShape == GradientModel.ShapeType.Rectangular;
								gradientDirectionEnabled = directionAvailable;
								hasGradientDirection = directionAvailable;
								angle = gradientFormat.GetGradientAngle();
								hasAngle = angleEnabled = gradientShape == GradientModel.ShapeType.Linear;
							}
							else
							{
								// No gradient type is known here. Only the preset picker and type
								// combo stay enabled, and Linear is used solely to set up the
								// direction picker.
								gradientPreset = default(PresetGradientType);
								hasGradientPreset = false;
								gradientPresetEnabled = true;
								gradientShape = GradientModel.ShapeType.Linear;
								hasGradientShape = false;
								gradientShapeEnabled = true;
								gradientDirection = default(GradientModel.Direction);
								directionMode = DirectionMode.Angle;
								hasGradientDirection = false;
								gradientDirectionEnabled = false;
								angle = 0d;
								hasAngle = false;
								angleEnabled = false;
							}
							int index;
							bool hasIndex;
							bool stopsEnabled;
							bool canAddStop;
							bool canDeleteStop;
							double stopPosition;
							bool hasStopPosition;
							bool stopPositionEnabled;
							ColorComponents stopColor;
							bool stopColorDefined;
							bool stopColorEnabled;
							double stopTransparency;
							bool stopTransparencyDefined;
							bool stopTransparencyEnabled;
							if (gradientFormat.HasGradientStops())
							{
								// A stop index left by the last add or delete wins over the combo
								// selection. Example: deleting stop index 2 of 3 sets the target
								// to 1, and the refreshed two-stop list selects index 1.
								index = targetGradientStopIndex != -1
									? targetGradientStopIndex : comboBoxGradientStops.SelectedIndex;
								hasIndex = true;
								stopsEnabled = true;
								IGradientStops stops = fillFormat.GradientStops;
								int count = stops.Count;
								// Rebuilt on every gradient refresh so the direction picker and a
								// later full gradient apply see the current stops.
								gradientStops.Clear();
								gradientStops.Capacity = count;
								List<string> stopNames = new List<string>();
								for (int i=0; i<count; i++)
								{
									IGradientStop gs = stops[i];
									ColorComponents color = ((ColorFormat)(object)gs.Color).GetColor();
									double position = gs.Position;
									double transparency = gs.Transparency;
									gradientStops.Add(GradientModel.Stop.Create(position, color, transparency));
									// Stop names are 1-based, so index 0 is shown as "Stop 1".
									stopNames.Add("Stop " + (i+1));
								}
								Utility.SetItems(comboBoxGradientStops, stopNames);
								// Clamps the chosen index into range, e.g. index 5 with 3 stops
								// becomes 2.
								if (index < 0)
									index = 0;
								else if (index >= count)
									index = count - 1;
								// Add is enabled only below 10 stops and Delete only above 2.
								canAddStop = count < 10;
								canDeleteStop = count > 2;
								IGradientStop gp = stops[index];
								IColorFormat c = gp.Color;
								ColorFormat nc = (ColorFormat)(object)c;
								stopPosition = gp.Position;
								hasStopPosition = true;
								stopPositionEnabled = true;
								stopColor = nc.GetColor();
								// When no scheme colour is defined, the stop colour picker is
								// shown as no fill by Set.
								stopColorDefined = c.SchemeColorDefined;
								stopColorEnabled = true;
								stopTransparency = gp.Transparency;
								stopTransparencyDefined = true;
								stopTransparencyEnabled = true;
							}
							else
							{
								index = 0;
								hasIndex = false;
								stopsEnabled = false;
								canAddStop = false;
								canDeleteStop = false;
								stopPosition = 0d;
								hasStopPosition = false;
								stopPositionEnabled = false;
								stopColor = null;
								stopColorDefined = false;
								stopColorEnabled = false;
								stopTransparency = 0d;
								stopTransparencyDefined = false;
								stopTransparencyEnabled = false;
								gradientStops.Clear();
							}
							this.gradientTypePicker.SetWorkbook(Workbook);
							this.labelGradientPreset.Enabled = this.gradientTypePicker.Enabled = gradientPresetEnabled;
							if (hasGradientPreset)
								this.gradientTypePicker.SetPreset(gradientPreset);
							else
								this.gradientTypePicker.ClearSelection();
							this.labelGradientType.Enabled = comboBoxGradientType.Enabled = gradientShapeEnabled;
							if (hasGradientShape)
								comboBoxGradientType.Text = Utility.ToDisplayString(gradientShape);
							else
								comboBoxGradientType.SelectedIndex = -1;
							// Runs after gradientStops is rebuilt, because the picker is given
							// that list.
							this.gradientDirectionPicker.SetGradient(Workbook, directionMode, gradientShape, gradientStops);
							labelGradientDirection.Enabled = this.gradientDirectionPicker.Enabled = gradientDirectionEnabled;
							// In Angle mode the picker shows the angle; in Preset mode it shows
							// the preset direction.
							if (hasGradientDirection)
							{
								if (directionMode == DirectionMode.Angle)
									this.gradientDirectionPicker.SetAngle(angle);
								else if (directionMode == DirectionMode.Preset)
									this.gradientDirectionPicker.SetDirection(gradientDirection);
							}
							else
								this.gradientDirectionPicker.ClearSelection();
							labelGradientAngle.Enabled = numericUpDownGradientAngle.Enabled = angleEnabled;
							if (hasAngle)
								accumulatorGradientAngle.SetText(angle.ToString());
							else
								accumulatorGradientAngle.SetText("");
							comboBoxGradientStops.Enabled = stopsEnabled;
							if (hasIndex)
								comboBoxGradientStops.SelectedIndex = index;
							else
								comboBoxGradientStops.SelectedIndex = -1;
							this.buttonGradientStopAdd.Enabled = canAddStop;
							this.buttonGradientStopDelete.Enabled = canDeleteStop;
							labelGradientStopPosition.Enabled = this.numericUpDownGradientStopPosition.Enabled = stopPositionEnabled;
							if (hasStopPosition)
								accumulatorGradientStopPosition.SetText((stopPosition * 100d).ToString());
							else
								accumulatorGradientStopPosition.SetText("");
							this.labelGradientStopColor.Enabled = this.colorPickerGradientStop.Enabled = stopColorEnabled;
							Set(this.colorPickerGradientStop, stopColor, stopColorDefined);
							labelGradientStopTransparency.Enabled = trackBarGradientStopTransparency.Enabled = stopTransparencyEnabled;
							Set(trackBarGradientStopTransparency, stopTransparency, stopTransparencyDefined);
							((IAccumulator)accumulatorGradientAngle).Reset();
							((IAccumulator)accumulatorGradientStopPosition).Reset();
							// The pending target is used once, so later refreshes follow the combo
							// selection again.
							targetGradientStopIndex = -1;
							break;
						}
						case FillType.Solid:
						{
							fillOption = FillOption.Solid;
							IColorFormat color = fillFormat.ForeColor;
							ColorComponents publicColor = ((ColorFormat)(object)color).GetColor();
							bool schemeColor = color.SchemeColorDefined;
							double transparency = fillFormat.Transparency;
							bool transparencyDefined = fillFormat.TransparencyDefined;
							// An undefined scheme colour shows as no fill, and undefined
							// transparency puts the slider at 50.
							Set(this.colorPickerSolid, publicColor, schemeColor);
							Set(this.trackBarSolidTransparency, transparency, transparencyDefined);
							break;
						}
						default:
							break;
					}
				}
				else
					fillOption = FillOption.None;
			}
		}
		// Mixed leaves every radio button undefined instead of unchecked.
		bool defined = fillOption != FillOption.Mixed;
		Utility.Set(radioButtonFillNoFill, fillOption == FillOption.None, defined);
		Utility.Set(radioButtonFillSolid, fillOption == FillOption.Solid, defined);
		Utility.Set(radioButtonFillGradient, fillOption == FillOption.Gradient, defined);
		Utility.Set(radioButtonFillAuto, fillOption == FillOption.Automatic, defined);
		// Runs after the radio buttons are set, because RefreshLayout reads SelectedFillOption.
		RefreshLayout();
	}

	internal override void OnApply(object sender)
	{
		// Nothing is changed when there is no selection. Otherwise the controller supplies a
		// command and a changer, the changer records the edit, and the command is executed.
		if (fillController.HasSelection())
		{						  
			Command command;
			FillChanger changer;
			fillController.PreprocessChange(out command, out changer);
			FillOption fillOption = SelectedFillOption;
			switch (fillOption)
			{
				case FillOption.Automatic:
					changer.SetAutomatic();
					break;
				case FillOption.None:
					changer.SetNoFill();
					break;
				case FillOption.Solid:
				{
					// The flags tell the changer which parts to apply. Switching to Solid applies
					// zero transparency, and applies the colour only if the picker has a value. A
					// slider move of 40 applies 0.4 transparency only.
					FillChanges changes = default(FillChanges);
					ColorComponents colorID = this.colorPickerSolid.GetColor();
					double transparency = this.trackBarSolidTransparency.Value / 100d;
					if (sender == radioButtonFillSolid)
					{
						if (((IPickerValue<ColorSelection>)this.colorPickerSolid).HasValue())
							changes |= FillChanges.Color;
						changes |= FillChanges.Transparency;
						transparency = 0d;
					}
					else if (sender == this.colorPickerSolid)
						changes |= FillChanges.Color;
					else if (sender == this.trackBarSolidTransparency)
						changes |= FillChanges.Transparency;
					changer.SetSolidFill(changes, colorID, transparency);
					break;
				}
				case FillOption.Gradient:
					// Switching to Gradient reuses whatever stops the latest gradient refresh
					// cached, together with the current shape, direction and angle. With no cached
					// stops a default gradient is requested.
					if (sender == radioButtonFillGradient)
					{
						if (gradientStops.Count > 0)
							changer.SetGradientFill(GradientChange.Full, GradientShape, GradientDirection, GradientAngle, gradientStops);
						else
							changer.SetGradientFill(GradientChange.Default);
					}
					else if (sender == this.gradientTypePicker)
						changer.SetGradientFill(GradientChange.Preset, PresetGradient);
					else if (sender == comboBoxGradientType || sender == this.gradientDirectionPicker || sender == numericUpDownGradientAngle)
					{
						// Shape, direction and angle are all passed each time, and the flags
						// select the one that applies. In Angle mode the direction picker's own
						// angle is used, not the angle box.
						GradientChange gradientChange = GradientChange.Options;
						FillChanges changes = default(FillChanges);
						GradientModel.ShapeType shape = GradientShape;
						GradientModel.Direction direction = GradientDirection;
						double angle = GradientAngle;
						if (sender == comboBoxGradientType)
						{
							changes |= FillChanges.Type;
						}
						else if (sender == this.gradientDirectionPicker)
						{
							DirectionMode mode = this.gradientDirectionPicker.GetMode();
							if (mode == DirectionMode.Angle)
							{
								angle = DirectionPickerAngle;
								changes |= FillChanges.Angle;
							}
							else if (mode == DirectionMode.Preset)
							{
								direction = GradientDirection;
								changes |= FillChanges.Direction;
							}
						}
						else
						{
							changes |= FillChanges.Angle;
						}
						changer.SetGradientFill(gradientChange, changes, shape, direction, angle);
					}
					else if (sender == this.buttonGradientStopAdd || sender == this.buttonGradientStopDelete || sender == this.numericUpDownGradientStopPosition || sender == this.colorPickerGradientStop || sender == trackBarGradientStopTransparency)
					{
						GradientChange gradientChange;
						FillChanges changes = default(FillChanges);
						// Reads the selected stop and the current position, colour and
						// transparency. Position and transparency are converted from percent, e.g.
						// a position of 25 becomes 0.25.
						int index = comboBoxGradientStops.SelectedIndex;
						ColorComponents color = this.colorPickerGradientStop.GetColor();
						double position = accumulatorGradientStopPosition.GetValue() / 100d;
						double transparency = trackBarGradientStopTransparency.Value / 100d;
						if (sender == this.buttonGradientStopAdd)
						{
							gradientChange = GradientChange.AddStop;
							changes |= FillChanges.Color | FillChanges.Position | FillChanges.Transparency;
							// A new stop is inserted after the selected one and becomes the
							// target. Example: with index 1 selected, the new stop is index 2 and
							// is selected after the refresh.
							targetGradientStopIndex = index = index + 1;
						}
						else if (sender == this.buttonGradientStopDelete)
						{
							gradientChange = GradientChange.DeleteStop;
							// Targets the stop before the deleted one. Deleting index 0 gives -1,
							// the "no target" value, so the next refresh uses the combo selection,
							// clamped into range.
							targetGradientStopIndex = index - 1;
						}
						else if (sender == this.numericUpDownGradientStopPosition)
						{
							gradientChange = GradientChange.EditStop;
							changes |= FillChanges.Position;
						}
						else if (sender == this.colorPickerGradientStop)
						{
							gradientChange = GradientChange.EditStop;
							changes |= FillChanges.Color;
						}
						else
						{
							gradientChange = GradientChange.EditStop;
							changes |= FillChanges.Transparency;
						}
						changer.SetGradientFill(gradientChange, changes, index, position, color, transparency);
					}
					break;
			}
			// When the command is not executed, the view is refreshed so the controls match the
			// unchanged shapes again.
			if (!base.ExecuteCommand(command))
				this.RefreshView();
		}
	}

	internal override string HintText
	{
		get { return "Select fill options"; }
	}

	private FillOption SelectedFillOption
	{
		get
		{
			// Returns Mixed when no radio button is checked, which happens after a refresh of a
			// mixed or empty selection.
			if (radioButtonFillNoFill.Checked)
				return FillOption.None;
			if (radioButtonFillSolid.Checked)
				return FillOption.Solid;
			if (radioButtonFillGradient.Checked)
				return FillOption.Gradient;
			if (radioButtonFillAuto.Checked)
				return FillOption.Automatic;
			return FillOption.Mixed;
		}
	}

	private double GradientAngle
	{
		get { return accumulatorGradientAngle.GetValue(); }
	}

	private double DirectionPickerAngle
	{
		get
		{
			// Returns 0 when the direction picker is not in Angle mode.
			if (this.gradientDirectionPicker.GetMode() == DirectionMode.Angle)
				return this.gradientDirectionPicker.GetAngle();
			return 0d;
		}
	}

	private GradientModel.Direction GradientDirection
	{
		get
		{
			// Returns the default direction when the picker is not in Preset mode.
			if (this.gradientDirectionPicker.GetMode() == DirectionMode.Preset)
				return this.gradientDirectionPicker.GetDirection();
			return default(GradientModel.Direction);
		}
	}

	private GradientModel.ShapeType GradientShape
	{
		get { return Utility.ParseGradientShape(comboBoxGradientType.Text); }
	}

	private PresetGradientType PresetGradient
	{
		get { return this.gradientTypePicker.GetPreset(); }
	}

	private WorkbookModel Workbook
	{
		// Yields null when the dialog's workbook is not a WorkbookModel.
		get { return (object)GetDialog().GetWorkbook() as WorkbookModel; }
	}

	/// <summary>
	/// Shows only the section for the chosen fill. Solid lives in column 1 and Gradient in column
	/// 2, and the visible column gets 100 percent width while the other gets 0. For None, Automatic
	/// or Mixed both sections are hidden and the widths keep their last values.
	/// </summary>
	private void RefreshLayout()
	{
		tableLayoutPanelMain.SuspendLayout();
		bool isSolid = this.SelectedFillOption == FillOption.Solid;
		bool isGradient = this.SelectedFillOption == FillOption.Gradient;
		tableLayoutPanelSolid.Visible = isSolid;
		tableLayoutPanelGradient.Visible = isGradient;
		if (isSolid)
		{
			tableLayoutPanelMain.ColumnStyles[2].Width = 0;
			tableLayoutPanelMain.ColumnStyles[1].Width = 100;
		}
		else if (isGradient)
		{
			tableLayoutPanelMain.ColumnStyles[1].Width = 0;
			tableLayoutPanelMain.ColumnStyles[2].Width = 100;
		}
		tableLayoutPanelMain.ResumeLayout();
	}
	/// <summary>
	/// Every call initializes the picker with the workbook first, then either the colour or no
	/// fill.
	/// </summary>
	private void Set(ColorPickerDropDown picker, ColorComponents color, bool colorDefined)
	{
		ColorPickerInit initialize = picker.Initialize();
		initialize.Set(Workbook, true);
		if (colorDefined)
		{
			initialize.Set(color);
		}
		else
			initialize.SetNoFill();
	}

	/// <summary>
	/// Maps transparency from 0 to 1 onto the 0 to 100 slider, truncating, e.g. 0.257 becomes 25.
	/// An undefined value shows the midpoint, 50.
	/// </summary>
	private void Set(TrackBar trackBar, double transparency, bool transparencyDefined)
	{
		if (transparencyDefined)
		{
			trackBar.Value = (int)(transparency * 100.0);
		}
		else
			trackBar.Value = 50;
	}
	private void OnButtonGradientStopClick(object sender, EventArgs e)
	{
		base.OnSelectionChanged(sender);
	}
	/// <summary>
	/// CheckedChanged fires for the button being unchecked as well, so only the newly checked
	/// button is forwarded.
	/// </summary>
	private void OnRadioButtonFillChecked(object sender, EventArgs e)
	{
		if (((RadioButton)sender).Checked)
			base.OnSelectionChanged(sender);
	}
	private void OnPickerValueChanged(object sender, EventArgs e)
	{
		base.OnSelectionChanged(sender);
	}
	/// <summary>
	/// Picking a different stop only refreshes the view to show that stop, and is skipped while
	/// base.IsUpdating() reports true. The gradient type combo is forwarded as a change.
	/// </summary>
	private void OnTwoColorGradientTypeChanged(object sender, EventArgs e)
	{
		if (sender == comboBoxGradientStops)
		{
			if (!base.IsUpdating())
				this.RefreshView();
		}
		else
			base.OnSelectionChanged(sender);
	}
	/// <summary>
	/// Also handles ValueChanged from both transparency sliders.
	/// </summary>
	private void OnTextChanged(object sender, EventArgs e)
	{
		base.OnSelectionChanged(sender);
	}
	protected override void AfterInitializeComponent()
	{
	}
	protected override void Dispose( bool disposing )
	{
		// Only the container's components are disposed here; the base class then disposes the
		// rest.
		if( disposing )
		{
			if(components != null)
			{
				components.Dispose();
			}
		}
		base.Dispose( disposing );
	}

	#region Component Designer generated code
	/// <summary>
	/// Required method for Designer support - do not modify 
	/// the contents of this method with the code editor.
	/// </summary>
	private void InitializeComponent()
	{
		this.tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
		this.tableLayoutPanelFillType = new System.Windows.Forms.TableLayoutPanel();
		this.radioButtonFillNoFill = new RadioButtonEx();
		this.radioButtonFillSolid = new RadioButtonEx();
		this.radioButtonFillGradient = new RadioButtonEx();
		this.radioButtonFillAuto = new RadioButtonEx();
		this.tableLayoutPanelGradient = new System.Windows.Forms.TableLayoutPanel();
		this.tableLayoutPanelGradientOptions = new System.Windows.Forms.TableLayoutPanel();
		this.labelGradientType = new System.Windows.Forms.Label();
		this.comboBoxGradientType = new System.Windows.Forms.ComboBox();
		this.labelGradientDirection = new System.Windows.Forms.Label();
		this.labelGradientAngle = new System.Windows.Forms.Label();
		this.numericUpDownGradientAngle = new System.Windows.Forms.NumericUpDown();
		this.labelGradientPreset = new System.Windows.Forms.Label();
		this.gradientTypePicker = new GradientPresetPicker();
		this.gradientDirectionPicker = new GradientDirectionPicker();
		this.tableLayoutPanelGradientStops = new System.Windows.Forms.TableLayoutPanel();
		this.trackBarGradientStopTransparency = new System.Windows.Forms.TrackBar();
		this.labelGradientStopTransparency = new System.Windows.Forms.Label();
		this.labelGradientStopColor = new System.Windows.Forms.Label();
		this.colorPickerGradientStop = new ColorPickerDropDown();
		this.labelGradientStopPosition = new System.Windows.Forms.Label();
		this.numericUpDownGradientStopPosition = new System.Windows.Forms.NumericUpDown();
		this.lineLabelGradientStops = new LabelSeparatorControl();
		this.tableLayoutPanelGradientStopButtons = new System.Windows.Forms.TableLayoutPanel();
		this.comboBoxGradientStops = new System.Windows.Forms.ComboBox();
		this.buttonGradientStopAdd = new Button();
		this.buttonGradientStopDelete = new Button();
		this.lineLabelGradientOptions = new LabelSeparatorControl();
		this.tableLayoutPanelSolid = new System.Windows.Forms.TableLayoutPanel();
		this.trackBarSolidTransparency = new System.Windows.Forms.TrackBar();
		this.labelSolidTransparency = new System.Windows.Forms.Label();
		this.labelSolidColor = new System.Windows.Forms.Label();
		this.lineLabelSolidOptions = new LabelSeparatorControl();
		this.colorPickerSolid = new ColorPickerDropDown();
		this.tableLayoutPanelMain.SuspendLayout();
		this.tableLayoutPanelFillType.SuspendLayout();
		this.tableLayoutPanelGradient.SuspendLayout();
		this.tableLayoutPanelGradientOptions.SuspendLayout();
		((System.ComponentModel.ISupportInitialize)(this.numericUpDownGradientAngle)).BeginInit();
		this.tableLayoutPanelGradientStops.SuspendLayout();
		((System.ComponentModel.ISupportInitialize)(this.trackBarGradientStopTransparency)).BeginInit();
		((System.ComponentModel.ISupportInitialize)(this.numericUpDownGradientStopPosition)).BeginInit();
		this.tableLayoutPanelGradientStopButtons.SuspendLayout();
		this.tableLayoutPanelSolid.SuspendLayout();
		((System.ComponentModel.ISupportInitialize)(this.trackBarSolidTransparency)).BeginInit();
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
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelSolid, 1, 0);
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
		this.tableLayoutPanelFillType.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
		this.tableLayoutPanelFillType.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
		this.tableLayoutPanelFillType.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
		this.tableLayoutPanelFillType.Controls.Add(this.radioButtonFillNoFill, 0, 0);
		this.tableLayoutPanelFillType.Controls.Add(this.radioButtonFillSolid, 0, 1);
		this.tableLayoutPanelFillType.Controls.Add(this.radioButtonFillGradient, 0, 2);
		this.tableLayoutPanelFillType.Controls.Add(this.radioButtonFillAuto, 0, 3);
		this.tableLayoutPanelFillType.Location = new System.Drawing.Point(11, 8);
		this.tableLayoutPanelFillType.Name = "tableLayoutPanelFillType";
		this.tableLayoutPanelFillType.RowCount = 4;
		this.tableLayoutPanelFillType.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelFillType.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelFillType.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelFillType.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelFillType.Size = new System.Drawing.Size(78, 92);
		this.tableLayoutPanelFillType.TabIndex = 0;
		// 
		// radioButtonFillNoFill
		// 
		this.radioButtonFillNoFill.AutoSize = true;
		this.radioButtonFillNoFill.Location = new System.Drawing.Point(3, 3);
		this.radioButtonFillNoFill.Name = "radioButtonFillNoFill";
		this.radioButtonFillNoFill.Size = new System.Drawing.Size(51, 17);
		this.radioButtonFillNoFill.TabIndex = 0;
		this.radioButtonFillNoFill.TabStop = true;
		this.radioButtonFillNoFill.Text = "&None";
		this.radioButtonFillNoFill.UseVisualStyleBackColor = true;
		this.radioButtonFillNoFill.CheckedChanged += new System.EventHandler(this.OnRadioButtonFillChecked);
		// 
		// radioButtonFillSolid
		// 
		this.radioButtonFillSolid.AutoSize = true;
		this.radioButtonFillSolid.Location = new System.Drawing.Point(3, 26);
		this.radioButtonFillSolid.Name = "radioButtonFillSolid";
		this.radioButtonFillSolid.Size = new System.Drawing.Size(48, 17);
		this.radioButtonFillSolid.TabIndex = 1;
		this.radioButtonFillSolid.TabStop = true;
		this.radioButtonFillSolid.Text = "&Solid";
		this.radioButtonFillSolid.UseVisualStyleBackColor = true;
		this.radioButtonFillSolid.CheckedChanged += new System.EventHandler(this.OnRadioButtonFillChecked);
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
		this.radioButtonFillGradient.CheckedChanged += new System.EventHandler(this.OnRadioButtonFillChecked);
		// 
		// radioButtonFillAuto
		// 
		this.radioButtonFillAuto.AutoSize = true;
		this.radioButtonFillAuto.Location = new System.Drawing.Point(3, 72);
		this.radioButtonFillAuto.Name = "radioButtonFillAuto";
		this.radioButtonFillAuto.Size = new System.Drawing.Size(72, 17);
		this.radioButtonFillAuto.TabIndex = 3;
		this.radioButtonFillAuto.TabStop = true;
		this.radioButtonFillAuto.Text = "A&utomatic";
		this.radioButtonFillAuto.UseVisualStyleBackColor = true;
		this.radioButtonFillAuto.CheckedChanged += new System.EventHandler(this.OnRadioButtonFillChecked);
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
		this.tableLayoutPanelGradient.Location = new System.Drawing.Point(385, 8);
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
		this.tableLayoutPanelGradient.Size = new System.Drawing.Size(284, 461);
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
		this.tableLayoutPanelGradientOptions.Controls.Add(this.gradientTypePicker, 1, 0);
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
		this.comboBoxGradientType.SelectedIndexChanged += new System.EventHandler(this.OnTwoColorGradientTypeChanged);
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
		this.labelGradientPreset.Size = new System.Drawing.Size(40, 13);
		this.labelGradientPreset.TabIndex = 0;
		this.labelGradientPreset.Text = "P&reset:";
		// 
		// gradientTypePicker
		// 
		this.gradientTypePicker.Location = new System.Drawing.Point(61, 3);
		this.gradientTypePicker.Name = "gradientPresetPicker";
		this.gradientTypePicker.Size = new System.Drawing.Size(120, 21);
		this.gradientTypePicker.TabIndex = 1;
		this.gradientTypePicker.Text = "gradientPresetPickerDropDown1";
		this.gradientTypePicker.AddValueChanged(new System.EventHandler(this.OnPickerValueChanged));
		// 
		// gradientDirectionPicker
		// 
		this.gradientDirectionPicker.Location = new System.Drawing.Point(61, 57);
		this.gradientDirectionPicker.Name = "gradientDirectionPicker";
		this.gradientDirectionPicker.Size = new System.Drawing.Size(120, 21);
		this.gradientDirectionPicker.TabIndex = 5;
		this.gradientDirectionPicker.Text = "gradientDirectionPickerDropDown1";
		this.gradientDirectionPicker.AddValueChanged(new System.EventHandler(this.OnPickerValueChanged));
		// 
		// tableLayoutPanelGradientStops
		// 
		this.tableLayoutPanelGradientStops.AutoSize = true;
		this.tableLayoutPanelGradientStops.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelGradientStops.ColumnCount = 2;
		this.tableLayoutPanelGradientStops.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelGradientStops.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelGradientStops.Controls.Add(this.trackBarGradientStopTransparency, 1, 3);
		this.tableLayoutPanelGradientStops.Controls.Add(this.labelGradientStopTransparency, 0, 3);
		this.tableLayoutPanelGradientStops.Controls.Add(this.labelGradientStopColor, 0, 1);
		this.tableLayoutPanelGradientStops.Controls.Add(this.colorPickerGradientStop, 1, 1);
		this.tableLayoutPanelGradientStops.Controls.Add(this.labelGradientStopPosition, 0, 0);
		this.tableLayoutPanelGradientStops.Controls.Add(this.numericUpDownGradientStopPosition, 1, 0);
		this.tableLayoutPanelGradientStops.Location = new System.Drawing.Point(3, 208);
		this.tableLayoutPanelGradientStops.Name = "tableLayoutPanelGradientStops";
		this.tableLayoutPanelGradientStops.RowCount = 4;
		this.tableLayoutPanelGradientStops.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelGradientStops.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelGradientStops.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
		this.tableLayoutPanelGradientStops.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelGradientStops.Size = new System.Drawing.Size(244, 114);
		this.tableLayoutPanelGradientStops.TabIndex = 4;
		// 
		// trackBarGradientStopTransparency
		// 
		this.trackBarGradientStopTransparency.Location = new System.Drawing.Point(81, 66);
		this.trackBarGradientStopTransparency.Maximum = 100;
		this.trackBarGradientStopTransparency.Name = "trackBarGradientStopTransparency";
		this.trackBarGradientStopTransparency.Size = new System.Drawing.Size(160, 45);
		this.trackBarGradientStopTransparency.TabIndex = 5;
		this.trackBarGradientStopTransparency.TickFrequency = 10;
		this.trackBarGradientStopTransparency.ValueChanged += new System.EventHandler(this.OnTextChanged);
		// 
		// labelGradientStopTransparency
		// 
		this.labelGradientStopTransparency.AutoSize = true;
		this.labelGradientStopTransparency.Location = new System.Drawing.Point(3, 71);
		this.labelGradientStopTransparency.Margin = new System.Windows.Forms.Padding(3, 8, 0, 0);
		this.labelGradientStopTransparency.Name = "labelGradientStopTransparency";
		this.labelGradientStopTransparency.Size = new System.Drawing.Size(75, 13);
		this.labelGradientStopTransparency.TabIndex = 4;
		this.labelGradientStopTransparency.Text = "&Transparency:";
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
		this.colorPickerGradientStop.Location = new System.Drawing.Point(81, 29);
		this.colorPickerGradientStop.Name = "colorPickerGradientStop";
		this.colorPickerGradientStop.Size = new System.Drawing.Size(160, 21);
		this.colorPickerGradientStop.TabIndex = 3;
		this.colorPickerGradientStop.Text = "colorPickerDropDown1";
		this.colorPickerGradientStop.AddValueChanged(new System.EventHandler(this.OnPickerValueChanged));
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
		this.numericUpDownGradientStopPosition.Location = new System.Drawing.Point(81, 3);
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
		this.lineLabelGradientStops.Size = new System.Drawing.Size(278, 15);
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
		this.comboBoxGradientStops.SelectedIndexChanged += new System.EventHandler(this.OnTwoColorGradientTypeChanged);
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
		this.buttonGradientStopAdd.Click += new System.EventHandler(this.OnButtonGradientStopClick);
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
		this.buttonGradientStopDelete.Click += new System.EventHandler(this.OnButtonGradientStopClick);
		// 
		// lineLabelGradientOptions
		// 
		this.tableLayoutPanelGradient.SetColumnSpan(this.lineLabelGradientOptions, 2);
		this.lineLabelGradientOptions.Dock = System.Windows.Forms.DockStyle.Top;
		this.lineLabelGradientOptions.Location = new System.Drawing.Point(3, 3);
		this.lineLabelGradientOptions.Name = "lineLabelGradientOptions";
		this.lineLabelGradientOptions.Size = new System.Drawing.Size(278, 15);
		this.lineLabelGradientOptions.TabIndex = 0;
		this.lineLabelGradientOptions.Text = "Fill options";
		// 
		// tableLayoutPanelSolid
		// 
		this.tableLayoutPanelSolid.ColumnCount = 3;
		this.tableLayoutPanelSolid.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelSolid.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		this.tableLayoutPanelSolid.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
		this.tableLayoutPanelSolid.Controls.Add(this.trackBarSolidTransparency, 1, 4);
		this.tableLayoutPanelSolid.Controls.Add(this.labelSolidTransparency, 0, 4);
		this.tableLayoutPanelSolid.Controls.Add(this.labelSolidColor, 0, 2);
		this.tableLayoutPanelSolid.Controls.Add(this.lineLabelSolidOptions, 0, 0);
		this.tableLayoutPanelSolid.Controls.Add(this.colorPickerSolid, 1, 2);
		this.tableLayoutPanelSolid.Dock = System.Windows.Forms.DockStyle.Fill;
		this.tableLayoutPanelSolid.Location = new System.Drawing.Point(95, 8);
		this.tableLayoutPanelSolid.Name = "tableLayoutPanelSolid";
		this.tableLayoutPanelSolid.RowCount = 5;
		this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
		this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
		this.tableLayoutPanelSolid.RowStyles.Add(new System.Windows.Forms.RowStyle());
		this.tableLayoutPanelSolid.Size = new System.Drawing.Size(284, 461);
		this.tableLayoutPanelSolid.TabIndex = 1;
		// 
		// trackBarSolidTransparency
		// 
		this.trackBarSolidTransparency.Location = new System.Drawing.Point(81, 66);
		this.trackBarSolidTransparency.Maximum = 100;
		this.trackBarSolidTransparency.Name = "trackBarSolidTransparency";
		this.trackBarSolidTransparency.Size = new System.Drawing.Size(160, 45);
		this.trackBarSolidTransparency.TabIndex = 4;
		this.trackBarSolidTransparency.TickFrequency = 10;
		this.trackBarSolidTransparency.ValueChanged += new System.EventHandler(this.OnTextChanged);
		// 
		// labelSolidTransparency
		// 
		this.labelSolidTransparency.AutoSize = true;
		this.labelSolidTransparency.Location = new System.Drawing.Point(3, 71);
		this.labelSolidTransparency.Margin = new System.Windows.Forms.Padding(3, 8, 0, 0);
		this.labelSolidTransparency.Name = "labelSolidTransparency";
		this.labelSolidTransparency.Size = new System.Drawing.Size(75, 13);
		this.labelSolidTransparency.TabIndex = 3;
		this.labelSolidTransparency.Text = "&Transparency:";
		// 
		// labelSolidColor
		// 
		this.labelSolidColor.Anchor = System.Windows.Forms.AnchorStyles.Left;
		this.labelSolidColor.AutoSize = true;
		this.labelSolidColor.Location = new System.Drawing.Point(3, 33);
		this.labelSolidColor.Name = "labelSolidColor";
		this.labelSolidColor.Size = new System.Drawing.Size(34, 13);
		this.labelSolidColor.TabIndex = 1;
		this.labelSolidColor.Text = "&Color:";
		// 
		// lineLabelSolidOptions
		// 
		this.tableLayoutPanelSolid.SetColumnSpan(this.lineLabelSolidOptions, 3);
		this.lineLabelSolidOptions.Dock = System.Windows.Forms.DockStyle.Top;
		this.lineLabelSolidOptions.Location = new System.Drawing.Point(3, 3);
		this.lineLabelSolidOptions.Name = "lineLabelSolidOptions";
		this.lineLabelSolidOptions.Size = new System.Drawing.Size(278, 15);
		this.lineLabelSolidOptions.TabIndex = 0;
		this.lineLabelSolidOptions.Text = "Fill options";
		// 
		// colorPickerSolid
		// 
		this.colorPickerSolid.Dock = System.Windows.Forms.DockStyle.Fill;
		this.colorPickerSolid.Location = new System.Drawing.Point(81, 29);
		this.colorPickerSolid.Name = "colorPickerSolid";
		this.colorPickerSolid.Size = new System.Drawing.Size(160, 21);
		this.colorPickerSolid.TabIndex = 2;
		this.colorPickerSolid.Text = "colorPickerSolid";
		this.colorPickerSolid.AddValueChanged(new System.EventHandler(this.OnPickerValueChanged));
		// 
		// PanelFill
		// 
		this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.Controls.Add(this.tableLayoutPanelMain);
		this.Name = "PanelFill";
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
		((System.ComponentModel.ISupportInitialize)(this.trackBarGradientStopTransparency)).EndInit();
		((System.ComponentModel.ISupportInitialize)(this.numericUpDownGradientStopPosition)).EndInit();
		this.tableLayoutPanelGradientStopButtons.ResumeLayout(false);
		this.tableLayoutPanelGradientStopButtons.PerformLayout();
		this.tableLayoutPanelSolid.ResumeLayout(false);
		this.tableLayoutPanelSolid.PerformLayout();
		((System.ComponentModel.ISupportInitialize)(this.trackBarSolidTransparency)).EndInit();
		this.ResumeLayout(false);

	}
	#endregion

	/// <summary>
	/// Both accumulators wrap their numeric boxes with fixed ranges, and apply reads the angle and
	/// stop position through them.
	/// </summary>
	private NumericAccumulator accumulatorGradientAngle;
	private NumericAccumulator accumulatorGradientStopPosition;
	/// <summary>
	/// Stops cached by the latest gradient refresh, and cleared when the gradient has no stops.
	/// </summary>
	private List<GradientModel.Stop> gradientStops;
	/// <summary>
	/// The stop index to select after an add or delete, or -1 when none is pending.
	/// </summary>
	private int targetGradientStopIndex;
	private IContainer components;
	private TableLayoutPanel tableLayoutPanelMain;
	private TableLayoutPanel tableLayoutPanelFillType;
	private RadioButtonEx radioButtonFillNoFill;
	private RadioButtonEx radioButtonFillGradient;
	private RadioButtonEx radioButtonFillSolid;
	private RadioButtonEx radioButtonFillAuto;
	private TableLayoutPanel tableLayoutPanelGradient;
	private TableLayoutPanel tableLayoutPanelGradientOptions;
	private Label labelGradientType;
	private ComboBox comboBoxGradientType;
	private Label labelGradientDirection;
	private Label labelGradientAngle;
	private NumericUpDown numericUpDownGradientAngle;
	private TableLayoutPanel tableLayoutPanelGradientStops;
	private ComboBox comboBoxGradientStops;
	private TrackBar trackBarGradientStopTransparency;
	private Label labelGradientStopTransparency;
	private TableLayoutPanel tableLayoutPanelGradientStopButtons;
	private Button buttonGradientStopAdd;
	private Button buttonGradientStopDelete;
	private Label labelGradientStopColor;
	private ColorPickerDropDown colorPickerGradientStop;
	private Label labelGradientStopPosition;
	private NumericUpDown numericUpDownGradientStopPosition;
	private LabelSeparatorControl lineLabelGradientStops;
	private LabelSeparatorControl lineLabelGradientOptions;
	private TableLayoutPanel tableLayoutPanelSolid;
	private TrackBar trackBarSolidTransparency;
	private Label labelSolidTransparency;
	private Label labelSolidColor;
	private LabelSeparatorControl lineLabelSolidOptions;
	private ColorPickerDropDown colorPickerSolid;
	private Label labelGradientPreset;
	/// <summary>
	/// Drives PresetGradient and is a GradientPresetPicker despite its field name.
	/// </summary>
	private GradientPresetPicker gradientTypePicker;
	private GradientDirectionPicker gradientDirectionPicker;
}

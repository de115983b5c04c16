/*
 * Binds Windows Forms controls to the workbook selection through UIUpdater subclasses for chart
 * types, cell protection and several shape properties. Each editor reads the current selection
 * from GetState in UpdateUI and writes it into its controls. Control events pass the changed
 * control to CommandApplied. UpdateCommand compares its argument with each control by reference,
 * sets only the matching property on a new command, and hands that command to TryApply.
 * InternalUpdate enables or disables the host control from a flag in the same state. The file also
 * has a name combo box that defers to a FormulaBar, and a list control whose selection is read by
 * Scaling or Kind.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Charts;
using SpreadsheetGear.Shapes;

#region ChartEditorBase

/// <summary>
/// Base for chart editors: ChartSelected and Chart are read from GetState on each access, so they
/// follow the current selection rather than a stored copy.
/// </summary>
internal abstract class ChartEditorBase : UIUpdater
{
	#region Constructor

	#region ChartEditorBase

	internal ChartEditorBase(UIManager uiManager, Control control)
		: base(uiManager, control)
	{
	}

	#endregion

	#region ChartEditorBase

	internal ChartEditorBase(UIManager uiManager, Control control, ErrorProvider errorProvider)
		: base(uiManager, control, errorProvider)			
	{
	}

	#endregion

	#endregion

	#region Properties

	#region ChartSelected

	internal bool ChartSelected
	{
		get { return GetState().ChartSelected; }
	}

	#endregion

	#region Chart

	internal IChart Chart
	{
		get { return GetState().Chart; }
	}

	#endregion

	#endregion

	#region Implementation of UIUpdater

	#region InternalUpdate

	/// <summary>
	/// A null Control is skipped, so an editor can run without a host control; otherwise the host
	/// is enabled only while EnableChartTypes is true.
	/// </summary>
	internal override void InternalUpdate()
	{
		if (Control != null)
			Control.Enabled = GetState().EnableChartTypes;
	}

	#endregion

	#endregion

	#region ChartTypeEditor

	/// <summary>
	/// Two controls drive each other here: the category list picks which chart types the gallery
	/// shows, and a gallery pick builds and applies a chart type command.
	/// </summary>
	internal class ChartTypeEditor : ChartEditorBase
	{
		#region Member Variables

		ChartTypeGallery _gallery;
		ListBox _typeDesc;

		#endregion
		#region Constructor

		#region ChartTypeEditor

		internal ChartTypeEditor(
			UIManager uiManager,
			Control control,
			ListBox typeDesc,
			ChartTypeGallery gallery)
			: base(uiManager, control)
		{
			_typeDesc = typeDesc;
			_gallery = gallery;

			// The list is filled before the handlers are attached, so populating it raises no
			// Category_Changed.
			ControlHelpers.Add(_typeDesc, ControlHelpers.GetItems(ControlHelpers.ChartTypeCategoryList));

			// Need to update the UI as necessary.
			_typeDesc.SelectedIndexChanged += new System.EventHandler(Category_Changed);
			_gallery.SelectionChanged += new EventHandler(Selection_Changed);
		}

		#endregion

		#endregion
		#region Implementation of UIUpdater

		#region UpdateUI

		/// <summary>
		/// The command must be stored before base.Update runs, because UpdateUI reads
		/// CurrentChartType from this.Command; in the other order the old command's type would be
		/// shown.
		/// </summary>
		internal void Type_Changed(ChartTypeCommand command)
		{
			this.Command = command;
			base.Update();
		}

		internal override void UpdateUI()
		{
			ShowChartType(this.Command.CurrentChartType());
		}

		#endregion

		#region UpdateCommand

		/// <summary>
		/// Nothing happens until the gallery holds a value. If TryApply returns false, the display
		/// is rebuilt from the category text and the command's current chart type, so the gallery
		/// does not keep showing a type that was not applied.
		/// </summary>
		internal override void UpdateCommand(object controlValueChanged)
		{
			if (_gallery.HasValue)
			{
				ChartType ct = _gallery.Value;
				SpreadsheetGear.Commands.Command newCmd = this.Command.GetCommand(ct);
				if (!base.TryApply(newCmd))
					ShowChartType(TypeCategory, this.Command.CurrentChartType());
			}				
		}

		#endregion

		#endregion

		#region Event Handlers

		#region Selection_Changed

		private void Selection_Changed(object sender, System.EventArgs e)
		{
			base.CommandApplied(sender);
		}

		#endregion

		#region Category_Changed

		/// <summary>
		/// Changing the category only refills the gallery; no command is built until a gallery item
		/// is selected.
		/// </summary>
		private void Category_Changed(object sender, EventArgs e)
		{
			_gallery.SetType(TypeCategory);
		}

		#endregion

		#endregion

		#region Properties

		#region TypeCategory

		/// <summary>
		/// Derived from the list box text, so it reflects whatever description is showing,
		/// including one set by ShowChartType.
		/// </summary>
		ChartTypeCategory TypeCategory
		{
			get { return ControlHelpers.GetTypeCategory(_typeDesc.Text); }
		}

		#endregion

		#endregion

		#region Private/Internal Methods

		#region ShowChartType

		/// <summary>
		/// An empty description marks a chart type with no listed category. In that case the list
		/// selection is cleared, the gallery is set to None and reset, and the method returns
		/// before the two-argument overload runs.
		/// </summary>
		private void ShowChartType(ChartType newChartType)
		{
			ChartTypeCategory category = ControlHelpers.GetTypeCategory(newChartType);
			if (ControlHelpers.GetDescription(category).Length == 0)
			{
				_typeDesc.SelectedIndex = -1;
				_gallery.SetType(ChartTypeCategory.None);
				_gallery.Reset();
				return;
			}
			ShowChartType(category, newChartType);
		}

		/// <summary>
		/// The steps run in order: show the category text, load that category into the gallery,
		/// then move to the page for newChartType.
		/// </summary>
		private void ShowChartType(ChartTypeCategory newCategory, ChartType newChartType)
		{
			_typeDesc.Text = ControlHelpers.GetDescription(newCategory);
			_gallery.SetType(newCategory);
			_gallery.SetPage(newChartType);
		}

		#endregion

		#endregion
	}

	#endregion
}

#endregion

#region ProtectionEditorBase

/// <summary>
/// Base for editors over the selected cell range; the host control follows the EnableProtection
/// flag.
/// </summary>
abstract class ProtectionEditorBase : UIUpdater
{
	#region Constructor, Internal

	internal ProtectionEditorBase(UIManager uiManager, Control control)
		: base(uiManager, control)
	{
	}

	internal ProtectionEditorBase(UIManager uiManager, Control control, ErrorProvider errorProvider)
		: base(uiManager, control, errorProvider)
	{
	}

	#endregion

	#region Internal Properties

	internal bool ControlSelected
	{
		get { return GetState().RangeSelected; }
	}

	internal IRange ControlRange
	{
		get { return GetState().Range; }
	}

	#endregion

	#region Implementation of UIUpdater

	internal override void InternalUpdate()
	{
		if (Control != null)
			Control.Enabled = GetState().EnableProtection;
	}

	#endregion

	#region ProtectionCheckBoxEditor

	/// <summary>
	/// Both tri-state boxes share one handler; UpdateCommand tells them apart by comparing the
	/// sender with each field.
	/// </summary>
	internal class ProtectionCheckBoxEditor : ProtectionEditorBase
	{
		#region Member Variables

		TriStateCheckBox _locked;
		TriStateCheckBox _hidden;

		#endregion
		#region Constructor

		internal ProtectionCheckBoxEditor(UIManager uiManager, Control control, TriStateCheckBox locked, TriStateCheckBox hidden)
			: base(uiManager, control)
		{
			_locked = locked;
			_hidden = hidden;

			_locked.CheckStateChanged += new System.EventHandler(Locked_CheckedChanged);
			_hidden.CheckStateChanged += new System.EventHandler(Locked_CheckedChanged);
		}

		void Locked_CheckedChanged(object sender, System.EventArgs e)
		{
			CommandApplied(sender);
		}

		#endregion
		#region Implementation of UIUpdater

		/// <summary>
		/// With no range selected, both boxes show unchecked as defined values. Otherwise the
		/// Defined flags travel with each value to ControlHelpers.Update. The last argument is true
		/// for both boxes here.
		/// </summary>
		internal override void UpdateUI()
		{
			bool locked, lockedDefined, hidden, hiddenDefined;

			if (ControlSelected)
			{
				locked = ControlRange.Locked;
				lockedDefined = ControlRange.LockedDefined;
				hidden = ControlRange.FormulaHidden;
				hiddenDefined = ControlRange.FormulaHiddenDefined;
			}
			else
			{
				locked = false;
				lockedDefined = true;
				hidden = false;
				hiddenDefined = true;
			}

			ControlHelpers.Update(_locked, locked, lockedDefined, true);
			ControlHelpers.Update(_hidden, hidden, hiddenDefined, true);
		}

		/// <summary>
		/// Only the property for the box that changed is set, so the other protection setting is
		/// not written from a box that may show a mixed state.
		/// </summary>
		internal override void UpdateCommand(object controlValueChanged)
		{
			if (ControlSelected)
			{
				RangeCommands.ProtectionCommand newCmd = new RangeCommands.ProtectionCommand(ControlRange);

				if (controlValueChanged == _locked)
					newCmd.Locked = _locked.Checked;
				else if (controlValueChanged == _hidden)
					newCmd.FormulaHidden = _hidden.Checked;

				TryApply(newCmd);					
			}
		}

		#endregion
	}

	#endregion
}

#endregion

#region ShapeEditorBase

/// <summary>
/// Base for shape editors; the selection, capabilities and shape range all come from GetState when
/// each property is read.
/// </summary>
abstract class ShapeEditorBase : UIUpdater
{
	#region Constructor, Internal

	internal ShapeEditorBase(UIManager uiManager, Control control)
		: base(uiManager, control)
	{
	}

	internal ShapeEditorBase(UIManager uiManager, Control control, ErrorProvider errorProvider)
		: base(uiManager, control, errorProvider)
	{
	}

	#endregion

	#region Internal Properties

	internal bool ControlSelected
	{
		get { return GetState().ShapeSelected; }
	}

	/// <summary>
	/// Reached through the implementation object of the selected shape range, so it needs a shape
	/// selection to exist.
	/// </summary>
	internal ShapeContainer Container
	{
		get { return ShapeRangeHelpers.GetImpl(ControlRange).GetContainer(); }
	}

	internal ShapeCapabilities Capabilities
	{
		get	{ return GetState().ShapeCapabilities; }
	}

	internal SpreadsheetGear.Shapes.IShapeRange ControlRange
	{
		get { return GetState().ShapeRange; }
	}

	/// <summary>
	/// The &amp;&amp; short-circuits, so GetImpl is not called when no shape is selected.
	/// </summary>
	internal bool HasChart
	{
		get { return ControlSelected && ( ShapeRangeHelpers.GetImpl(ControlRange).GetChart() != null ); }
	}

	#endregion

	#region Implementation of UIUpdater

	internal override void InternalUpdate()
	{
		if (Control != null)
			Control.Enabled = GetState().EnableShapes;
	}

	#endregion

	#region ShapeAutoTypeEditor

	/// <summary>
	/// Shows the auto shape type of the selected shapes in a picker and applies a picked type as an
	/// AutoShapeTypeCommand.
	/// </summary>
	internal class ShapeAutoTypeEditor : ShapeEditorBase
	{
		#region Member Variables

		AutoShapePicker _autoShapeType;

		#endregion
		#region Constructor

		internal ShapeAutoTypeEditor(UIManager uiManager, Control control, AutoShapePicker autoshapeTypes)
			: base(uiManager, control)
		{
			_autoShapeType = autoshapeTypes;

			_autoShapeType.SelectedAutoShapeTypeChanged += new System.EventHandler(AutoShapeType_SelectedAutoShapeValueChanged);
		}

		#endregion
		#region Implementation of UIUpdater

		/// <summary>
		/// When nothing is selected or the shapes differ, autoShapeTypeDefined is false and the
		/// picker is cleared with ResetSelection; the Mixed value set in the else branch is never
		/// written to the picker.
		/// </summary>
		internal override void UpdateUI()
		{
			SpreadsheetGear.Shapes.AutoShapeType sat;
			bool autoShapeTypeDefined;

			if (ControlSelected)
			{
				sat = ControlRange.AutoShapeType;
				autoShapeTypeDefined = ControlRange.AutoShapeTypeDefined;
			}
			else
			{
				sat = SpreadsheetGear.Shapes.AutoShapeType.Mixed;
				autoShapeTypeDefined = false;
			}

			if (autoShapeTypeDefined)
				_autoShapeType.SelectedAutoShapeType = sat;
			else
				_autoShapeType.ResetSelection();
		}

		/// <summary>
		/// The command starts from the selected range, and its AutoShapeType is set only when the
		/// picker raised the change.
		/// </summary>
		internal override void UpdateCommand(object controlValueChanged)
		{
			if (ControlSelected)
			{
				ShapeCommands.AutoShapeTypeCommand newCmd =
					new ShapeCommands.AutoShapeTypeCommand(ControlRange);
				if (controlValueChanged == _autoShapeType)
					newCmd.AutoShapeType = _autoShapeType.SelectedAutoShapeType;
				TryApply(newCmd);
			}
		}

		#endregion

		#region Event Handlers

		void AutoShapeType_SelectedAutoShapeValueChanged(object sender, System.EventArgs e)
		{
			CommandApplied(sender);
		}

		#endregion
	}		

	#endregion

	#region ShapeControlEditor

	/// <summary>
	/// Edits properties of a selected form control. Each TextBox or NumericUpDown is wrapped in a
	/// TextValue or NumberValue created by AddText or AddNumber. The three option buttons map to
	/// Value 0, 1 and 2.
	/// </summary>
	internal class ShapeControlEditor : ShapeEditorBase
	{
		#region Member Variables

		TextBox _text;
		TextBox _linkedCell;
		TextBox _listFillRange;
		TextBox _dropDownLines;
		NumericUpDown _min;
		NumericUpDown _max;
		NumericUpDown _smallChange;
		NumericUpDown _largeChange;
		TextValue _textValue;
		TextValue _linkedCellValue;
		TextValue _listFillRangeValue;
		NumberValue _dropDownLinesValue;
		NumberValue _minValue;
		NumberValue _maxValue;
		NumberValue _smallChangeValue;
		NumberValue _largeChangeValue;
		List<OptionRadioButton> _checkboxes;

		#endregion
		#region Constructor

		internal ShapeControlEditor(UIManager uiManager, Control control,
						  ErrorProvider errorProvider,
						  TextBox text, TextBox linkedCell, TextBox listFillRange, TextBox dropDownLines,
						  NumericUpDown min, NumericUpDown max, NumericUpDown smallChange, NumericUpDown largeChange,
						  List<OptionRadioButton> checkboxes)
			: base(uiManager, control, errorProvider)
		{
			_text = text;
			_linkedCell = linkedCell;
			_listFillRange = listFillRange;
			_dropDownLines = dropDownLines;

			_textValue = AddText(_text, true);
			_linkedCellValue = AddText(_linkedCell, true);
			_listFillRangeValue = AddText(_listFillRange, true);
			// Drop-down lines is registered as an Integer kind, the scroll fields as Decimal kind;
			// this matches GetInteger and GetValue in UpdateCommand.
			_dropDownLinesValue = AddNumber(dropDownLines, NumberKind.Integer, 0.0, 30000.0);
			_min = min;
			_minValue = AddNumber(min, NumberKind.Decimal, 0.0, 0.0);
			_max = max;
			_maxValue = AddNumber(max, NumberKind.Decimal, 0.0, 0.0);
			_smallChange = smallChange;
			_smallChangeValue = AddNumber(smallChange, NumberKind.Decimal, 0.0, 0.0);
			_largeChange = largeChange;
			_largeChangeValue = AddNumber(largeChange, NumberKind.Decimal, 0.0, 0.0);
			_checkboxes = checkboxes;

			// UpdateUI and UpdateCommand index entries 0 to 2, so the list needs at least three
			// buttons.
			for (int i = 0; i < checkboxes.Count; i++)
				_checkboxes[i].CheckedChanged += new EventHandler(Properties_Changed);
		}

		#endregion
		#region Implementation of UIUpdater

		/// <summary>
		/// Every field starts empty and is filled only when the matching capability bit is set, so
		/// fields the shape does not support show blank. LargeChange is read only inside the
		/// ScrollRange branch.
		/// </summary>
		internal override void UpdateUI()
		{
			string text = "";
			string linkedCell = "";
			string listFillRange = "";
			string dropDownLines = "";
			string scrollMin = "";
			string scrollMax = "";
			string scrollChange = "";
			string scrollLargeChange = "";
			int value = 0;
			bool valueDefined = false;

			if (ControlSelected)
			{
				ShapeCapabilities st = Capabilities;
				SpreadsheetGear.Shapes.IControlFormat cf = ControlFormat;				

				if((st & ShapeCapabilities.Text) != 0)
					text = ControlRange.TextFrame.Characters.Text;
				if((st & ShapeCapabilities.LinkedCell) != 0)
					linkedCell = cf.LinkedCell;
				if((st & ShapeCapabilities.ListFillRange) != 0)
					listFillRange = cf.ListFillRange;
				if((st & ShapeCapabilities.DropDownLines) != 0)
					dropDownLines = cf.DropDownLines.ToString();
				if((st & ShapeCapabilities.ScrollRange) != 0)
				{
					scrollMin = cf.Min.ToString();
					scrollMax = cf.Max.ToString();
					scrollChange = cf.SmallChange.ToString();
					
					if((st & ShapeCapabilities.ScrollLargeValue) != 0)
						scrollLargeChange = cf.LargeChange.ToString();
				}
				if((st & ShapeCapabilities.Value) != 0)
				{
					// The cast truncates: a Value of 1.7 becomes 1 and selects the second button.
					value = (int)cf.Value;
					valueDefined = true;
				}
		
			}			

			_textValue.SetText(text);
			_linkedCellValue.SetText(linkedCell);
			_listFillRangeValue.SetText(listFillRange);
			_dropDownLinesValue.SetText(dropDownLines);
			_minValue.SetText(scrollMin);
			_maxValue.SetText(scrollMax);
			_smallChangeValue.SetText(scrollChange);
			_largeChangeValue.SetText(scrollLargeChange);

			// Cases 0 and 2 select the first and third buttons; 1 and any other number select the
			// second. For example, a value of 5 falls to default and checks _checkboxes[1]. With
			// no Value capability, all buttons are unchecked.
			if (valueDefined)
			{
				switch (value)
				{
					case 0: _checkboxes[0].Checked = true; break;
					case 1:
					default: _checkboxes[1].Checked = true; break;
					case 2: _checkboxes[2].Checked = true; break;
				}
			}
			else
			{
				for (int i = 0; i < _checkboxes.Count; i++)
					_checkboxes[i].Checked = false;
			}

			// The modified flags are cleared after SetText, so text written here is not taken as a
			// user edit.
			_textValue.ResetModified();
			_linkedCellValue.ResetModified();
			_listFillRangeValue.ResetModified();
			_dropDownLinesValue.ResetModified();
			_minValue.ResetModified();
			_maxValue.ResetModified();
			_smallChangeValue.ResetModified();
			_largeChangeValue.ResetModified();
		}

		/// <summary>
		/// A text edit is written straight to the shape's TextFrame and returns without building a
		/// command or calling TryApply. Every other control sets one property on a
		/// ControlPropertiesCommand. Option buttons also raise CheckedChanged when they are
		/// unchecked, and the Checked tests mean only the newly checked button sets Value.
		/// </summary>
		internal override void UpdateCommand(object controlValueChanged)
		{
			if (ControlSelected)
			{
				if (controlValueChanged == _text)
				{
					ControlRange.TextFrame.Characters.Text = _textValue.GetText();
					return;
				}

				ShapeCommands.ControlPropertiesCommand cmd = new ShapeCommands.ControlPropertiesCommand(ControlRange);
				if (controlValueChanged == _linkedCell)
					cmd.LinkedCell = _linkedCellValue.GetText();
				else if (controlValueChanged == _listFillRange)
					cmd.ListFillRange = _listFillRangeValue.GetText();
				else if (controlValueChanged == _dropDownLines)
					cmd.DropDownLines = _dropDownLinesValue.GetInteger();
				else if (controlValueChanged == _min)
					cmd.Min = _minValue.GetValue();
				else if (controlValueChanged == _max)
					cmd.Max = _maxValue.GetValue();
				else if (controlValueChanged == _smallChange)
					cmd.SmallChange = _smallChangeValue.GetValue();
				else if (controlValueChanged == _largeChange)
					cmd.LargeChange = _largeChangeValue.GetValue();
				else if (controlValueChanged == _checkboxes[0] && _checkboxes[0].Checked)
					cmd.Value = 0.0;
				else if (controlValueChanged == _checkboxes[1] && _checkboxes[1].Checked)
					cmd.Value = 1.0;
				else if (controlValueChanged == _checkboxes[2] && _checkboxes[2].Checked)
					cmd.Value = 2.0;

				TryApply(cmd);
			}				
		}

		/// <summary>
		/// Returns true for the text box and for the linked cell and list fill range boxes when the
		/// assignment succeeds. Those two values are written straight to ControlFormat, and only
		/// when they differ from the stored string. Any exception returns false: for example, a
		/// sender that is not a TextBox gives null from the as cast, t1.Text throws, and the catch
		/// returns false.
		/// </summary>
		internal override bool TextBoxControlRangeEvaluator(object textboxValueChanged)
		{
			bool failed = true;

			try
			{
				TextBox t1 = textboxValueChanged as TextBox;
				string range = t1.Text;

				if (t1 == _text)
					failed = true;
				else if (t1 == _linkedCell)
				{
					if (ControlSelected)
					{
						SpreadsheetGear.Shapes.IControlFormat cf = ControlFormat;

						if (!string.Equals(cf.LinkedCell, range))
							cf.LinkedCell = range;
					}
				}
				else if (t1 == _listFillRange)
				{
					if (ControlSelected)
					{
						SpreadsheetGear.Shapes.IControlFormat cf = ControlFormat;

						if (!string.Equals(cf.ListFillRange, range))
							cf.ListFillRange = range;
					}
				}
			}
			catch (Exception)
			{
				failed = false;
			}

			return failed;
		}

		#endregion

		#region Event Handlers

		void Properties_Changed(object sender, EventArgs e)
		{
			CommandApplied(sender);
		}

		#endregion
		#region Properties

		/// <summary>
		/// Reads the first shape of the range, so with several shapes selected only index 0 is
		/// shown and edited here.
		/// </summary>
		SpreadsheetGear.Shapes.IControlFormat ControlFormat
		{
			get { return Shape.ControlFormat; }
		}

		SpreadsheetGear.Shapes.IShape Shape
		{
			get { return ControlRange[0]; }
		}

		#endregion
	}

	#endregion

	#region ShapePlacementEditor

	/// <summary>
	/// Option buttons 0, 1 and 2 stand for Move, MoveAndSize and FreeFloating, and a tri-state box
	/// edits PrintObject.
	/// </summary>
	internal class ShapePlacementEditor : ShapeEditorBase
	{
		#region Member Variables

		List<OptionRadioButton> _radioButtons;
		TriStateCheckBox _print;			

		#endregion
		#region Constructor

		internal ShapePlacementEditor(UIManager uiManager, Control control, List<OptionRadioButton> radioButtons, TriStateCheckBox print)
			: base(uiManager, control)
		{
			_radioButtons = radioButtons;
			_print = print;

			_print.CheckStateChanged += new System.EventHandler(Print_CheckedChanged);				
			for (int i = 0; i < radioButtons.Count; i++)
				_radioButtons[i].CheckedChanged += new System.EventHandler(Placement_Changed);
		}

		#endregion
		#region Implementation of UIUpdater

		/// <summary>
		/// Labels and defaults are rebuilt from literals on each call. For a shape inside a chart,
		/// "&amp;Move with cells" becomes "&amp;Move with chart", and a later shape on a worksheet
		/// gets the "cells" wording back. FreeFloating is hidden for charts.
		/// </summary>
		internal override void UpdateUI()
		{
			SpreadsheetGear.Shapes.Placement placement = SpreadsheetGear.Shapes.Placement.Move;
			bool placementDefined = false;
			bool canMoveAndSize = false;
			bool canFloat = true;
			string moveText = "&Move with cells";
			string moveAndSizeText = "Move and &size with cells";
			bool print = false;
			bool printDefined = true;
			bool hasPrintObject = false;

			if (ControlSelected)
			{
				canMoveAndSize = (Capabilities & ShapeCapabilities.MoveAndSize) != 0;
				if (Container.GetKind() == ShapeContainerKind.Chart)
				{
					canFloat = false;
					moveText = moveText.Replace("cells", "chart");
					moveAndSizeText = moveAndSizeText.Replace("cells", "chart");
				}
				placement = ControlRange.Placement;
				placementDefined = ControlRange.PlacementDefined;

				hasPrintObject = (Capabilities & ShapeCapabilities.PrintObject) != 0;
				if (hasPrintObject)
				{
					print = ControlRange.PrintObject;
					printDefined = ControlRange.PrintObjectDefined;
				}
			}

			if (placementDefined)
			{
				// Any placement other than Move or FreeFloating selects the second button.
				switch (placement)
				{
					case (SpreadsheetGear.Shapes.Placement.Move):
						_radioButtons[0].Checked = true;
						break;

					case (SpreadsheetGear.Shapes.Placement.MoveAndSize):
					default:
						_radioButtons[1].Checked = true;
						break;

					case (SpreadsheetGear.Shapes.Placement.FreeFloating):
						_radioButtons[2].Checked = true;
						break;
				}
			}
			else
			{
				for (int i = 0; i < _radioButtons.Count; i++)
					_radioButtons[i].Checked = false;
			}

			// Move-and-size is enabled only with the MoveAndSize capability. The print box is
			// enabled only when the shapes report PrintObject.
			_radioButtons[1].Enabled = canMoveAndSize;
			_radioButtons[2].Visible = canFloat;
			_radioButtons[0].Text = moveText;
			_radioButtons[1].Text = moveAndSizeText;

			ControlHelpers.Update(_print, print, printDefined, hasPrintObject);
		}

		/// <summary>
		/// The Checked tests skip the CheckedChanged raised by the button being unchecked, so
		/// Placement is set once, from the newly checked button.
		/// </summary>
		internal override void UpdateCommand(object controlValueChanged)
		{
			if (ControlSelected)
			{
				ShapeCommands.PlacementCommand newCmd = new ShapeCommands.PlacementCommand(ControlRange);
				if(controlValueChanged == _radioButtons[0] && _radioButtons[0].Checked)
					newCmd.Placement = SpreadsheetGear.Shapes.Placement.Move;
				else if(controlValueChanged == _radioButtons[1] && _radioButtons[1].Checked)
					newCmd.Placement = SpreadsheetGear.Shapes.Placement.MoveAndSize;
				else if(controlValueChanged == _radioButtons[2] && _radioButtons[2].Checked)
					newCmd.Placement = SpreadsheetGear.Shapes.Placement.FreeFloating;
				else if (controlValueChanged == _print)
					newCmd.PrintObject = _print.Checked;

				TryApply(newCmd);					
			}
		}

		#endregion

		#region Event Handlers

		void Print_CheckedChanged(object sender, System.EventArgs e)
		{
			CommandApplied(sender);
		}

		void Placement_Changed(object sender, EventArgs e)
		{
			CommandApplied(sender);
		}

		#endregion
	}

	#endregion

	#region ShapeLockEditor

	/// <summary>
	/// Edits the Locked state of shapes and the LockText state of their text through two tri-state
	/// boxes that share one handler.
	/// </summary>
	internal class ShapeLockEditor : ShapeEditorBase
	{
		#region Member Variables

		TriStateCheckBox _locked;
		TriStateCheckBox _lockText;			

		#endregion
		#region Constructor

		internal ShapeLockEditor(UIManager uiManager, Control control,
						  TriStateCheckBox locked, TriStateCheckBox lockText)
			: base(uiManager, control)
		{
			_locked = locked;
			_lockText = lockText;

			_locked.CheckStateChanged += new System.EventHandler(Locked_CheckedChanged);
			_lockText.CheckStateChanged += new System.EventHandler(Locked_CheckedChanged);
		}

		void Locked_CheckedChanged(object sender, System.EventArgs e)
		{
			CommandApplied(sender);
		}

		#endregion
		#region Implementation of UIUpdater

		/// <summary>
		/// For a shape without the Locked capability that holds a chart, the box shows checked and
		/// defined. Because hasLocked stays false, it is also passed to ControlHelpers.Update with
		/// false as its last argument. LockText is read only with the LockText capability.
		/// </summary>
		internal override void UpdateUI()
		{
			bool locked = false;
			bool lockedDefined = true;
			bool hasLocked = false;

			bool lockText = false;
			bool lockTextDefined = true;
			bool hasLockText = false;

			if (ControlSelected)
			{	
				ShapeCapabilities st = Capabilities;

				hasLocked = ((st & ShapeCapabilities.Locked) != 0);
				if (hasLocked)
				{
					locked = ControlRange.Locked;
					lockedDefined = ControlRange.LockedDefined;
				}
				else if (HasChart)
				{
					locked = true;
					lockedDefined = true;
				}
				hasLockText = ((st & ShapeCapabilities.LockText) != 0);
				if (hasLockText)
				{
					SpreadsheetGear.Shapes.ITextFrame tf = ControlRange.TextFrame;

					lockText = tf.LockText;
					lockTextDefined = tf.LockTextDefined;
				}
			}

			ControlHelpers.Update(_locked, locked, lockedDefined, hasLocked);
			ControlHelpers.Update(_lockText, lockText, lockTextDefined, hasLockText);
		}

		internal override void UpdateCommand(object controlValueChanged)
		{
			if (ControlSelected)
			{
				ShapeCommands.LockCommand newCmd = new ShapeCommands.LockCommand(ControlRange);

				if (controlValueChanged == _locked)
					newCmd.Locked = _locked.Checked;
				else if(controlValueChanged == _lockText)
					newCmd.LockText = _lockText.Checked;
				
				TryApply(newCmd);
			}
		}

		#endregion
	}

	#endregion

	#region ShapeSizeEditor

	/// <summary>
	/// Edits width, height and picture crop. The crop fields are scaled by multipliers between the
	/// stored crop values and the values shown.
	/// </summary>
	internal class ShapeSizeEditor : ShapeEditorBase
	{
		#region Member Variables

		NumericUpDown _width;
		NumericUpDown _height;
		NumericUpDown _top;
		NumericUpDown _bottom;
		NumericUpDown _left;
		NumericUpDown _right;
		Button _reset;
		LabelSeparatorControl _cropSeparator;
		TableLayoutPanel _cropFromPanel;
		NumberValue _width_double;
		NumberValue _height_double;
		NumberValue _top_double;
		NumberValue _bottom_double;
		NumberValue _left_double;
		NumberValue _right_double;
		/// <summary>
		/// These start at 1.0 and change only when a single croppable picture is shown; otherwise
		/// they keep their last values.
		/// </summary>
		double _height_multiplier = 1.0;
		double _width_multiplier = 1.0;


		#endregion
		#region Constructor

		internal ShapeSizeEditor(UIManager uiManager, Control control, ErrorProvider errorProvider,
					NumericUpDown width, NumericUpDown height,
					NumericUpDown top, NumericUpDown bottom, NumericUpDown left, NumericUpDown right,
					Button reset, LabelSeparatorControl cropSeparator, TableLayoutPanel cropFromPanel)
			: base(uiManager, control, errorProvider)
		{
			_width = width;
			_height = height;
			_top = top;
			_bottom = bottom;
			_left = left;
			_right = right;
			_reset = reset;
			_cropSeparator = cropSeparator;
			_cropFromPanel = cropFromPanel;

			// Width and height use the Decimal kind, and the four crop fields use the Points kind.
			_width_double = AddNumber(width, NumberKind.Decimal, 0.0, 0.0);
			_height_double = AddNumber(height, NumberKind.Decimal, 0.0, 0.0);
			_top_double = AddNumber(top, NumberKind.Points, 0.0, 0.0);
			_bottom_double = AddNumber(bottom, NumberKind.Points, 0.0, 0.0);
			_left_double = AddNumber(left, NumberKind.Points, 0.0, 0.0);
			_right_double = AddNumber(right, NumberKind.Points, 0.0, 0.0);
		}

		#endregion
		#region Implementation of UIUpdater

		internal override void UpdateUI()
		{
			double width;
			bool widthDefined;
			double height;
			bool heightDefined;

			double origCropTopPts = 0.0;
			double origCropBottomPts = 0.0;
			double origCropLeftPts = 0.0;
			double origCropRightPts = 0.0;

			bool controlPictureCrop = false;
			double graphic_height = 0.0;
			double graphic_width = 0.0;

			if (ControlSelected)
			{					
				width = ControlRange.Width;
				widthDefined = ControlRange.WidthDefined;
				height = ControlRange.Height;
				heightDefined = ControlRange.HeightDefined;

				// Cropping is offered only for a single shape with the PictureCrop capability;
				// with several shapes the crop panel is hidden.
				if ((Capabilities & ShapeCapabilities.PictureCrop) != 0 && ControlRange.Count == 1)
				{
					SpreadsheetGear.Shapes.IPictureFormat pf = ControlRange[0].PictureFormat;

					controlPictureCrop = true;
					origCropTopPts = pf.CropTop;
					origCropBottomPts = pf.CropBottom;
					origCropLeftPts = pf.CropLeft;
					origCropRightPts = pf.CropRight;

					// The cast needs the PictureFormat object to be a PictureFormatImpl.
					// PlotHeight and PlotWidth feed ScaleHeight and ScaleWidth, which set the
					// multipliers used for display here and for division in UpdateCommand.
					PictureFormatImpl pictureFormatImpl = (PictureFormatImpl)pf;
					graphic_height = pictureFormatImpl.PlotHeight();
					graphic_width = pictureFormatImpl.PlotWidth();
					this._height_multiplier = pictureFormatImpl.ScaleHeight(graphic_height);
					this._width_multiplier = pictureFormatImpl.ScaleWidth(graphic_width);
				}
			}
			else
			{
				width = 0.0;
				widthDefined = false;
				height = 0.0;
				heightDefined = false;
			}

			if (widthDefined)
				_width_double.SetText(ControlHelpers.Format(Culture, width));
			else
				_width_double.SetText("");

			if (heightDefined)
				_height_double.SetText(ControlHelpers.Format(Culture, height));
			else
				_height_double.SetText("");

			if (controlPictureCrop)
			{
				_cropSeparator.Visible = true;
				_cropFromPanel.Visible = true;

				// The spinner step is 0.1 scaled by the multiplier, but not less than 0.1. For
				// example, a multiplier of 2.5 gives 0.25, while 0.5 gives 0.05, so the step stays
				// at 0.1.
				decimal increment = (decimal)(0.1 * _height_multiplier > 0.1 ? 0.1 * _height_multiplier : 0.1);
				_top.Increment = increment;
				_bottom.Increment = increment;

				decimal sideIncrement = (decimal)(0.1 * _width_multiplier > 0.1 ? 0.1 * _width_multiplier : 0.1);
				_left.Increment = sideIncrement;
				_right.Increment = sideIncrement;
				// The displayed crop is the stored crop times the multiplier; a stored top crop of
				// 10 with a multiplier of 2 shows 20.
				_top_double.SetText(ControlHelpers.Format(Culture, origCropTopPts * _height_multiplier));
				_bottom_double.SetText(ControlHelpers.Format(Culture, origCropBottomPts * _height_multiplier));
				_left_double.SetText(ControlHelpers.Format(Culture, origCropLeftPts * _width_multiplier));
				_right_double.SetText(ControlHelpers.Format(Culture, origCropRightPts * _width_multiplier));
			}
			else
			{
				_cropSeparator.Visible = false;
				_cropFromPanel.Visible = false;

				_top_double.SetText("");
				_bottom_double.SetText("");
				_left_double.SetText("");
				_right_double.SetText("");
			}

			// Clearing the modified flags here keeps the values just shown from counting as edits.
			_width_double.ResetModified();
			_height_double.ResetModified();
			_top_double.ResetModified();
			_bottom_double.ResetModified();
			_left_double.ResetModified();
			_right_double.ResetModified();
		}

		/// <summary>
		/// Crop values are divided by the same multiplier used in UpdateUI, so a shown 20 with a
		/// multiplier of 2 is stored as 10. The reset button carries no value and only sets
		/// ResetCrop.
		/// </summary>
		internal override void UpdateCommand(object controlValueChanged)
		{
			if (ControlSelected)
			{
				ShapeCommands.SizeCommand newCmd = new ShapeCommands.SizeCommand(ControlRange);

				if (controlValueChanged == _width)
					newCmd.Width = ControlHelpers.Normalize(_width_double.GetValue());
				else if(controlValueChanged == _height)
					newCmd.Height = ControlHelpers.Normalize(_height_double.GetValue());
				else if(controlValueChanged == _top)
					newCmd.TopCrop = ControlHelpers.Normalize(_top_double.GetValue() / _height_multiplier);
				else if(controlValueChanged == _bottom)
					newCmd.BottomCrop = ControlHelpers.Normalize(_bottom_double.GetValue() / _height_multiplier);
				else if(controlValueChanged == _left)
					newCmd.LeftCrop = ControlHelpers.Normalize(_left_double.GetValue() / _width_multiplier);
				else if(controlValueChanged == _right)
					newCmd.RightCrop = ControlHelpers.Normalize(_right_double.GetValue() / _width_multiplier);
				else if(controlValueChanged == _reset)
					newCmd.ResetCrop = true;

				TryApply(newCmd);
			}
		}

		#endregion
	}

	#endregion
}

#endregion

#region FormulaNameComboBox

/// <summary>
/// A name box that defers to a FormulaBar: it forwards keys, fills the list with defined names when
/// opened, and queues a goto when an item is picked from a closed list.
/// </summary>
internal class FormulaNameComboBox : ComboBox
{
	SpreadsheetGear.Windows.Forms.FormulaBar _formulaBar;
	/// <summary>
	/// False from construction until the first drop-down closes, and false again while the list is
	/// open.
	/// </summary>
	bool _closed;

	internal FormulaNameComboBox(SpreadsheetGear.Windows.Forms.FormulaBar formulaBar)
	{
		_formulaBar = formulaBar;
	}

	/// <summary>
	/// Treating Tab as an input key makes it reach OnKeyDown instead of moving focus, so the
	/// formula bar can handle it.
	/// </summary>
	protected override bool IsInputKey(Keys keyData)
	{
		if (keyData == Keys.Tab)
			return true;

		return base.IsInputKey(keyData);
	}

	protected override void OnGotFocus(EventArgs e)
	{
		// The result of activating the workbook view is ignored, and focus handling continues
		// either way.
		ResultHelpers.Ignore(this._FormulaBar.CheckActivateWorkbookView());
		base.OnGotFocus(e);
	}

	protected override void OnKeyDown(KeyEventArgs e)
	{
		// The key is converted for the formula bar, and the Handled result is copied back before
		// deciding whether the base combo box still processes it.
		UIKeyEventArgs uiKea = ControlHelpers.ToUI(e);
		this._FormulaBar.HandleKeyDown(this, uiKea, true);
		ControlHelpers.Update(e, uiKea);
	
		if (!e.Handled)
			base.OnKeyDown(e);
	}

	protected override void OnKeyUp(KeyEventArgs e)
	{
		UIKeyEventArgs uiKea = ControlHelpers.ToUI(e);
		this._FormulaBar.HandleKeyUp(this, uiKea, true);
		ControlHelpers.Update(e, uiKea);

		if (!e.Handled)
			base.OnKeyUp(e);
	}

	/// <summary>
	/// Clearing _closed stops selection changes made while the list is open from starting a goto.
	/// The items are rebuilt on each open, and they stay empty while a cell is being edited.
	/// </summary>
	protected override void OnDropDown(System.EventArgs e)
	{
		_closed = false;
		base.OnDropDown(e);
		
		if (_HasFormulaBar)
		{
			Items.Clear();
			if (!_HasEditingCell)
			{
				List<string> names = _UIManager.GetDefinedNames(false);

				ControlHelpers.Add(this, names);
			}
		}
	}

	protected override void OnDropDownClosed(EventArgs e)
	{
		_closed = true;
		base.OnDropDownClosed(e);
	}

	protected override void OnSelectedIndexChanged(EventArgs e)
	{
		base.OnSelectedIndexChanged(e);
		
		if (!this._HasFormulaBar)
			return;

		// A goto runs only after the list has closed. The Control and Shift state is captured now,
		// but this.Text is read when the queued work item runs.
		if (_closed)
		{
			Keys modKeys = Control.ModifierKeys;
			UIKeyEventArgs key = new UIKeyEventArgs(UIKeyCode.None,
				(modKeys & Keys.Control) != 0, false, (modKeys & Keys.Shift) != 0, false, false);
			_UIManager.QueueWorkItem(WorkItem.Kind.Goto,
				delegate(WorkItem workItem)
				{
					WorkItemHelpers.Attach(workItem, _FormulaBar.GotoAsync(workItem, key, this.Text));
				});
		}
	}

	#region _FormulaBar

	private SpreadsheetGear.Windows.Forms.FormulaBar _FormulaBar
	{
		get { return this._formulaBar; }
	}

	#endregion

	#region _HasFormulaBar

	bool _HasFormulaBar
	{
		get { return _FormulaBar.HasUIManager; }
	}

	#endregion

	#region _UIManager

	UIManager _UIManager
	{
		get { return _FormulaBar.UIManager; }
	}

	#endregion

	#region _HasEditingCell

	bool _HasEditingCell
	{
		get { return _FormulaBar.IsEditing; }
	}

	#endregion
}

#endregion

#region ElementListControl

/// <summary>
/// A list of ElementItem entries whose selection can be read or set by an item's Scaling or its
/// Kind.
/// </summary>
internal class ElementListControl : ItemListControl<ElementItem>
{
	ElementItemLayout _layout;

	public ElementListControl()
	{
	}

	/// <summary>
	/// The created layout is kept in _layout, so Layout and Group return null until this has run.
	/// </summary>
	internal override ItemLayout<ElementItem> CreateLayout()
	{
		return _layout = new ElementItemLayout(this);
	}

	/// <summary>
	/// The control is resized to its default size and re-measured only when Layout.Update reports a
	/// change.
	/// </summary>
	internal void Renamed(ElementContext context, ElementGroup group, ElementTypes.Filter filter, List<ElementTypes.Entry> entries)
	{
		if (Layout.Update(context, group, filter, entries))
		{
			this.Size = this.DefaultSize;
			MeasureAndAdjustWidth();
		}
	}

	#region Group

	internal ElementGroup Group
	{
		get { return Layout.GetGroup(); }
	}

	#endregion

	#region Layout

	internal ElementItemLayout Layout
	{
		get { return _layout; }
	}

	#endregion

	#region SelectedIndex

	/// <summary>
	/// Returns the selected item's Scaling, or 0.0 with no selection. The setter selects an item
	/// whose Scaling equals the value exactly, using double equality.
	/// </summary>
	internal double SelectedIndex
	{
		get
		{
			ElementItem item = SelectedItem;
			if (item == null)
				return 0.0;
			return item.Scaling;
		}
		set { base.AttemptSelection(delegate(ElementItem item) { return item.Scaling == value; }); }
	}

	#endregion

	#region SelectedValue

	/// <summary>
	/// Returns Kind.None with no selection; the setter selects an item whose Kind matches.
	/// </summary>
	internal ElementTypes.Kind SelectedValue
	{
		get
		{
			ElementItem item = SelectedItem;
			if (item == null)
				return ElementTypes.Kind.None;
			return item.Kind;
		}
		set { base.AttemptSelection(delegate(ElementItem item) { return item.Kind == value; }); }
	}

	#endregion

	#region SelectedItem

	internal ElementItem SelectedItem
	{
		get { return base.CurrentItem; }
	}

	#endregion
}

#endregion

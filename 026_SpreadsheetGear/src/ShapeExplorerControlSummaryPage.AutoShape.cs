/*
 * Builds a page with three auto shape pickers for basic shapes, arrows and flowchart shapes. Each
 * picker is filled with its category and bound to its own ShapeAutoTypeEditor. Selecting the page
 * asks all three editors to Update.
 */
using System.Windows.Forms;
using SpreadsheetGear.Shapes;
using SpreadsheetGear.Advanced.Cells;

internal partial class ShapeExplorerControlSummaryPageAutoShape : ShapeExplorerControlPage
{
	ShapeEditorBase.ShapeAutoTypeEditor basicShapePresenter;
	ShapeEditorBase.ShapeAutoTypeEditor arrowsplusPresenter;
	ShapeEditorBase.ShapeAutoTypeEditor flowchartPresenter;

	/// <summary>
	/// Default constructor.
	/// </summary>
	public ShapeExplorerControlSummaryPageAutoShape() : this(null) {}

	/// <summary>
	/// InitializeComponents creates the pickers, so it must run before they are filled and handed
	/// to the editors; otherwise those calls would get null controls.
	/// </summary>
	internal ShapeExplorerControlSummaryPageAutoShape(ShapeExplorerControl parent)
		: base(parent)
	{
		this.InitializeComponents();
		this.InitializeUserComponents();

		this.autoShapePickerBasicShapes.SetValues(SetAutoShapePickerAutoShapeType.BasicShapes);
		this.autoShapePickerArrows.SetValues(SetAutoShapePickerAutoShapeType.Arrows);
		this.autoShapePickerFlowchart.SetValues(SetAutoShapePickerAutoShapeType.Flowchart);

		// Each editor gets its own PanelRangePresenterProvider result, this page, and the one
		// picker it drives.
		this.basicShapePresenter = new ShapeEditorBase.ShapeAutoTypeEditor(this.PanelRangePresenterProvider(), this, autoShapePickerBasicShapes);
		this.arrowsplusPresenter = new ShapeEditorBase.ShapeAutoTypeEditor(this.PanelRangePresenterProvider(), this, autoShapePickerArrows);
		this.flowchartPresenter = new ShapeEditorBase.ShapeAutoTypeEditor(this.PanelRangePresenterProvider(), this, autoShapePickerFlowchart);
	}

	/// <summary>
	/// The constructor always creates all three editors, so no null check is needed here.
	/// </summary>
	internal override void SummaryPage_Selected()
	{
		this.basicShapePresenter.Update();
		this.arrowsplusPresenter.Update();
		this.flowchartPresenter.Update();
	}

	internal override string Title
	{
		get { return "Select auto shape options"; }
	}
}

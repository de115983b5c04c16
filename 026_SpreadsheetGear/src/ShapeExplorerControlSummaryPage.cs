/*
 * Builds the shape formatting summary page. When every category is requested, the placement radio
 * buttons and print check box go to a placement editor, and the size and crop controls go to a
 * size editor. Otherwise all four sections are hidden and no editor is created. Selecting the page
 * calls Update on whichever editors exist.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Shapes;
using SpreadsheetGear.Advanced.Cells;
using SpreadsheetGear.Windows.Forms;

internal partial class ShapeExplorerControlSummaryPage : ShapeExplorerControlPage
{
	ShapeEditorBase.ShapePlacementEditor panelRangePresenter;
	ShapeEditorBase.ShapeSizeEditor panelOptionsPresenter;

	/// <summary>
	/// Default constructor.
	/// </summary>
	public ShapeExplorerControlSummaryPage() : this(null, ShapeExplorerCategoryFlags.All) {}

	internal ShapeExplorerControlSummaryPage(ShapeExplorerControl parent, ShapeExplorerCategoryFlags categories)
		: base(parent)
	{
		this.InitializeComponents();
		this.InitializeUserComponents();

		// Only the exact All value takes this branch; any other flag combination hides every
		// section and leaves both editors null.
		if (categories == ShapeExplorerCategoryFlags.All)
		{
			// The placement editor receives the buttons in this order: move, move and size, then
			// do not move or size.
			var panelRangeControls = new List<RadioButtonControl>(3);
			panelRangeControls.Add(this.radioButtonMove);
			panelRangeControls.Add(this.radioButtonMoveAndSize);
			panelRangeControls.Add(this.radioButtonFreeFloating);

			this.panelRangePresenter = new ShapeEditorBase.ShapePlacementEditor(this.PanelRangePresenterProvider(), this, panelRangeControls, this.checkBoxPrintObject);

			// Crop boxes are passed as top, bottom, left, right, not in the designer's on-screen
			// order. The crop label and crop table are passed along with them.
			this.panelOptionsPresenter = new ShapeEditorBase.ShapeSizeEditor(this.PanelRangePresenterProvider(), this, this.GetMetricsSource(),
				this.numericUpDownWidth, this.numericUpDownHeight,
				this.numericUpDownCropTop, this.numericUpDownCropBottom, this.numericUpDownCropLeft, this.numericUpDownCropRight,
				this.buttonResetAll, this.lineLabelCrop, this.tableLayoutPanelCrop);
		}
		else
		{
			this.lineLabelPlacement.Visible = false;
			this.tableLayoutPanelPlacement.Visible = false;

			this.lineLabelSize.Visible = false;
			this.tableLayoutPanelSize.Visible = false;

			this.tableLayoutPanelCrop.Visible = false;
			this.lineLabelCrop.Visible = false;

			this.lineLabelOptions.Visible = false;
			this.tableLayoutPanelOptions.Visible = false;
		}
	}

	/// <summary>
	/// The editors are null when the constructor took the hiding branch, hence the checks.
	/// </summary>
	internal override void SummaryPage_Selected()
	{
		if (this.panelRangePresenter != null)
			this.panelRangePresenter.Update();
		if (this.panelOptionsPresenter != null)
			this.panelOptionsPresenter.Update();
	}

	internal override string Title
	{
		get { return "Select or enter formatting options"; }
	}

	/// <summary>
	/// The reset button sits inside the crop table, which is hidden whenever the size editor is not
	/// created.
	/// </summary>
	void buttonReset_Click(object sender, EventArgs e)
	{
		this.panelOptionsPresenter.ButtonResetAll_Click(sender);
	}

	/// <summary>
	/// Left empty, so the constructor's call adds nothing after the designer setup.
	/// </summary>
	protected override void InitializeUserComponents()
	{
	}
}

/*
 * Binds a picture's page-setup properties (width, height and four crop edges) to numeric controls
 * and writes edits back to the picture. CmPage stores the printable and graphic, then asks the
 * base panel to refresh. OnPageChanged loads the controls from the graphic, scaling crop values by
 * the picture layout's units. OnControlValueChanged writes back the one changed value, dividing by
 * the same factor, and then calls CmPage again so every control is reloaded.
 */
using System;
using System.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Printing;

internal partial class PanelPageSetupImage : PanelPageSetupBase
{
	#region Private

	/// <summary>
	/// Both stay null until CmPage runs, yet OnPageChanged and OnControlValueChanged read graphic,
	/// so CmPage must come first.
	/// </summary>
	private IPrintable printable = null;
	private IGraphic graphic = null;
	private CmValue widthValue = null;
	private CmValue heightValue = null;
	private CmValue cropTopValue = null;
	private CmValue cropBottomValue = null;
	private CmValue cropLeftValue = null;
	private CmValue cropRightValue = null;
	/// <summary>
	/// cropBottomScale holds the x factor and converts both top and bottom crops. cropScale holds
	/// the y factor and converts left and right. Until OnPageChanged sets them they are 1, so crops
	/// pass through unscaled.
	/// </summary>
	private double cropBottomScale = 1d;
	private double cropScale = 1d;

	protected override void InitializeUnits()
	{
	}

	#endregion

	#region Public

	public PanelPageSetupImage() : this(null)
	{
	}

	#endregion

	#region Internal

	internal PanelPageSetupImage(PageSetupContext context) : base(context)
	{
		InitializeComponent();

		this.InitializeUnits();

		// Width and height use Positive. The crop edges use Signed, matching their designer
		// minimums, which are the negative of their maximums.
		widthValue = CreateCmValue(this.numericUpDownWidth, CmValueKind.Positive, 0.0, 0.0);
		heightValue = CreateCmValue(this.numericUpDownHeight, CmValueKind.Positive, 0.0, 0.0);
		cropTopValue = CreateCmValue(this.numericUpDownCropTop, CmValueKind.Signed, 0.0, 0.0);
		cropBottomValue = CreateCmValue(this.numericUpDownCropBottom, CmValueKind.Signed, 0.0, 0.0);
		cropLeftValue = CreateCmValue(this.numericUpDownCropLeft, CmValueKind.Signed, 0.0, 0.0);
		cropRightValue = CreateCmValue(this.numericUpDownCropRight, CmValueKind.Signed, 0.0, 0.0);
	}

	internal void CmPage(IPrintable printable, IGraphic graphic)
	{
		this.printable = printable;
		this.graphic = graphic;
		base.RefreshPage();
	}

	internal override void OnPageChanged()
	{
		widthValue.SetValue(GearMath.Convert(this.GetUnits(), graphic.Width));
		heightValue.SetValue(GearMath.Convert(this.GetUnits(), graphic.Height));

		// Each factor is the layout's units for one point's worth of its own units per point along
		// that axis.
		Shapes.ShapeImpl.PageSetupShapeLayout pi = ((Shapes.ShapeImpl.IGraphicInternal)graphic).GetPageSetupPictureShapeLayout();
		double iX = pi.XUnitsPerPoint();
		double iY = pi.YUnitsPerPoint();
		double iXUnits = pi.UnitsFromX(iX);
		double iYUnits = pi.UnitsFromY(iY);
		cropBottomScale = iXUnits;
		cropScale = iYUnits;

		#region Configure numeric up down increments.
		// Each step is a tenth of the scale, but never below 0.1. A factor of 2.5 gives 0.25,
		// while 0.5 gives 0.05, which is raised to 0.1.
		double xIncrement = 0.1 * iXUnits > 0.1 ? 0.1 * iXUnits : 0.1;
		this.numericUpDownCropTop.Increment = (decimal)xIncrement;
		this.numericUpDownCropBottom.Increment = (decimal)xIncrement;
		double yIncrement = 0.1 * iYUnits > 0.1 ? 0.1 * iYUnits : 0.1;
		this.numericUpDownCropLeft.Increment = (decimal)yIncrement;
		this.numericUpDownCropRight.Increment = (decimal)yIncrement;
		#endregion

		// Crops are multiplied here and divided in OnControlValueChanged, so a value that is not
		// edited keeps its value.
		cropTopValue.SetValue(GearMath.Convert(this.GetUnits(), graphic.CropTop * iXUnits));
		cropBottomValue.SetValue(GearMath.Convert(this.GetUnits(), graphic.CropBottom * iXUnits));
		cropLeftValue.SetValue(GearMath.Convert(this.GetUnits(), graphic.CropLeft * iYUnits));
		cropRightValue.SetValue(GearMath.Convert(this.GetUnits(), graphic.CropRight * iYUnits));

		((ICmValueDisplay)cropTopValue).ShowUI();
		((ICmValueDisplay)cropBottomValue).ShowUI();
		((ICmValueDisplay)cropLeftValue).ShowUI();
		((ICmValueDisplay)cropRightValue).ShowUI();
	}

	internal override void OnControlValueChanged(Object control)
	{
		if (control == this.numericUpDownWidth)
			graphic.Width = GearMath.Convert(widthValue.GetValue());
		else if (control == this.numericUpDownHeight)
			graphic.Height = GearMath.Convert(heightValue.GetValue());
		else if (control == this.numericUpDownCropTop)
			graphic.CropTop = GearMath.Convert(cropTopValue.GetValue() / cropBottomScale);
		else if (control == this.numericUpDownCropBottom)
			graphic.CropBottom = GearMath.Convert(cropBottomValue.GetValue() / cropBottomScale);
		else if (control == this.numericUpDownCropLeft)
			graphic.CropLeft = GearMath.Convert(cropLeftValue.GetValue() / cropScale);
		else if (control == this.numericUpDownCropRight)
			graphic.CropRight = GearMath.Convert(cropRightValue.GetValue() / cropScale);
		else if (control == this.buttonReset)
			((Shapes.ShapeImpl.IGraphicInternal)graphic).ResetPageSetupShapeLayout();
		// Reloading shows what the graphic actually holds after the write, including any reset.
		this.CmPage(printable, graphic);
	}

	internal override bool IsControlValid(Object control)
	{
		// No control's value is ever rejected.
		return true;
	}

	internal override string StatusText
	{
		get { return "Select picture options, or right click for available actions"; }
	}

	#endregion

	#region Event Handlers

	private void CmPrintClick(Object sender, EventArgs e)
	{
		this.ShowPrintDialog(printable, false, true);
	}

	private void CmPrintPreviewClick(Object sender, EventArgs e)
	{
		this.ShowPrintDialog(printable, true, false);
	}

	private void CmResetClick(Object sender, EventArgs e)
	{
		// The button itself is passed as the control, which matches the buttonReset branch in
		// OnControlValueChanged.
		this.HandleControlValueChanged(sender);
	}

	#endregion
}

/// <summary>
/// Picks an arrowhead size from items laid out by an ArrowheadLayout, which also holds the colour,
/// style and worksheet used to draw them. Setters forward to the layout and repaint only on a real
/// change. The size is read from the selected item, defaulting to Medium when nothing is selected,
/// and set by checking each item of that size.
/// </summary>
internal class ArrowheadPicker : ItemPicker<ArrowheadItem>
{
	private ArrowheadLayout arrowheadLayout;

	public ArrowheadPicker()
	{
	}

	internal override ItemLayout<ArrowheadItem> CreateLayout()
	{
		// Runs inside the base constructor. The field has no initializer, so the layout stored
		// here survives the derived constructor.
		return arrowheadLayout = new ArrowheadLayout(this);
	}

	internal SpreadsheetGear.Color GetColor()
	{
		return arrowheadLayout.GetColor();
	}

	internal void SetColor(SpreadsheetGear.Color color)
	{
		if (arrowheadLayout.GetColor() != color)
		{
			arrowheadLayout.SetColor(color);
			Invalidate();
		}
	}

	internal SpreadsheetGear.Shapes.ArrowheadStyle GetArrowheadStyle()
	{
		return arrowheadLayout.GetArrowheadStyle();
	}

	internal void SetArrowheadStyle(SpreadsheetGear.Shapes.ArrowheadStyle style)
	{
		if (arrowheadLayout.GetArrowheadStyle() != style)
		{
			arrowheadLayout.SetArrowheadStyle(style);
			Invalidate();
		}
	}

	internal SpreadsheetGear.IWorksheet GetWorksheet()
	{
		return arrowheadLayout.GetWorksheet();
	}

	internal void SetWorksheet(SpreadsheetGear.IWorksheet worksheet)
	{
		if (GetWorksheet() != worksheet)
		{
			arrowheadLayout.SetWorksheet(worksheet);
			Invalidate();
		}
	}

	internal ArrowheadSize GetArrowheadSize()
	{
		ArrowheadItem item = GetSelectedArrowhead();
		if (item != null)
		{
			return item.GetSize();
		}
		return ArrowheadSize.Medium;
	}

	internal void SetArrowheadSize(ArrowheadSize kind)
	{
		base.SelectWhere((ArrowheadItem item) => item.GetSize() == kind);
	}

	private ArrowheadItem GetSelectedArrowhead()
	{
		return GetSelectedItem();
	}
}

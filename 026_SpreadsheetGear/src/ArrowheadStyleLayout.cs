/*
 * Builds a picker of six arrowhead styles laid out as a fixed grid of 3 columns by 2 rows of
 * square cells. CreateItems makes one item per style in index order. ArrangeItems places the items
 * left to right and starts a new row after every third one. GetNeighborIndex moves between items
 * using the same 2-row, 3-column shape. The class also holds a color and a worksheet, and the
 * worksheet decides which renderer CreateRenderer returns.
 */
using System.Collections.Generic;
using System.Drawing;
using SpreadsheetGear;
using SpreadsheetGear.Shapes;

internal class ArrowheadStyleLayout : ItemLayout<ArrowheadStyleItem>
{
	private const int RowCount = 2;

	private const int ColumnCount = 3;

	private IWorksheet worksheet;

	private SpreadsheetGear.Color color = SpreadsheetGear.SystemColors.WindowText;

	internal ArrowheadStyleLayout(IMetricsSource metricsSource)
		: base(metricsSource)
	{
	}

	internal override Renderer CreateRenderer(global::System.Drawing.Graphics graphics, PaintMetrics metrics)
	{
		// Uses the base renderer when no worksheet is set or the worksheet has no workbook set, so
		// the metrics only build a worksheet renderer when one is usable.
		if (GetWorksheet() != null && ((ISheet)GetWorksheet()).WorkbookSet != null)
		{
			return metrics.CreateRenderer(graphics, GetWorksheet());
		}
		return base.CreateRenderer(graphics, metrics);
	}

	internal override List<ArrowheadStyleItem> CreateItems()
	{
		int itemCount = 6;
		List<ArrowheadStyleItem> list = new List<ArrowheadStyleItem>(itemCount);
		for (int i = 0; i < itemCount; i++)
		{
			ArrowheadStyle style = default(ArrowheadStyle);
			// Index i picks the style, so item order is None, Triangle, Open, Stealth, Diamond,
			// Oval, and the grid position of each follows from that.
			switch (i)
			{
			case 0:
				style = ArrowheadStyle.None;
				break;
			case 1:
				style = ArrowheadStyle.Triangle;
				break;
			case 2:
				style = ArrowheadStyle.Open;
				break;
			case 3:
				style = ArrowheadStyle.Stealth;
				break;
			case 4:
				style = ArrowheadStyle.Diamond;
				break;
			case 5:
				style = ArrowheadStyle.Oval;
				break;
			}
			list.Add(new ArrowheadStyleItem(this, i, style));
		}
		return list;
	}

	internal override global::System.Drawing.Size ArrangeItems(PaintMetrics metrics)
	{
		int padding = metrics.GetPadding();
		int itemSize = metrics.GetItemSize();
		int left = padding;
		int top = padding;
		int column = 0;
		for (int i = 0; i < GetItemCount(); i++)
		{
			GetItems()[i].SetBounds(new global::System.Drawing.Rectangle(left, top, itemSize, itemSize));
			left += itemSize;
			column++;
			// Wraps after three items; with padding 4 and item size 20, item 3 lands at (4, 24).
			if (column >= 3)
			{
				column = 0;
				left = padding;
				top += itemSize;
			}
		}
		// Size is fixed at 3 by 2 cells plus padding on both sides, for example 3*20+8 = 68 wide
		// and 2*20+8 = 48 high.
		return new global::System.Drawing.Size(itemSize * 3 + padding * 2, itemSize * 2 + padding * 2);
	}

	internal SpreadsheetGear.Color GetColor()
	{
		return color;
	}

	internal void SetColor(SpreadsheetGear.Color value)
	{
		color = value;
	}

	internal IWorksheet GetWorksheet()
	{
		return worksheet;
	}

	internal void SetWorksheet(IWorksheet value)
	{
		worksheet = value;
	}

	internal override int GetNeighborIndex(int index, bool vertical, bool backward)
	{
		// Rows 2 and columns 3 must match the wrap in ArrangeItems, or navigation would skip or
		// leave the grid.
		return PaintHelper.MoveIndex(index, 2, 3, vertical, backward);
	}
}

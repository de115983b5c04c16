/*
 * Implements a drop-down picker for fill patterns. PatternPatternListBox creates 18 items for
 * pattern values 1 through 18 and lays them out six across and three down. It also holds the fore
 * color, back color and sample sheet used to paint them. PatternPattern paints one item, and
 * PatternSelectionDialog selects and reports items by pattern value. PatternDropDownButton
 * forwards its properties to the dialog it creates, and the dialog and button repaint only when a
 * color actually changes.
 */
using System;
using System.Collections.Generic;

internal class PatternSelectionDialog : HorizontalListBoxDialog<PatternPattern>
{
	private PatternPatternListBox listBoxPatterns;

	public PatternSelectionDialog()
	{
	}

	internal override ItemLayout<PatternPattern> CreateListBox()
	{
		// Keeps the created list box so the color, pattern and sheet properties can forward to it;
		// those properties rely on this having run.
		return this.listBoxPatterns = new PatternPatternListBox(this);
	}

	internal SpreadsheetGear.Color foreColor
	{
		get
		{
			return this.listBoxPatterns.foreColor;
		}
		set
		{
			// The list box setter does not repaint, so the dialog invalidates itself, and only on
			// a real change.
			if (this.listBoxPatterns.foreColor != value)
			{
				this.listBoxPatterns.foreColor = value;
				this.Invalidate();
			}
		}
	}

	internal SpreadsheetGear.Color backColor
	{
		get
		{
			return this.listBoxPatterns.backColor;
		}
		set
		{
			if (this.listBoxPatterns.backColor != value)
			{
				this.listBoxPatterns.backColor = value;
				this.Invalidate();
			}
		}
	}

	internal SpreadsheetGear.Pattern pattern
	{
		get
		{
			// With nothing selected, the getter yields default(Pattern) instead of failing.
			PatternPattern item = this.selectedItem;
			if (item == null)
			{
				return default(SpreadsheetGear.Pattern);
			}
			return item.pattern;
		}
		set
		{
			// The filter object carries the wanted value into the predicate given to SelectItem,
			// which matches items whose pattern equals it.
			PatternSelectionDialog.PatternFilter filter = new PatternSelectionDialog.PatternFilter();
			filter.pattern = value;
			base.SelectItem(new Predicate<PatternPattern>(filter.Matches));
		}
	}

	internal SpreadsheetGear.IWorksheet simSheet
	{
		get
		{
			return this.listBoxPatterns.simSheet;
		}
		set
		{
			this.listBoxPatterns.simSheet = value;
		}
	}

	private PatternPattern selectedItem
	{
		get
		{
			return base.SelectedItem;
		}
	}

	private sealed class PatternFilter
	{
		public SpreadsheetGear.Pattern pattern;

		public PatternFilter()
		{
		}

		internal bool Matches(PatternPattern item)
		{
			return item.pattern == this.pattern;
		}
	}
}

internal class PatternPattern : MenuItemBase
{
	private PatternPatternListBox explorerPatternListBox;

	private SpreadsheetGear.Pattern _pattern;

	internal PatternPattern(PatternPatternListBox explorerPatternListBox, int index, SpreadsheetGear.Pattern pattern) : base(index)
	{
		this.explorerPatternListBox = explorerPatternListBox;
		this._pattern = pattern;
	}

	internal SpreadsheetGear.Pattern pattern
	{
		get
		{
			return this._pattern;
		}
	}

	internal override string GetDisplayText()
	{
		return this.pattern.ToString();
	}

	/// <summary>
	/// When a worksheet painter is present, the pattern swatch is rendered into the item bounds
	/// with the list box's current colors; the base call then paints the selected and focused
	/// state.
	/// </summary>
	internal override void paintItem(IWorksheetPainter worksheetPainter, System.Drawing.Graphics graphics, ListMetrics metrics, System.Drawing.Rectangle bounds, bool selected, bool focused)
	{
		if (worksheetPainter != null)
		{
			ColorFilterEditor renderer = new ColorFilterEditor();
			GridRect rect = GridUtils.ToGridRect(bounds);
			WorksheetData data = new WorksheetData(this._pattern, this.explorerPatternListBox.foreColor, this.explorerPatternListBox.backColor, null);
			renderer.Render(data, ref rect);
			((IPaintable)renderer).Paint(worksheetPainter);
		}
		base.paintItem(graphics, bounds, selected, focused);
	}
}

internal class PatternDropDownButton : DropDownButton<PatternPattern>
{
	private PatternSelectionDialog patternSelection;

	private bool _highlighted;

	public PatternDropDownButton()
	{
	}

	/// <summary>
	/// Stores the dialog so the button's color, pattern and sheet properties can forward to it;
	/// those properties rely on this having run.
	/// </summary>
	internal override HorizontalListBoxDialog<PatternPattern> CreateDropDown()
	{
		return this.patternSelection = new PatternSelectionDialog();
	}

	internal PatternSelectionDialog dropDown
	{
		get
		{
			return this.patternSelection;
		}
	}

	/// <summary>
	/// Repaints only when the flag actually changes.
	/// </summary>
	internal bool highlighted
	{
		get
		{
			return this._highlighted;
		}
		set
		{
			if (this._highlighted != value)
			{
				this._highlighted = value;
				this.Invalidate();
			}
		}
	}

	internal SpreadsheetGear.Color foreColor
	{
		get
		{
			return this.dropDown.foreColor;
		}
		set
		{
			if (this.dropDown.foreColor != value)
			{
				this.dropDown.foreColor = value;
				this.Invalidate();
			}
		}
	}

	internal SpreadsheetGear.Color backColor
	{
		get
		{
			return this.dropDown.backColor;
		}
		set
		{
			if (this.dropDown.backColor != value)
			{
				this.dropDown.backColor = value;
				this.Invalidate();
			}
		}
	}

	internal SpreadsheetGear.Pattern pattern
	{
		get
		{
			return this.dropDown.pattern;
		}
		set
		{
			this.dropDown.pattern = value;
		}
	}

	internal SpreadsheetGear.IWorksheet simSheet
	{
		get
		{
			return this.dropDown.simSheet;
		}
		set
		{
			this.dropDown.simSheet = value;
		}
	}
}

internal class PatternPatternListBox : ItemLayout<PatternPattern>
{
	private const int rowCount = 3;

	private const int columnCount = 6;

	private SpreadsheetGear.IWorksheet _simSheet;

	private SpreadsheetGear.Color _foreColor = ColorUtils.WindowText;

	private SpreadsheetGear.Color _backColor = ColorUtils.Window;

	internal PatternPatternListBox(ItemLayout<PatternPattern>.IMetricsSource metricsSource) : base(metricsSource)
	{
	}

	/// <summary>
	/// The sample sheet is used for painting only when it belongs to a workbook set; otherwise the
	/// base painter is used.
	/// </summary>
	internal override IWorksheetPainter GetExpensivePainter(System.Drawing.Graphics graphics, ListMetrics metrics)
	{
		if (((this._simSheet != null) && (this._simSheet.WorkbookSet != null)))
		{
			return metrics.CreatePainter(graphics, this._simSheet);
		}
		return base.GetExpensivePainter(graphics, metrics);
	}

	internal override List<PatternPattern> CreateItemsArray()
	{
		// Item i gets pattern value i + 1, so the items hold values 1 through 18 and fill the
		// 6-by-3 grid exactly.
		int count = 18;
		List<PatternPattern> items = new List<PatternPattern>(count);
		for (int i = 0; i < count; i++)
		{
			items.Add(new PatternPattern(this, i, (SpreadsheetGear.Pattern)(i + 1)));
		}
		return items;
	}

	/// <summary>
	/// Places items left to right and wraps after six columns. With margin 2 and item size 16, the
	/// seventh item (i = 6) lands at (2, 18), and the result is 100 by 52, from 16*6+4 and 16*3+4.
	/// The 6 and 3 match columnCount and rowCount.
	/// </summary>
	internal override System.Drawing.Size CalculateDesiredSize(ListMetrics metrics)
	{
		int margin = metrics.GetMargin();
		int itemSize = metrics.GetItemSize();
		int x = margin;
		int y = margin;
		int column = 0;
		for (int i = 0; i < this.ItemCount; i++)
		{
			this.ItemsArray[i].bounds = new System.Drawing.Rectangle(x, y, itemSize, itemSize);
			x += itemSize;
			column++;
			if (column >= 6)
			{
				column = 0;
				x = margin;
				y += itemSize;
			}
		}
		return new System.Drawing.Size((itemSize * 6) + (margin * 2), (itemSize * 3) + (margin * 2));
	}

	internal SpreadsheetGear.Color foreColor
	{
		get
		{
			return this._foreColor;
		}
		set
		{
			this._foreColor = value;
		}
	}

	internal SpreadsheetGear.Color backColor
	{
		get
		{
			return this._backColor;
		}
		set
		{
			this._backColor = value;
		}
	}

	internal SpreadsheetGear.IWorksheet simSheet
	{
		get
		{
			return this._simSheet;
		}
		set
		{
			this._simSheet = value;
		}
	}

	internal override int ComputeVerticalNavigationSelection(int current, bool down, bool jump)
	{
		// Up and down movement is computed for a grid of 3 rows by 6 columns, matching the layout
		// in CalculateDesiredSize.
		return UiUtils.ComputeVerticalNavigationSelection(current, 3, 6, down, jump);
	}
}

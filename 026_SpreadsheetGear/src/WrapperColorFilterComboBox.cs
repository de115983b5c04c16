using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using SpreadsheetGear;

/// <summary>
/// Combobox of filter colors.
/// </summary>
class WrapperColorFilterComboBox : WrapperComboBox<ColorFilterItem>, IColorFilterControl
{
	//
	// Members.
	//

	/// <summary>
	/// The factory of the items.
	/// </summary>
	private ColorFilterFactory _ColorFactory;

	//
	// Methods.
	//

	internal override ItemLayout<ColorFilterItem> CreateFactory()
	{
		// The factory is kept because FilterColors, Worksheet and the grid size all go through it.
		return _ColorFactory = new ColorFilterFactory(this);
	}

	//
	// Properties
	//

	/// <summary>
	/// The colors offered.
	/// </summary>
	internal List<FilterColor> FilterColors
	{
		get
		{
			return _ColorFactory.FilterColors;
		}
		set
		{
			// The factory rebuilds its items from the new list. Size goes back to DefaultSize
			// because the grid may now have a different number of rows or columns.
			_ColorFactory.FilterColors = value;
			Size = DefaultSize;
			Invalidate();
		}
	}

	/// <summary>
	/// The selected color.
	/// </summary>
	internal FilterColor SelectedColor
	{
		get
		{
			ColorFilterItem item = SelectedItem;
			// This is null when nothing is selected.
			return item != null ? item.FilterColor : null;
		}
		set
		{
			// Colors are matched with SameAs rather than by reference, so an equal color built
			// elsewhere still selects its item.
			base.SetSelectedType(delegate(ColorFilterItem item){return item.FilterColor.SameAs(value);});
		}
	}

	/// <summary>
	/// The worksheet used to draw the colors.
	/// </summary>
	internal IWorksheet Worksheet
	{
		get
		{
			return _ColorFactory.Worksheet;
		}
		set
		{
			_ColorFactory.Worksheet = value;
		}
	}

	//
	// IColorFilterControl
	//

	List<FilterColor> IColorFilterControl.FilterColors
	{
		get
		{
			return FilterColors;
		}
		set
		{
			FilterColors = value;
		}
	}

	/// <summary>
	/// These interface members forward to the class members, so setting through the interface has
	/// the same effects.
	/// </summary>
	string IColorFilterControl.Name
	{
		get
		{
			return Name;
		}
		set
		{
			Name = value;
		}
	}

	FilterColor IColorFilterControl.SelectedColor
	{
		get
		{
			return SelectedColor;
		}
		set
		{
			SelectedColor = value;
		}
	}

} // WrapperColorFilterComboBox class.

/// <summary>
/// Item for WrapperColorFilterComboBox.
/// </summary>
class ColorFilterItem : MenuItemBase
{
	//
	// Members.
	//

	/// <summary>
	/// Factory that created this item.
	/// </summary>
	private ColorFilterFactory _Owner;

	/// <summary>
	/// Corresponding color for this item.
	/// </summary>
	private FilterColor _FilterColor;

	/// <summary>
	/// Constructor.
	/// </summary>
	internal ColorFilterItem(ColorFilterFactory factory, int index, FilterColor filterColor) : base(index)
	{
		_Owner = factory;
		_FilterColor = filterColor;
	}

	/// <summary>
	/// This item's color.
	/// </summary>
	internal FilterColor FilterColor
	{
		get
		{
			return _FilterColor;
		}
	}

	/// <summary>
	/// Item Text.
	/// </summary>
	internal override string Text
	{
		get
		{
			// Swatches have no text.
			return string.Empty;
		}
	}

	/// <summary>
	/// Requests item be painted.
	/// </summary>
	internal override void Paint(Context context, Graphics graphics, Layout layout, Rectangle rectangle, bool enabled, bool highlight)
	{
		// The swatch is drawn only when a context exists. The highlight and enabled extras are
		// always painted.
		if (context != null)
		{
			ColorFilterEditor editor = new ColorFilterEditor();
			DrawingRectangle bounds = PenHelper.ToDrawingRectangle(rectangle);
			editor.SetColor(FilterColor, ref bounds);
			((IDrawable)editor).Draw(context);
		}
		ItemPaintExtras(graphics, rectangle, enabled, highlight);
	}

} // ColorFilterItem class.

/// <summary>
/// ColorFilterItem Factory.
/// </summary>
class ColorFilterFactory : ItemLayout<ColorFilterItem>
{
	//
	// Members
	//

	private List<FilterColor> _FilterColors;

	/// <summary>
	/// Up to 4 colors the grid is one row. Beyond 4 it wraps into more rows.
	/// </summary>
	private const int _MAX_COLUMNS = 4;

	/// <summary>
	/// Colors past the 64th in the list are not shown.
	/// </summary>
	private const int _MAX_COLORS = 64;

	private IWorksheet _Worksheet;

	/// <summary>
	/// Constructor.
	/// </summary>
	/// <param name="comboBox">The control that supplies the metrics.</param>
	internal ColorFilterFactory(ItemLayout<ColorFilterItem>.IMetricsSource comboBox)
		: base(comboBox)
	{
	}

	/// <summary>
	/// Number of columns.
	/// </summary>
	internal int Columns
	{
		get
		{
			// With fewer than 4 colors the grid narrows. For example, 3 colors give 3 columns.
			return Math.Min(ColorCount, _MAX_COLUMNS);
		}
	}

	/// <summary>
	/// Number of colors shown.
	/// </summary>
	internal int ColorCount
	{
		get
		{
			return Math.Min(FilterColors.Count, _MAX_COLORS);
		}
	}

	/// <summary>
	/// The colors, red, green and blue by default.
	/// </summary>
	internal List<FilterColor> FilterColors
	{
		get
		{
			// The list is filled lazily with red, green and blue the first time it is read without
			// being set.
			if (_FilterColors == null)
			{
				_FilterColors = new List<FilterColor>(3);
				_FilterColors.Add(new FilterColor(SpreadsheetGear.Colors.Red));
				_FilterColors.Add(new FilterColor(SpreadsheetGear.Colors.Green));
				_FilterColors.Add(new FilterColor(SpreadsheetGear.Colors.Blue));
			}
			return _FilterColors;
		}
		set
		{
			_FilterColors = value;
			// The items are rebuilt from the new list.
			base.ResetItems();
		}
	}

	/// <summary>
	/// Number of rows.
	/// </summary>
	internal int Rows
	{
		get
		{
			int count = ColorCount;
			int columns = Columns;
			if (columns == 0)
				return 0;
			// This rounds up. For example, 10 colors in 4 columns give 2 full rows plus a
			// remainder of 2, so 3 rows.
			int rows = count / columns;
			if (count % columns > 0)
				rows ++;
			return rows;
		}
	}

	/// <summary>
	/// The worksheet used to draw the colors.
	/// </summary>
	internal IWorksheet Worksheet
	{
		get
		{
			return _Worksheet;
		}
		set
		{
			_Worksheet = value;
		}
	}

	/// <summary>
	/// Creates the drawing context, from the worksheet when it has a workbook set.
	/// </summary>
	internal override Context CreateContext(Graphics graphics, Layout layout)
	{
		// The worksheet's own context is used only when the worksheet belongs to a workbook set.
		// Otherwise the base context is used.
		if (Worksheet != null && Worksheet.WorkbookSet != null)
			return layout.CreateContext(graphics, Worksheet);
		return base.CreateContext(graphics, layout);
	}

	/// <summary>
	/// FactoryItems creation,
	/// </summary>
	/// <returns>List of ColorFilterItem classes.</returns>
	internal override List<ColorFilterItem> Items_Creation()
	{
		// ColorCount caps the items at 64, whatever the list's length.
		List<ColorFilterItem> items = new List<ColorFilterItem>(ColorCount);
		for (int i = 0; i < ColorCount; i ++)
			items.Add(new ColorFilterItem(this, i, FilterColors[i]));
		return items;
	}

	/// <summary>
	/// Sets the item rectangles and returns required ControlSize.
	/// </summary>
	/// <param name="layout">The current Drawing Layout.</param>
	/// <returns>The required control size.</returns>
	internal override System.Drawing.Size Layout_Items(Layout layout)
	{
		int padding = layout.Padding;
		int itemWidth = layout.ColorItemWidth;
		int itemHeight = layout.ColorItemHeight;
		int x = padding;
		int y = padding;
		int column = 0;
		int row = 0;
		int numColumns = Columns;

		for (int i = 0; i < ItemCount; i ++)
		{
			Items[i].Rectangle = new System.Drawing.Rectangle(x, y, itemWidth, itemHeight);
			x += itemWidth;
			column ++;
			if (column >= numColumns)
			{
				column = 0;
				x = padding;
				y += itemHeight;
				row ++;
			}
		}

		// For example, 10 colors with 16 by 16 items and padding 2 give 16 * 4 + 4 = 68 wide and
		// 16 * 3 + 4 = 52 high.
		return new System.Drawing.Size(itemWidth * Columns + padding * 2, itemHeight * Rows + padding * 2);
	}

	/// <summary>
	/// Returns the selectedIndex for an increment/decrement move.
	/// </summary>
	/// <param name="selectedIndex">The current selectedIndex.</param>
	/// <param name="includeDisabled">True to allow disabled items.</param>
	/// <param name="before">True for decrement/before, false for increment/after.</param>
	/// <returns>The new selectedIndex.</returns>
	internal override int ChangeSelectedIndex(int selectedIndex, bool includeDisabled, bool before)
	{
		selectedIndex = SelectedIndexHelpers.ChangeSelectedIndex(selectedIndex, Rows, Columns, includeDisabled, before);
		// The helper steps through a full Rows by Columns grid, whose last row can have empty
		// cells. With 10 colors in a 3 by 4 grid, indices 10 and 11 have no color. Such an index
		// becomes 0 when moving back and the last color when moving forward.
		int last = ColorCount - 1;
		if (selectedIndex > last)
			selectedIndex = before ? 0 : last;
		return selectedIndex;
	}
} // ColorFilterFactory class.

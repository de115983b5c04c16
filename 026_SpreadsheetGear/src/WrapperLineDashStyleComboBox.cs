using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using SpreadsheetGear.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Shapes;

/// <summary>
/// Combobox LineDashStyle.
/// </summary>
class WrapperLineDashStyleComboBox : WrapperComboBox<WrapperLineDashStyleComboBox._Item>
{
	//
	// Members.
	//

	/// <summary>
	/// The factory of the items.
	/// </summary>
	private _Factory _Factory;

	//
	// Methods.
	//

	internal override ItemLayout<_Item> CreateFactory()
	{
		// The factory is kept because Color reads and writes through it. Color needs this method
		// to have run first.
		return _Factory = new _Factory(this);
	}

	//
	// Properties
	//

	/// <summary>
	/// The LineDashStyle Color.
	/// </summary>
	internal Color Color
	{
		get
		{
			return _Factory.Color;
		}
		set
		{
			// The control repaints only when the color really changes.
			if (_Factory.Color != value){
				_Factory.Color = value;
				Invalidate();
			}
		}
	}

	/// <summary>
	/// Selecting LineDashStyle.
	/// </summary>
	internal LineDashStyle LineDashStyle
	{
		get
		{
			_Item item = SelectedItem;
			// With no selection this reports Solid, the style of item 0.
			return item != null ? item.LineDashStyle : LineDashStyle.Solid;
		}
		set
		{
			base.SetSelectedType(delegate(_Item item){return item.LineDashStyle == value;});
		}
	}

	//
	// Item Specialization.
	//

	/// <summary>
	/// Item for WrapperLineDashStyleComboBox.
	/// </summary>
	internal class _Item : MenuItemBase
	{
		//
		// Members.
		//

		/// <summary>
		/// Factory that created this _Item.
		/// </summary>
		private _Factory _Factory;

		/// <summary>
		/// Corresponding LineDashStyle for this _Item.
		/// </summary>
		private LineDashStyle _LineDashStyle;

		//
		// Constructor
		//

		/// <summary>
		/// Constructor.
		/// </summary>
		internal _Item(_Factory factory, int index, LineDashStyle lineDashStyle) : base(index)
		{
			_Factory = factory;
			_LineDashStyle = lineDashStyle;
		}

		//
		// Properties
		//

		/// <summary>
		/// This _Items LineDashStyle.
		/// </summary>
		internal LineDashStyle LineDashStyle
		{
			get
			{
				return _LineDashStyle;
			}
		}
		
		/// <summary>
		/// Item Text.
		/// </summary>
		internal override string Text
		{
			get
			{
				string text;
				switch (LineDashStyle)
				{
					case LineDashStyle.Solid: text = "Solid"; break;
					case LineDashStyle.SystemDot: text = "Dot"; break;
					case LineDashStyle.SystemDash: text = "Dash"; break;
					case LineDashStyle.SystemDashDot: text = "Dash Dot"; break;
					case LineDashStyle.DashDotDot : text = "Dash Dot Dot"; break;
					case LineDashStyle.Dash: text = "Medium Dash"; break;
					case LineDashStyle.DashDot: text = "Medium Dash Dot"; break;
					case LineDashStyle.LongDash: text = "Long Dash"; break;
					case LineDashStyle.LongDashDot: text = "Long Dash Dot"; break;
					case LineDashStyle.LongDashDotDot: text = "Long Dash Dot Dot"; break;
					// A style outside the ten offered shows its enum name.
					default: text = LineDashStyle.ToString(); break;
				}
				return text;
			}
		}

		/// <summary>
		/// Requests item be painted.
		/// </summary>
		/// <param name="enabled">Indicates if item is enabled.</param>
		/// <param name="highlight">Indicates if item is highlighted.</param>
		internal override void Paint(Context context, Graphics graphics, Layout layout, Rectangle rectangle, bool enabled, bool highlight)
		{
			Color color = _Factory.Color;
			// The line is inset 7 pixels at each end. For example, a rectangle at X 0 with width
			// 100 draws from 7 to 93.
			int startX = rectangle.X + 7;
			int endX = rectangle.Right - 7;
			// This is the vertical middle of the item. For example, Y 40 with height 20 gives 50.
			int y = rectangle.Y + rectangle.Height / 2;

			// The pen is 3 pixels wide with flat caps, in the item's dash style and the color
			// shared through the factory.
			Pen pen = PenHelper.CreatePen(color, 3, LineCap.Flat, LineJoin.Miter, LineDashStyle);

			// The pen is disposed right after its single line is drawn.
			using(pen)
				graphics.DrawLine(pen, startX, y, endX, y);

			// The extras are painted after the line, so they sit on top of it.
			ItemPaintExtras(graphics, rectangle, enabled, highlight);
		}

	} // _Item class.

} // WrapperLineDashStyleComboBox class.

/// <summary>
/// _Item Factory.
/// </summary>
class _Factory : ItemLayout<WrapperLineDashStyleComboBox._Item>
{
	//
	// Statics
	//

	private const int _SIZE = 10;

	/// <summary>
	/// A single column means the items stack vertically, one style per row.
	/// </summary>
	private const int _COLUMNS = 1;

	//
	// Members
	//

	/// <summary>
	/// Better have a color for the LineDashStyle.
	/// </summary>
	private Color _Color = System.Drawing.SystemColors.WindowText;

	/// <summary>
	/// Constructor.
	/// </summary>
	/// <param name="comboBox">The control that supplies the metrics.</param>
	internal _Factory(ItemLayout<WrapperLineDashStyleComboBox._Item>.IMetricsSource comboBox)
		: base(comboBox)
	{

	} // constructor

	/// <summary>
	/// FactoryItems creation,
	/// </summary>
	/// <returns>List of _Item classes.</returns>
	internal override List<WrapperLineDashStyleComboBox._Item> Items_Creation()
	{
		// _SIZE must equal the number of cases below. An index past the last case falls to default
		// and becomes Solid. The order here matches the order of the Text switch.
		int num = _SIZE;
		List<WrapperLineDashStyleComboBox._Item> items = new List<WrapperLineDashStyleComboBox._Item>(num);
		for (int i = 0; i < num; i ++){
			LineDashStyle lineDashStyle;
			switch (i)
			{
				default:
				case 0: lineDashStyle = LineDashStyle.Solid; break;
				case 1: lineDashStyle = LineDashStyle.SystemDot; break;
				case 2: lineDashStyle = LineDashStyle.SystemDash; break;
				case 3: lineDashStyle = LineDashStyle.SystemDashDot; break;
				case 4: lineDashStyle = LineDashStyle.DashDotDot; break;
				case 5: lineDashStyle = LineDashStyle.Dash; break;
				case 6: lineDashStyle = LineDashStyle.DashDot; break;
				case 7: lineDashStyle = LineDashStyle.LongDash; break;
				case 8: lineDashStyle = LineDashStyle.LongDashDot; break;
				case 9: lineDashStyle = LineDashStyle.LongDashDotDot; break;
			}
			items.Add(new WrapperLineDashStyleComboBox._Item(this, i, lineDashStyle));
		}
		return items;
	}

	/// <summary>
	/// Sets Item/item.Rectangle (adjust Item.Rectangle x,y only) and returns required ControlSize.
	/// </summary>
	/// <param name="layout">The current Drawing Layout (used to get padding, spacing, and item sizes).</param>
	/// <returns>The required control size.</returns>
	internal override System.Drawing.Size Layout_Items(Layout layout)
	{
		int padding = layout.Padding;
		int itemWidth = layout.ItemWidth;
		int itemHeight = layout.ItemHeight;
		int x = padding;
		int y = padding;
		int column = 0;
		int row = 0;
		// The returned height uses _SIZE rather than ItemCount. For example, item height 20 and
		// padding 2 give 20 * 10 + 4 = 204.
		int numColumns = _COLUMNS;

		// Step 1 - Layout my Items.
		for (int i = 0, count = ItemCount; i < count; i ++)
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

		// Step 2 - Return the size required by these items.
		return new System.Drawing.Size(itemWidth + (padding * 2), itemHeight * (_SIZE) + (padding * 2));

	} // Layout_Items method.

	/// <summary>
	/// Property Color.
	/// </summary>
	internal Color Color
	{
		get
		{
			return _Color;
		}
		set
		{
			_Color = value;
		}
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
		// Stepping moves through one column of _SIZE rows.
		return SelectedIndexHelpers.ChangeSelectedIndex(selectedIndex, _SIZE, 1, includeDisabled, before);
	}
} // _Factory class.

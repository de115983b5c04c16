// Stand-in for what Excel keeps on a worksheet beside its cells (NetOffice.ExcelApi.CustomProperties,
// ListObjects, Shapes, ChartObjects and the chart and pivot objects): plain objects held by the
// stand-in's worksheet in memory. Excel's drawing of them is not rebuilt.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using NetOffice.ExcelApi.Enums;
using NetOffice.OfficeApi;
using NetOffice.OfficeApi.Enums;

namespace NetOffice.ExcelApi
{
	/// <summary>A worksheet's custom properties: named values, kept in the order they were added.</summary>
	public class CustomProperties : COMObject
	{
		private readonly List<CustomProperty> _items = new List<CustomProperty>();

		internal IEnumerable<CustomProperty> Items => _items;

		public int Count => _items.Count;

		public CustomProperty this[object index] => _items[Convert.ToInt32(index) - 1];

		/// <summary>Adds a property; an enum value is kept as its number, as COM passes it.</summary>
		public CustomProperty Add(string name, object value)
		{
			var p = new CustomProperty(name, value is Enum e ? Convert.ToInt32(e) : value);
			_items.Add(p);
			return p;
		}
	}

	public class CustomProperty : COMObject
	{
		internal CustomProperty(string name, object value)
		{
			Name = name;
			Value = value;
		}

		public string Name { get; }

		public object Value { get; set; }
	}

	public class ListObjects : COMObject, IEnumerable<ListObject>
	{
		private readonly List<ListObject> _items = new List<ListObject>();

		/// <summary>Makes a table of the source range, whose first row is its header row.</summary>
		public ListObject Add(XlListObjectSourceType sourceType = XlListObjectSourceType.xlSrcRange, object source = null,
			object linkSource = null, XlYesNoGuess xlListObjectHasHeaders = XlYesNoGuess.xlGuess, object destination = null,
			object tableStyleName = null)
		{
			var t = new ListObject((Range)source) { Name = "Table" + (_items.Count + 1) };
			_items.Add(t);
			return t;
		}

		public IEnumerator<ListObject> GetEnumerator() => _items.ToList().GetEnumerator();
		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
	}

	/// <summary>A table: a range whose first row holds the headers.</summary>
	public class ListObject : COMObject
	{
		internal ListObject(Range range) { Range = range; }

		public string Name { get; set; }

		public Range Range { get; private set; }

		public Range HeaderRowRange => Range.Resize(1);

		public Application Application => Range.Application;

		public object TableStyle { get; set; }

		public void Resize(Range range) => Range = range;
	}

	public class Shapes : COMObject, IEnumerable<Shape>
	{
		private readonly Worksheet _ws;
		private readonly List<Shape> _items = new List<Shape>();

		internal Shapes(Worksheet ws) { _ws = ws; }

		public int Count => _items.Count;

		public Shape AddShape(MsoAutoShapeType type, float left, float top, float width, float height)
		{
			var s = new Shape(_ws, left, top, width, height);
			_items.Add(s);
			return s;
		}

		public IEnumerator<Shape> GetEnumerator() => _items.ToList().GetEnumerator();
		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
	}

	/// <summary>A shape placed on the sheet, in points from its top left corner.</summary>
	public class Shape : COMObject
	{
		private readonly Worksheet _ws;
		private readonly float _left, _top, _width, _height;

		internal Shape(Worksheet ws, float left, float top, float width, float height)
		{
			_ws = ws;
			_left = left;
			_top = top;
			_width = width;
			_height = height;
		}

		/// <summary>The macro run when the shape is clicked.</summary>
		public string OnAction { get; set; }

		public TextFrame2 TextFrame2 { get; } = new TextFrame2();

		/// <summary>The cell under the shape's bottom right corner.</summary>
		public Range BottomRightCell
		{
			get
			{
				return _ws.Cells[_ws.RowAt(_top + _height) + 1, _ws.ColumnAt(_left + _width) + 1];
			}
		}
	}

	public class TextFrame2 : COMObject
	{
		public TextRange2 TextRange { get; } = new TextRange2();
	}

	/// <summary>The embedded charts of a sheet. The stand-in draws no charts, so a sheet holds none.</summary>
	public class ChartObjects : COMObject, IEnumerable<ChartObject>
	{
		private readonly List<ChartObject> _items = new List<ChartObject>();

		public ChartObject this[object index] => index is string s
			? _items.FirstOrDefault(c => c.Name == s) ?? throw new COMException("There is no chart called " + s + ".")
			: Convert.ToInt32(index) >= 1 && Convert.ToInt32(index) <= _items.Count ? _items[Convert.ToInt32(index) - 1]
			: throw new COMException("Subscript out of range.");

		public IEnumerator<ChartObject> GetEnumerator() => _items.GetEnumerator();
		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
	}

	public class ChartObject : COMObject
	{
		public string Name { get; }

		public Chart Chart { get; } = new Chart();

		public object Activate() => true;
	}

	/// <summary>A chart; the stand-in holds no chart sheets or embedded charts, so none is handed out.</summary>
	public class Chart : COMObject
	{
		public string Name { get; }

		public object Parent { get; }

		public Application Application { get; }

		public bool HasTitle { get; set; }

		public ChartTitle ChartTitle { get; } = new ChartTitle();

		public ChartArea ChartArea { get; } = new ChartArea();

		private readonly Dictionary<XlAxisType, Axis> _axes = new Dictionary<XlAxisType, Axis>();

		public object Axes(object type = null, XlAxisGroup axisGroup = XlAxisGroup.xlPrimary)
		{
			var t = (XlAxisType)Convert.ToInt32(type);
			if (!_axes.TryGetValue(t, out var a)) _axes[t] = a = new Axis();
			return a;
		}

		public void Delete() { }

		public void Move(object before = null, object after = null) { }
	}

	public class ChartTitle : COMObject
	{
		public string Caption { get; set; } = "";
	}

	public class ChartArea : COMObject
	{
		public object Copy() => true;
	}

	public class Axis : COMObject
	{
		public bool HasTitle { get; set; }

		public AxisTitle AxisTitle { get; } = new AxisTitle();
	}

	public class AxisTitle : COMObject
	{
		public string Text { get; set; } = "";
	}

	/// <summary>Pivot table objects: the stand-in builds no pivot tables; a caller places a pivot cell on a
	/// cell (Range.PivotCell), and the stand-in hands it back as Excel would for a cell of a pivot report.</summary>
	public class PivotTable : COMObject { }

	public class PivotCell : COMObject
	{
		public PivotCell(PivotField dataField, PivotItemList rowItems, PivotItemList columnItems)
		{
			DataField = dataField;
			RowItems = rowItems;
			ColumnItems = columnItems;
		}

		public PivotField DataField { get; }

		public PivotItemList RowItems { get; }

		public PivotItemList ColumnItems { get; }
	}

	public class PivotField : COMObject
	{
		public PivotField(string name) => Name = name;

		public string Name { get; }
	}

	public class PivotItem : COMObject
	{
		public PivotItem(string name, PivotField parent)
		{
			Name = name;
			Parent = parent;
		}

		public string Name { get; }

		public object Parent { get; }
	}

	public class PivotItemList : COMObject, IEnumerable<PivotItem>
	{
		private readonly List<PivotItem> _items;

		public PivotItemList(params PivotItem[] items) => _items = items.ToList();

		public int Count => _items.Count;

		/// <summary>1-based, as in Excel.</summary>
		public PivotItem this[int index] => _items[index - 1];

		public IEnumerator<PivotItem> GetEnumerator() => _items.GetEnumerator();
		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
	}
}

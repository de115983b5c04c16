/// <summary>
/// Enums and delegate types shared by the Forms layer. Some enums hold plain states, and others are
/// bitmask enums marked Flags whose combined members are the OR of their single bits. The delegates
/// define the handler signatures for sheet, change, cancelable, tab and scroll events.
/// </summary>
internal enum TriStateMode {
	Off,
	On = 1,
	Mixed,
}
[global::System.Flags]
internal enum ResizeSideFlags {
	None,
	Left = 1,
	Top = 2,
	Right = 4,
	Bottom = 8,
	/// <summary>
	/// All is 1+2+4+8, every side at once.
	/// </summary>
	All = 15,
}
internal enum SplitMode {
	None,
	Horizontal = 1,
	Vertical,
	Both,
}
internal enum CursorKind {
	Default,
	Arrow = 1,
	Cross,
	Hand,
	IBeam,
	SizeAll,
	SizeNorthSouth,
	SizeWestEast,
	SizeNorthWestSouthEast,
	SizeNorthEastSouthWest,
	Wait,
	No,
}
/// <summary>
/// Values equal the click count; there is no member for zero or one click.
/// </summary>
internal enum ClickCount {
	Double = 2,
	Triple = 3,
}
[global::System.Flags]
internal enum SelectionFlags {
	None,
	Extend = 1,
	Add = 2,
	/// <summary>
	/// Default shares value 1 with Extend, so the two compare equal, and formatting the value may
	/// print either name.
	/// </summary>
	Default = 1,
}
internal enum ToggleState {
	Off,
	On = 1,
}
internal enum DragMode {
	None,
	Select = 1,
	Move,
	Resize,
	Fill,
}
[global::System.Flags]
internal enum BorderEdgeFlags {
	None,
	Left = 1,
	Top = 2,
	Right = 4,
	Bottom = 8,
	/// <summary>
	/// Same bit layout as ResizeSideFlags, so All = 15 sets all four edges.
	/// </summary>
	All = 15,
}
internal delegate void SheetEventHandler(object sender, 썜 e);
[global::System.Flags]
internal enum ScrollFlags {
	None,
	Horizontal = 1,
	Vertical = 2,
	Both = 3,
}
internal delegate void ChangedEventHandler(object sender, global::System.EventArgs e);
[global::System.Flags]
internal enum AxisFlags {
	None,
	Row = 1,
	Column = 2,
	Sheet = 4,
	/// <summary>
	/// RowAndColumn is Row|Column (1+2) and leaves out Sheet (4).
	/// </summary>
	RowAndColumn = 3,
}
internal delegate void CancelableEventHandler(object sender, global::System.ComponentModel.CancelEventArgs e);
internal enum EditMode {
	None,
	Ready = 1,
	Enter,
	Edit,
	Point,
	Formula,
	Selecting,
}
[global::System.Flags]
internal enum ViewElementFlags {
	None,
	Headers = 1,
	Gridlines = 2,
	ScrollBars = 4,
	Tabs = 8,
	FormulaBar = 16,
	StatusBar = 32,
	/// <summary>
	/// All = 63 sets the six element bits from 1 through 32.
	/// </summary>
	All = 63,
}

namespace SpreadsheetGear.Windows.Forms {
	public enum CellBeginEditReason {
		API,
		FormulaBar = 1,
		KeyEvent,
		MouseEvent,
	}
	public delegate void ActiveTabChangedEventHandler(object sender, ActiveTabChangedEventArgs e);

	[global::System.Flags]
	public enum RangeExplorerCategoryFlags {
		None,
		Alignment = 1,
		Borders = 2,
		Font = 4,
		Interior = 8,
		NumberFormat = 16,
		Protection = 32,
		Hyperlink = 64,
		Validation = 128,
		FormatConditions = 256,
		/// <summary>
		/// All = 511 sets all nine category bits, from 1 through 256.
		/// </summary>
		All = 511,
	}
	[global::System.Flags]
	public enum ChartExplorerCategoryFlags {
		None,
		Axes = 1,
		ChartData = 2,
		Legend = 4,
		SeriesCollection = 8,
		ChartArea = 16,
		ChartTitle = 32,
		PlotArea = 64,
		PageSetup = 128,
		/// <summary>
		/// All = 255 is the OR of the eight category bits.
		/// </summary>
		All = 255,
	}
	[global::System.Flags]
	public enum ShapeExplorerCategoryFlags {
		None,
		Alignment = 1,
		AutoShape = 2,
		Control = 4,
		Fill = 8,
		Font = 16,
		Line = 32,
		Protection = 64,
		/// <summary>
		/// All = 127 is the OR of the seven category bits.
		/// </summary>
		All = 127,
	}
	public delegate void ScrollPositionChangedEventHandler(object sender, ScrollPositionChangedEventArgs e);
	public enum ShapeActionType {
		CheckStateChanged,
		Click,
		DoubleClick,
		SelectedIndexChanged,
		TextChanged,
		ValueChanged,
	}
}

// Stand-in for Excel's Worksheet object (NetOffice.ExcelApi.Worksheet): a SpreadsheetGear worksheet
// of the 024 core. What Excel keeps beside the cells and the core does not (custom properties,
// tables, shapes, charts, outline settings, pivot cells) is held by the stand-in for the
// workbook's life, and is not written to the file.
using System;
using System.Collections.Generic;
using System.Linq;
using NetOffice.ExcelApi.Enums;
using SG = SpreadsheetGear;

namespace NetOffice.ExcelApi
{
	public delegate void Worksheet_ChangeEventHandler(Range Target);

	/// <summary>Excel's worksheet interface; Activate lives here as in Excel's type library.</summary>
	public class _Worksheet : COMObject
	{
		public void Activate()
		{
			var ws = (Worksheet)this;
			ws.Book.SetActiveSheet(ws);
			ws.Book.Activate();
		}
	}

	public class Worksheet : _Worksheet
	{
		internal readonly Workbook Book;
		internal readonly SG.IWorksheet Sheet;
		internal bool Deleted;
		private Range _selection;
		internal readonly Dictionary<(int, int), PivotCell> PivotCells = new Dictionary<(int, int), PivotCell>();

		internal Worksheet(Workbook book, SG.IWorksheet sheet)
		{
			Book = book;
			Sheet = sheet;
		}

		/// <summary>Raised when cells of the sheet are changed through the stand-in.</summary>
		public event Worksheet_ChangeEventHandler ChangeEvent;

		internal void Changed(Range target)
		{
			Book.Saved = false;
			ChangeEvent?.Invoke(target);
		}

		public Application Application => Book.Application;

		public object Parent => Book;

		public string Name
		{
			get => Sheet.Name;
			set => Sheet.Name = value;
		}

		public XlSheetVisibility Visible
		{
			get => Sheet.Visible == SG.SheetVisibility.Visible ? XlSheetVisibility.xlSheetVisible
				: Sheet.Visible == SG.SheetVisibility.VeryHidden ? XlSheetVisibility.xlSheetVeryHidden
				: XlSheetVisibility.xlSheetHidden;
			set => Sheet.Visible = value == XlSheetVisibility.xlSheetVisible ? SG.SheetVisibility.Visible
				: value == XlSheetVisibility.xlSheetVeryHidden ? SG.SheetVisibility.VeryHidden
				: SG.SheetVisibility.Hidden;
		}

		public Range Cells => new Range(this, Sheet.Cells);

		public Range Rows => new Range(this, Sheet.Cells, RangeMode.Rows);

		public Range Columns => new Range(this, Sheet.Cells, RangeMode.Columns);

		public Range UsedRange => new Range(this, Sheet.UsedRange);

		/// <summary>A range by address ("A1", "B2:C5", a defined name) or spanning two ranges.</summary>
		public Range Range(object cell1, object cell2 = null)
		{
			var first = cell1 as Range ?? new Range(this, Sheet.Range[(string)cell1]);
			if (cell2 == null) return first;
			var second = cell2 as Range ?? new Range(this, Sheet.Range[(string)cell2]);
			return ExcelApi.Range.Span(first, second);
		}

		public Range get_Range(object cell1, object cell2 = null) => Range(cell1, cell2);

		/// <summary>The names that belong to this sheet.</summary>
		public Names Names => new Names(Book, Sheet.Names, this);

		/// <summary>The selection on this sheet; A1 until something is selected.</summary>
		internal Range Selection
		{
			get => _selection ?? (_selection = new Range(this, Sheet.Cells[0, 0]));
			set => _selection = value;
		}

		public CustomProperties CustomProperties { get; } = new CustomProperties();

		public ListObjects ListObjects { get; } = new ListObjects();

		public Shapes Shapes => _shapes ?? (_shapes = new Shapes(this));
		private Shapes _shapes;

		private readonly ChartObjects _chartObjects = new ChartObjects();

		/// <summary>The sheet's embedded charts, or one of them by 1-based position or name.</summary>
		public object ChartObjects(object index = null) => index == null ? _chartObjects : (object)_chartObjects[index];

		public Outline Outline { get; } = new Outline();

		public Tab Tab => new Tab(Sheet.Tab);

		// Default sizes: a column of width w characters is about 5.7w points wide (8.43 -> 48).
		private const double PointsPerCharacter = 48 / 8.43;

		/// <summary>Points from the sheet's left edge to the column's left edge.</summary>
		internal double ColumnLeft(int col0)
		{
			double x = 0;
			for (int c = 0; c < col0; c++) x += Sheet.Cells[0, c].ColumnWidth * PointsPerCharacter;
			return x;
		}

		/// <summary>Points from the sheet's top edge to the row's top edge.</summary>
		internal double RowTop(int row0)
		{
			double y = 0;
			for (int r = 0; r < row0; r++) y += Sheet.Cells[r, 0].RowHeight;
			return y;
		}

		/// <summary>The zero-based column under a distance in points from the left edge.</summary>
		internal int ColumnAt(double points)
		{
			int c = 0;
			for (double x = Sheet.Cells[0, 0].ColumnWidth * PointsPerCharacter; x < points && c < ExcelApi.Range.MaxColumns - 1; x += Sheet.Cells[0, c].ColumnWidth * PointsPerCharacter) c++;
			return c;
		}

		/// <summary>The zero-based row under a distance in points from the top edge.</summary>
		internal int RowAt(double points)
		{
			int r = 0;
			for (double y = Sheet.Cells[0, 0].RowHeight; y < points && r < ExcelApi.Range.MaxRows - 1; y += Sheet.Cells[r, 0].RowHeight) r++;
			return r;
		}

		/// <summary>Selects the sheet, or adds it to the selected sheets when replace is False.</summary>
		public void Select(object replace = null)
		{
			var selected = Book.Window.Selected;
			if (!(replace is bool r) || r) selected.Clear();
			if (!selected.Contains(this)) selected.Add(this);
			Activate();
		}

		public void Delete()
		{
			Sheet.Delete();
			Deleted = true;
		}

		/// <summary>Moves the sheet before or after another sheet, which may be in another workbook.</summary>
		public void Move(object before = null, object after = null)
		{
			var target = (Worksheet)(before ?? after);
			if (target.Book == Book)
			{
				if (before != null) Sheet.MoveBefore(target.Sheet); else Sheet.MoveAfter(target.Sheet);
				return;
			}
			var copy = (SG.IWorksheet)(before != null ? Sheet.CopyBefore(target.Sheet) : Sheet.CopyAfter(target.Sheet));
			// The sheet takes its custom properties with it, as in Excel.
			foreach (CustomProperty p in CustomProperties.Items)
				target.Book.SheetOf(copy).CustomProperties.Add(p.Name, p.Value);
			// So do the workbook's names that stand for its cells, where the other workbook has no such name.
			foreach (Name n in Book.Names.Where(n => n.RefersToRange?.Ws.Name == Name && !target.Book.Names.Any(d => d.Name == n.Name)).ToList())
				target.Book.Names.Add(n.Name, target.Book.SheetOf(copy).Range(n.RefersToRange.Address), n.Visible);
			// A workbook whose last sheet moves out is closed, as in Excel.
			if (Book.Book.Worksheets.Count == 1) Book.Close(false); else Delete();
		}

		public bool ProtectContents => Sheet.ProtectContents;

		public void Protect(object password = null, object drawingObjects = null, object contents = null,
			object scenarios = null, object userInterfaceOnly = null)
		{
			Sheet.Protect(password as string);
		}

		/// <summary>Pastes what Copy put on the clipboard at the selection.</summary>
		public void PasteSpecial(object format = null, object link = null, object displayAsIcon = null,
			object iconFileName = null, object iconIndex = null, object iconLabel = null, object noHTMLFormatting = null)
		{
			Selection.PasteSpecial();
		}

		/// <summary>Saves the workbook under the new name and format with this sheet active (a .csv holds this sheet).</summary>
		public void SaveAs(string filename, object fileFormat = null)
		{
			Activate();
			Sheet.Select();
			Book.SaveAs(filename, fileFormat);
		}
	}

	public class Outline : COMObject
	{
		public bool AutomaticStyles { get; set; }

		public XlSummaryRow SummaryRow { get; set; } = XlSummaryRow.xlSummaryBelow;

		public XlSummaryColumn SummaryColumn { get; set; } = XlSummaryColumn.xlSummaryOnRight;
	}

	/// <summary>A sheet's tab; Color is an OLE colour (red + green*256 + blue*65536).</summary>
	public class Tab : COMObject
	{
		private readonly SG.ITab _tab;

		internal Tab(SG.ITab tab) { _tab = tab; }

		public object Color
		{
			get { var c = _tab.Color; return c.R + c.G * 256 + c.B * 65536; }
			set
			{
				int ole = Convert.ToInt32(value);
				_tab.Color = SG.Color.FromArgb(ole & 0xFF, (ole >> 8) & 0xFF, (ole >> 16) & 0xFF);
			}
		}
	}
}

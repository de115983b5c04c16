// Stand-in for Excel's Sheets collection (NetOffice.ExcelApi.Sheets), also used for a workbook's
// Worksheets and a window's SelectedSheets: the sheets of a SpreadsheetGear workbook.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace NetOffice.ExcelApi
{
	public class Sheets : COMObject, IEnumerable
	{
		private readonly Workbook _book;
		private readonly List<Worksheet> _only;

		/// <param name="only">The sheets of this collection, or null for all the workbook's sheets.</param>
		internal Sheets(Workbook book, List<Worksheet> only)
		{
			_book = book;
			_only = only;
		}

		private List<Worksheet> List
		{
			get
			{
				if (_only != null) return _only.Where(s => !s.Deleted).ToList();
				var all = new List<Worksheet>();
				for (int i = 0; i < _book.Book.Worksheets.Count; i++)
					all.Add(_book.SheetOf(_book.Book.Worksheets[i]));
				return all;
			}
		}

		public Application Application => _book.Application;

		public int Count => List.Count;

		/// <summary>A sheet by 1-based position or by name; an unknown one throws, as in Excel.</summary>
		public object this[object index]
		{
			get
			{
				var list = List;
				if (index is string name)
					return list.FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
						?? throw new COMException("Subscript out of range: there is no sheet called " + name + ".");
				int i = Convert.ToInt32(index);
				if (i < 1 || i > list.Count) throw new COMException("Subscript out of range.");
				return list[i - 1];
			}
		}

		/// <summary>Adds a new worksheet, which becomes the active sheet.</summary>
		public object Add(object before = null, object after = null, object count = null, object type = null)
		{
			var ws = _book.SheetOf(_book.Book.Worksheets.Add());
			if (before is Worksheet b) ws.Move(b);
			else if (after is Worksheet a) ws.Move(null, a);
			ws.Activate();
			return ws;
		}

		/// <summary>Deletes every sheet of the collection.</summary>
		public void Delete()
		{
			foreach (var s in List) s.Delete();
		}

		public IEnumerator GetEnumerator() => List.GetEnumerator();
	}

	/// <summary>A workbook's window.</summary>
	public class Window : COMObject
	{
		private readonly Workbook _book;
		internal readonly List<Worksheet> Selected = new List<Worksheet>();

		internal Window(Workbook book) { _book = book; }

		public bool Visible { get; set; } = true;

		/// <summary>The zoom in percent; a plain setting, as nothing is drawn here.</summary>
		public object Zoom { get; set; } = 100;

		public bool DisplayGridlines
		{
			get => (_book.ActiveSheet as Worksheet)?.Sheet.WindowInfo.DisplayGridlines ?? true;
			set { if (_book.ActiveSheet is Worksheet ws) ws.Sheet.WindowInfo.DisplayGridlines = value; }
		}

		/// <summary>The selected sheets, or the active one when none was selected.</summary>
		public Sheets SelectedSheets
		{
			get
			{
				var sel = Selected.Where(s => !s.Deleted).ToList();
				if (sel.Count == 0 && _book.ActiveSheet is Worksheet ws) sel.Add(ws);
				return new Sheets(_book, sel);
			}
		}
	}

	public class Windows : COMObject, IEnumerable<Window>
	{
		private readonly List<Window> _items;

		internal Windows(IEnumerable<Window> items) { _items = items.ToList(); }

		public int Count => _items.Count;

		public IEnumerator<Window> GetEnumerator() => _items.GetEnumerator();
		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
	}
}

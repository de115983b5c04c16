// Stand-in for Excel's Workbooks collection (NetOffice.ExcelApi.Workbooks): opens, adds and lists
// the workbooks of the stand-in Excel, each one held in the SpreadsheetGear core.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace NetOffice.ExcelApi
{
	public class Workbooks : COMObject, IEnumerable<Workbook>
	{
		private readonly List<Workbook> _books = new List<Workbook>();
		private readonly Application _app;

		internal Workbooks(Application app) { _app = app; }

		internal Workbook Active;

		public int Count => _books.Count;

		/// <summary>By 1-based position or by workbook name.</summary>
		public Workbook this[object index]
		{
			get
			{
				if (index is string name)
					return _books.FirstOrDefault(b => string.Equals(b.Name, name, StringComparison.OrdinalIgnoreCase))
						?? throw new COMException("Subscript out of range: no open workbook is called " + name + ".");
				int i = Convert.ToInt32(index);
				if (i < 1 || i > _books.Count) throw new COMException("Subscript out of range.");
				return _books[i - 1];
			}
		}

		/// <summary>A new, empty workbook, which becomes the active one.</summary>
		public Workbook Add(object template = null)
		{
			return Added(_app.Set.Workbooks.Add());
		}

		/// <summary>
		/// Opens a workbook file; a workbook that is open already is returned as it is. The file's
		/// custom XML parts come with it.
		/// </summary>
		public Workbook Open(string filename, object updateLinks = null, object readOnly = null, object format = null,
			object password = null, object writeResPassword = null, object ignoreReadOnlyRecommended = null,
			object origin = null, object delimiter = null, object editable = null, object notify = null,
			object converter = null, object addToMru = null, object local = null, object corruptLoad = null)
		{
			var fullName = Path.GetFullPath(filename);
			var open = _books.FirstOrDefault(b => string.Equals(b.FullName, fullName, StringComparison.OrdinalIgnoreCase));
			if (open != null)
			{
				open.Activate();
				return open;
			}
			if (!File.Exists(fullName)) throw new COMException("'" + filename + "' could not be found.");
			var wb = Added(_app.Set.Workbooks.Open(fullName));
			wb.CustomXMLParts.ReadFrom(fullName);
			SheetCustomPropertiesFile.ReadFrom(fullName, wb);
			return wb;
		}

		private Workbook Added(SpreadsheetGear.IWorkbook book)
		{
			var wb = new Workbook(_app, book);
			_books.Add(wb);
			wb.Activate();
			return wb;
		}

		internal void Remove(Workbook wb)
		{
			_books.Remove(wb);
			if (Active == wb) Active = _books.LastOrDefault();
		}

		public IEnumerator<Workbook> GetEnumerator() => _books.ToList().GetEnumerator();
		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
	}
}

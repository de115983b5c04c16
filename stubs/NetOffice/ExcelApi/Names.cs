// Stand-in for Excel's Names collection and Name object (NetOffice.ExcelApi.Names/Name): the defined
// names of a SpreadsheetGear workbook or worksheet of the 024 core.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using SG = SpreadsheetGear;

namespace NetOffice.ExcelApi
{
	public class Names : COMObject, IEnumerable<Name>
	{
		private readonly Workbook _book;
		private readonly SG.INames _names;
		private readonly Worksheet _sheet;

		/// <summary>A workbook's names, or (with the sheet) the names that belong to one sheet.</summary>
		internal Names(Workbook book, SG.INames names, Worksheet sheet = null)
		{
			_book = book;
			_names = names;
			_sheet = sheet;
		}

		public int Count => _names.Count;

		/// <summary>A name by 1-based position or by its name; an unknown one throws, as in Excel.</summary>
		public Name this[object index]
		{
			get
			{
				if (index is string s)
					return Wrap(_names[s]) ?? throw new COMException("There is no name called " + s + ".");
				int i = Convert.ToInt32(index);
				if (i < 1 || i > _names.Count) throw new COMException("Subscript out of range.");
				return Wrap(_names[i - 1]);
			}
		}

		/// <summary>Excel's Names.Item(Index, IndexLocal, RefersTo): by name or position, by local name (the
		/// same here), or else by the formula the name refers to; an unknown one throws, as in Excel.</summary>
		public Name this[object index, object indexLocal, object refersTo] =>
			index != null ? this[index] : indexLocal != null ? this[indexLocal]
			: this.FirstOrDefault(n => Equals(n.RefersTo, refersTo)) ?? throw new COMException("There is no such name.");

		/// <summary>Defines a name; refersTo is a formula ("=Sheet1!$A$1", "=LAMBDA(...)") or a Range.</summary>
		public Name Add(object name = null, object refersTo = null, object visible = null, object macroType = null,
			object shortcutKey = null, object category = null, object nameLocal = null, object refersToLocal = null,
			object categoryLocal = null, object refersToR1C1 = null, object refersToR1C1Local = null)
		{
			var formula = refersTo is Range r ? "=" + QuotedSheet(r.Ws.Name) + "!" + r.Address : Convert.ToString(refersTo);
			var added = Wrap(_names.Add((string)name, formula));
			if (visible != null) added.Visible = Convert.ToBoolean(visible);
			return added;
		}

		private static string QuotedSheet(string sheetName) => "'" + sheetName.Replace("'", "''") + "'";

		private Name Wrap(SG.IName n) => n == null ? null : new DefinedName(_book, n, _sheet);

		public IEnumerator<Name> GetEnumerator()
		{
			var all = new List<Name>();
			for (int i = 0; i < _names.Count; i++) all.Add(Wrap(_names[i]));
			return all.GetEnumerator();
		}

		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
	}

	/// <summary>A defined name. An interface, as a class cannot have a member called like itself.</summary>
	public interface Name : IDisposable
	{
		string Name { get; }

		object RefersTo { get; }

		Range RefersToRange { get; }

		bool Visible { get; set; }

		void Delete();
	}

	internal class DefinedName : COMObject, Name
	{
		private readonly Workbook _book;
		private readonly SG.IName _name;
		private readonly Worksheet _sheet;

		internal DefinedName(Workbook book, SG.IName name, Worksheet sheet)
		{
			_book = book;
			_name = name;
			_sheet = sheet;
		}

		/// <summary>As in Excel, a name that belongs to a sheet comes with its sheet: "Sheet1!Rate".</summary>
		string Name.Name => _sheet == null ? _name.Name : _sheet.Name + "!" + _name.Name;

		public object RefersTo => _name.RefersTo;

		/// <summary>The range the name stands for, or null when it stands for a value or formula.</summary>
		public Range RefersToRange
		{
			get
			{
				var r = _name.RefersToRange;
				return r == null ? null : new Range(_book.SheetOf(r.Worksheet), r);
			}
		}

		public bool Visible
		{
			get => _name.Visible;
			set => _name.Visible = value;
		}

		public void Delete() => _name.Delete();
	}
}

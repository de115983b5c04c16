// Defined names of a workbook (workbook scope) or of one worksheet (sheet scope), held by NPOI.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using NPOI.OpenXmlFormats.Spreadsheet;
using NPOI.XSSF.UserModel;
using System.Text.RegularExpressions;
using SS = NPOI.SS.UserModel;

namespace SpreadsheetGear
{
	internal sealed class NamesImpl : INames
	{
		private readonly WorkbookImpl book;
		private readonly WorksheetImpl sheet;

		internal NamesImpl(WorkbookImpl book, WorksheetImpl sheet)
		{
			this.book = book;
			this.sheet = sheet;
		}

		private int Scope { get { return sheet == null ? -1 : sheet.Index; } }

		private List<SS.IName> Own
		{
			get { return book.Book.GetAllNames().Where(n => n.SheetIndex == Scope && !n.IsFunctionName).ToList(); }
		}

		public int Count { get { return Own.Count; } }
		public IName this[int index] { get { return new NameImpl(book, Own[index]); } }

		/// <summary>The name in this scope, or null.</summary>
		public IName this[String name]
		{
			get
			{
				var found = Own.FirstOrDefault(n => String.Equals(n.NameName, name, StringComparison.OrdinalIgnoreCase));
				return found == null ? null : new NameImpl(book, found);
			}
		}

		public IName Add(String name, String refersTo)
		{
			return Add(name, refersTo, ReferenceStyle.A1, true);
		}

		public IName Add(String name, String refersTo, ReferenceStyle referenceStyle)
		{
			return Add(name, refersTo, referenceStyle, true);
		}

		public IName Add(String name, String refersTo, bool visible)
		{
			return Add(name, refersTo, ReferenceStyle.A1, visible);
		}

		/// <summary>Defines the name, or points an existing one of this scope at the new reference.</summary>
		public IName Add(String name, String refersTo, ReferenceStyle referenceStyle, bool visible)
		{
			var found = Own.FirstOrDefault(n => String.Equals(n.NameName, name, StringComparison.OrdinalIgnoreCase));
			if (found == null)
			{
				found = book.Book.CreateName();
				found.NameName = name;
				if (sheet != null)
					found.SheetIndex = sheet.Index;
			}
			var result = new NameImpl(book, found);
			result.SetRefersTo(refersTo, referenceStyle);
			result.Visible = visible;
			return result;
		}

		public IEnumerator GetEnumerator()
		{
			return Own.Select(n => (IName)new NameImpl(book, n)).GetEnumerator();
		}
	}

	internal sealed class NameImpl : IName
	{
		private readonly WorkbookImpl book;
		private readonly SS.IName name;

		internal NameImpl(WorkbookImpl book, SS.IName name)
		{
			this.book = book;
			this.name = name;
		}

		public String Name
		{
			get { return name.NameName; }
			set { name.NameName = value; book.Changed(); }
		}

		public String RefersTo
		{
			get { return "=" + name.RefersToFormula; }
			set { SetRefersTo(value, ReferenceStyle.A1); }
		}

		internal void SetRefersTo(String refersTo, ReferenceStyle style)
		{
			String formula = (refersTo ?? "").Trim();
			bool startsWithEquals = formula.StartsWith("=");
			if (startsWithEquals)
				formula = formula.Substring(1).Trim();
			formula = Regex.Replace(formula, Regex.Escape("[" + book.Name + "]"), "", RegexOptions.IgnoreCase);
			if (style == ReferenceStyle.R1C1)
				formula = References.R1C1ToA1(formula, 0, 0);
			try
			{
				name.RefersToFormula = formula;
			}
			catch (Exception) when (!startsWithEquals)
			{
				// Text given without "=" that reads as no reference is a constant, as Excel keeps it.
				name.RefersToFormula = "\"" + formula.Replace("\"", "\"\"") + "\"";
			}
			catch (Exception e)
			{
				// Excel keeps formulas NPOI cannot parse (a LAMBDA's parameters are no names of
				// the book) as the name's text; an Open XML name takes such a formula as it is.
				CT_DefinedName definition = Definition;
				if (definition == null || !Balanced(formula))
					throw new ArgumentException("Invalid reference: " + refersTo, e);
				definition.Value = formula;
			}
			book.Changed();
		}

		/// <summary>Whether the brackets outside "..." literals pair up.</summary>
		private static bool Balanced(String formula)
		{
			int depth = 0;
			bool quoted = false;
			foreach (char c in formula)
			{
				if (c == '"') quoted = !quoted;
				else if (!quoted && c == '(') depth++;
				else if (!quoted && c == ')' && --depth < 0) return false;
			}
			return depth == 0 && !quoted;
		}

		static readonly MethodInfo getDefinition = typeof(XSSFName).GetMethod("GetCTName", BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public);

		/// <summary>The Open XML record of the name (NPOI keeps it internal), or null for an .xls name.</summary>
		private CT_DefinedName Definition
		{
			get { return name is XSSFName && getDefinition != null ? (CT_DefinedName)getDefinition.Invoke(name, null) : null; }
		}

		/// <summary>The range the name refers to, or null where it refers to no single-sheet range.</summary>
		public IRange RefersToRange
		{
			get
			{
				String sheetName;
				String text = References.SplitSheet(name.RefersToFormula ?? "", out sheetName);
				var sheet = sheetName != null ? (WorksheetImpl)book.Worksheets[sheetName]
					: name.SheetIndex >= 0 ? book.SheetList.FirstOrDefault(s => s.Index == name.SheetIndex) : (WorksheetImpl)book.ActiveWorksheet;
				if (sheet == null)
					return null;
				var areas = References.ParseAreas(text, book.MaxRow, book.MaxCol);
				return areas == null ? null : new RangeImpl(sheet, areas);
			}
		}

		public String Comment
		{
			get { return name.Comment; }
			set { name.Comment = value; }
		}

		/// <summary>The hidden flag of an Open XML name; an .xls workbook remembers hidden names while it is open.</summary>
		public bool Visible
		{
			get
			{
				CT_DefinedName definition = Definition;
				return definition != null ? !definition.hidden : !book.HiddenNames.Contains(name);
			}
			set
			{
				CT_DefinedName definition = Definition;
				if (definition != null) definition.hidden = !value;
				else if (value) book.HiddenNames.Remove(name);
				else book.HiddenNames.Add(name);
			}
		}

		public int Index { get { return book.Book.GetAllNames().IndexOf(name); } }

		public void Delete()
		{
			book.Book.RemoveName(name);
			book.HiddenNames.Remove(name);
			book.Changed();
		}

		public IWorkbook Workbook { get { return book; } }

		public IWorksheet Worksheet
		{
			get { return name.SheetIndex < 0 ? null : book.SheetList.FirstOrDefault(s => s.Index == name.SheetIndex); }
		}

		public override bool Equals(object obj)
		{
			var other = obj as NameImpl;
			return other != null && other.name == name;
		}

		public override int GetHashCode()
		{
			return name.GetHashCode();
		}
	}
}

// Stand-in for NetOffice.OfficeApi: the shared Office objects that Excel hands out (document
// properties, custom XML parts, language settings, text frames) and the Mso constants the parts use.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using DocumentFormat.OpenXml.Packaging;

namespace NetOffice.OfficeApi.Enums
{
	public enum MsoAppLanguageID { msoLanguageIDInstall = 1, msoLanguageIDUI = 2 }
	public enum MsoAutoShapeType { msoShapeRectangle = 1, msoShapeRoundedRectangle = 5 }
	public enum MsoLanguageID { msoLanguageIDEnglishUS = 1033, msoLanguageIDEnglishUK = 2057 }
}

namespace NetOffice.OfficeApi
{
	using NetOffice.OfficeApi.Enums;

	/// <summary>Excel's language settings: the language of this machine's user interface.</summary>
	public class LanguageSettings : COMObject
	{
		public int LanguageID(MsoAppLanguageID id)
		{
			return id == MsoAppLanguageID.msoLanguageIDUI ? CultureInfo.CurrentUICulture.LCID : CultureInfo.InstalledUICulture.LCID;
		}
	}

	/// <summary>A workbook's built-in document properties (Title, Comments, ...), kept with the workbook.</summary>
	public class DocumentProperties : COMObject
	{
		private readonly List<DocumentProperty> _items = new List<DocumentProperty>();

		internal DocumentProperties(params string[] names)
		{
			foreach (var n in names) _items.Add(new DocumentProperty(n));
		}

		/// <summary>By 1-based position or by name; an unknown name throws as Office does.</summary>
		public DocumentProperty this[object index]
		{
			get
			{
				if (index is string name)
					return _items.FirstOrDefault(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
						?? throw new ArgumentException("Invalid procedure call or argument: " + name);
				return _items[Convert.ToInt32(index) - 1];
			}
		}

	}

	public class DocumentProperty : COMObject
	{
		internal DocumentProperty(string name) { Name = name; }

		public string Name { get; }

		public object Value { get; set; }
	}

	/// <summary>
	/// The custom XML parts of a workbook. The stand-in reads them from the file when the workbook is
	/// opened and writes them back into the file when it is saved.
	/// </summary>
	public class CustomXMLParts : COMObject, IEnumerable<CustomXMLPart>
	{
		internal readonly List<CustomXMLPart> Parts = new List<CustomXMLPart>();

		public int Count => Parts.Count;

		public IEnumerator<CustomXMLPart> GetEnumerator() => Parts.ToList().GetEnumerator();
		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

		internal static bool IsOpenXml(string path) =>
			new[] { ".xlsx", ".xlsm" }.Contains(Path.GetExtension(path).ToLowerInvariant());

		/// <summary>Takes the custom XML parts of a workbook file (.xlsx, .xlsm).</summary>
		internal void ReadFrom(string path)
		{
			Parts.Clear();
			if (!IsOpenXml(path)) return;
			using (var doc = SpreadsheetDocument.Open(path, false))
				foreach (var part in doc.WorkbookPart.CustomXmlParts)
					using (var reader = new StreamReader(part.GetStream()))
						Parts.Add(new CustomXMLPart(this, reader.ReadToEnd()));
		}

		/// <summary>Writes the parts into a workbook file (.xlsx, .xlsm) in place of those it holds.</summary>
		internal void WriteTo(string path)
		{
			if (!IsOpenXml(path)) return;
			using (var doc = SpreadsheetDocument.Open(path, true))
			{
				var wbPart = doc.WorkbookPart;
				if (Parts.Count == 0 && !wbPart.CustomXmlParts.Any()) return;
				wbPart.DeleteParts(wbPart.CustomXmlParts.ToList());
				foreach (var p in Parts)
				{
					var added = wbPart.AddCustomXmlPart(CustomXmlPartType.CustomXml);
					using (var writer = new StreamWriter(added.GetStream(FileMode.Create)))
						writer.Write(p.XML);
				}
			}
		}
	}

	public class CustomXMLPart : COMObject
	{
		private readonly CustomXMLParts _owner;

		internal CustomXMLPart(CustomXMLParts owner, string xml)
		{
			_owner = owner;
			XML = xml;
		}

		public string XML { get; }

		public CustomXMLNode DocumentElement => new CustomXMLNode(XDocument.Parse(XML).Root);

		public void Delete() => _owner.Parts.Remove(this);
	}

	public class CustomXMLNode : COMObject
	{
		private readonly XElement _element;

		internal CustomXMLNode(XElement element) { _element = element; }

		/// <summary>The text of the node and all that it holds.</summary>
		public string Text => _element.Value;
	}

	/// <summary>The text of a shape.</summary>
	public class TextRange2 : COMObject
	{
		public string Text { get; set; } = "";

		public TextRange2 Characters(object start = null, object length = null) => this;
	}
}

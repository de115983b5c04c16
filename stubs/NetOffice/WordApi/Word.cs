// Stand-in for NetOffice.WordApi, Word as driven by 001: documents are opened and read through the
// served DocumentFormat.OpenXml package (Word itself is not run), so Content.Text is the text of a .docx.
using System;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace NetOffice.WordApi
{
	public class Application : COMObject
	{
		public bool Visible { get; set; }

		public Documents Documents { get; } = new Documents();

		public void Quit(object saveChanges = null, object originalFormat = null, object routeDocument = null)
		{
			foreach (var d in Documents.OpenDocuments.ToList()) d.Close();
		}
	}

	public class Documents : COMObject
	{
		internal readonly List<Document> OpenDocuments = new List<Document>();

		/// <summary>Reads the document's text; the file is not kept open, so nothing is ever written back.</summary>
		public Document Open(object fileName, object confirmConversions = null, object readOnly = null)
		{
			using (var doc = WordprocessingDocument.Open((string)fileName, false))
			{
				var body = doc.MainDocumentPart?.Document?.Body;
				// Word ends every paragraph with a carriage return in Range.Text.
				var text = body == null ? "" : string.Concat(body.Descendants<W.Paragraph>().Select(p => p.InnerText + "\r"));
				var d = new Document(this, new Range(text));
				OpenDocuments.Add(d);
				return d;
			}
		}
	}

	public class Document : COMObject
	{
		private readonly Documents _owner;

		internal Document(Documents owner, Range content)
		{
			_owner = owner;
			Content = content;
		}

		public Range Content { get; }

		public void Close(object saveChanges = null, object originalFormat = null, object routeDocument = null) => _owner.OpenDocuments.Remove(this);
	}

	public class Range : COMObject
	{
		internal Range(string text) { Text = text; }

		public string Text { get; }
	}
}

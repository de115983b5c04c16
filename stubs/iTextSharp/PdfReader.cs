// Stand-in for iTextSharp's PdfReader and PdfTextExtractor (iTextSharp is not served): only the members
// that Amy's TextConverter calls. The served PdfPig package opens the PDF and extracts each page's text
// in content order.
using System;
using UglyToad.PdfPig;
using UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor;

namespace iTextSharp.text.pdf
{
    public class PdfReader : IDisposable
    {
        internal PdfDocument Document { get; }

        public PdfReader(string filename)
        {
            Document = PdfDocument.Open(filename);
        }

        /// <summary>Pages are numbered from 1, as in iTextSharp.</summary>
        public int NumberOfPages => Document.NumberOfPages;

        public void Close() => Document.Dispose();

        public void Dispose() => Close();
    }
}

namespace iTextSharp.text.pdf.parser
{
    public static class PdfTextExtractor
    {
        /// <summary>The text of page pageNumber (from 1), lines separated by new lines.</summary>
        public static string GetTextFromPage(PdfReader reader, int pageNumber)
        {
            return ContentOrderTextExtractor.GetText(reader.Document.GetPage(pageNumber), true);
        }
    }
}

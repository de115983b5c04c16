/*
 * Checks that TextConverter.GetTextFromDoc turns plain text, Word, PDF and Excel files into prompt
 * text and rejects other files. Each input is made in a fresh temporary folder with the library
 * for its format: OpenXml for Word, PdfPig's builder for PDF, and an Excel instance driven through
 * NetOffice.
 */
using System;
using System.IO;
using DocumentFormat.OpenXml.Packaging;
using UglyToad.PdfPig.Core;
using UglyToad.PdfPig.Fonts.Standard14Fonts;
using UglyToad.PdfPig.Writer;
using Xunit;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Amy.Tests
{
    public class TextConverterTests
    {
        [Fact]
        public void GetTextFromDocReadsTextWordPdfAndExcelFiles()
        {
            string dir = Path.Combine(Path.GetTempPath(), "amy-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);

            string txt = Path.Combine(dir, "call.txt");
            File.WriteAllText(txt, "Sales are 500 widgets a year.");
            // Plain text comes back whole, after a fixed lead-in line.
            Assert.Equal("Here is the document to analyze: \nSales are 500 widgets a year.", TextConverter.GetTextFromDoc(txt));

            string docx = Path.Combine(dir, "spec.docx");
            using (var doc = WordprocessingDocument.Create(docx, DocumentFormat.OpenXml.WordprocessingDocumentType.Document))
            {
                doc.AddMainDocumentPart().Document = new W.Document(new W.Body(new W.Paragraph(new W.Run(new W.Text("Construction cost is 1,000,000.")))));
            }
            Assert.Contains("Construction cost is 1,000,000.", TextConverter.GetTextFromDoc(docx));

            string pdf = Path.Combine(dir, "spec.pdf");
            var builder = new PdfDocumentBuilder();
            builder.AddPage(UglyToad.PdfPig.Content.PageSize.A4).AddText("Price is 12 USD per tonne.", 12, new PdfPoint(50, 700), builder.AddStandard14Font(Standard14Font.Helvetica));
            File.WriteAllBytes(pdf, builder.Build());
            Assert.Contains("Price is 12 USD per tonne.", TextConverter.GetTextFromDoc(pdf));

            string xlsx = Path.Combine(dir, "data.xlsx");
            var excel = new NetOffice.ExcelApi.Application();
            var book = excel.Workbooks.Add();
            var sheet = (NetOffice.ExcelApi.Worksheet)book.Worksheets[1];
            sheet.Name = "Costs";
            sheet.Range("A1").Value = "Rent";
            sheet.Range("B1").Value = 1200;
            book.SaveAs(xlsx);
            excel.Quit();
            string fromExcel = TextConverter.GetTextFromDoc(xlsx);
            // Excel content becomes CSV after its own lead-in. Each sheet starts with "Sheet " and
            // its name, and its rows follow with no separator, so the cells A1:B1 read Rent,1200
            // right after the name.
            Assert.StartsWith("Here is an Excel file as comma separated values (CSV):", fromExcel);
            Assert.Contains("Sheet CostsRent,1200", fromExcel);

            // A file type with no converter, such as a model file, throws ArgumentException
            // instead of returning text.
            Assert.Throws<ArgumentException>(() => TextConverter.GetTextFromDoc(Path.Combine(dir, "model.obz")));
        }
    }
}

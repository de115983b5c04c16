/*
 * Builds a workbook through NetOffice with one LAMBDA name and one plain range name. It then
 * checks that the lambda reader returns just the LAMBDA with its name and parameter list, and that
 * the converter writes its parameter references in square brackets.
 */
using System.Linq;
using NetOffice.ExcelApi;
using Xunit;

namespace LambdaProcessor.Tests
{
    public class ReadLambdasTests
    {
        [Fact]
        public void LambdasAreReadFromTheWorkbooksNames()
        {
            var excel = new Application();
            var book = excel.Workbooks.Add();
            var sheet = (Worksheet)book.Worksheets[1];
            sheet.Range("A1").Value = 3;
            sheet.Range("B1").Formula = "=A1*2";
            book.Names.Add("Twice", "=LAMBDA(x,x*2)");
            book.Names.Add("Input", sheet.Range("A1"));

            var found = ReadLambdasFromExcel.ReadLambdaFunctions(book);

            var twice = Assert.Single(found);
            Assert.Equal("Twice", twice.Name);
            Assert.Equal(new[] { "x" }, twice.ParameterNames);
            Assert.Equal("LAMBDA([x],[x]*2)", Converters.ConverterXLToEquationNode.Convert(twice).OBXEquation);
            // Read straight from the name too, the LAMBDA's parameters leave out its body.
            Assert.Equal(new[] { "x" }, new FunctionXL(book.Names["Twice"]).ParameterNames);
            Assert.True(ReadLambdasFromExcel.HasLambdaFunctions(book));
            // The range name is the negative case: reading it as a function gives null rather than
            // an empty lambda.
            Assert.Null(ReadLambdasFromExcel.ReadLambdaFunctionFromName(book.Names["Input"]));
        }
    }
}

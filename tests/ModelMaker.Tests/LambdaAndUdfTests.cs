/*
 * Turns a model item into an Excel LAMBDA name, and a circular pair of items into VBA function
 * text plus an OBX formula that calls it.
 */
using System.Linq;
using FenbeRo;
using NetOffice.ExcelApi;
using Xunit;

namespace ModelMaker.Tests
{
	public class LambdaAndUdfTests
	{
		[Fact]
		public void SelectedFormulaBecomesALambdaName()
		{
			var project = SmallModel.Build();
			var excel = new Application();

			Assert.True(project.MakeLambdasFromNodes(excel, new[] { SmallModel.Item(project, "Revenue") }, false));

			// The name is found by a case-insensitive match on REVENUE; its formula must be a
			// LAMBDA that keeps Revenue's multiplication.
			string refersTo = excel.Names.Cast<Name>().Single(n => n.Name.ToUpperInvariant().Contains("REVENUE")).RefersTo.ToString();
			Assert.StartsWith("=LAMBDA(", refersTo);
			Assert.Contains("*", refersTo);
		}

		[Fact]
		public void CircularLoopBecomesAVbaFunction()
		{
			// Interest on a debt that includes the interest: the loop the circular-reference dialog offers to break.
			var project = SmallModel.Build();
			var interest = SmallModel.Variable(project, "Interest", "0", "$/year");
			var debt = SmallModel.Variable(project, "Debt", "[Revenue] + [Interest]", "$/year");
			interest.EquationLocal = "[Debt] * 0.05";

			var generator = new ModelMaker.UDFs.VBAUDFGenerator(1000, 0.00001);
			string code = generator.CodeEquivalent(new[] { interest, debt });

			// Revenue is the loop's only outside input, so it is the function's single parameter;
			// Debt is computed element by element, and the OBX formula passes the UDF all of
			// Revenue's values.
			Assert.Contains("Public Function Interest(Revenue As Variant) As Variant", code);
			Assert.Contains("Debt(i) = ", code);
			Assert.Equal("UDF(\"Interest\",ALLVALUES([Revenue]))", generator.OBXFormulaUsingUDF());
		}
	}
}

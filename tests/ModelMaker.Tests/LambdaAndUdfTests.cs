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

			string refersTo = excel.Names.Cast<Name>().Single(n => n.Name.ToUpperInvariant().Contains("REVENUE")).RefersTo.ToString();
			Assert.StartsWith("=LAMBDA(", refersTo);
			Assert.Contains("*", refersTo);
		}
	}
}

/*
 * Checks that the error tracer, the private nested ErrorSource type of Commands.TraceError reached
 * by reflection, stops on the first of two items in error that use each other, passing over a
 * precedent whose cell is empty. item makes a Moq item whose GetWhereInExcel returns its row's
 * cell in column C, and uses sets the items it uses.
 */
using System.Reflection;
using FenbeRo;
using Moq;
using SpreadsheetGear;
using Xunit;

namespace ModelMaker.Tests
{
	public class TraceErrorTests
	{
		[Fact]
		public void TraceEndsOnItemsInErrorThatUseEachOtherAndSkipsAnEmptyCell()
		{
			// Rows 1 to 3 hold A, B and C (names in column A, values in C): A and B use each other and
			// show #DIV/0!, B also uses C, whose cell is empty.
			IRange cells = Factory.GetWorkbook().Worksheets[0].Cells;
			var a = item(cells, 0, "A");
			var b = item(cells, 1, "B");
			var c = item(cells, 2, "C");
			// C3 is left empty, so C is a precedent of B with no value.
			cells["C1"].Value = ValueError.Div0;
			cells["C2"].Value = ValueError.Div0;
			uses(a, b.Object);
			uses(b, a.Object, c.Object);

			var errorSource = typeof(global::Commands.TraceError).GetNestedType("ErrorSource", BindingFlags.NonPublic);
			// The tracer is built from the three items and the value 1.
			object tracer = System.Activator.CreateInstance(errorSource, new ISourceModelVariable[] { a.Object, b.Object, c.Object }, 1);
			// Tracing starts from A's cell, C1, and must end on A rather than loop between A and
			// B.
			var root = (ISourceModelVariable)errorSource.GetMethod("RootErrorVariable").Invoke(tracer, new object[] { cells["C1"] });
			Assert.Equal("A", root.Name);
		}

		private static Mock<ISourceModelVariable> item(IRange cells, int row, string name)
		{
			cells[row, 0].Value = name;
			var item = new Mock<ISourceModelVariable>();
			item.Setup(x => x.Name).Returns(name);
			item.Setup(x => x.IsConstant).Returns(true);
			item.Setup(x => x.GetWhereInExcel(It.IsAny<MMElements>(), It.IsAny<bool>())).Returns(cells[row, 2]);
			return item;
		}

		private static void uses(Mock<ISourceModelVariable> item, params ISourceModelVariable[] precedents)
		{
			var used = new SourceModelVariables();
			foreach (var p in precedents) { used.Add(new VariableNameAndType(p), p); }
			item.Setup(x => x.UsedFunctions).Returns(used);
		}
	}
}

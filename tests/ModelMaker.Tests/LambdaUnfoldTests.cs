/*
 * Unfolds a recursive LAMBDA held in a project item into numbered items and leaves a LAMBDA
 * without recursion as it was.
 */
using System.Linq;
using FenbeRo;
using LambdaProcessor.Converters;
using Xunit;

namespace ModelMaker.Tests
{
	public class LambdaUnfoldTests
	{
		[Fact]
		public void RecursiveLambdaUnfoldsInAProject()
		{
			var project = SmallModel.Build();
			SmallModel.Variable(project, "Fact", "LAMBDA([n],IF([n]<=1,1,[n]*RECURSE([n]-1)))", "");
			SmallModel.Variable(project, "Twice", "LAMBDA([x],[x]*2)", "");

			// The same project object comes back, changed in place.
			Assert.Same(project, UnfoldOBXVariable.UnfoldProjectLambdas(project));

			// RECURSE becomes a reference to the copy Fact_1, whose own recursion points on to
			// Fact_2, and the argument [n]-1 becomes the item n_1.
			Assert.Equal("LAMBDA([n],IF([n]<=1,1,[n]*[Fact_1]))", SmallModel.Item(project, "Fact").EquationOBXInternal);
			Assert.Equal("IF([n_1]<=1,1,[n_1]*[Fact_2])", SmallModel.Item(project, "Fact_1").EquationOBXInternal);
			Assert.Equal("[n]-1", SmallModel.Item(project, "n_1").EquationOBXInternal);
			Assert.Equal("LAMBDA([x],[x]*2)", SmallModel.Item(project, "Twice").EquationOBXInternal);
		}
	}
}

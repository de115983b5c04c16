using System.Collections.Generic;
using System.Linq;
using FenbeRo;
using Xunit;

namespace ModelMaker.Tests
{
	public class ValidationTests
	{
		[Fact]
		public void ValidatorListsAUnitMismatchAgainstItsItem()
		{
			var project = SmallModel.Build();
			var mixed = SmallModel.Variable(project, "Mixed", "[Price] + [Volume]", "$/unit");

			// Unused items are asked about in a WPF dialog (with alerts suppressed every item counts as used), so that
			// check is left out here.
			List<IProblem> problems = new DiagramValidator().ValidateDiagram(project, null, ModelMakerOptions.Instance, false, false, false, true, false, false, false);

			Assert.False(mixed.UnitsValid);
			Assert.Contains(problems, p => ReferenceEquals(p.Where, mixed) && p.Check == "units");
			Assert.DoesNotContain(problems, p => ReferenceEquals(p.Where, SmallModel.Item(project, "Revenue")) && p.Check == "units");
		}
	}
}

/*
 * Unit tests for formula handling. They check formula syntax and whole-model parsing, how the
 * translator classes an N() call, and how translation widens an item's dimensions. They also check
 * where parse errors land, how a flag rewrites a balance's formula, how an unknown name becomes a
 * placeholder, how a typed formula is converted from the user's culture, and how unit text is
 * parsed. Most tests start from SmallModel.Build() and reach items by name through SmallModel.
 */
using System.Linq;
using FenbeRo;
using ModelMaker;
using Xunit;

namespace ModelMaker.Tests
{
	public class FormulaTests
	{
		[Fact]
		public void ModelFormulasParseAndTranslate()
		{
			Assert.True(NativeParser.IsValidOBXFormula("[Price] * [Volume]"));
			// A trailing operator with no right operand must fail the static check.
			Assert.False(NativeParser.IsValidOBXFormula("[Price] * "));

			var parser = new NativeParser(SmallModel.Build());
			parser.ParseFile(false);

			Assert.False(parser.HadErrorsDuringParsing);
			// Warnings may remain; only critical and regular errors fail the test.
			Assert.Empty(parser.ParseErrors.Where(p => p.Severity == Severity.CriticalError || p.Severity == Severity.RegularError));
		}

		[Theory]
		[InlineData("N([Price]) * 2", false)]
		[InlineData("IFERROR(NA(), N([Price]))", true)]
		public void NFunctionCountsAsAPivotDataLookupOnlyInsideIFERROR(string formula, bool pivot)
		{
			var translator = new NativeTranslator("Revenue", formula, Parser.ParserCached.ParserTreeFor(formula), false, null, "Period number", new MMDimensions());
			Assert.Equal(pivot, translator.HasPivotDataFunction);
		}

		[Fact]
		public void CombinationsReadBeforeTranslationFollowTheDimensionsItAdds()
		{
			var region = new MMDimension("Region", new MMElements(new[] { new MMElement("North"), new MMElement("South") }));
			var product = new MMDimension("Product", new MMElements(new[] { new MMElement("Apples"), new MMElement("Pears") }));
			const string formula = "ELEMENTNAME(\"Product\")";
			var label = new NativeVariable("Label", null, formula, Parser.ParserCached.ParserTreeFor(formula), new MMGroup("Labels", "", false, false, false, null, false), null, false, false, false, false, false, null, null, false, StandardNameEnum.None, "Period number", new MMDimensions { region, product });
			// The item is narrowed to Region alone before translating, so the first count covers
			// only Region: 2 elements give 2 combinations.
			label.Dimensions = new MMDimensions { region };
			Assert.Equal(2, label.ElementCombinations().Count);

			// The formula expands Product, so translation gives Label both dimensions.
			Assert.True(label.Translate());
			Assert.Equal(2, label.Dimensions.Count);
			// Region and Product with 2 elements each give 2 × 2 = 4 combinations.
			Assert.Equal(4, label.ElementCombinations().Count);
		}

		[Fact]
		public void FunctionWithTooFewArgumentsIsReportedAgainstItsItem()
		{
			// ROUND is given a single argument here, which the test expects to be a critical
			// error.
			const string formula = "ROUND([Price])";
			var project = SmallModel.Build();
			var revenue = SmallModel.Item(project, "Revenue");
			revenue.EquationOBXInternal = formula;

			var parser = new NativeParser(project);
			parser.ParseFile(false);

			Assert.Contains(parser.ParseErrors, p => p.FriendlyWhere == "Revenue" && p.Severity == Severity.CriticalError);
			// The error must land on the item whose formula is bad, not on the item that formula
			// refers to.
			Assert.DoesNotContain(parser.ParseErrors, p => p.FriendlyWhere == "Price");
		}

		[Fact]
		public void FlagOnABalanceWithoutAPeriodNumberTestZeroesItWhileTheFlagIsOn()
		{
			var project = SmallModel.Build();
			var cash = (IStockNode)SmallModel.Item(project, "Cash");
			cash.EquationLocal = "BEG() + [Revenue]";
			var flag = SmallModel.Variable(project, "Closed", "0", "flag");

			// ApplyFlag returns true when it rewrites the balance.
			Assert.True(cash.ApplyFlag(flag));

			// The balance's formula is wrapped so that it gives 0 while Closed equals 1, and the
			// old formula otherwise.
			Assert.Equal("IF([Closed]=1, 0, BEG() + [Revenue])", cash.EquationOBXInternal);
		}

		[Fact]
		public void FormulaNamingAnUnknownItemAddsItAsAPlaceholder()
		{
			var project = SmallModel.Build();
			var revenue = SmallModel.Item(project, "Revenue");
			revenue.EquationLocal = "[Price] * [Nowhere]";

			var nowhere = SmallModel.Item(project, "Nowhere");
			// Naming an unknown item in a formula is enough to create it: it is marked as a
			// placeholder and linked as a precedent.
			Assert.True(nowhere.IsPlaceholder);
			Assert.Contains(nowhere, revenue.Precedents);
		}

		[Fact]
		public void FormulaTypedInACommaDecimalCultureIsStoredInTheInternalForm()
		{
			var revenue = SmallModel.Item(SmallModel.Build(), "Revenue");
			var culture = System.Globalization.CultureInfo.CurrentCulture;
			// In de-DE the list separator is ';' and the decimal mark is ','. The stored internal
			// form must use ',' and '.' instead.
			System.Globalization.CultureInfo.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
			try
			{
				revenue.EquationLocal = "ROUND([Price];1)*0,5";
			}
			finally
			{
				// The culture is put back in finally, so the change cannot leak into other tests
				// even if the setter throws.
				System.Globalization.CultureInfo.CurrentCulture = culture;
			}
			Assert.Equal("ROUND([Price],1)*0.5", revenue.EquationOBXInternal);
		}
	}

	public class UnitTests
	{
		[Fact]
		public void UnitTextParsesIntoTopAndBottom()
		{
			var rate = Unit.ValidateUnitsNew("dollars per tonne");
			// Top and bottom are joined as top|bottom: "per" splits the text into dollars on top
			// and tonne below.
			Assert.Equal("dollars|tonne", string.Join(",", rate.ItemsOnTop) + "|" + string.Join(",", rate.ItemsOnBottom));
			// Multiplying by tonne cancels the bottom, leaving a unit equivalent to plain dollars.
			Assert.True(new Unit("dollars").Equivalent(rate.Multiply(new Unit("tonne"))));
		}

		[Fact]
		public void SpecialUnitsAreRecognised()
		{
			Assert.True(new Unit("%").IsPercent);
			Assert.True(new Unit("date").IsDate);
			Assert.True(new Unit("factor").IsFactor);
			// A currency symbol is none of the three special kinds.
			Assert.False(new Unit("$").IsPercent || new Unit("$").IsDate || new Unit("$").IsFactor);
		}
	}
}

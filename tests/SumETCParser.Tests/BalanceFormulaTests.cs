/*
 * Checks three readers of formula text written with bracketed row names: one splits plus, minus or
 * SUM formulas into terms, a grammar parser reports the first error, and a detector recognises
 * balance formulas built on PREVIOUSVALUE.
 */
using System.Linq;
using Xunit;

public class BalanceFormulaTests
{
	[Fact]
	public void PlusMinusOrSumFormulaIsSplitIntoItsTerms()
	{
		// Names come back without brackets, operators including a leading minus keep their place,
		// and a bare number is one term.
		Assert.Equal(new[] { "a", "b", "c" }, BalanceFormulaParser.parsePlusMinusOrSumFormula("SUM([a],[b],[c])"));
		Assert.Equal(new[] { "opening", "+", "in", "-", "out" }, BalanceFormulaParser.parsePlusMinusOrSumFormula("[opening] + [in] - [out]"));
		Assert.Equal(new[] { "-", "a", "+", "b" }, BalanceFormulaParser.parsePlusMinusOrSumFormula("-[a]+[b]"));
		Assert.Equal(new[] { "12" }, BalanceFormulaParser.parsePlusMinusOrSumFormula("12"));
	}

	[Fact]
	public void SumGrammarReportsWhereAFormulaBreaks()
	{
		var parser = new SumETCParser.Parser(new SumETCParser.Scanner());
		Assert.Empty(parser.Parse("SUM([a], [b],[c])").Errors);
		Assert.Empty(parser.Parse("12 + [a] - [b]").Errors);
		// The grammar's SUM holds a list of names, so a number in it stops the list.
		SumETCParser.ParseError error = parser.Parse("SUM([a],2)").Errors.First();
		// Position is the zero-based index of the 2, just after the comma at index 7.
		Assert.Equal(8, error.Position);
		Assert.Contains("Expected VarName", error.Message);
	}

	[Fact]
	public void OneLineBalanceIsPreviousValuePlusOrMinusFlows()
	{
		// Only PREVIOUSVALUE followed by additions and subtractions of names or SUM qualifies;
		// another function, a missing PREVIOUSVALUE or an unclosed call each give false.
		Assert.True(OneLineBalanceDetector.formulaIsPrevValuePlusAdditionsSubtractions("PREVIOUSVALUE([Cash])+[In]-SUM([Out],[Tax])"));
		Assert.False(OneLineBalanceDetector.formulaIsPrevValuePlusAdditionsSubtractions("PREVIOUSVALUE([Cash])+MIN([In],[Cap])"));
		Assert.False(OneLineBalanceDetector.formulaIsPrevValuePlusAdditionsSubtractions("[Cash]+[In]"));
		Assert.False(OneLineBalanceDetector.formulaIsPrevValuePlusAdditionsSubtractions("PREVIOUSVALUE([Cash]+"));
	}
}

/*
 * Checks lookups in the FunctionsInfo table by name, in any case and under the Turkish culture,
 * along with an unknown name and the list given to autocomplete.
 */
using Functions;
using Xunit;

public class FunctionsInfoTests
{
    [Fact]
    public void FunctionDetails_IsCaseInsensitiveAndGivesBoundsSyntaxAndParseType()
    {
        var fn = FunctionsInfo.FunctionDetails("abs");
        Assert.Equal("ABS", fn.Name);
        Assert.Equal(1, fn.MinArgs);
        Assert.Equal(1, fn.MaxArgs);
        Assert.StartsWith("ABS(", fn.SyntaxHelp);
        Assert.Equal(FunctionParseType.standard, fn.ParseType);
        Assert.True(FunctionsInfo.FunctionDetails("Switch").UnlimitedArgs);
    }

    [Fact]
    public void FunctionDetails_FindsALowerCaseNameWithAnIInTurkish()
    {
        var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
        // In tr-TR, a culture-aware upper-casing of "min" gives a dotted capital İ, so this lookup
        // finds MIN only if it does not upper-case by the current culture.
        System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("tr-TR");
        try
        {
            Assert.Equal("MIN", FunctionsInfo.FunctionDetails("min").Name);
        }
        finally
        {
            System.Threading.Thread.CurrentThread.CurrentCulture = culture;
        }
    }

    [Fact]
    public void FunctionDetails_UnknownNameGivesNull()
    {
        Assert.Null(FunctionsInfo.FunctionDetails("NOSUCHFUNCTION"));
    }

    [Fact]
    public void AutoCompleteListsEveryFunctionInTheTable()
    {
        // Autocomplete must offer as many entries as the Functions table holds.
        Assert.Equal(FunctionsInfo.Functions.Count, System.Linq.Enumerable.Count(FunctionsInfo.FunctionDetailsForAutoComplete()));
        Assert.True(FunctionsInfo.Functions.ContainsKey("SUM"));
    }
}

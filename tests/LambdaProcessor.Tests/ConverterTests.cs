/*
 * Checks the converters between OBX equations, Excel lambda functions and VBA. It round-trips
 * equation nodes through the Excel form and back, and converts parsed LAMBDA trees into Excel and
 * VBA text.
 */
using System.Collections.Generic;
using LambdaProcessor;
using LambdaProcessor.Converters;
using Parser;
using Xunit;

// The OBX parser shares one scanner per culture and its caches are not locked.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace LambdaProcessor.Tests
{
    public class ConverterTests
    {
        /// <summary>
        /// Converts to the Excel form and back, returning the OBX equation and passing out the
        /// Excel function in between for checks.
        /// </summary>
        private static string roundTrip(FunctionEquationNode obxFn, bool insertPrecedentsAsLETs, out FunctionXL xlFn)
        {
            xlFn = ConverterOBXToXL.Convert(obxFn, insertPrecedentsAsLETs);
            return ConverterXLToEquationNode.Convert(xlFn).OBXEquation;
        }

        [Fact]
        public void OBXEquationGoesToALambdaAndBack()
        {
            var obxFn = new FunctionEquationNode("Unit Margin", new List<string> { "Unit Cost", "Volume" }, "MAX([Unit Cost],[Volume])*2");

            // Spaces in names become underscores, and they stay that way on the way back.
            Assert.Equal("MAX([Unit_Cost],[Volume])*2", roundTrip(obxFn, false, out var xlFn));
            Assert.Equal("Unit_Margin", xlFn.Name);
            Assert.Equal(new[] { "Unit_Cost", "Volume" }, xlFn.ParameterNames);
            Assert.Equal("MAX(Unit_Cost,Volume)*2", xlFn.FunctionText);

            // The precedents become LET bindings, which the way back drops again.
            Assert.Equal("MAX([Unit_Cost],[Volume])*2", roundTrip(obxFn, true, out xlFn));
            Assert.Equal("LET(Unit_Cost,Unit_Cost,Volume,Volume,MAX(Unit_Cost,Volume)*2)", xlFn.FunctionText);
        }

        [Fact]
        public void RecurseBecomesASelfCallAndBack()
        {
            var obxFn = new FunctionEquationNode("Fact", new List<string> { "n" }, "IF([n]<=1,1,[n]*RECURSE([n]-1))+PREVIOUSVALUE([n])");

            // RECURSE becomes a call by the function's own name, and PREVIOUSVALUE([n]) comes back
            // as 0.
            Assert.Equal("IF([n]<=1,1,[n]*RECURSE([n]-1))+0", roundTrip(obxFn, false, out var xlFn));
            Assert.Equal("IF(n<=1,1,n*Fact(n-1))+0", xlFn.FunctionText);
        }

        [Fact]
        public void CallOfAnotherFunctionStartingWithTheNameIsNoSelfCall()
        {
            // Factorial begins with Fact but is a different function, so it must stay a plain
            // call; the leading "=" is dropped on conversion.
            var xlFn = new FunctionXL("Fact", new List<string> { "n" }, "=n*Factorial(n)");

            Assert.Equal("[n]*Factorial([n])", ConverterXLToEquationNode.Convert(xlFn).OBXEquation);
        }

        [Fact]
        public void ParsedLambdaGivesVBAFunction()
        {
            var parsed = ParserCached.ParserTreeFor("LAMBDA([Width],[Unit Height],IF([Width]>0,[Width]*[Unit Height]*10%,MAX([Width],0)))");
            var vba = ConverterParsedOBXToVBA.Convert(new FunctionParsedOBXVariable("Area", parsed));

            Assert.Equal("Public Function Area(Width As Variant, Unit_Height As Variant) As Variant", vba.VBAFunctionDeclaration);
            // IF becomes IIf, 10% becomes 10/100, MAX goes through WorksheetFunction, and
            // parameter brackets are dropped.
            Assert.Equal("IIf(Width>0,Width*Unit_Height*10/100,WorksheetFunction.MAX(Width,0))", vba.VBAFunctionBody);
        }

        [Fact]
        public void ParsedVariablePassesThroughAsFormulaText()
        {
            var parsed = ParserCached.ParserTreeFor("LAMBDA([a], [a] + 1)");
            var xlFn = ConverterParsedOBXToXL.Convert(new FunctionParsedOBXVariable("Next", parsed));

            // The spaces in the source text are gone from the formula text, while the parameter
            // keeps its name.
            Assert.Equal("LAMBDA([a],[a]+1)", xlFn.FunctionText);
            Assert.Equal(new[] { "a" }, xlFn.ParameterNames);
        }
    }
}

/*
 * Wraps a parsed OBX variable as a FunctionXL, passing its name, parameter names and text through
 * unchanged; FunctionXL then parses that text again.
 */
using Irony.Parsing;
using System;

namespace LambdaProcessor
{
    public static class ConverterParsedOBXToXL
    {
        public static FunctionXL Convert(FunctionParsedOBXVariable parsedOBXVariable)
        {
            return new FunctionXL(parsedOBXVariable.Name, parsedOBXVariable.ParameterNames, parsedOBXVariable.OBXVariableText);
        }
    }
}

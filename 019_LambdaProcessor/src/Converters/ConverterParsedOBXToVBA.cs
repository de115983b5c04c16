/*
 * Builds a FunctionVBA from a parsed OBX variable, keeping its name and parameter names and
 * generating the VBA body from its parse tree.
 */
using Parser;
using System;

namespace LambdaProcessor.Converters
{
    public static partial class ConverterParsedOBXToVBA
    {
        public static FunctionVBA Convert(FunctionParsedOBXVariable obxFn)
        {
            var functionBody = VBAFunctionBodyFromParsedOBX(obxFn.ParsedFunction);
            return new FunctionVBA(obxFn.Name, obxFn.ParameterNames, functionBody);
        }
    }
}

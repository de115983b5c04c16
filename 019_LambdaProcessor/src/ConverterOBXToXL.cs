/*
 * Turns a function held as OBX equation text into an Excel-style FunctionXL. The function and
 * parameter names are made valid by replacing spaces with underscores. The body comes from one of
 * two paths: one also brings in precedents as LETs, and the other walks the parsed equation
 * recursively and concatenates leaf text. That walk rewrites OBX-only constructs: bracketed
 * variables lose their brackets, RECURSE becomes the function's own name, and a few value-series
 * functions become 0 or SUM.
 */
using LambdaProcessor.Converters;
using Parser;
using System;
using System.Linq;
using System.Text;

namespace LambdaProcessor
{
    public static partial class ConverterOBXToXL
    {
        public static FunctionXL Convert(FunctionEquationNode obxFn, bool InsertPrecedentsAsLETs)
        {
            var validFnName = ValidNameMaker.ValidName(obxFn.Name);
            string finalFunctionText;
            if (InsertPrecedentsAsLETs)
            {
                finalFunctionText = convertOBXFnAndPrecsToXLString(obxFn, validFnName);
            }
            else
            {
                finalFunctionText = convertOBXFnStringToXLString(obxFn.OBXEquation, validFnName);
            }

            // Parameter names get the same space-to-underscore rule as the function name, so they
            // match the variable names that the tree walk writes into the body.
            return new FunctionXL(validFnName, obxFn.ParameterNames.ConvertAll(x => ValidNameMaker.ValidName(x)), finalFunctionText);
        }

        private static string convertOBXFnStringToXLString(string obxFnString, string replaceRecurse)
        {
            var parsedFnTree = Parser.ParserCached.ParserTreeFor(obxFnString);
            // An equation that fails to parse yields an empty body rather than an exception.
            if (parsedFnTree == null)
                return "";

            return changeOBXAST_to_XLString(parsedFnTree, replaceRecurse);
        }

        private static string changeOBXAST_to_XLString(ParseNode pNode, string replaceRecurse)
        {
            // Example: "[my var]" loses its brackets and surrounding spaces and becomes "my_var".
            if (pNode.Token.Type == TokenType.VARIABLE)
                return ValidNameMaker.ValidName(pNode.Token.Text.Trim(new[] { '[', ']' }).Trim());

            if (pNode.Token.Type == TokenType.FnWithArgs)
            {
                var nodeText = pNode.Nodes[0].Token.Text;
                // The whole call, arguments included, collapses to 0, because no children are
                // visited after this return.
                if (nodeText == "PREVIOUSVALUE" || nodeText == "NEXTVALUE")
                    return "0";
            }

            if (pNode.Token.Type == TokenType.FN)
            {
                var nodeText = pNode.Token.Text;
                // Only the name token is swapped, for example RECURSE becoming "fact", so the
                // call's arguments still come from its sibling nodes.
                if (nodeText == "RECURSE")
                    return replaceRecurse;
                if (nodeText == "ALLVALUES" || nodeText == "PASTVALUES" || nodeText == "FUTUREVALUES")
                    return "SUM";
            }

            // Leaves keep their text, so operators, numbers and punctuation pass through
            // unchanged.
            if (pNode.Nodes == null || pNode.Nodes.Count == 0)
                return pNode.Token.Text;

            var sb = new StringBuilder();
            for (int i = 0; i < pNode.Nodes.Count; i++)
            {
                sb.Append(changeOBXAST_to_XLString(pNode.Nodes[i], replaceRecurse));
            }

            return sb.ToString();
        }
    }
}

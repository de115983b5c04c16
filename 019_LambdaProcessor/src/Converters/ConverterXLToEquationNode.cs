/*
 * Rebuilds an Excel LAMBDA's parsed formula as OBX equation text for a FunctionEquationNode. The
 * XLParser tree is walked recursively and leaf text is concatenated, with three rewrites. A call
 * to the function's own name becomes RECURSE(, each defined name is wrapped in square brackets,
 * and a LET call is replaced by the text of its final result argument alone. Commas and the
 * closing parenthesis of argument lists are added during the walk, and any leading equals signs
 * are trimmed at the end.
 */
using Irony.Parsing;
using System;
using System.Linq;
using System.Text;
using XLParser;

namespace LambdaProcessor.Converters
{
    public static class ConverterXLToEquationNode
    {
        public static FunctionEquationNode Convert(FunctionXL xlFn)
        {
            var fnText = stripLeadingEquals(treeToText(xlFn.ParsedText, xlFn.Name));
            return new FunctionEquationNode(xlFn.Name, xlFn.ParameterNames, fnText);
        }

        private static string stripLeadingEquals(string textIn)
        {
            // TrimStart removes every leading '=', so "=X+1" gives "X+1".
            return textIn.TrimStart(new[] { '=' });
        }

        private static string treeToText(ParseTreeNode parsedText, string name)
        {
            if (parsedText.ChildNodes.Any())
            {
                // LET is tested before the generic walk, so its name bindings never appear in the
                // output.
                var letText = letResultText(parsedText, name);
                if (!string.IsNullOrEmpty(letText))
                    return letText;

                var sb = new StringBuilder();
                for (int i = 0; i < parsedText.ChildNodes.Count; i++)
                {
                    sb.Append(treeToText(parsedText.ChildNodes[i], name));
                    // In an Arguments node each child is followed by a comma except the last,
                    // which gets ")". The "(" comes with the function token itself, so arguments a
                    // and b yield "a,b)".
                    if (ExcelFormulaParser.Type(parsedText) == "Arguments")
                        if (i < parsedText.ChildNodes.Count - 1)
                            sb.Append(",");
                        else
                            sb.Append(")");
                }

                return sb.ToString();
            }

            switch (ExcelFormulaParser.Type(parsedText))
            {
                case "ExcelConditionalRefFunctionToken":
                case "ExcelRefFunctionToken":
                case "UDFToken":
                case "ExcelFunction":
                    // A function token whose text is exactly the function's own name followed by "("
                    // counts as a self-call.
                    if (parsedText.Token != null && parsedText.Token.Text == name + "(")
                        return "RECURSE(";
                    break;
                case "NameToken":
                    // The brackets give names the same "[...]" form that ConverterOBXToXL strips
                    // from variables.
                    return "[" + parsedText.Token.Text + "]";
            }



            return parsedText.Token.Text;
        }

        private static string letResultText(ParseTreeNode parsedText, string name)
        {
            // XLParser 1.6.1 knows LET as a built-in function; other versions read it as a UDF.
            if (ExcelFormulaParser.Type(parsedText) != "UDFunctionCall" && !parsedText.IsBuiltinFunction())
                return "";                  // Not LET

            if (parsedText.ChildNodes[0].ChildNodes[0].Token.Text != "LET(")
                return "";

            // Child 1 holds LET's arguments, and its last one is the result expression.
            // LET(x,1,x+2) therefore gives only the converted text of x+2, and the binding of x is
            // dropped.
            return treeToText(parsedText.ChildNodes[1].ChildNodes.Last(), name);
        }
    }
}

using Parser;
using System.Linq;

namespace LambdaProcessor.Converters
{
    public static partial class ConverterParsedOBXToVBA
    {
        /// <summary>
        /// The VBA expression of a LAMBDA's body (its last argument), or of the whole equation when
        /// it holds no LAMBDA. Variables lose their brackets as parameter names do, functions are
        /// called through WorksheetFunction, IF becomes IIf, and the OBX operators ==, != and %
        /// become =, &lt;&gt; and /100.
        /// </summary>
        private static string VBAFunctionBodyFromParsedOBX(ParseTree parsedFunction)
        {
            ParseNode body = parsedFunction;
            var lambdaNode = Unfolder.findLambdaNode(parsedFunction);
            if (lambdaNode != null && lambdaNode.Nodes.Count == 4)
                body = lambdaNode.Nodes[2].Nodes.Last();

            return toVBA(body);
        }

        private static string toVBA(ParseNode pNode)
        {
            if (pNode.Token.Type == TokenType.FnWithArgs)
            {
                var fnName = pNode.Nodes[0].Token.Text.ToUpperInvariant();
                var vbaName = fnName == "IF" ? "IIf" : "WorksheetFunction." + fnName;
                return vbaName + string.Concat(pNode.Nodes.Skip(1).Select(toVBA));
            }

            if (pNode.Nodes != null && pNode.Nodes.Count > 0)
                return string.Concat(pNode.Nodes.Select(toVBA));

            switch (pNode.Token.Type)
            {
                case TokenType.VARIABLE:
                    return ValidNameMaker.ValidName(pNode.Token.Text.Trim('[', ']').Trim());
                case TokenType.EQUAL:
                    return "=";
                case TokenType.NOTEQUAL:
                    return "<>";
                case TokenType.PERCENT:
                    return "/100";
                default:
                    return pNode.Token.Text;
            }
        }
    }
}

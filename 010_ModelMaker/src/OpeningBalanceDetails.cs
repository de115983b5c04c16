using System.Collections.Generic;
using System.Linq;
using Parser;

namespace ModelMaker
{
    /// <summary>
    /// Information on the opening balance variable name that has been used in the standard stock equation.
    /// </summary>
    internal class OpeningBalanceDetails
    {
        /// <summary>
        /// Constructor to use when nothing is found as expected.
        /// </summary>
        public OpeningBalanceDetails()
        {
            // VariableNames and Functions stay null in this case, so callers must check Valid
            // before reading them.
            Valid = false;
        }

        /// <summary>
        /// Normal constructor of Opening Balance information for an IF statement in the equation.
        /// </summary>
        /// <param name="variableNames">The variable names.</param>
        /// <param name="functions">The functions.</param>
        public OpeningBalanceDetails(List<string> variableNames, List<string> functions)
        {
            VariableNames = variableNames;
            Functions = functions;
            Valid = true;
        }

        /// <summary>
        /// Constructor for the unlikely scenario that the Opening value is the IFF statement sole contents.
        /// </summary>
        /// <param name="varName">Name of the var.</param>
        public OpeningBalanceDetails(string varName)
        {
            VariableNames = new List<string> {varName};
            // Functions is null rather than empty here, unlike the parse-node constructor.
            Functions = null;
            Valid = true;
        }

        public OpeningBalanceDetails(ParseNode parseNode)
        {
            // parseNode should be leaf from findIFLeaf.
            VariableNames = getItemsOfTypeFromNode(parseNode, TokenType.VARIABLE);
            // Name tokens here are function names, so this lists the functions called in the
            // branch.
            Functions = getItemsOfTypeFromNode(parseNode, TokenType.FN);
            // Valid only when the parser recorded no errors on this node; the name lists are still
            // filled either way.
            Valid = !parseNode.Errors.Any();
        }

        /// <summary>
        /// Depth-first collection of every token text of the given type in the subtree, the node
        /// itself first, so duplicates are kept and order follows the tree.
        /// </summary>
        private static List<string> getItemsOfTypeFromNode(ParseNode pNode, TokenType type)
        {
            var res = new List<string>();
            if (pNode.Token.Type == type)
            {
                res.Add(pNode.Token.Text);
            }

            foreach (var n in pNode.Nodes)
            {
                res.AddRange(getItemsOfTypeFromNode(n, type));
            }

            return res;
        }

        public bool Valid { get; }
        public List<string> VariableNames { get; }
        public List<string> Functions { get; }
    }
}

using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using FenbeRo;

namespace ModelMaker
{
    public partial class DiagramValidator
    {
        /// <summary>
        /// The rest of the formula case corrector: the formula written again from its parse
        /// tree, with each item named as the model names it and function names in capitals.
        /// </summary>
        private partial class EquationCaseCorrector
        {
            /// <summary>
            /// The text of the tree's tokens in order; an item named in another case (or with
            /// other spacing) takes the model item's name, a name the model does not have stays as
            /// typed. With addSpaces the white space typed before each token is kept.
            /// </summary>
            private static string correctCapOfSubTree(Parser.ParseNode tree, List<IEquationNode> diagEqnNodes, bool addSpaces)
            {
                var byName = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                foreach (var node in diagEqnNodes)
                {
                    string key = normalised(node.Name);
                    if (!byName.ContainsKey(key)) { byName.Add(key, node.Name); }
                }
                var text = new StringBuilder();
                appendLeaves(tree, byName, addSpaces, text);
                return text.ToString();
            }

            private static void appendLeaves(Parser.ParseNode node, Dictionary<string, string> byName, bool addSpaces, StringBuilder text)
            {
                if (node.Nodes.Count > 0)
                {
                    foreach (var child in node.Nodes) { appendLeaves(child, byName, addSpaces, text); }
                    return;
                }
                if (node.Token == null || string.IsNullOrEmpty(node.Token.Text)) { return; }
                if (addSpaces) { text.Append(tokenWhiteSpace(node)); }
                string tokenText = node.Token.Text;
                switch (node.Token.Type)
                {
                    case Parser.TokenType.VARIABLE:
                        string inner = tokenText.Trim().TrimStart('[').TrimEnd(']');
                        text.Append("[" + (byName.TryGetValue(normalised(inner), out var name) ? name : inner) + "]");
                        break;
                    case Parser.TokenType.FN:
                        text.Append(tokenText.ToUpperInvariant());
                        break;
                    default:
                        text.Append(tokenText);
                        break;
                }
            }

            private static string normalised(string name)
            {
                return string.Join(" ", (name ?? "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
            }

            /// <summary>The white space the scanner skipped just before the node's token.</summary>
            private static string tokenWhiteSpace(Parser.ParseNode pNode)
            {
                var skipped = pNode.Token.Skipped;
                return skipped == null ? "" : string.Concat(skipped.Select(t => t.Text));
            }
        }
    }
}

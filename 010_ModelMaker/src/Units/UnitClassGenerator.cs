using System;
using System.Collections.Generic;
using System.Linq;
using ModelMaker.Units;

namespace ModelMaker
{
    /// <summary>
    /// Reads a parsed unit into the items above and below the line: in "a*b/c/d" the first
    /// product (a, b) is on top and every product after a slash (c, d) below; "1/x" has nothing on
    /// top.
    /// </summary>
    class UnitClassGenerator
    {
        public List<string> Top { get; } = new List<string>();
        public List<string> Bottom { get; } = new List<string>();

        public UnitClassGenerator(ParseTree tree)
        {
            if (tree == null) { throw new ArgumentNullException(nameof(tree)); }
            visit(tree);
        }

        private void visit(ParseNode node)
        {
            switch (node.Token.Type)
            {
                case TokenType.XoverYExpression:
                    {
                        bool first = true;
                        foreach (var product in node.Nodes.Where(n => n.Token.Type == TokenType.MultiplicativeExpression))
                        {
                            addItems(product, first ? Top : Bottom);
                            first = false;
                        }
                        return;
                    }
                case TokenType.OneOverExpression:
                    foreach (var product in node.Nodes.Where(n => n.Token.Type == TokenType.MultiplicativeExpression))
                    {
                        addItems(product, Bottom);
                    }
                    return;
                default:
                    foreach (var child in node.Nodes)
                    {
                        visit(child);
                    }
                    return;
            }
        }

        private static void addItems(ParseNode product, List<string> target)
        {
            foreach (var atom in product.Nodes.Where(n => n.Token.Type == TokenType.ATOMICUNIT))
            {
                string text = (atom.Token.Text ?? "").Trim();
                if (text.Length > 0)
                {
                    target.Add(text);
                }
            }
        }

        /// <summary>
        /// Cancels an item in first against an item in second that differs only by a plural
        /// ending ("year" and "years", "day" and "days", "company" and "companies"); both go.
        /// </summary>
        internal static void checkForSingularPlural<T>(ref T first, ref T second) where T : List<string>
        {
            for (int i = first.Count - 1; i >= 0; i--)
            {
                string item = first[i];
                int match = second.FindIndex(other => !string.Equals(other, item, StringComparison.Ordinal)
                    && string.Equals(singular(other), singular(item), StringComparison.OrdinalIgnoreCase));
                if (match >= 0)
                {
                    first.RemoveAt(i);
                    second.RemoveAt(match);
                }
            }
        }

        private static string singular(string word)
        {
            string w = (word ?? "").Trim();
            if (w.Length > 3 && w.EndsWith("ies", StringComparison.OrdinalIgnoreCase)) { return w.Substring(0, w.Length - 3) + "y"; }
            if (w.Length > 2 && (w.EndsWith("ses", StringComparison.OrdinalIgnoreCase) || w.EndsWith("xes", StringComparison.OrdinalIgnoreCase)
                || w.EndsWith("ches", StringComparison.OrdinalIgnoreCase) || w.EndsWith("shes", StringComparison.OrdinalIgnoreCase)))
            {
                return w.Substring(0, w.Length - 2);
            }
            if (w.Length > 1 && w.EndsWith("s", StringComparison.OrdinalIgnoreCase) && !w.EndsWith("ss", StringComparison.OrdinalIgnoreCase))
            {
                return w.Substring(0, w.Length - 1);
            }
            return w;
        }
    }
}

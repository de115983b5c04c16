/*
 * Forms the root of a parse: a ParseNode whose token is a Start token with text "Root". It also
 * carries the error list and the list of skipped tokens. The parser adds the Start node as the
 * first child; PrintTree renders the tree as indented text, and Eval evaluates that first child.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace ModelMaker.Units
{
    [Serializable]
    class ParseTree : ParseNode
    {
        internal ParseErrors Errors;
        public List<Token> Skipped;

        public ParseTree()
            : base(new Token(), "ParseTree")
        {
            Token.Type = TokenType.Start;
            Token.Text = "Root";
            Skipped = new List<Token>();
            Errors = new ParseErrors();
        }

        public string PrintTree()
        {
            StringBuilder sb = new StringBuilder();
            int indent = 0;
            PrintNode(sb, this, indent);
            return sb.ToString();
        }

        void PrintNode(StringBuilder sb, ParseNode node, int indent)
        {
            // Each level is indented two spaces more than its parent, so a grandchild line starts
            // with four spaces.
            string padding = "".PadLeft(indent, ' ');
            sb.Append(padding);
            sb.AppendLine(node.Text);
            foreach (var kid in node.Nodes)
            {
                PrintNode(sb, kid, indent + 2);
            }
        }

        public object Eval(params object[] paramlist)
        {
            // Only the first child is evaluated; on a tree that was never parsed, Nodes is empty
            // and the index throws.
            return Nodes[0].Eval(this, paramlist);
        }

    }

}

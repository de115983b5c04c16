using System;
using System.Collections.Generic;
using System.Text;

namespace SumETCParser {

    [Serializable]
    public class ParseTree:ParseNode 
	{
		// Non-syntactic data
        public ParseErrors Errors;
        /// <summary>
        /// Whitespace tokens that preceded EOF; earlier skipped tokens hang off the token that
        /// followed them.
        /// </summary>
        public List<Token> Skipped;
		
		public ParseTree()
            : base(new Token(),"ParseTree") 
		{
			this.Token.Type = TokenType.Start;
			this.Token.Text = "Root";
			Errors = new ParseErrors();
		}

		// --- Semantic Evaluation Methods ---

        public string PrintTree()
        {
            StringBuilder sb = new StringBuilder();
            int indent = 0;
            PrintNode(sb, this, indent);

            return sb.ToString();
        }

        /// <summary>
        /// Indents each level by two spaces more than its parent.
        /// </summary>
        void PrintNode(StringBuilder sb, ParseNode node, int indent)
        {
            string indentstring = "".PadLeft(indent, ' ');
            sb.Append(indentstring);
            sb.AppendLine(node.Text);
            foreach (ParseNode n in node.Nodes)
            {
                PrintNode(sb, n, indent+2);
            }

        }

		/// <summary>
		/// Evaluates the parse tree.
		/// </summary>
		/// <param name="paramlist">A variable list of parameters used by the root expression. The top-level evaluator may not use any of these, so they 
		/// should be passed on to the node's child nodes.</param>
		/// <returns>The return value of the expression, of unknown type.</returns>
        public object Eval(params object[] paramlist)
        {
            // Evaluates the Start node, which is the first child; throws if the tree has no
            // children.
            return this.Nodes[0].Eval(this, paramlist);
        }

    }
}

/*
 * Represents a node of a unit-expression parse tree, holding its token, display text, parent and
 * child list. CreateNode makes a child that points back to this node, but the caller must still
 * add it to Nodes. Eval dispatches on the token type to a virtual per-rule method and evaluates
 * any other type to the token's text. In this base class EvalStart returns a fixed message and the
 * other rule methods throw NotImplementedException.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ModelMaker.Units
{
    [Serializable]
    [XmlInclude(typeof(ParseTree))]
    class ParseNode
    {
        protected string m_text;
        protected List<ParseNode> m_nodes;

        /// <summary>
        /// Parent is left out of XML serialization because each child refers back to its parent
        /// through it, and parent and child would otherwise refer to each other in a loop.
        /// </summary>
        [XmlIgnore]
        public ParseNode Parent;
        public Token Token;
        
        public List<ParseNode> Nodes
        {
            get { return m_nodes; }
        }

        [XmlIgnore]
        public string Text
        {
            get { return m_text; }
            set { m_text = value; }
        }

        /// <summary>
        /// Virtual so a derived node type can create children of its own type.
        /// </summary>
        public virtual ParseNode CreateNode(Token token, string text)
        {
            ParseNode child = new ParseNode(token, text);
            child.Parent = this;
            return child;
        }

        protected ParseNode(Token token, string text)
        {
            this.Token = token;
            m_text = text;
            m_nodes = new List<ParseNode>();
        }

        /// <summary>
        /// The index is passed by value here, so the caller's variable is not changed.
        /// </summary>
        protected object GetValue(ParseTree tree, TokenType type, int index)
        {
            return GetValueByRef(tree, type, ref index);
        }

        /// <summary>
        /// Evaluates the child whose token type matches, counting from zero among matching children
        /// only. With index 1, the first match brings index to 0 and the second match brings it to
        /// -1, so the second match is evaluated. A negative index, or fewer matches than needed,
        /// gives null.
        /// </summary>
        protected object GetValueByRef(ParseTree tree, TokenType type, ref int index)
        {
            object val = null;
            if (index < 0)
                return val;
            foreach (ParseNode child in Nodes)
            {
                if (child.Token.Type == type)
                {
                    // Only the decrement has an effect here; through the ref parameter the caller
                    // sees how many matches were consumed.
                    Math.Max(System.Threading.Interlocked.Decrement(ref index), index + 1);
                    if (index < 0)
                    {
                        val = child.Eval(tree);
                        break;
                    }
                }
            }

            return val;
        }

        internal object Eval(ParseTree tree, params object[] paramlist)
        {

            object val = null;

            switch (Token.Type)
            {
                case TokenType.Start:
                    val = EvalStart(tree, paramlist);
                    break;

                case TokenType.MultiplicativeExpression:
                    val = EvalMultiplicativeExpression(tree, paramlist);
                    break;

                case TokenType.XoverYExpression:
                    val = EvalXoverYExpression(tree, paramlist);
                    break;
                case TokenType.OneOverExpression:
                    val = EvalOneOverExpression(tree, paramlist);
                    break;

                case TokenType.Expression:
                    val = EvalExpression(tree, paramlist);
                    break;




                // Token types without a rule method, such as terminal tokens, evaluate to their
                // own text.
                default:
                    val = Token.Text;
                    break;
            }

            return val;
        }

        protected virtual object EvalStart(ParseTree tree, params object[] paramlist)
        {
            return "Could not interpret input; no semantics implemented.";
        }

        protected virtual object EvalMultiplicativeExpression(ParseTree tree, params object[] paramlist)
        {
            throw new NotImplementedException();
        }

        protected virtual object EvalXoverYExpression(ParseTree tree, params object[] paramlist)
        {
            throw new NotImplementedException();
        }
        protected virtual object EvalOneOverExpression(ParseTree tree, params object[] paramlist)
        {
            throw new NotImplementedException();
        }

        protected virtual object EvalExpression(ParseTree tree, params object[] paramlist)
        {
            throw new NotImplementedException();
        }

    }
}

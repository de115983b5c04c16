using System;
using System.Collections.Generic;
using System.Xml.Serialization;
namespace SumETCParser
{
    /// <summary>
    /// Represents a node in the parse tree. Is subclassed to implent the semantic meaning of that node.
    /// </summary>
    [Serializable()]
    [XmlInclude(typeof(ParseTree))]
    public class ParseNode {
        protected string text;
        protected List<ParseNode> nodes;
        [XmlIgnore]
        public ParseNode Parent;
        public Token Token;
        public List<ParseNode> Nodes {
            get {
                return nodes;
            }
        }

        [XmlIgnore]
        public string Text {
            get {
                return text;
            }

            set {
                this.text = value;
            }
        }
        
        /// <summary>
        /// A virtual method for creating other types of ParseNodes. Useful if ParseNode has been subclassed
        /// and a node of the subclassed type is required.
        /// </summary>
        /// <param name="token"></param>
        /// <param name="text"></param>
        /// <returns></returns>
        public virtual ParseNode CreateNode(Token token, string text) {
            // Sets Parent so child nodes can walk upward; subclasses override this to build their
            // own node type.
            return new ParseNode(token, text) { Parent = this };
        }
        
        protected ParseNode(Token token, string text) {
            this.Token = token;
            this.text = text;
            nodes = new List<ParseNode>();
           }
        /// <summary>
        /// Evaluates the result of a non-terminal node whose child is the index-th instance of the specified token type. Useful for things like sum(1,2,5) where
        /// 1, 2, and 5 are terminal nodes.
        /// </summary>
        /// <param name="tree"></param>
        /// <param name="type"></param>
        /// <param name="index"></param>
        /// <returns></returns>
        protected object GetValue(ParseTree tree, TokenType type, int index) {
            // Index is passed by value here, so the caller's counter is left unchanged.
            return this.GetValue(tree, type, ref index);
        }

        /// <summary>
        /// Gets the index-th child node of this node with the specified type. Evaluates that node and return the value.
        /// </summary>
        /// <param name="tree">The parse tree this node is a part of.</param>
        /// <param name="type">The type to search for.</param>
        /// <param name="index">The number representing the index-th child node with the specified type.</param>
        /// <returns>The result of the evaluation of the child node.</returns>
        protected object GetValue(ParseTree tree, TokenType type, ref int index) {
            // Index counts down across matching children, so index 0 selects the first child of
            // that type. A negative index or too few matches gives null.
            object result = null;
            if (index < 0) {
                 return result;
            }
            foreach (ParseNode n in nodes) {
                if (n.Token.Type == type) {
                    index = index - 1;
                    if (index < 0) {
                        result = n.Eval(tree);
                        break;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Evaluates the result of this parse node.
        /// </summary>
        /// <param name="tree">The ParseTree this node is a part of.</param>
        /// <param name="paramlist">The list of variable parameters passed in</param>
        /// <returns>The result (framework type depends on the language being parsed)</returns>
        internal object Eval(ParseTree tree, params object[] paramlist) {
            object result=null;
            switch (this.Token.Type) {

            case TokenType.Start:
            result = this.EvalStart(tree, paramlist);
            break;

            case TokenType.AddExpr:
            result = this.EvalAddExpr(tree, paramlist);
            break;

            case TokenType.VarExpression:
            result = this.EvalVarExpression(tree, paramlist);
            break;

            case TokenType.CSVarList:
            result = this.EvalCSVarList(tree, paramlist);
            break;

            case TokenType.SumExpression:
            result = this.EvalSumExpression(tree, paramlist);
            break;

            case TokenType.Expression:
            result = this.EvalExpression(tree, paramlist);
            break;
            default:
                // Terminal tokens evaluate to their own text, such as the digits of a NUMBER.
                result = Token.Text;
                break;
            }
            return result;
        }

        /// <summary>
        /// Default evaluation of the root node of a coded string
        /// </summary>
        /// <param name="tree"></param>
        /// <param name="paramlist"></param>
        /// <returns></returns>
        protected virtual object EvalStart(ParseTree tree, params object[] paramlist) {
            // The base class has no semantics; meaning comes from subclasses overriding these
            // methods.
            return("Could not interpret input; no semantics implemented.");
        }
        /// <summary>
        /// Defines the evalution of an addition expression node
        /// </summary>
        /// <param name="tree"></param>
        /// <param name="paramlist"></param>
        /// <returns></returns>
        protected virtual object EvalAddExpr(ParseTree tree, params object[] paramlist) {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Defines the evaluation of a variable expression eg an expression that references a variable.
        /// </summary>
        /// <param name="tree"></param>
        /// <param name="paramlist"></param>
        /// <returns></returns>
        protected virtual object EvalVarExpression(ParseTree tree, params object[] paramlist) {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Defines the evaluation of a comma delimited name list e.g. (field1, field2, ..., fieldN)
        /// </summary>
        /// <param name="tree"></param>
        /// <param name="paramlist"></param>
        /// <returns></returns>
        protected virtual object EvalCSVarList(ParseTree tree, params object[] paramlist) {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Evaluates the sum node in an expression.
        /// </summary>
        /// <param name="tree"></param>
        /// <param name="paramlist"></param>
        /// <returns></returns>
        protected virtual object EvalSumExpression(ParseTree tree, params object[] paramlist) {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Defines the eval for a simple arithmetic expression
        /// </summary>
        /// <param name="tree"></param>
        /// <param name="paramlist"></param>
        /// <returns></returns>
        protected virtual object EvalExpression(ParseTree tree, params object[] paramlist) {
            throw new NotImplementedException();
        }   
    }
}

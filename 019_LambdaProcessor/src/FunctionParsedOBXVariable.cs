/*
 * Holds an already-parsed OBX variable: its tree, its text rebuilt from the tree's leaves, and its
 * parameter names. The names come from the first function call found by a left-first depth-first
 * search. All of that call's arguments except the last lose their square brackets and have spaces
 * turned into underscores. If the tree has no function call, ParameterNames is null.
 */
using FenbeRo;
using Parser;
using System;
using System.Collections.Generic;
using System.Linq;

namespace LambdaProcessor
{
    public class FunctionParsedOBXVariable : LambdaFunction
    {
        public string OBXVariableText { get; }
        public ParseTree ParsedFunction { get; private set; }

        public FunctionParsedOBXVariable(string name, ParseTree parsedFunction) 
            : base(name)
        {
            // Set after the base constructor, because the names have to be derived from the tree.
            ParameterNames = extractParamNames(parsedFunction);
            ParsedFunction = parsedFunction;
            OBXVariableText = textOf(parsedFunction);
        }

        private static List<string> extractParamNames(ParseTree parsedFunction)
        {
            var fnWithArgsNode = findNodeLeftDepthFirst(parsedFunction, TokenType.FnWithArgs);
            if (fnWithArgsNode == null)
                return null;

            // For LAMBDA([a],[my b],[a]+[my b]) the nodes are the three arguments, so the names
            // are "a" and "my_b".
            List<ParseNode> paramNodes = extractParamNodes(fnWithArgsNode);
            if (paramNodes == null)
                return null;

            // The last argument of a LAMBDA is its body, not a parameter.
            return paramNodes.Take(paramNodes.Count - 1).Select(x => Converters.ValidNameMaker.ValidName(textOf(x).Trim('[', ']'))).ToList();
        }

        /// <summary>
        /// Rule nodes carry no text of their own, so the text of a subtree is that of its leaves.
        /// </summary>
        private static string textOf(ParseNode pNode)
        {
            if (pNode.Nodes == null || pNode.Nodes.Count == 0)
                return pNode.Token.Text;

            return string.Concat(pNode.Nodes.Select(textOf));
        }

        private static List<ParseNode> extractParamNodes(ParseNode fnWithArgsNode)
        {
            // Throws ArgumentException, naming the parameter, when the node is not a function
            // call.
            if (fnWithArgsNode.Token.Type != TokenType.FnWithArgs)
                throw new ArgumentException("fnWithArgsNode");
            if (fnWithArgsNode.Nodes.Count == 3)
                throw new ArgumentException("fnWithArgsNode");

            var params_ = new List<ParseNode>();
            var argsNode = fnWithArgsNode.Nodes[2];
            // List separators between arguments are skipped, leaving one node per argument.
            for (int i = 0; i < argsNode.Nodes.Count; i++)
            {
                var currNode = argsNode.Nodes[i];
                if (currNode.Token.Type != TokenType.LISTSEPARATOR)
                {
                    params_.Add(currNode);
                }
            }

            return params_;
        }

        private static ParseNode findNodeLeftDepthFirst(ParseNode parsedFunction, TokenType typeToFind)
        {
            // A node is tested before its children, so the outermost function on the left wins.
            if (parsedFunction.Token.Type == typeToFind)
                return parsedFunction;
            if (parsedFunction.Nodes == null || parsedFunction.Nodes.Count == 0)
                return null;

            // Children are tried in order and the first match is returned, so later siblings are
            // not searched.
            for (int i = 0; i < parsedFunction.Nodes.Count; i++)
            {
                var found = findNodeLeftDepthFirst(parsedFunction.Nodes[i], typeToFind);
                if (found != null)
                    return found;
            }

            return null;
        }
    }
}

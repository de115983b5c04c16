/*
 * Expands a recursive LAMBDA held in an equation node into a fixed number of ordinary variables,
 * using a queue and state kept in instance fields that UnfoldMe sets up first. Processing a queued
 * node reparses its equation and replaces each RECURSE call with a reference to a new instance
 * variable named Name_n. That variable's equation is the LAMBDA body with every variable suffixed
 * _n, and one more variable per parameter holds the call's argument text. New variables are queued
 * in turn until the limit of dequeues is reached. Anything still queued is set to NA(), and every
 * added node is then made consistent with the diagram.
 */
using System.Collections.Generic;
using System.Linq;
using Parser;
using FenbeRo;

namespace LambdaProcessor.Converters
{
    using Diagram = IProject;
    using OBXNode = IEquationNode;
    using Group = IGroupNode;

    internal class Unfolder
    {
        /// <summary>
        /// This counts queue items processed, not recursion depth. With one parameter, each
        /// expansion queues an instance and a parameter, so a limit of 100 yields roughly half as
        /// many levels.
        /// </summary>
        private readonly int MaxRecurseLevel;
        private INodeFactory NodeMaker;
        Queue<OBXNode> varsToProcess;
        /// <summary>
        /// This is the suffix for the next instance and its parameters. It starts at 1 and rises by
        /// one for each replaced RECURSE call.
        /// </summary>
        private int currentIndex;
        /// <summary>
        /// Also holds the original node, so that node gets the final consistency pass too.
        /// </summary>
        private List<OBXNode> NodesAdded;
        private string OriginalName { get; set; }
        private ParseNode BaseNode { get; set; }
        /// <summary>
        /// The LAMBDA's last argument, its body, parsed on its own.
        /// </summary>
        private ParseNode OriginalFunctionDefinition { get; set; }
        private Diagram ParentDiagram;
        private Group DestinationGroup;
        /// <summary>
        /// Parameter names in LAMBDA order with the body removed, matched by position to each
        /// RECURSE call's arguments.
        /// </summary>
        private List<string> ParamsList;

        /// <summary>
        /// Only the limit and the factory are kept here; all other state is set by UnfoldMe.
        /// </summary>
        public Unfolder(int maxRecurseLevel, INodeFactory nodeMaker, ParseNode parsedMe)
        {
            MaxRecurseLevel = maxRecurseLevel;
            NodeMaker = nodeMaker;
        }

        internal bool UnfoldMe(OBXNode lambdaToUnfold, ParseNode parsedMe)
        {
            ParentDiagram = lambdaToUnfold.Parent;
            BaseNode = parsedMe;
            OriginalName = lambdaToUnfold.Name;
            currentIndex = 1;
            DestinationGroup = lambdaToUnfold.Group;
            NodesAdded = new List<OBXNode>();
            // For LAMBDA([n],IF([n]<1,1,[n]*RECURSE([n]-1))) the list holds "[n]" and the body
            // text. The body is parsed into OriginalFunctionDefinition and then removed, leaving
            // only "[n]".
            ParamsList = extractParamsFromFormula(lambdaToUnfold);
            OriginalFunctionDefinition = convertToParseTree(ParamsList[ParamsList.Count - 1]);
            ParamsList.RemoveAt(ParamsList.Count - 1);
            varsToProcess = new Queue<OBXNode>();

            // The original node is processed first, so its own RECURSE calls become instance 1.
            AddToQueue(lambdaToUnfold);

            processQueue(MaxRecurseLevel);
            // Whatever is still queued after the limit gets NA(), so the chain ends in #N/A
            // instead of an unexpanded RECURSE.
            setRemainingRecursionsToNA();
            foreach (var node in NodesAdded)
            {
                // Runs once per recorded node, after all equations have their final text.
                node.MakeConsistentWithDiagram();
            }
            return true;
        }

        private List<string> extractParamsFromFormula(OBXNode lambdaToUnfold)
        {
            var lambdaNode = findLambdaNode(BaseNode);
            if (lambdaNode == null)
                throw new System.InvalidOperationException("Cannot find the lambda function in the formula");

            return extractParamNamesFromFnWithArgs(lambdaNode);
        }

        private List<string> extractParamNamesFromFnWithArgs(ParseNode fnWithArgsNode)
        {
            // Child 0 is the function name and child 2 holds the arguments. List separators are
            // skipped, so only the arguments remain, as text.
            var argsNode = fnWithArgsNode.Nodes[2];
            var params_ = new List<string>();
            for (int i = 0; i < argsNode.Nodes.Count; i++)
            {
                if (argsNode.Nodes[i].Token.Type != TokenType.LISTSEPARATOR)
                {
                    params_.Add(convertToText(argsNode.Nodes[i]));
                }
            }

            return params_;
        }

        /// <summary>
        /// Same walk as above, but it keeps the nodes, so a RECURSE call's argument subtrees can be
        /// turned back into text one by one.
        /// </summary>
        private List<ParseNode> extractParamNodesFromFnWithArgs(ParseNode fnWithArgsNode)
        {
            var argsNode = fnWithArgsNode.Nodes[2];
            var params_ = new List<ParseNode>();
            for (int i = 0; i < argsNode.Nodes.Count; i++)
            {
                if (argsNode.Nodes[i].Token.Type != TokenType.LISTSEPARATOR)
                {
                    params_.Add(argsNode.Nodes[i]);
                }
            }

            return params_;
        }

        /// <summary>
        /// Pre-order search: a node is tested before its children, so the outermost, leftmost
        /// LAMBDA call is returned.
        /// </summary>
        internal static ParseNode findLambdaNode(ParseNode baseNode)
        {
            if (baseNode.Token.Type == TokenType.FnWithArgs && ThisNodeIsLambda(baseNode.Nodes[0]))
                return baseNode;

            if (baseNode.Nodes == null)
                return null;

            foreach (var node in baseNode.Nodes)
            {
                ParseNode lambdaNode = findLambdaNode(node);
                if (lambdaNode != null)
                    return lambdaNode;
            }

            return null;
        }

        //************************************
        //*** Sequential Convert and Parse ***
        //************************************

        private void setRemainingRecursionsToNA()
        {
            do
            {
                varsToProcess.Dequeue().EquationOBXInternal = "NA()";
            } while (varsToProcess.Count > 0);
        }

        private void processQueue(int numberToProcess)
        {
            // Each pass dequeues exactly one item, and parameter variables count as items.
            for (int i = 0; i < MaxRecurseLevel; i++)
            {
                processItem(varsToProcess.Dequeue());
            }
        }

        private void processItem(OBXNode fnToUnfold)
        {
            // The text is reparsed because replacement rewrites this tree in place and the result
            // is stored back as text.
            var parsedTree = convertToParseTree(fnToUnfold.EquationOBXInternal);
            var parsedNoRecurses = replaceRecurseInParseTree(parsedTree);
            fnToUnfold.EquationOBXInternal = convertToText(parsedNoRecurses);
        }

        /// <summary>
        /// Post-order: children are handled first. In RECURSE(RECURSE([n])) the inner call becomes
        /// instance 1, and the outer call, becoming instance 2, then passes a reference to instance
        /// 1 as its argument.
        /// </summary>
        private ParseNode replaceRecurseInParseTree(ParseNode pNode)
        {
            if (pNode.Nodes == null || pNode.Nodes.Count == 0)
                return pNode;

            for (int i = 0; i < pNode.Nodes.Count; i++)
            {
                replaceRecurseInParseTree(pNode.Nodes[i]);
            }

            if (ThisNodeIsRecurseFunction(pNode))
            {
                replaceRecurseNode(pNode);
            }

            return pNode;
        }

        private void AddToQueue(OBXNode pNode)
        {
            // Every queued node is also recorded for the final consistency pass.
            varsToProcess.Enqueue(pNode);
            NodesAdded.Add(pNode);
        }

        private void replaceRecurseNode(ParseNode pNode)
        {
            // The instance is queued before its parameter variables, so it is processed ahead of
            // them.
            var newFn = NodeMaker.VariableNode(ParentDiagram);
            newFn.Name = nameForNewFnInstance();
            newFn.MoveToGroup(DestinationGroup);
            AddToQueue(newFn);

            var paramNodes = extractParamNodesFromFnWithArgs(pNode);
            // Argument i of the call feeds parameter i. A "[n]" parameter becomes a variable named
            // "n_1" whose equation is the argument text, such as "[n]-1" from the original node or
            // "[n_1]-1" from instance 1.
            for (int i = 0; i < ParamsList.Count; i++)
            {
                var paramNode = NodeMaker.VariableNode(ParentDiagram);
                paramNode.Name = appendCurrentIndexToVariableName(ParamsList[i], true);
                paramNode.EquationOBXInternal = convertToText(paramNodes[i]);
                paramNode.MoveToGroup(DestinationGroup);
                AddToQueue(paramNode);
            }
            // The new instance holds the original body with every variable suffixed by the current
            // index, for example [x] becoming [x_1]; it is set once the parameter items are named.
            newFn.EquationOBXInternal = originalEquationWithCurrentIndex(OriginalFunctionDefinition);


            // The call is replaced at the same index, which keeps the parent's child count
            // unchanged. That keeps the loop over those children in replaceRecurseInParseTree in
            // step.
            var parent = pNode.Parent;
            var removeIndex = parent.Nodes.IndexOf(pNode);
            parent.Nodes.Remove(pNode);
            var nodeToInsert = convertToParseTree(NodeMaker.varNameInternalFormat(newFn.Name));
            parent.Nodes.Insert(removeIndex, nodeToInsert);

            // Raised only after the instance and its parameters are named, so they share one
            // suffix.
            currentIndex++;
        }

        /// <summary>
        /// With stripSqBrackets, "[n]" becomes the bare name "n_1". Without it, the suffix goes
        /// before the closing bracket, giving "[n_1]".
        /// </summary>
        private string appendCurrentIndexToVariableName(string baseVarName, bool stripSqBrackets)
        {
            if (stripSqBrackets)
                return baseVarName.Replace("[", "").Replace("]", "") + "_" + currentIndex.ToString();

            return baseVarName.Replace("]", "_" + currentIndex.ToString() + "]");
        }

        internal static bool ThisNodeIsRecurseFunction(ParseNode pNode)
        {
            return (pNode.Token.Type == TokenType.FnWithArgs && pNode.Nodes[0].Token.Type == TokenType.FN && pNode.Nodes[0].Token.Text == "RECURSE");
        }

        internal static bool ThisNodeIsLambda(ParseNode pNode)
        {
            return (pNode.Token.Type == TokenType.FN && pNode.Token.Text == "LAMBDA");
        }

        private static ParseTree convertToParseTree(string pText)
        {
            return ParserCached.ParserTreeFor(pText);
        }

        /// <summary>
        /// For a node named "fact" at index 3 this gives "fact_3", matching the suffixes of its
        /// parameters.
        /// </summary>
        private string nameForNewFnInstance()
        {
            return OriginalName + "_" + currentIndex.ToString();
        }

        /// <summary>
        /// Only VARIABLE tokens change. RECURSE calls are copied as they are, so each new instance
        /// has its own calls to replace when it is dequeued.
        /// </summary>
        private string originalEquationWithCurrentIndex(ParseNode baseNode)
        {
            if (baseNode.Token.Type == TokenType.VARIABLE)
                return appendCurrentIndexToVariableName(baseNode.Token.Text, false);

            if (baseNode.Nodes == null || baseNode.Nodes.Count == 0)
                return baseNode.Token.Text;

            var sb = new System.Text.StringBuilder();
            for (int i = 0; i < baseNode.Nodes.Count; i++)
            {
                sb.Append(originalEquationWithCurrentIndex(baseNode.Nodes[i]));
            }

            return sb.ToString();
        }

        private string convertToText(ParseNode pNode)
        {
            // Leaf tokens are concatenated in order, giving back the formula text without
            // reformatting.
            if (pNode.Nodes == null || pNode.Nodes.Count == 0)
                return pNode.Token.Text;

            var sb = new System.Text.StringBuilder();
            for (int i = 0; i < pNode.Nodes.Count; i++)
            {
                sb.Append(convertToText(pNode.Nodes[i]));
            }
            return sb.ToString();
        }
    }
}

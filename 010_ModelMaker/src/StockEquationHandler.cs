/*
 * Parses a stock formula and sorts the variables it refers to into inflows and outflows, by the
 * parity of minus signs met on the way down the parse tree. While walking it also records any
 * function call that is not allowed, the last variable treated as a constant, and whether a BEG
 * (or PREVIOUSVALUE) call with three child nodes appears. The constructor does all of this work,
 * the properties are read afterwards, and HasStandardFormula combines them. The static helpers
 * work on a stock's opening-balance equation instead: one finds the first IF call and collects
 * names from its parameters, the other renames matching BEG calls to PREVIOUSVALUE and rebuilds
 * the formula text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Parser;

namespace ModelMaker
{
    internal sealed class StockEquationHandler
    {
        private readonly FenbeRo.IProject project;
        /// <summary>
        /// Chooses which of BEG or PREVIOUSVALUE is the accepted opening-value function; the other
        /// one then marks the formula invalid.
        /// </summary>
        private readonly bool usePreviousValueInsteadOfBEG;
        /// <summary>
        /// Stays true until the first function-call node has been fully processed; only while it is
        /// true is an IF handled by walking its final argument alone.
        /// </summary>
        private bool isFirstFunctionFound = true;


        internal StockEquationHandler(string formula, FenbeRo.IProject project, bool usePreviousValueInsteadOfBEG)
        {
            this.project = project ?? throw new ArgumentNullException(nameof(project));
            Inflows = new List<FenbeRo.IEquationNode>();
            Outflows = new List<FenbeRo.IEquationNode>();
            this.project = project;
            this.usePreviousValueInsteadOfBEG = usePreviousValueInsteadOfBEG;
            // A null or empty formula leaves both flow lists empty, Errors null and FoundBEG
            // false, so HasStandardFormula is false.
            if (string.IsNullOrEmpty(formula))
            {
                return;
            }

            var parsedRoot = ParserCached.ParserTreeFor(formula);
            // On parse errors the tree is never walked, so Inflows and Outflows stay empty.
            if (parsedRoot.Errors.Count > 0)
            {
                Errors = parsedRoot.Errors;
            }
            else
            {
                processNode(parsedRoot, 0);
            }
        }


        /// <summary>
        /// negativesOnPath counts the MINUS tokens seen before this node among its ancestors'
        /// siblings; an even count makes a variable an inflow and an odd count makes it an outflow.
        /// </summary>
        private void processNode(ParseNode pNode, int negativesOnPath)
        {
            switch (pNode.Token.Type)
            {
                case TokenType.FnWithArgs:
                    // exactly one function can be an IF
                    if (isIFFn(pNode) && isFirstFunctionFound)
                    {
                        // second node is parameters, 1st param is comparison, 2nd is true value, 3rd is false value
                        if (pNode.Nodes[2].Nodes.Count == 5)
                        {
                            processChildrenForFlows(pNode.Nodes[2].Nodes[4], negativesOnPath);
                        }
                        else
                        {
                            InvalidFunctionNode = pNode;
                            return;
                        }
                    }
                    else
                    {
                        // nasty, but still found for BEG fn
                        if (isBEGNoArguments(pNode, usePreviousValueInsteadOfBEG))
                        {
                            FoundBEG = true;
                        }
                        if (!isBEGOrIFOrSUM(pNode, usePreviousValueInsteadOfBEG))
                        {
                            InvalidFunctionNode = pNode;
                            return;
                        }
                        processChildrenForFlows(pNode, negativesOnPath);
                    }
                    // The flag is cleared only after the children have been walked, so function
                    // calls nested inside the first one still see it as true.
                    isFirstFunctionFound = false;
                    break;

                case TokenType.VARIABLE:
                    // A name the project does not know returns null and adds no flow, but the
                    // node's children are still walked.
                    var variable = getVariableFromNode(project, pNode);
                    if (variable != null)
                    {
                        // ConstantFlow ends up holding the last such variable, and that variable
                        // is still added to a flow list below.
                        if (FormulaConstancy.TreatAsConstant(variable))
                        {
                            ConstantFlow = variable;
                        }
                        if (isInflow(negativesOnPath))
                        {
                            Inflows.Add(variable);
                        }
                        else
                        {
                            Outflows.Add(variable);
                        }
                    }
                    processChildrenForFlows(pNode, negativesOnPath);
                    break;

                default:
                    processChildrenForFlows(pNode, negativesOnPath);
                    break;
            }
        }

        private void processChildrenForFlows(ParseNode pNode, int negativesOnPath)
        {
            if (pNode.Nodes.Any())
            {
                // The count carries over to every later sibling, e.g. children [a, MINUS, b] give
                // a 0 (inflow) and b 1 (outflow).
                var minusCount = negativesOnPath;
                for (var i = 0; i < pNode.Nodes.Count; i++)
                {
                    var n = pNode.Nodes[i];
                    if (n.Token.Type == TokenType.MINUS)
                    {
                        minusCount++;
                    }
                    processNode(n, minusCount);
                }
            }
        }


        private static bool isInflow(int negativesOnPath)
        {
            // The count only ever grows from zero, e.g. 0 or 2 give an inflow and 1 gives an
            // outflow.
            return negativesOnPath % 2 == 0;
        }


        /// <summary>
        /// Throws when the first child is not an FN token; e.g. with the flag true, BEG returns
        /// false and PREVIOUSVALUE returns true, while IF and SUM pass either way.
        /// </summary>
        private static bool isBEGOrIFOrSUM(ParseNode parsed, bool usePreviousValueNotBeg)
        {
            var firstChild = parsed.Nodes[0];
            if (firstChild.Token.Type != TokenType.FN)
            {
                throw new InvalidOperationException();
            }

            switch (firstChild.Token.Text)
            {
                case "BEG":
                    return !usePreviousValueNotBeg;
                case "PREVIOUSVALUE":
                    return usePreviousValueNotBeg;
                case "IF":
                case "SUM":
                    return true;
                default:
                    return false;
            }
        }

        private static bool isIFFn(ParseNode parsed)
        {
            var firstChild = parsed.Nodes[0];
            if (firstChild.Token.Type != TokenType.FN)
            {
                // should never happen, but still a VERY useful check.
                throw new InvalidOperationException();
            }
            return firstChild.Token.Text == "IF";
        }

        /// <summary>
        /// Unlike the other checks, this returns false instead of throwing for a non-FN first
        /// child. It matches only the name the flag selects and then requires exactly three child
        /// nodes.
        /// </summary>
        private static bool isBEGNoArguments(ParseNode parsed, bool usePreviousValueNotBEG)
        {
            var firstChild = parsed.Nodes[0];
            if (firstChild.Token.Type != TokenType.FN)
            {
                return false;
            }
            if (!usePreviousValueNotBEG && firstChild.Token.Text != "BEG")
            {
                return false;
            }
            if (usePreviousValueNotBEG && firstChild.Token.Text != "PREVIOUSVALUE")
            {
                return false;
            }

            return parsed.Nodes.Count == 3;
        }

        private static FenbeRo.IEquationNode getVariableFromNode(FenbeRo.IProject project, ParseNode parsed)
        {
            // Brackets are stripped from the token text before the project lookup.
            var varName = VariableNode.VarNameNoBrackets(parsed.Token.Text);
            return project.FindEqnNodeByName(varName, false);
        }

        internal ParseErrors Errors
        {
            get;
            private set;
        }

        /// <summary>
        /// Errors stays null unless parsing failed, so the null check is needed before Any.
        /// </summary>
        internal bool HasErrors => Errors != null && Errors.Any();

        public List<FenbeRo.IEquationNode> Inflows { get; private set; }
        public List<FenbeRo.IEquationNode> Outflows { get; private set; }
        public bool FoundBEG { get; private set; }
        public ParseNode InvalidFunctionNode { get; private set; }
        public FenbeRo.IEquationNode ConstantFlow { get; private set; }

        /// <summary>
        /// False when there is an unsupported function, no matching BEG call, parse errors, or any
        /// variable treated as a constant.
        /// </summary>
        public bool HasStandardFormula => InvalidFunctionNode == null && FoundBEG && !HasErrors && ConstantFlow == null;

        /// <summary>
        /// Works on the stock's opening-balance equation rather than on the formula given to the
        /// constructor. Parse errors or the absence of any IF call give the invalid, parameterless
        /// details.
        /// </summary>
        internal static OpeningBalanceDetails GetBalanceNameFromStockFormula(FenbeRo.IStockNode item)
        {
            var parsedRoot = ParserCached.ParserTreeFor(item.EquationOBXInternal);
            if (parsedRoot.Errors.Any())
            {
                return new OpeningBalanceDetails();
            }

            // should just have one instance that is an IFF expression. Next component is <var>O, with <var> itself being IF(startVal=val,InitialOpeningVariable, balance)
            // e.g: IF(T[Qtr_1]=T[Start_Time];InitialOpeningVariable;Unspent + Total_Unspent - Available_To_End_User 
            // done differently for ChangeFormula
            // e.g. IF(T[Qtr_1]=T[Start_Time];(LastDraw^2*Unspent);(LastDraw*Unspent)

            var bEGNodeForOpeningBalance = findIFLeaf(parsedRoot);
            if (bEGNodeForOpeningBalance == null)
            {
                return new OpeningBalanceDetails();
            }
            // Nodes[2] is the call's parameter node, and its child at index 2 is passed on so that
            // every VARIABLE and FN token under that argument is collected. Shorter nodes fall
            // back to the stock's initial opening variable name, or to an empty name when it has
            // none.
            if (bEGNodeForOpeningBalance.Nodes.Count > 2 && bEGNodeForOpeningBalance.Nodes[2].Nodes.Count > 2)
            {
                return new OpeningBalanceDetails(bEGNodeForOpeningBalance.Nodes[2].Nodes[2]);
            }
            // else simple case.
            return new OpeningBalanceDetails(item.InitialOpeningVariable?.Name ?? "");
        }

        /// <summary>
        /// Internal nodes add no text of their own; the result is the leaf tokens' text joined in
        /// tree order with nothing inserted between them.
        /// </summary>
        private static string convertToText(ParseNode pNode)
        {
            if (pNode.Nodes == null || pNode.Nodes.Count == 0)
            {
                return pNode.Token.Text;
            }
            var sb = new StringBuilder();
            for (var i = 0; i < pNode.Nodes.Count; i++)
            {
                sb.Append(convertToText(pNode.Nodes[i]));
            }
            return sb.ToString();
        }


        /// <summary>
        /// Searches depth-first in pre-order and returns the text of the first VARIABLE token
        /// found, so a left argument wins over a right one.
        /// </summary>
        private static string variableNameFromLeaf(ParseNode pNode)
        {
            if (pNode.Token.Type == TokenType.VARIABLE)
            {
                return pNode.Token.Text;
            }
            foreach (var n in pNode.Nodes)
            {
                var res = variableNameFromLeaf(n);
                if (!string.IsNullOrEmpty(res))
                {
                    return res;
                }
            }
            // Returns an empty string rather than null when no variable is found, so the caller
            // moves on to the next sibling.
            return "";
        }


        /// <summary>
        /// Returns the first IF call in pre-order, so an outer IF is chosen before any IF nested
        /// within it, and a left argument before a right one.
        /// </summary>
        private static ParseNode findIFLeaf(ParseNode parsed)
        {
            if (parsed.Token.Type == TokenType.FnWithArgs && parsed.Nodes[0].Token.Text == "IF")
            {
                return parsed;
            }
            foreach (var n in parsed.Nodes)
            {
                var res = findIFLeaf(n);
                if (res != null)
                {
                    return res;
                }
            }
            return null;
        }


        /// <summary>
        /// Parse errors are not checked here; the parsed tree is changed in place and then turned
        /// back into text.
        /// </summary>
        internal static string ReplaceBEGWithPreviousValue(string equationOBXInternal, string varName)
        {
            var parsedInitial = ParserCached.ParserTreeFor(equationOBXInternal);
            modifyParseTreeToReplaceBEGWithPreviousValue(parsedInitial, varName);
            return convertToText(parsedInitial);
        }

        private static void modifyParseTreeToReplaceBEGWithPreviousValue(ParseNode pNode, string varName)
        {
            var varNameInternal = VariableNode.varNameInternalFormat(varName);
            if (pNode.Token.Type == TokenType.FnWithArgs)
            {
                var name = pNode.Nodes[0].Token;
                if (name.Type == TokenType.FN && name.Text == "BEG")
                {
                    // Only a BEG call whose argument's first variable matches the internal-format
                    // name is renamed; BEG calls on other variables are left as they are.
                    var structureName = variableNameFromLeaf(pNode.Nodes[2]);
                    if (structureName == varNameInternal)
                    {
                        // so acting on the right structure. Rename as PREVIOUSVALUE.
                        pNode.Nodes[0].Token.Text = "PREVIOUSVALUE";
                    }
                }

            }

            // Recursion continues into every child, including those of a node just renamed, so
            // nested BEG calls are checked too.
            foreach (var n in pNode.Nodes)
            {
                modifyParseTreeToReplaceBEGWithPreviousValue(n, varName);
            }
        }
    }
}

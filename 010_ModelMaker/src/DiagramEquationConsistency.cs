/*
 * Checks a node's equation against its diagram precedents and repairs the differences. The
 * constructor collects the names the equation uses and compares them, ignoring case, with the
 * nodes allowed and required as precedents. It stores two lists: names used but not allowed, and
 * required names not used. AddMissingPrecedentLinks adds hidden links for the first list,
 * RemoveUnusedLinks drops incoming links for the second, and AddMissingVariables creates new
 * precedent variables for names found nowhere in the project. An opening-balance suffix "!!BEG"
 * counts as the plain name when matching.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Microsoft.VisualBasic;

using FenbeRo;
namespace ModelMaker
{
    internal class DiagramEquationConsistency
    {
        private IEquationNode _baseNode;
        private List<string> _actualPrecedents;

        /// <summary>
        /// Membership test that ignores case. With the flag set, "!!BEG" is removed from both sides
        /// after upper-casing, so "Debt!!BEG" matches "DEBT".
        /// </summary>
        private static bool ListContainsIgnoreCase(List<string> pList, string pTest, bool treatOpeningBalancesAsBalanceLinks)
        {
            var testUpper = checkTrimBEG(pTest.ToUpper(), treatOpeningBalancesAsBalanceLinks);
            foreach (var tOne in pList)
            {
                if (((checkTrimBEG(tOne.ToUpper(), treatOpeningBalancesAsBalanceLinks) ?? "") == (testUpper ?? "")))
                    return true;
            }

            return false;
        }

        private static string checkTrimBEG(string fnName, bool treatOpeningBalancesAsBalanceLinks)
        {
            if (treatOpeningBalancesAsBalanceLinks && fnName.EndsWith("!!BEG"))
                return fnName.Substring(0, fnName.Length - "!!BEG".Length);
            return fnName;
        }

        
        

       
        
        
        public List<string> PrecedentsUsed
        {
            get { return _actualPrecedents; }
        }

        /// <summary>
        /// Uses the node's own required and allowed sets and its stored equation text.
        /// </summary>
        public DiagramEquationConsistency(IEquationNode baseNode) :
            this(baseNode, baseNode.VariablesThatMustBeInEquation, baseNode.VariablesThatCanBeInEquation, baseNode.EquationOBXInternal)
        {}

        /// <summary>
        /// Filled only by the constructor and exposed through InEquationButNotInPrecedents and
        /// InPrecedentsButNotInEquation.
        /// </summary>
        private List<string> _inEquationNotPrec = new List<string>();
        private List<string> _inPrecNotEquation = new List<string>();
        public DiagramEquationConsistency(IEquationNode baseNode, IEnumerable<IEquationNode> requiredInEqn, IEnumerable<IEquationNode> allowedInEqn, string equation)
        {
            if (baseNode == null) 
                throw new ArgumentNullException("baseNode");

            // Nodes without a group are parsed on the primary axis.
            var varAxis = baseNode.Group == null ? TimeAxis.Primary : baseNode.Group.TimeAxis;
            List<string> precNamesInEquation;
            // Sum-of-above nodes take their names from the handler instead of from parsing the
            // equation text.
            if (baseNode.IsSumOfAbove)
                precNamesInEquation = SumOfAboveHandler.UsedFunctionNames(baseNode);
            else
                precNamesInEquation = variablesInEquation(equation, varAxis);
            var inPrecGroup = precNames(requiredInEqn);
            var allowedVars = precNames(allowedInEqn);
            if (!allowedVars.Contains(baseNode.Name))
                allowedVars.Add(baseNode.Name);//can refer to itself, e.g. for PLUG
            // PrecedentsUsed returns this same list, in the order of the equation and with any
            // duplicates kept.
            _actualPrecedents = precNamesInEquation;
            // Example: the equation uses A and B, the allowed set is {A} plus the base node, and
            // the required set is {A, C}. B goes to the first list and C to the second, so
            // Consistent is false. Duplicates are skipped by also checking the list being built.
            foreach (var tNodeName in precNamesInEquation)
            {
                if (!(ListContainsIgnoreCase(allowedVars, tNodeName, true) || ListContainsIgnoreCase(_inEquationNotPrec, tNodeName, true)))
                    _inEquationNotPrec.Add(tNodeName);
            }

            foreach (var tPrec in inPrecGroup)
            {
                if (!ListContainsIgnoreCase(precNamesInEquation, tPrec, true))
                    _inPrecNotEquation.Add(tPrec);
            }

            _baseNode = baseNode;
        }
        
        private static List<string> precNames(IEnumerable<IEquationNode> precedents)
        {
            var retVal = new List<string>();
            if (precedents != null)
            {
                foreach (var v in precedents)
                    retVal.Add(v.Name);
            }
            return retVal;
        }

        

        private static List<string> variablesInEquation(string eqn, TimeAxis varAxis)
        {
            return EquationHelper.VariablesInEquation(eqn, varAxis).NamesOnly;
        }
        

        public List<string> InEquationButNotInPrecedents
        {
            get { return _inEquationNotPrec; }
        }
        /// <summary>
        /// Creates new precedent variables for names not found in the project. Only a VariableNode
        /// base is changed; any other node, or an empty or null list, returns true untouched. Any
        /// exception is reported and gives false.
        /// </summary>
        internal static bool AddMissingVariables(IEquationNode baseNode, List<string> missingVars, IProject proj, bool autoAdd)
        {
            if (missingVars == null || !missingVars.Any())
                return true;

            try{
                List<VariableNode> precendentsAdded;
                VariableNode vNode ;
                if ((vNode = baseNode as VariableNode) != null){
                    // Names ending in "!!BEG" become opening-balance precedents under their plain
                    // name. A plain name that also appears as a balance is dropped from the other
                    // list, so ["X!!BEG", "X", "Y"] gives balances ["X"] and others ["Y"].
                    var newBalPrecs = stripOpeningBalNames(missingVars.Where(x=>x.EndsWith("!!BEG")));
                    var otherPrecs = missingVars.Where(x=>!x.EndsWith("!!BEG") && !newBalPrecs.Contains(x)).ToList();
                    precendentsAdded = new List<VariableNode>();
                    if (newBalPrecs.Any())
                        precendentsAdded.AddRange(vNode.AddPrecedents(newBalPrecs, true, true));
                    if (otherPrecs.Any())
                        precendentsAdded.AddRange(vNode.AddPrecedents(otherPrecs, false, true));

                    // Without autoAdd, the user is asked for each new variable whether it is
                    // constant.
                    if (!autoAdd) 
                    { 
                        foreach (var variableNode in precendentsAdded)
                        {
                            if (Messaging.ShowAlertAllowAlwaysNever(
                                UserMessageType.NewItemConstant,
                                variableNode.Name, proj) == MsgBoxResult.Yes)
                                variableNode.IsConstant = true;
                        }
                    }
                    // Each new variable that is not a standard name can take a clone of the base
                    // node's dimensions, after a yes/no prompt.
                    if (baseNode.HasDimensions)
                    {
                        var thisDimensions = baseNode.Dimensions;
                        var suggestedDims = thisDimensions.ToString();
                        foreach (var vaneNode in precendentsAdded)
                        {
                            if (!StandardNodeNames.IsStandardName(vaneNode.Name) &&
                                (Messaging.ShowAlert(
                                    "Do you want " + vaneNode.Name + " to vary by " + suggestedDims,
                                    MsgBoxStyle.YesNo) == MsgBoxResult.Yes))
                                vaneNode.Dimensions = thisDimensions.Clone();
                        }
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                Telemetry.ReportException(ex,null);
                return false;
            }
        }

        private static List<string> stripOpeningBalNames(IEnumerable<string> namesWithOpening)
        {
            var retVal = new List<string>();
            foreach (var tName in namesWithOpening)
            {
                if (tName.EndsWith("!!BEG"))
                    retVal.Add(Strings.Left(tName, tName.Length - "!!BEG".Length));
            }

            return retVal;
        }
        
        
        public List<string> InPrecedentsButNotInEquation
        {
            get { return _inPrecNotEquation; }
        }
        
        /// <summary>
        /// Links each missing name, except the base node's own, to the first project node found for
        /// it, and hides the link. Names with no matching node are returned to the caller.
        /// </summary>
        public List<string> AddMissingPrecedentLinks(IProject parent)
        {
            if (parent == null)
                throw new ArgumentNullException("parent");
            IEnumerable<IEquationNode> tFoundNode;
            var retNames = new List<string>();
            if (_inEquationNotPrec.Count == 0)
                return new List<string>();

            foreach (var missingPrecName in _inEquationNotPrec)
            {
                if ((missingPrecName ?? "") != (_baseNode.Name??""))
                {
                    tFoundNode = findPossiblePrecs(parent, missingPrecName);
                    if (!tFoundNode.Any())
                        retNames.Add(missingPrecName);
                    else
                    {
                        if (tFoundNode.First().Name != _baseNode.Name)
                        {
                            var clink = NodeFactory.Instance.MMLink(
                                tFoundNode.First(), 
                                _baseNode);
                            if (clink != null)
                            {
                                clink.Visible = false;
                                // Precedents found this way are linked but not reported as added.
                            }
                        }
                    }

                }
            }
            
            return retNames;
        }
        /// <summary>
        /// Searches by the upper-cased name. If nothing matches, one "!!BEG" or "!!AXIS" suffix is
        /// removed and the search repeats, so "DEBT!!BEG" falls back to "DEBT". An empty list means
        /// no match.
        /// </summary>
        private static IEnumerable<IEquationNode> findPossiblePrecs(IProject proj, string tPrecName)
        {
            var upperCaseIt = tPrecName.ToUpper();
            var htmpLst = proj.FindNodesByName(upperCaseIt);
            if (htmpLst.Any())
                return htmpLst;
            if (upperCaseIt.EndsWith("!!BEG")){
                    upperCaseIt = Strings.Left(upperCaseIt,Strings.Len(upperCaseIt) - Strings.Len("!!BEG"));
                    return findPossiblePrecs(proj, upperCaseIt);
            }
            else if (upperCaseIt.EndsWith("!!AXIS"))
            {
                upperCaseIt = Strings.Left(upperCaseIt, Strings.Len(upperCaseIt) - Strings.Len("!!AXIS"));
                return findPossiblePrecs(proj, upperCaseIt);
            }
            return new List<IEquationNode>();
        }

        public bool Consistent
        {
            get { return _inPrecNotEquation.Count == 0 && _inEquationNotPrec.Count == 0; }
        }
        
        

        /// <summary>
        /// Drops incoming links whose origin is a required precedent the equation does not use;
        /// unlike the constructor, this match is by exact name, not ignoring case. Links are
        /// collected first and removed after the scan, each from both the base node's list and the
        /// origin's list.
        /// </summary>
        internal void RemoveUnusedLinks()
        {
            var toRemove = new List<IMMLink>();
            Node baseHeadNode;
            if ((baseHeadNode = _baseNode as Node) == null)
                return;
            foreach (MMLink link in baseHeadNode.GetAllIncomingLinks())
            {
                if (link != null && link.Origin is IEquationNode &&
                    _inPrecNotEquation.Contains(((IEquationNode)link.Origin).Name))
                    toRemove.Add(link);
            }
            foreach (MMLink incomingLink in toRemove)
            {
                baseHeadNode.IncomingLinks.Remove(incomingLink);
                incomingLink.Origin.OutgoingLinks.Remove(incomingLink);
            }
        }
    }
}

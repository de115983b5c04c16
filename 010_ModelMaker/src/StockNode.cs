/*
 * Models a balance (stock) variable whose closing formula lives in EquationOBXInternal. The stock
 * keeps its opening or actuals variable and any applied flag only by name, and resolves both
 * through Parent on each read, so many members return null or empty until the node is attached.
 * Each formula change is parsed by StockEquationHandler into inflows, outflows and a constant
 * flow, and a failed or unusual parse raises the non-standard flag. Setting the opening variable
 * rewrites the closing formula, and ApplyFlag edits the formula through the parser's tree.
 * Renames, unit changes, visibility changes and group moves are passed on to the opening variable.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using FenbeRo;
using Parser;
using Newtonsoft.Json;

namespace ModelMaker
{
    /// <summary>
    /// Several computed members below are marked JsonIgnore, and RestoreLinks later turns an
    /// opening reference that was stored as a unique ID back into a name.
    /// </summary>
    [Serializable()]
    class StockNode : VariableNode, IStockNode
    {
        /// <summary>
        /// Returns false for every stock, so the calculations for balances stay off the report.
        /// </summary>
        public override bool PutCalculationOnReport
        {
            get { return false; }
        }
        /// <summary>
        /// A null destination is ignored without an error. Otherwise the stock moves, and its
        /// opening variable moves with it only when asked to and only if it resolves.
        /// </summary>
        public void MoveToGroup(IGroupNode destGroup, bool moveOpeningToo)
        {
            if (destGroup == null)
            {
                return;
            }

            MoveToGroup(destGroup);

            if (moveOpeningToo && InitialOpeningVariable != null)
            {
                InitialOpeningVariable.MoveToGroup(destGroup);
            }
        }
        /// <summary>
        /// Name of the opening or actuals variable, looked up through Parent each time
        /// InitialOpeningVariable is read. An empty value means none is set and a precedent is used
        /// as a fallback.
        /// </summary>
        private string _openingOrActualsName;
        /// <summary>
        /// Name of the flag applied to the closing formula. Null or empty means no flag, which is
        /// exactly what HasOpeningBalanceFlag tests.
        /// </summary>
        private string _flagAppliedName;
        /// <summary>
        /// Cached flows from the last successful parse. An empty list makes the property getters
        /// reparse the formula.
        /// </summary>
        List<IEquationNode> _inflows;
        List<IEquationNode> _outFlows;
        /// <summary>
        /// Raised when the formula fails to parse or is not a standard balance pattern. It is
        /// exposed read-only through NonStandardBalanceFormula.
        /// </summary>
        bool _nonStandardBalanceFormula;

       

        public string OpeningOrActualsName
        {
            get
            {
                return _openingOrActualsName;
            }
            set
            {
                _openingOrActualsName = value;
            }
        }
        /// <summary>
        /// Rebuilt lazily: when attached and holding no inflows, the getter reparses the current
        /// formula, which also refreshes outflows and ConstantFlow. A stock with no inflows at all
        /// reparses on every read. The getter never returns null.
        /// </summary>
        public List<IEquationNode> InFlows
        {
            get
            {
                if (Parent != null)
                {
                    if (_inflows == null || _inflows.Count == 0)
                    {
                        // inflows can be empty if there are no inflows - but while loading the project they may not yet be set
                        // another case is where a stock node is still being created or unserialized
                        setInflowsOutflows(EquationOBXInternal);
                    }
                }

                if (_inflows == null)
                {
                    _inflows = new List<IEquationNode>();
                }
                return _inflows;
            }
            set
            {
                _inflows = value;
            }
        }
        /// <summary>
        /// Mirrors InFlows. Reading either list can replace both, because setInflowsOutflows
        /// assigns the two together.
        /// </summary>
        public List<IEquationNode> OutFlows
        {
            get
            {
                if (Parent != null)
                {
                    if (_outFlows == null || _outFlows.Count == 0)
                    {
                        setInflowsOutflows(EquationOBXInternal);
                    }
                }

                if (_outFlows == null)
                {
                    _outFlows = new List<IEquationNode>();
                }
                
                return _outFlows;
            }
            set
            {
                _outFlows = value;
            }
        }

        /// <summary>
        /// Will try to set both inflows and outflows based off the equation. If it cannot, it will
        /// set the non-standard flag
        /// </summary>
        private bool setInflowsOutflows(string eqn)
        {
            // Parses eqn with Parent as the context for resolving names. On errors the cached
            // flows and ConstantFlow keep their old values and only the non-standard flag is
            // raised.
            StockEquationHandler handler = new StockEquationHandler(eqn, this.Parent,false);
            if (handler.HasErrors)
            {
                _nonStandardBalanceFormula = true;
                return false;
            }
            else
            {
                // These assignments go through the plain property setters, which only store the
                // lists.
                this.ConstantFlow = handler.ConstantFlow;
                // A formula that parses but is not a recognised pattern still yields flows; it is
                // only marked non-standard.
                _nonStandardBalanceFormula = !handler.HasStandardFormula;
                OutFlows = handler.Outflows;
                InFlows = handler.Inflows;
            }
            return true;
        }

        /// <summary>
        /// Written only by a successful parse in setInflowsOutflows, so it stays null until one
        /// happens.
        /// </summary>
        [JsonIgnore]
        public IEquationNode ConstantFlow { get; private set; }

        

        [JsonIgnore]
        public override bool HasOpeningBalanceFlag
        {
            get
            {
                return !string.IsNullOrEmpty(_flagAppliedName);
            }
        }
        /// <summary>
        /// Stored by name only. The getter resolves the name through Parent on each read and gives
        /// null if the node is gone. Setting null stores an empty name. The setter does not touch
        /// the formula; ApplyFlag is what rewrites it.
        /// </summary>
        public IEquationNode FlagApplied
        {
            get
            {
                if (Parent == null)
                {
                    return null;
                }
                if (string.IsNullOrEmpty(_flagAppliedName))
                {
                    return null;
                }
                return Parent.FindEqnNodeByName(_flagAppliedName);
            }
            set
            {
                if (value == null)
                {
                    this._flagAppliedName = "";
                }
                else
                {
                    this._flagAppliedName = value.Name;
                }
            }
        }
        
        /// <summary>
        /// Raw stored flag name, which may be null or empty.
        /// </summary>
        [JsonIgnore]
        public override string OpeningBalanceFlagAppliedName
        {
            get
            {
                return this._flagAppliedName;
            }
        }

        /// <summary>
        /// Returns null while the stock has no Parent, for example during load.
        /// </summary>
        private IEquationNode getPeriodNumber()
        {
            if (Parent == null)
            {
                return null;
            }

            
            return Parent.FindStandardNode(StandardNameEnum.PeriodNumber, true);
        }
     
        /// <summary>
        /// Handles three cases. A null flag removes the current flag by putting the period-number
        /// variable back where the flag name was. A flag on an unflagged stock is woven into the
        /// formula by insertFlagInCorkscrewFormula. A flag on an already flagged stock only swaps
        /// the name. A node that is not a flag throws ArgumentException before anything changes.
        /// </summary>
        public override bool ApplyFlag(IEquationNode FlagToApply, IEquationNode PeriodNumberVariable = null)
        {
            // Callers may pass the period-number node to skip this lookup.
            if (PeriodNumberVariable == null)
            {
                PeriodNumberVariable = getPeriodNumber();
            }
            if (FlagToApply != null && !FlagToApply.IsFlag)
            {
                throw new ArgumentException("FlagToApply");
            }

            if (FlagToApply == null)
            {
                if (!string.IsNullOrEmpty(_flagAppliedName))
                {
                    string oldValue = _flagAppliedName;
                    IEquationNode varApplied = Parent.FindEqnNodeByName(_flagAppliedName);
                    // PeriodNumberVariable.VarNameInEquationFormat is often the same as varApplied.VarNameInEquationFormat. 
                    // I'm not sure if it always is, so I'm just keeping it simple here and always removing what the varApplied
                    // is named in the current equation, instead of what the 'PeriodNumberVariable' is named
                    string newFormula = EquationOBXInternal.Replace(varNameInternalFormat(_flagAppliedName), PeriodNumberVariable.VarNameInEquationFormat);
                    // Assigning through the property reparses the flows and may notify Parent.
                    EquationOBXInternal = newFormula;
                    _flagAppliedName = "";
                    
                    // The field is already cleared, so this call passes the old value and an empty
                    // new value to announce the change.
                    this.XSet(nameof(OpeningBalanceFlagAppliedName), ref oldValue, "");
                }
            }
            else
            {
                if (string.IsNullOrEmpty(_flagAppliedName))
                {
                    // this actually gets complicated - the default formula is =IF(period#=1, 100, BEG()), we want to insert it following the IF
                    // but, if we have a custom formula, that might not even have an IF statement with the period number in there

                    string formula = insertFlagInCorkscrewFormula(EquationOBXInternal, PeriodNumberVariable.VarNameInEquationFormat, FlagToApply.VarNameInEquationFormat);

                    // An empty result leaves the formula and the flag name untouched.
                    if (formula == "")
                    {
                        return false;
                    }
                    EquationOBXInternal = formula;
                    // The flag name is stored only after the formula has been rewritten.
                    _flagAppliedName = FlagToApply.Name;
                    string empty = "";
                    this.XSet(nameof(OpeningBalanceFlagAppliedName), ref empty, _flagAppliedName); // just send the event, but the value is already set
                }
                else
                {
                    // Swapping flags keeps the formula's structure: only the name occurrences
                    // change.
                    string formula = EquationOBXInternal.Replace(varNameInternalFormat(_flagAppliedName), FlagToApply.VarNameInEquationFormat);
                    EquationOBXInternal = formula;
                    string oldName = _flagAppliedName;
                    _flagAppliedName = FlagToApply.Name;
                    this.XSet(nameof(OpeningBalanceFlagAppliedName), ref oldName, _flagAppliedName);
                }
            }
            // All three paths end here. Even a null flag on an unflagged stock, which changes
            // nothing, still notifies Parent and checks the diagram.
            Parent.OnSelectedEquationFormulaUpdated();

            DiagramValidator.EquationConsistentWithDiagram(this);
            return true;
        }

        /// <summary>
        /// First tries to nest the flag inside the false branch of an IF that tests the period
        /// number, and otherwise wraps the whole formula. Example: no qualifying IF, no actuals,
        /// formula BEG() and flag F give IF(F=1, 0, BEG()).
        /// </summary>
        private string insertFlagInCorkscrewFormula(string equationOBXInternal, string periodNumberVarName, string flagVarName)
        {
            // are there any IF statements in there that relate to PeriodNumber
            ParseTree parsed = ParserCached.ParserTreeFor(equationOBXInternal);
            // Only the first IF in the tree is considered. If its condition does not mention the
            // period number, the wrapping fallback is used even when a later IF would qualify.
            ParseNode relevantIf = getIFFunctionWithPeriodNumber(parsed, periodNumberVarName);
            if (relevantIf != null)
            {
                return insertFlagAroundIfThirdArgument(relevantIf, flagVarName);
            }

            // No IF tests the period number, so the whole existing formula becomes the branch used
            // when the flag is off. With no actuals variable, zero is used while the flag equals 1,
            // and the formula otherwise.
            if (this.Actuals == null)
            {
                return "IF(" + flagVarName + "=1, 0, " + equationOBXInternal + ")";
            }

            // we don't know if an IF() covers all the possibilities, and anyway we don't know what number exists for PeriodNumber - so use a formula like
            // IF(PeriodNumber = 1, Act, IF($flagVarName, 1, NVl))  
            return  "IF(" + flagVarName + "=1, " + varNameInternalFormat(Actuals.Name) + ", " + equationOBXInternal + ")";
            
        }

        /// <summary>
        /// Reads the condition, true branch and false branch at positions 0, 2 and 4 of the third
        /// child of the IF token's parent. It rebuilds them as
        /// IF(cond,true,IF(flag=1,actualsOrZero,false)). Example: IF(P=1,O,BEG()) with flag F and
        /// no actuals becomes IF(P=1,O,IF(F=1,0,BEG())).
        /// </summary>
        private string insertFlagAroundIfThirdArgument(ParseNode ifFn, string flagVarName)
        {
           
            // find the false branch of the IF() statement
            ParseNode comparisonCondition = ifFn.Parent.Nodes[2].Nodes[0];
            ParseNode trueBranch = ifFn.Parent.Nodes[2].Nodes[2];
            ParseNode falseBranch = ifFn.Parent.Nodes[2].Nodes[4];
            StringBuilder sb = new StringBuilder();
            sb.Append("IF(");
            sb.Append(convertToText(comparisonCondition));
            sb.Append(",");
            sb.Append(convertToText(trueBranch));
            sb.Append(",");
            sb.Append("IF(");
            sb.Append(flagVarName);
            sb.Append("=1,");
            // With no actuals variable the flagged branch gives zero; otherwise it gives the
            // actuals variable in internal format.
            if (Actuals == null)
            {
                sb.Append("0"); 
            }
            else
            {
                sb.Append(varNameInternalFormat(Actuals.Name));
            }
            sb.Append(",");
            sb.Append(convertToText(falseBranch));
            sb.Append("))");
            return sb.ToString();
            
        }

        /// <summary>
        /// Finds the first IF function token depth-first. It then requires the period-number
        /// variable somewhere inside the same node that insertFlagAroundIfThirdArgument takes as
        /// the condition, and returns null otherwise.
        /// </summary>
        private ParseNode getIFFunctionWithPeriodNumber(ParseTree parsed, string periodNumberVarName)
        {
            // find the first IF node
             ParseNode IfNode = findFirstNodeOfTypeAndText(parsed, TokenType.FN, "IF");
             if (IfNode == null)
             {
                 return null;
             }
             // see if the first comparison is made against PeriodNumber
             if (findFirstNodeOfTypeAndText(IfNode.Parent.Nodes[2].Nodes[0], TokenType.VARIABLE, periodNumberVarName) == null)
             {
                 return null;
             }
             return IfNode;
 
        }
        
        /// <summary>
        /// Walks up the Parent links until it reaches a node whose token type matches. It returns
        /// null if the root is passed without a match.
        /// </summary>
        private ParseNode findParent(ParseNode periodNumber, TokenType equalityExpression)
        {
            if (periodNumber.Token.Type == equalityExpression)
            {
                return periodNumber;
            }
            if (periodNumber.Parent == null)
            {
                return null;
            }
            return findParent(periodNumber.Parent, equalityExpression);
        }

        /// <summary>
        /// Rebuilds text by joining the token text of each leaf in left-to-right order. A leaf
        /// returns its own token text.
        /// </summary>
        static string convertToText(ParseNode pNode)
        {
            if (pNode.Nodes == null || pNode.Nodes.Count == 0)
            {
                 return pNode.Token.Text;
            }
            // see if we can write this node out 
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < pNode.Nodes.Count; i++)
            {
                sb.Append(convertToText(pNode.Nodes[i]));
            }
            return sb.ToString();

        }
       
        /// <summary>
        /// An empty text matches any node of the given type.
        /// </summary>
        static ParseNode findFirstNodeOfTypeAndText(ParseNode parsedText, TokenType type)
        {
            return findFirstNodeOfTypeAndText(parsedText, type, "");

        }
        /// <summary>
        /// Searches depth-first in pre-order. Once a node of the requested type is reached, its
        /// text decides the outcome: a match returns the node, and a mismatch ends that branch
        /// without looking inside it, so the search moves on to the next sibling.
        /// </summary>
        static ParseNode findFirstNodeOfTypeAndText(ParseNode parsedText, TokenType type, string periodName)
        {
            if (parsedText.Token.Type == type)
            {
                if (string.IsNullOrEmpty(periodName) || parsedText.Token.Text == periodName)
                {
                    return parsedText;
                }
                else
                {
                    return null;
                }
            }
            foreach (ParseNode node in parsedText.Nodes)
            {
                ParseNode nodeOfType = findFirstNodeOfTypeAndText(node, type,periodName);
                if (nodeOfType != null)
                {
                    return nodeOfType;
                }
            }
            return null;
        }
          
        /// <summary>
        /// Never removes anything; it only shows an alert, since actuals change through flags.
        /// </summary>
        public void RemoveActuals()
        {
            Messaging.ShowAlert("Sorry you cannot remove actuals from a balance directly. You must choose which flag to apply to the balance instead.");
        }
        /// <summary>
        /// Most recent historical value of C&F variable. Kept as a reference so we can restore diagram from JSON.
        /// </summary>
        public IEquationNode ActualsFlag { get; set; }

       

        /// <summary>
        /// Name for a stock. Renaming also renames a standard-named opening or actuals variable.
        /// </summary>
        public override string Name
        {
            get
            {
                return base.Name;
            }
            // The old name is read before the base assignment so the opening variable's standard
            // name can be matched against it.
            set
            {
                string oldName = Name;
                base.Name = value;
                updateOpeningVarNameIfNecessary(InitialOpeningVariable, oldName, value);
            }
        }

        /// <summary>
        /// Handles two naming patterns, the standard opening name and the standard actuals name.
        /// Example: renaming Cash to Bank renames "Opening Cash" to "Opening Bank". If "Opening
        /// Bank" already exists, the old opening node is removed instead and the formula is pointed
        /// at the existing node.
        /// </summary>
        private void updateOpeningVarNameIfNecessary(IEquationNode initialOpeningVariable, string oldName, string newName)
        {
            if (initialOpeningVariable == null || oldName == newName)
            {
                return;
            }

            // Null names compare as empty strings.
            if ((initialOpeningVariable.Name ?? "") == (StandardOpeningName(oldName) ?? ""))
            {
                if (Parent != null && Parent.FindEqnNodeByName(StandardOpeningName(newName)) != null)
                {
                    Parent.RemoveNode(initialOpeningVariable, true, true);
                    EquationOBXInternal = EquationOBXInternal.Replace(varNameInternalFormat(StandardOpeningName(oldName)), varNameInternalFormat(StandardOpeningName(newName)));
                    return;
                }
                initialOpeningVariable.Name = StandardOpeningName(newName);
            }

            if ((initialOpeningVariable.Name ?? "") == (StandardActualsName(oldName) ?? ""))
            {
                if (Parent != null && Parent.FindEqnNodeByName(StandardActualsName(newName)) != null)
                {
                    Parent.RemoveNode(initialOpeningVariable, true, true);
                    EquationOBXInternal = EquationOBXInternal.Replace(varNameInternalFormat(StandardActualsName(oldName)), varNameInternalFormat(StandardActualsName(newName)));
                    return;
                }
                initialOpeningVariable.Name = StandardActualsName(newName);
            }
        }

        public string StandardOpeningName()
        {
            return StandardOpeningName(this.Name);
        }
        /// <summary>
        /// Example: "Cash" gives "Opening Cash". The static form is used when a name is changing.
        /// </summary>
        internal static string StandardOpeningName(string varName)
        {
            return "Opening " + varName;
        }
        /// <summary>
        /// The constant 0 is written through the base property, which skips this class's setter, so
        /// there is no reparse and no Parent notification.
        /// </summary>
        public override void SetAsPlaceholder()
        {
            base.SetAsPlaceholder();
            base.EquationOBXInternal = "0";
        }
        /// <summary>
        /// An exact text comparison with what DefaultClosingFormula would produce for the current
        /// opening, so even spacing differences make it false. The BalancesStartPeriod0 option also
        /// decides which default is compared.
        /// </summary>
        public bool HasDefaultEquation
        {
            get
            {
                IEquationNode periodNumber = getPeriodNumber();
                if (periodNumber == null) { return false; }  // can happen during load

                return (EquationOBXInternal ?? "") == (DefaultClosingFormula(InitialOpeningVariable, periodNumber.Name) ?? "");
            }
        }

        /// <summary>
        /// Both this property and the next return Precedents, so every precedent is both required
        /// and allowed.
        /// </summary>
        public override List<IEquationNode> VariablesThatMustBeInEquation
        {
            get
            {
                return Precedents;
            }
        }
        public override List<IEquationNode> VariablesThatCanBeInEquation
        {
            get
            {
                return Precedents;
            }
        }

        /// <summary>
        /// Checks PREVIOUSVALUE(), the opening equation, rather than the closing formula, against
        /// the opening variable plus any flag precedents. Each read also refreshes
        /// _variablesUsedInEquation and the two mismatch lists, and it needs a non-null Group for
        /// its time axis.
        /// </summary>
        public override bool EquationConsistentWithDiagram
        {
            
            get
            {
                
                List<IEquationNode> eqnVars = new List<IEquationNode>();
                if (InitialOpeningVariable != null)
                {
                    eqnVars.Add(InitialOpeningVariable);
                }
                // we ignore non-flags because an opening variable will reference an actuals variable

                eqnVars.AddRange(Precedents.Where(x => x.IsFlag));
                
                // The same list serves as both the required and the permitted variables.
                DiagramEquationConsistency d = new DiagramEquationConsistency(this, eqnVars, eqnVars, OpeningEquation);
                _variablesUsedInEquation = EquationHelper.VariablesInEquation(OpeningEquation, Group.TimeAxis);
                
                if (d.Consistent )
                {
                    
                    _inEquationButNotInPrecedents = new List<string>();
                    _inPrecedentsButNotInEquation = new List<string>();
                    return true;
                }
                else
                {
                    _inEquationButNotInPrecedents = d.InEquationButNotInPrecedents;
                    _inPrecedentsButNotInEquation = d.InPrecedentsButNotInEquation;
                    
                    return false;
                }
            }
        }

        /// <summary>
        /// Example: with opening O, period-number P and BalancesStartPeriod0 off, the result is
        /// IF(P=1,O,BEG() ) in internal format, trailing space included, which matters for
        /// HasDefaultEquation's exact comparison. With no opening the result is just BEG().
        /// </summary>
        private static string DefaultClosingFormula(IEquationNode initialOpening, string PeriodNumberName)
        {
              // no opening variable has been specified, but the equation cannot be constant because the Opening and Closing are supposed to reference each other

            if (initialOpening == null)
            {
                return "BEG()";
            }
            else
            {
                if (ModelMakerOptions.Instance.BalancesStartPeriod0)
                {
                    return "IF(" + varNameInternalFormat(PeriodNumberName) + "=0," + initialOpening.VarNameInEquationFormat + ",BEG() ) ";
                }
                 return "IF(" + varNameInternalFormat(PeriodNumberName) + "=1," + initialOpening.VarNameInEquationFormat + ",BEG() ) ";
            
            }
        }

        public bool NonStandardBalanceFormula { get { return _nonStandardBalanceFormula; } }

        /// <summary>
        /// The setter acts only when the text really changes, treating null as empty. When attached
        /// it reparses the flows and notifies Parent on success. When detached it only stores the
        /// text, and the flows are rebuilt later by the InFlows or OutFlows getters.
        /// </summary>
        public override string EquationOBXInternal
        {
            get
            {
                return base.EquationOBXInternal;
            }
            set
            {
                
                string oldValue = base.EquationOBXInternal;
                // The new text is in place before parsing so that listeners notified by Parent see
                // it.
                base.EquationOBXInternal = value;

                if (oldValue == null) { oldValue = ""; } // no harm using empty string insted of null

                if (oldValue != (value ?? ""))
                {
                    if ((this.Parent != null))
                    {
                        if (setInflowsOutflows(value))
                        {
                            if (Parent != null)
                            {
                                Parent.OnSelectedEquationFormulaUpdated();
                            }
                        }
                        else
                        {
                            // some global stock update operations will set the equation repeatedly. Don't set the non-standard flag, until they are finished
                            // because then the 'bulk' application of the flags will be very slow.
                            if (!UIGlobals.PauseUpdates)
                            {
                                _nonStandardBalanceFormula = true;
                            }
                        }
                    }
                }
            }
    
        }

        public StockNode()
        {
            // With no opening variable the default is BEG(), so the period-number name plays no
            // part here.
            this.EquationOBXInternal = DefaultClosingFormula(null, StandardNodeNames.StandardNameForNode(StandardNameEnum.PeriodNumber));
        }

        internal StockNode(string name, string periodNumberName)
            : base(name)
        {
            this.EquationOBXInternal = DefaultClosingFormula(null,periodNumberName);
        }
        /// <summary>
        /// Copies the two stored names over the base copy. The flow lists start empty and are
        /// rebuilt from the formula when first read while attached.
        /// </summary>
        public StockNode(StockNode prototype)
            : base(prototype)
        {
            this._openingOrActualsName = prototype._openingOrActualsName;
            this._flagAppliedName = prototype._flagAppliedName;
        }

        /// <summary>
        /// True is there is an Opening variable, and the formula is assigned as a constant
        /// 
        /// Always true if there is no OpeningVariable
        /// </summary>
        [JsonIgnore]
        public bool OpeningVarConstant
        {
            // True when there is no opening variable; otherwise it follows that variable's
            // IsConstant.
            get
            {
                if (InitialOpeningVariable == null)
                {
                    return true;
                }
                return InitialOpeningVariable.IsConstant;
            }
        }

        [JsonIgnore]
        public string OpeningEquation
        {
            get
            {
                return "PREVIOUSVALUE()";
            }
        }
        /// <summary>
        /// initial value of stock. If we want to put a flag here, we should just opening to the flag value and then
        /// flag the closing.
        /// </summary>
        public IEquationNode InitialOpeningVariable
        {

            get
            {
                // With no stored name, or a name that no longer resolves, a precedent chosen by
                // firstConstantPrec is returned. With a stored name but no Parent, the result is
                // null.
                if (string.IsNullOrEmpty(_openingOrActualsName))
                {
                    return firstConstantPrec(); // will be the first constant precedent, which is good if we're in the middle of loading the project (prececents have not been initialized yet).
                }
                if (Parent == null)
                {
                    return null;
                }
                IEquationNode var = Parent.FindEqnNodeByName(_openingOrActualsName);

                if (var == null)
                {
                    return firstConstantPrec();
                }
                
                return var;
            }
            // Captures the old opening, stores the new name, marks IsOpeningBalance by constancy
            // and then rewrites the closing formula. A formula matching the old default becomes
            // the new default; anything else has names substituted, or is wrapped in an IF.
            set
            {
                string oldName;
                
                IEquationNode oldNode=null;
                // While updates are paused oldNode stays null, so the default comparison below is
                // against BEG() only.
                if (UIGlobals.PauseUpdates)
                {
                    oldName= _openingOrActualsName;
                   
                }
                else
                {
                     oldNode = InitialOpeningVariable;
                     oldName = (oldNode == null ? null : oldNode.Name) ?? _openingOrActualsName;
                }

                // Null clears the name and returns without changing the formula or the old node's
                // IsOpeningBalance.
                if (value == null)
                {
                    this._openingOrActualsName = "";
                    return;
                }

                if (FormulaConstancy.TreatAsConstant(value))
                {
                    _openingOrActualsName = value.Name;

                    value.IsOpeningBalance = true;
                    
                }
                else
                {
                    // A non-constant value is treated as actuals. If ActualsFlag is set, its name
                    // becomes the applied flag directly, with no formula rewrite or change event.
                    value.IsOpeningBalance = false;

                    _openingOrActualsName = value.Name;
                    if (ActualsFlag != null)
                    {
                        _flagAppliedName = ActualsFlag.Name;
                    }
                }

                // When detached, only the name and IsOpeningBalance change.
                if (Parent == null)
                {
                    return;
                }
                
                IEquationNode periodNumberNode = Parent.FindStandardNode(StandardNameEnum.PeriodNumber, true);
                // Falls back to the standard period-number name when no such node exists.
                string periodNumberName = periodNumberNode==null ? StandardNodeNames.StandardNameForNode(StandardNameEnum.PeriodNumber) : periodNumberNode.Name;
               
                // this is not the default closing formula, but the default closing fomulla with a different constant subsituted in.
                if ((EquationOBXInternal ?? "") == (DefaultClosingFormula(oldNode,periodNumberName) ?? ""))
                {
                    EquationOBXInternal = DefaultClosingFormula(value,periodNumberName);
                }
                else
                {
                    EquationOBXInternal = createClosingFormulaAfterOpeningValueChanged(periodNumberName, oldName, value.Name, this.EquationOBXInternal);
                }

            }
        }

        /// <summary>
        /// Equal names return the formula as it is. Otherwise, occurrences of the old name are
        /// replaced, or the formula is wrapped so period 1 uses the new opening. Example: BEG()
        /// with new opening O gives IF(P= 1,O,BEG()) in internal format. Its spacing differs from
        /// DefaultClosingFormula, and it always tests 1 whatever BalancesStartPeriod0 says.
        /// </summary>
        static string createClosingFormulaAfterOpeningValueChanged(string periodNumberName, string oldOpeningName, string newOpeningName, string existingFormula)
        {
            if (oldOpeningName == newOpeningName) { return existingFormula; }

            // not necessarily the most robust test
            // for example, this won't work if Opening 2004> is being replaced by Opening 2005> 
            // the replace function will replace the first but not the second, because I think it thinks they are essentially the same string
            if (existingFormula.Contains(varNameInternalFormat(oldOpeningName)))
            {
                return existingFormula.Replace(varNameInternalFormat(oldOpeningName), varNameInternalFormat(newOpeningName));
            }
            else
            {
                return "IF(" + varNameInternalFormat(periodNumberName) + "= 1," + varNameInternalFormat(newOpeningName) + "," + existingFormula + ")";

            }
        }

        /// <summary>
        /// Empty when detached or when no period-number node exists yet.
        /// </summary>
        internal string periodNumberName
        {
            get
            {
                if (Parent == null)
                {
                    return "";
                }
                IEquationNode periodNumberNode = Parent.FindStandardNode(StandardNameEnum.PeriodNumber, true);
                if (periodNumberNode == null) { return ""; } // can happen during load
                return periodNumberNode.Name;
            }
           
        }

        /// <summary>
        /// Excludes flows, flags, the period-number node and the stock itself, then returns the
        /// first constant precedent, else the first non-constant one, else null, following
        /// Precedents' order.
        /// </summary>
        private IEquationNode firstConstantPrec()
        {
            List<IEquationNode> precs = Precedents;
            List<IEquationNode> nonConstantPrecs = new List<IEquationNode>();
            List<IEquationNode> constantPrecs = new List<IEquationNode>();
            if (precs == null || !precs.Any()) { return null; }
            foreach (IEquationNode prec in precs)
            {
                // Reading InFlows and OutFlows here can trigger a reparse of the formula.
                if (!InFlows.Contains(prec) &&
                !OutFlows.Contains(prec) &&
                !prec.IsFlag &&
                prec.StandardName != StandardNameEnum.PeriodNumber &&
                prec != this)
                {
                    if (FormulaConstancy.TreatAsConstant(prec))
                    {
                        constantPrecs.Add(prec);
                    }
                    else
                    {
                        nonConstantPrecs.Add(prec);
                    }
                }
            }
            if (constantPrecs.Any()) { return constantPrecs.First(); }
            if (nonConstantPrecs.Any()) { return nonConstantPrecs.First(); }
            return null;
        }

        /// <summary>
        /// Passes units on to the opening variable. It sets them when the opening has none and the
        /// value is non-null, clears them when the value is null, and replaces them when the
        /// external representations differ, with null treated as empty.
        /// </summary>
        public override IUnit Units
        {
            get
            {
                return base.Units;
            }
            set
            {
                base.Units = value;
                if (InitialOpeningVariable != null)
                {
                    if (InitialOpeningVariable.Units == null)
                    {
                        if (value != null)
                        {
                            InitialOpeningVariable.Units = value;
                        }
                    }
                    else
                    {
                        if (value == null)
                        {
                            InitialOpeningVariable.Units = null;
                        }
                        else if ((InitialOpeningVariable.Units.ExternalRepresentation ?? "") != (value.ExternalRepresentation ?? ""))
                        {
                            InitialOpeningVariable.Units = value;
                        }
                    }
                }
            }
        }
        public override bool Visible
        {
            get
            {
                return base.Visible;
            }
            set
            {
                base.Visible = value;
                // Passed on only when attached and only when the opening's visibility actually
                // differs.
                if (Parent != null && InitialOpeningVariable != null && InitialOpeningVariable.Visible != value)
                {
                    InitialOpeningVariable.Visible = value;
                }
            }
        }

        /// <summary>
        /// Throws when the stock has no Group, and does nothing when there is no opening variable.
        /// </summary>
        public void MoveOpeningAbove()
        {
            if (Group == null)
            {
                throw new InvalidOperationException("Tried to MoveOpeningAbove(), but StockNode.Group is null.");
            }

            if (InitialOpeningVariable == null) { return; }
            // Inserting at the balance's own index puts the opening directly above it. The opening
            // is removed from any earlier position first, so it is listed once.
            Group.Children.Remove(InitialOpeningVariable);
            // The index is taken after the removal. Example: opening at 2 and stock at 5; after
            // removal the stock sits at 4, so inserting at 4 leaves the opening at 4 and the stock
            // at 5.
            int closingIndex = Group.Children.IndexOf(this);
            Group.Children.Insert(closingIndex, InitialOpeningVariable);
        }

        public override string ToString()
        {


            return "StockNode '" + Name + "'";
        }

        /// <summary>
        /// After the base restore, a stored opening name that equals some variable's unique ID text
        /// is replaced by that variable's name. This needs Parent to be set.
        /// </summary>
        public override void RestoreLinks()
        {
            base.RestoreLinks();
            foreach (VariableNode node in Parent.Nodes.OfType<VariableNode>())
            {

                if ((node.UniqueID.ToString() ?? "") == (_openingOrActualsName ?? ""))
                {
                    _openingOrActualsName = node.Name;
                }
            }
        }
        [JsonIgnore]
        public override bool IsInput
        {
            // A stock is never an input, whatever the base reports.
            get
            {
                return false;
            }
        }
    }


}

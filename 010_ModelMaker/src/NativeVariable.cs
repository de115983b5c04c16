using FenbeRo;
using Parser;
using SpreadsheetGear;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ModelMaker
{
    /// <summary>
    /// Represents a variable where we completely control how its value is calculated and displayed
    /// </summary>
    internal class NativeVariable : SourceModelVariable
    {
        private string _sourceFormula;
        private object _terminalValue;
        private bool _isConstantInput = false;
        private OpeningBalanceNative _openingVar = null;
        private string _periodNumberName;
        private readonly string insertNamedRange;
        private bool inConstantLoop;

        #region ===================================================PROPERTIES==================================================

        /// <summary>
        /// Where balance variables inherit dimensions from their children
        /// the balance variable must have some reference to these dimensions.
        /// </summary>
        protected MMDimensions _projectDimensions;

        /// <summary>
        /// Returns the dimensions from the translator - used for input variables
        /// where the dimensions have to be created by parsing the formula.
        /// </summary>
        public override MMDimensions ProjectDimensions
        {
            get
            {
                return _projectDimensions;
            }
        }

        /// <summary>
        /// Returns true if this variable has the tag associated with rowTotals
        /// </summary>
        public override bool HasRowTotalDependent
        {
            get
            {
                // Null and "" both mean there is no row-total dependent.
                return ((RowTotalDependentName != null) && (RowTotalDependentName != ""));
            }
        }

        /// <summary>
        /// Returns true if this variable has the tag associated with rowTotals
        /// </summary>
        public override bool HasScenarioSelectorDependent
        {
            get
            {
                return ((ScenarioSelectorDependentName != null) && (ScenarioSelectorDependentName != ""));
            }
        }

        /// <summary>
        /// If this variable is dependent on another variable (eg. a rowTotal)
        /// this is its name
        /// </summary>
        public override string RowTotalDependentName
        {
            get;
        }

        /// <summary>
        /// If this variable is dependent on another variable (eg. a scenario)
        /// this is its name
        /// </summary>
        public override string ScenarioSelectorDependentName
        {
            get;
        }

        /// <summary>
        /// Create a copy, with identical calcs , dependent fields, standard names etc , but with
        /// a new formula
        /// </summary>
        /// <param name="newFormula">the source formula expressed in terms of Variable Names</param>
        /// <returns>the copy</returns>
        public override ISourceModelVariable Copy(string newFormula)
        {
            // A null or empty newFormula keeps the current formula, so Copy(null) gives a copy
            // with the same formula.
            if (string.IsNullOrEmpty(newFormula))
            {
                newFormula = SourceFormula;
            }
            // The copy passes a null initial value formula, false for the sign switch and "" for
            // insertNamedRange. Those settings are not carried over from this variable.
            return new NativeVariable(Name, Units, newFormula, ParserCached.ParserTreeFor(newFormula), Group, null, false, IsSumOfAbove, SubTotalNotSumOfAbove, HasDependents,
                                                                                     IsBalance, RowTotalDependentName, ScenarioSelectorDependentName, IsRowTotal, StandardName, PeriodNumberName, _projectDimensions, "", ValidValues);
        }

        /// <summary>
        /// Informative
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            return base.ToString() + ":" + _name;
        }


        /// <summary>
        /// gets or sets the 'primary' equivalent of this variable.
        /// Here we store the primary as the timeAxis, if assigned,
        /// and the secondary as the BS-CF axis, if assigned.
        /// we use these for copying between years and months.
        /// </summary>
        public override ISourceModelVariable PrimaryEquivalent
        {
            get
            {
                if (OnPrimaryTimeAxis)
                {
                    return this;
                }
                else
                {
                    // Off the primary axis, the primary is whatever was linked in
                    // _varsOnDifferentAxes, or null when nothing is linked.
                    if (_varsOnDifferentAxes.ContainsKey(TimeAxis.Primary))
                    {
                        return _varsOnDifferentAxes[TimeAxis.Primary];
                    }
                    else
                    {
                        return null;
                    }
                }

            }
            set
            {
                // Null removes the link and a non-null value adds or replaces it. The map
                // therefore never holds a null entry for the primary axis.
                if (_varsOnDifferentAxes.ContainsKey(TimeAxis.Primary))
                {
                    if (value == null)
                    {
                        _varsOnDifferentAxes.Remove(TimeAxis.Primary);
                    }
                    else
                    {
                        _varsOnDifferentAxes[TimeAxis.Primary] = value;
                    }
                }
                else if (value != null)
                {
                    _varsOnDifferentAxes.Add(TimeAxis.Primary, value);
                }
                if (value != null)
                {
                    // Linking is two-way: the primary's SecondaryEquivalent is pointed back at
                    // this variable. Setting null removes only this side of the link.
                    value.SecondaryEquivalent = this;
                }
            }
        }

        /// <summary>
        /// see PrimaryEquivalent comment..
        /// </summary>
        public override ISourceModelVariable SecondaryEquivalent
        {
            get
            {
                if (OnPrimaryTimeAxis)
                {
                    if (_varsOnDifferentAxes.ContainsKey(TimeAxis.Secondary))
                    {
                        return _varsOnDifferentAxes[TimeAxis.Secondary];
                    }
                    else
                    {
                        return null;
                    }
                }
                else
                {
                    return this;
                }
            }
            set
            {
                if (_varsOnDifferentAxes.ContainsKey(TimeAxis.Secondary))
                {
                    if (value == null)
                    {
                        _varsOnDifferentAxes.Remove(TimeAxis.Secondary);
                    }
                    else
                    {
                        _varsOnDifferentAxes[TimeAxis.Secondary] = value;
                    }
                }
                else if (value != null)
                {
                    // This setter sets no back-link. The pair becomes two-way only when the other
                    // variable's PrimaryEquivalent is set.
                    _varsOnDifferentAxes.Add(TimeAxis.Secondary, value);
                }
            }
        }

        /// <summary>
        /// Returns false
        /// </summary>
        public override bool IsOpeningBalancePointer
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// returns a variable with a special getter that gets the final period value of the balance
        /// </summary>
        public override FenbeRo.ISourceModelVariable OpeningBalancePointer
        {
            get
            {
                if (IsBalance == false)
                {
                    return null;
                }
                // The opening balance pointer is created lazily and then reused. While
                // OpeningBalanceNeeded returns false it stays null, and the check is repeated on
                // later reads until one is made.
                if (_openingVar == null && OpeningBalanceNative.OpeningBalanceNeeded(this))
                {
                    _openingVar = new OpeningBalanceNative(this, _group);
                }
                return _openingVar;
            }
        }

        /// <summary>
        /// A variable based on a percentage unit.
        /// </summary>
        public override bool IsPercent
        {
            // UnitsSource must not be null. Any unit text that begins with "%" counts as a
            // percentage.
            get { return UnitsSource.StartsWith("%"); }
        }

        /// <summary>
        /// The value at the end of the run - usefull for performance management stuff
        /// </summary>
        public override object ValueFinalPeriod
        {
            get
            {
                return _terminalValue;
            }
            set
            {
                _terminalValue = value;
            }
        }

        /// <summary>
        /// Holds the source for this variable in the book - after substitutions etc
        /// </summary>
        public override string SourceFormula
        {
            get
            {
                return _sourceFormula;
            }
            set
            {
                // Null and "" are treated as the same formula, so switching between them neither
                // reparses nor replaces the translator.
                if ((_sourceFormula ?? "") != (value ?? ""))
                {
                    _sourceFormula = value;
                    // Any changed formula builds a new translator. IsInputExpression,
                    // ParsedSource, ParsedSourceInitialValueFormula and the other values read
                    // through _sourceFunctionTranslator reflect the new formula only after this
                    // line. The initial value formula is read from the old translator before it is
                    // replaced, so it carries over.
                    _sourceFunctionTranslator = new NativeTranslator(_name, value, ParserCached.ParserTreeFor(value), this.IsData,
                                                                      ParsedSourceInitialValueFormula, _periodNumberName, ProjectDimensions);
                }
            }
        }

        /// <summary>
        /// returns true if this variable is an input expression - an input into a variable (other than a terminal variable) - not an assumption
        /// </summary>
        public override bool IsInputExpression
        {
            get
            {
                return _sourceFunctionTranslator.IsInputExpression;
            }
        }

        /// <summary>
        /// The source formula as parsed
        /// </summary>
        public Parser.ParseTree ParsedSource
        {
            get
            {
                return (_sourceFunctionTranslator as NativeTranslator).ParsedSource;
            }
        }

        /// <summary>
        /// Only applies to data sources - this is the secondary value for the source - like 'no data found'
        /// </summary>
        public Parser.ParseTree ParsedSourceInitialValueFormula
        {
            get
            {
                return (_sourceFunctionTranslator as NativeTranslator).ParsedInitialValue;
            }
        }

        #endregion


        #region =================================================CONSTRUCTION===================================================

        /// <summary>
        /// Constructor - used typically to create calcualted variables or correct certain situations where variables are calced.
        /// </summary>
        /// <param name="name">The Variable Name</param>
        /// <param name="units">Units Object (from which can get gui units and calc units</param>
        /// <param name="precedents">all variables that are in this variables formula.</param>
        /// <param name="group">The group it belongs to</param>
        /// <param name="isResult">True if it is a result</param>
        /// <param name="IsConstant">Avoids recalc</param>
        /// <param name="isSumOfAbove">True if it the sum of the balance above</param>
        /// <param name="subTotalNotSumOfAbove">True if it is a subtotal row, not the sum of the balance above</param>
        /// <param name="isBalance">Is the variable a balance variable - where representation in the model is dicated by 
        /// whether bslines sign is switched or not</param>
        /// <param name="rowTotalDependentName">Is the variable a pointer to another variable the row is a total about</param>
        /// <param name="dimensions">The dimensions for this variable</param>
        /// <param name="FunctionTranslator">The translator for the MMFunctions</param>
        /// <param name="localClone">This is a clone for use in a local context eg if column totals are on could be MktSize for 2017, 2017 Change, 2018, 2018 change...each individual value (apart from the first) is displayed as the change from the previous year</param>
        /// <param name="switchSignForReport">This says whether the sign should be switched for the P+L</param>
        /// <param name="hasDependents">True if other variables depend on this</param>
        /// <param name="periodNumberName">The symbol for the peiod number</param>
        /// <param name="insertNamedRange">The named range for the range where empty source cells will be deleted and the remaining moved into, or nothing</param>
        public NativeVariable(string name,
                             IUnit units,
                             SourceModelVariables precedents,
                             MMGroup group,
                             bool isResult,
                             bool IsConstant,
                             bool isSumOfAbove, // original ModelMaker checked for the formula "SUM(above)" or "=SUM(above)" and set this property based on it...
                             bool subTotalNotSumOfAbove, // population is a sub total that covers rows below it -  inflation is a subtotal too but sits over the top of the water annd is a sum of all that's above
                             bool isBalance,
                             string rowTotalDependentName,
                             MMDimensions dimensions,
                             SourceTranslator FunctionTranslator,
                             bool localClone,
                             bool switchSignForReport,
             bool hasDependents, string periodNumberName, string insertNamedRange)
            : base(name, units, precedents, group, isResult, IsConstant, isSumOfAbove, subTotalNotSumOfAbove, dimensions, FunctionTranslator, localClone, hasDependents)
        {
            this.SwitchSignForReport = switchSignForReport;
            _periodNumberName = periodNumberName;
            _isBalance = isBalance;
            RowTotalDependentName = rowTotalDependentName;
            // This constructor never sets a scenario selector dependent. The "" keeps
            // HasScenarioSelectorDependent false.
            ScenarioSelectorDependentName = "";
        }

        /// <summary>
        /// The symbol for the period number - ie. the source formula will reference
        /// this name where it wants the period number...
        /// </summary>
        internal string PeriodNumberName
        {
            get
            {
                return _periodNumberName;
            }
        }

        /// <summary>
        /// Constructor for IndependentVariable levelThe Variable Name
        /// </summary>
        /// <param name="value"></param>
        /// <param name="hasDependents">True where there are other variables that point to this variable</param>
        /// <param name="isBalance">True if this variable is the 'highest opening variable for the BS-FP-CF'</param>
        /// <param name="rowTotalDependent">The name of the variable that this is a row total about, or "" </param>
        /// <param name="scenarioSelectorDependentName">The variable that this scenario variable depends on</param>
        /// <param name="stdName">The standard name</param>
        /// <param name="periodNumberName">Named used for the period number variable (by default 'PeriodNoStart'</param>
        /// <param name="insertNamedRange">The named range for the range where empty source cells will be deleted and the remaining moved into, or nothing</param>
        public NativeVariable(string name,
                                double value,
                                bool hasDependents,
                                bool isBalance,
                                string rowTotalDependent,
                                string scenarioSelectorDependentName,
                                StandardNameEnum stdName,
                                string periodNumberName,
                                string insertNamedRange,
                                MMGroup inputGroup, List<string> validValues)
            : base(name, stdName)
        {
            if (string.IsNullOrEmpty(periodNumberName))
            {
                throw new ArgumentException("'periodNumberName' cannot be null or empty.", "periodNumberName");
            }
            // value.ToString() uses the current culture, so 1.5 may become "1,5". The same text is
            // used for the parse tree, the stored formula and the translator, so all three agree.
            ParseTree parser = ParserCached.ParserTreeFor(value.ToString());
            _unit = null;
            this.Group = inputGroup;
            _sourceFormula = value.ToString();
            _sourceFunctionTranslator = new NativeTranslator(name, value.ToString(), parser, false, null, periodNumberName, ProjectDimensions);
            // An input starts as both constant and a constant input. SetConstantInput(false) can
            // later mark it as varying.
            _isConstant = true; // used to be 'false' inputs constants is now used to determine 'is an assumption'
            _isConstantInput = true;
            this.HasDependents = hasDependents;
            _periodNumberName = periodNumberName;
            this.insertNamedRange = insertNamedRange;
            _isBalance = isBalance;
            RowTotalDependentName = rowTotalDependent;
            ScenarioSelectorDependentName = scenarioSelectorDependentName;
            ValidValues = validValues;
        }

        internal NativeVariable(string name,
                                IUnit units,
                                string formula,
                                ParseTree formulaParsed,
                                MMGroup group,
                                ParseTree initialValueFormula,
                                bool switchSignForReport,
                                bool isSumOfAbove,
                                bool isSubTotalNotSumOfAbove,
                                bool hasDependents,
                                bool isBalance,
                                string rowTotalDependent,
                                string scenarioSelectorDependentName,
                                bool isRowTotal,
                                StandardNameEnum stdName,
                                string periodNumberName,
                                MMDimensions projectDimensions,
                                string insertNamedRange = null,
                                List<string> validValues = null) : base(name, stdName)
        {
            if (string.IsNullOrEmpty(periodNumberName))
            {
                throw new ArgumentException("'periodNumberName' cannot be null or empty.", "periodNumberName");
            }
            _unit = units;
            Group = group;
            // Registers this variable with its group only if it is not already one of the
            // children, so the list holds no duplicates.
            if (group != null && (!group.Children.Contains(this)))
            {
                group.Children.Add(this);
            }
            _isSumOfAbove = isSumOfAbove;
            SubTotalNotSumOfAbove = isSubTotalNotSumOfAbove;

            _sourceFormula = formula;
            _projectDimensions = projectDimensions;
            this.insertNamedRange = insertNamedRange;
            _sourceFunctionTranslator = new NativeTranslator(name, formula, formulaParsed, isFormulaData(formulaParsed), initialValueFormula, periodNumberName, projectDimensions);

            SwitchSignForReport = switchSignForReport;
            _mainAxis = group != null ? group.TimeAxis : _mainAxis;
            HasDependents = hasDependents;
            _periodNumberName = periodNumberName;
            _isBalance = isBalance;
            RowTotalDependentName = rowTotalDependent;
            ScenarioSelectorDependentName = scenarioSelectorDependentName;
            IsRowTotal = isRowTotal;
            ValidValues = validValues;
        }

        /// <summary>
        /// Used to return the dimensions from the translator - used for input variables
        /// where the dimensions have to be created by parsing the formula.
        /// We need this in the .xlsx importer because some variables are marked as being entered several times...
        /// the generated variables have the extra dimension, but do not assign the translator dimensions to
        /// the variable (which we may want to fix)...
        /// </summary>
        public MMDimensions DimensionsFromTranslator
        {
            get
            {
                return (_sourceFunctionTranslator as NativeTranslator).Dimensions;
            }
        }

        #endregion

        #region ===========================================PUBLIC METHODS ..reporting==============================================

        #region ConstantValue
        /// <summary>
        /// returns true if this variable represents an input variable with no flucuation
        /// </summary>
        public override bool IsConstant
        {
            get
            {
                // Re-entrancy guard. findOutIfIAmConstant can reach this same getter again through
                // a chain of precedents that loops back to this variable. The nested call then
                // reports false instead of recursing without end, and the outer call still
                // finishes and stores its own answer.
                if (inConstantLoop)
                {
                    return false;
                }
                inConstantLoop = true;
                // _isConstant is recomputed on every read, so any value a constructor stored is
                // only a starting value. Callers always get an answer worked out from the current
                // formula and flags.
                _isConstant = findOutIfIAmConstant();
                inConstantLoop = false;
                return _isConstant;
            }
        }
        #endregion

        /// <summary>
        /// Returns true if this variable has a formula like "=PivotData(whatever)
        /// </summary>
        public override bool HasPivotDataFunction
        {
            get
            {
                return _sourceFunctionTranslator.HasPivotDataFunction;
            }
        }

        /// <summary>
        /// The order of these checks matters. Opening pointers, balances, sums of above and delay
        /// functions are never constant, and a terminal value always is. Pivot-data variables,
        /// inputs and placeholders return _isConstantInput before any precedent is looked at.
        /// Moving the IsInput test above IsBalance, for example, would let a balance that is also
        /// an input report constant.
        /// </summary>
        private bool findOutIfIAmConstant()
        {
            if (IsOpeningBalancePointer)
            {
                return false;
            }
            if (IsTerminalValue)
            {
                return true;
            }
            if (IsBalance)
            {
                return false; // balance sheet is covered by looking at summary of above..
            }
            if (IsSumOfAbove)
            {
                return false;
            }
            if (HasPivotDataFunction)
            {
                return _isConstantInput;
            }
            if (IsLocalClone)
            {
                // A local clone has this variable's original as its single precedent, so it takes
                // the original's answer. With no precedents at all it counts as constant.
                return UsedFunctions == null || UsedFunctions.Values == null || !UsedFunctions.Values.Any() || UsedFunctions.Values.First().IsConstant;
            }
            if (IsDelayFunction)
            {
                return false; // more than one year...
            }
            if (IsInput || IsPlaceholder)
            {
                return _isConstantInput;
            }
            if (UsedFunctions != null)
            {
                foreach (SourceModelVariable variable in UsedFunctions.Values)
                {
                    // A formula that names its own variable is skipped, so the answer does not
                    // depend on itself.
                    if ((variable.Name ?? "") == (Name ?? ""))
                    {
                        continue;
                    }
                    // Only precedents listed in _nonConstantTerminalChildren can make this
                    // variable non-constant. Any other precedent is ignored by this loop.
                    if (ContainsCaseInsens(_nonConstantTerminalChildren, variable.Name))
                    {
                        if (variable.IsBalance)
                        {
                            return false;
                        }
                        if (!variable.IsConstant)
                        {
                            return false;
                        }
                    }
                }
            }
            // Reaching here means no precedent decided otherwise, which includes a null
            // UsedFunctions, so the variable counts as constant.
            return true;
        }

        private bool ContainsCaseInsens(List<string> nonConstantTerminalChildren, string name)
        {
            if (nonConstantTerminalChildren == null)
            {
                return false;
            }
            // An exact match is tried first. The loop below then compares upper-invariant forms,
            // so "Sales" matches "SALES".
            if (nonConstantTerminalChildren.Contains(name))
            {
                return true;
            }
            // name must not be null once the list is non-null and has no exact match, because
            // ToUpperInvariant is called on it.
            string searchFor = name.ToUpperInvariant();
            foreach (string item in nonConstantTerminalChildren)
            {
                if (item.ToUpperInvariant() == searchFor)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Used to differentiate between fixed values and values that are in mm march 2023 PeriodNoStart
        /// background (ie non constant)
        /// and calculations - when a variable is an input it is defined as constant
        /// use this to undo that...
        /// </summary>
        /// <param name="constValue"></param>
        public override void SetConstantInput(bool constValue)
        {
            // This flag affects IsConstant only for inputs, placeholders and pivot-data variables,
            // since only those branches return it.
            _isConstantInput = constValue;
        }

        /// <summary>
        /// Returns true for a delay function - if we are paticular about translating diffferent axes this is important.
        /// </summary>
        public override bool IsDelayFunction
        {
            get
            {
                return _sourceFunctionTranslator.IsDelayFunction;
            }
        }

        private bool isFormulaData(ParseTree formulaElements)
        {
            //for the moment assume that if a function name is used to return data and is on the right of an | that is data..
            // relax this as you see it - we're only highlighting some variables with a symbol in the gui.
            return false;
        }

        /// <summary>
        /// returns the constant value for this variable (if it is constant) or null
        /// overriden to enable returning the value on the bucket axis (bug 1309)
        /// </summary>
        /// <param name="ElementList">The element list at which the constant is required
        /// (of which I use MainAxisElement)..</param>
        /// <returns>the constaant expressed as a string - or - if not constant</returns>
        public override string ConstantValue(MMElements elementList)
        {
            return ConstantValue(this.MainAxis, elementList);
        }

        /// <summary>
        /// returns the constant value for this variable (if it is constant) or null
        /// overriden to enable returning the value on the bucket axis (bug 1309)
        /// </summary>
        /// <param name="Axis">The axis to return the value on</param>
        /// <param name="ElementList">The element list at which the constant is required
        /// (of which I use MainAxisElement)..</param>
        /// <returns>the constaant expressed as a string - or - if not constant</returns>
        public override string ConstantValue(TimeAxis Axis, MMElements ElementList)
        {
            // Only input variables have a constant value. Calling this on any other variable
            // throws.
            if (_sourceFunctionTranslator.IsInput == false)
            {
                throw new InvalidOperationException();
            }
            else if ((Axis == TimeAxis.Main) || (Axis == _mainAxis) || isInputConstantThatDoesNotVaryByAxis())
            {
                return (_sourceFunctionTranslator as NativeTranslator).ConstantValue();
            }
            else
            {
                return _varsOnDifferentAxes[Axis].ConstantValue(ElementList);
            }
        }

        /// <summary>
        /// returns true if this variable represents a Sum of the above..
        /// </summary>
        public override bool HasPivotTableLink => !string.IsNullOrEmpty(PivotTableLink);

        public override bool IsLocalCloneOfSumAbove
        {
            get
            {
                // True only when this is a local clone and the original was flagged as a sum of
                // the rows above.
                return (IsLocalClone && _isSumOfAbove);
            }
        }
        #endregion

        #region ------------------------------PUBLIC METHODS TO COPY AND REFERENCE A ROW OR COLUMN OF VALUES ------------------------
        /// <summary>
        /// Creates a new source model variable, which has the same formula as this
        /// one, but in a difference context of other variables (in the precedents
        /// collection) which points to the period 'N' of this
        /// variable..
        /// </summary>
        /// <param name="PointToClosingBalance"></param>
        /// <returns></returns>
        public override ISourceModelVariable LocalClone(bool PointToClosingBalance)
        {
            SourceModelVariables localPrecedents = new SourceModelVariables();
            SourceTranslator localTranslator;
            ParseTree localParser;
            // The clone's formula is only a bracketed reference to this variable by name, for
            // example "[Sales]". Its single precedent is this variable, so the clone reads the
            // original's values.
            string sForm = "[" + Name + "]";
            localParser = ParserCached.ParserTreeFor(sForm);
            localTranslator = new NativeTranslator(Name, sForm, localParser, false, null, PeriodNumberName, Dimensions);
            localPrecedents.Add(new VariableNameAndType(_name, false, _mainAxis), this);
            // The clone is not a result, not a subtotal and has no row-total dependent. It is
            // flagged as a local clone, with no sign switch, no dependents and an empty
            // insertNamedRange. IsConstant is evaluated now, so the clone holds a snapshot of that
            // answer.
            NativeVariable result = new NativeVariable(Name, Units, localPrecedents, Group, false, IsConstant, IsSumOfAbove, false, IsBalance, null, Dimensions, localTranslator, true, false, false, _periodNumberName, "");
            result.MainAxis = _mainAxis;
            // Translation runs only after the clone owns the translator and its single precedent
            // is registered.
            localTranslator.Translate(PointToClosingBalance, ""); // added on 12 jun 2013 to make column sum total row work...
            return result;
        }

        /// <summary>
        /// Gets a local clone of the variable withe the new dimensions supplied.
        /// Note that the original dimensions may not work in the new translation
        /// as the summary translator does bizare stuff at times.. especially if the element has 
        /// no summaies the generated variable has no dims set.
        /// </summary>
        /// <param name="PointToClosingBalance"></param>
        /// <param name="Dimensions"></param>
        /// <returns></returns>
        public override ISourceModelVariable LocalClone(bool PointToClosingBalance, MMDimensions Dimensions)
        {
            ISourceModelVariable result = LocalClone(PointToClosingBalance);
            // Dimensions are replaced after translation, so the translator keeps the dimensions it
            // was built with.
            result.Dimensions = Dimensions;
            return result;
        }

        /// <summary>
        /// Make a local translator for use in the report display.
        /// the sort of variable used when standalone calcs are displayed on the screen.
        /// </summary>
        /// <param name="report">the report being made</param>
        /// <returns>a local universally precise variable that is copied from this</returns>
        public override ISourceModelVariable MakeReportVariableFromMe(IReport report)
        {
            // The report variable is a plain local clone that is not pointing at the closing
            // balance. It is positioned below for each place this variable appears in the report.
            ISourceModelVariable r = LocalClone(false);
            if (HasDimensions)
            {
                // Each combination of dimension elements gets its own position. Combinations that
                // GetWhereInExcel cannot place return null and are skipped, so the clone may be
                // positioned in only some of them.
                foreach (MMElements elements in Dimensions.AllCombinations())
                {
                    IRange where = GetWhereInExcel(report, elements, true);
                    if (where != null)
                    {
                        r.InitialisePositionInExcel(where, report, elements, true);
                    }
                }
            }
            else
            {
                // Without dimensions there is a single position, looked up with a null element
                // list.
                IRange where = GetWhereInExcel(report, null, true);
                if (where != null)
                {
                    r.InitialisePositionInExcel(where, report, null, true);
                }
            }
            return r;
        }
        #endregion

    }
}

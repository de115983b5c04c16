/*
 * Translates the non-report formulas of a model in dependency order, then settles each formula's
 * dimensions. Inputs, placeholders and sums-of-above count as done at the start. Each later pass
 * translates the formulas whose precedents are done, with a special case for corkscrew and delay
 * precedents that uses a recursive, cached dependency search. A pass that translates nothing is
 * taken as circularity: the user is warned and, on Ok, one forced pass translates everything left.
 * Problems collect in a shared list, and RemoveUnneededPrimary later redirects references away
 * from primary variables removed during translation.
 */
using Microsoft.VisualBasic;
using FenbeRo;
using Parser;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace ModelMaker
{
    // disctinctly not a get all valid formulas
    class FormulaCreator
    {
        /// <summary>
        /// Accumulates warnings and critical errors across passes. CreateFormulasAllNonInputs
        /// returns false whenever this list holds anything at the end, warnings included.
        /// </summary>
        List<IProblem> _errorsInParsing = new List<IProblem>();
        SourceModelVariables _functions;
        /// <summary>
        /// Recreated at the start of each CreateFormulasAllNonInputs call, so dependency answers
        /// are reused only within one run.
        /// </summary>
        DependencyCache dependencyCache;
        /// <summary>
        /// Primary-axis keys removed from the function tree during translation, kept so
        /// RemoveUnneededPrimary can redirect references to them afterwards.
        /// </summary>
        private List<VariableNameAndType> _itemsForDeletion = new List<VariableNameAndType>();
        public FormulaCreator(SourceModelVariables FunctionTree)
        {
            _functions = FunctionTree;
        }

        public List<IProblem> ParseErrorsFound
        {
            get { return _errorsInParsing; }
        }

        /// <summary>
        /// Set when a pass makes no progress, even if the user then chooses to continue.
        /// </summary>
        public bool ModelAppearsToHaveCircularity { get; private set; }

        /// <summary>
        /// Built fresh on each call, so the count checked by the pass loop shrinks when a pass
        /// removes primary entries from the tree. The cast assumes every non-report entry is a
        /// NativeVariable.
        /// </summary>
        Dictionary<VariableNameAndType, NativeVariable> formulasOnly()
        {
            Dictionary<VariableNameAndType, NativeVariable> list = new Dictionary<VariableNameAndType, NativeVariable>();
            foreach (KeyValuePair<VariableNameAndType, ISourceModelVariable> formula in _functions)
                if (!(formula.Key.IsReportLine))
                    list.Add(formula.Key, (NativeVariable)formula.Value);
            return list;
        }

        /// <summary>
        /// Returns false as soon as a pass records any problem, or when the user declines to
        /// continue past apparent circularity. Otherwise it returns true only if no problem of any
        /// severity was recorded.
        /// </summary>
        internal bool CreateFormulasAllNonInputs(Dictionary<NativeVariable, MMDimensions> unionOfInputDimensions, IProject project)
        {
            // One entry per non-report key; true means translated or needing no translation.
            Dictionary<VariableNameAndType, bool> createdFormula = new Dictionary<VariableNameAndType, bool>();
            int countCreatedFormulas = 0;
            dependencyCache = new DependencyCache();

            bool createNow;
            foreach (KeyValuePair<VariableNameAndType, ISourceModelVariable> formula in _functions)
            {
                if (!(formula.Key.IsReportLine))
                {
                    NativeVariable prec = (NativeVariable)formula.Value;
                    // For example, with 10 non-report formulas of which 4 are inputs, the loop
                    // below runs until the other 6 are counted.
                    createNow = ((prec.IsInput) || (prec.IsPlaceholder) || (prec.IsSumOfAbove));
                    createdFormula.Add(formula.Key, createNow);
                    if (createNow) countCreatedFormulas++;
                }
            }

            if (countCreatedFormulas < formulasOnly().Count)
            {
                do
                {
                    int formulasCreatedThisPass = formulasTranslatedThisPass(createdFormula, false);
                    if (_errorsInParsing.Any())
                        return false;

                    countCreatedFormulas += formulasCreatedThisPass;
                    // A pass with no progress means every remaining formula still waits on some
                    // untranslated precedent.
                    if (formulasCreatedThisPass == 0)
                    {
                        ModelAppearsToHaveCircularity = true;
                        // On Ok, one forced pass translates every formula still pending, whatever
                        // the state of its precedents.
                        if (warnModelAppearsToBeCircular(createdFormula, project) == MsgBoxResult.Ok)
                            countCreatedFormulas += formulasTranslatedThisPass(createdFormula, true);
                        else
                        {
                            _errorsInParsing.Add(new Problem(Severity.CriticalError, "General", "The model appears to have a circularity. Run validation to identify and remove this.", null));
                            return false;
                        }
                    }
                }
                while (countCreatedFormulas < formulasOnly().Count);
            }

            // Report lines are checked here too. These findings are only warnings, yet they still
            // make the method return false.
            foreach (var item in _functions)
            {
                if ((!item.Value.IsBalance) && (!item.Value.IsPlaceholder))
                {
                    if (containsOpeningValueFunction(item.Value))
                    {
                        _errorsInParsing.Add(new Problem(Severity.Warning, item.Key.VariableName, "You cannot have a BEG function with no parameters except in a balance", "syntax"));
                    }
                }
            }

            var collapsedVariables = new List<ISourceModelVariable>();
            foreach (KeyValuePair<VariableNameAndType, ISourceModelVariable> formula in _functions)
            {
                // Report lines are skipped unless they are sums-of-above.
                if ((!(formula.Key.IsReportLine) || formula.Value.IsSumOfAbove) )
                {
                    NativeVariable prec = (NativeVariable)formula.Value;

                    // The map must hold an entry for every variable visited here, since the
                    // dictionary indexer throws on a missing key. A null entry is treated as empty
                    // dimensions.
                    MMDimensions inheritedDimensions = unionOfInputDimensions[prec] ?? new MMDimensions();

                    // A variable counts as collapsed when it has fewer dimensions than it
                    // inherits, or none of its own; for example, 1 own dimension against 2
                    // inherited qualifies.
                    if (prec.Dimensions == null)
                    {
                        if (inheritedDimensions != null)
                            collapsedVariables.Add((ISourceModelVariable)prec);
                    }
                    else if (prec.Dimensions.Count < inheritedDimensions.Count)
                    {
                        collapsedVariables.Add((ISourceModelVariable)prec);
                    }
                }
            }

            removeUnnecessaryDimensions(collapsedVariables);

            return !_errorsInParsing.Any();
        }

        /// <summary>
        /// Lists every non-report formula still untranslated, one name per CRLF-terminated line, in
        /// an alert the user can suppress. The caller treats only Ok as permission to continue.
        /// </summary>
        private static MsgBoxResult warnModelAppearsToBeCircular(Dictionary<VariableNameAndType, bool> createdFormula, IProject diag)
        {
            StringBuilder message = new StringBuilder();
            foreach (KeyValuePair<VariableNameAndType, bool> entry in createdFormula)
            {
                if ((!entry.Value) && !entry.Key.IsReportLine)
                {
                    message.Append(entry.Key.VariableName + "\r\n");
                }
            }
            return Messaging.ShowAlertAllowHideAlways(UserMessageType.ApparentCircularity, message.ToString(), diag);
        }

        /// <summary>
        /// Matches on a substring of the formula's spreadsheet function text; missing text counts
        /// as no match.
        /// </summary>
        private static bool containsOpeningValueFunction(ISourceModelVariable value)
        {
            if (value.XLFunction == null) return false;
            return value.XLFunction.Contains("ME OPENING");
        }

        /// <summary>
        /// Runs at most ten passes and stops early once a pass changes nothing. Returns true if the
        /// dimensions settled, false if the tenth pass still changed something.
        /// </summary>
        private bool removeUnnecessaryDimensions(List<ISourceModelVariable> collapsedVariables)
        {
            for (int i = 0; i < 10; i++)
            {
                if (!removeUnnecessaryDimensionsOnePass(collapsedVariables))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// An InheritanceApplier that knows the collapsed variables recomputes each formula's
        /// dimensions, and any expanded dimensions not already present are appended. A formula is
        /// updated, and the pass marked as changed, only when the result differs from its current
        /// dimensions.
        /// </summary>
        private bool removeUnnecessaryDimensionsOnePass(List<ISourceModelVariable> collapsedVariables)
        {
            bool changedSomething = false;
            var myId = new InheritanceApplier();
            myId.CollapsedVariables = collapsedVariables;
            foreach (NativeVariable variable in formulasOnly().Values)
            {
                MMDimensions newDims = myId.InheritedDimensions(variable);

                if (variable.ExpandedDimensions != null)
                    if (variable.ExpandedDimensions.Any())
                        foreach (MMDimension dim in variable.ExpandedDimensions)
                            if (!newDims.Contains(dim))
                                newDims.Add(dim);

                if (!dimensionsAreEqual(variable.Dimensions, newDims))
                {
                    variable.Dimensions = newDims;
                    changedSomething = true;
                }
            }
            return changedSomething;
        }

        /// <summary>
        /// A null current value matches null or empty new dimensions, but a null new value never
        /// matches a non-null current one.
        /// </summary>
        private static bool dimensionsAreEqual(MMDimensions dimensions, MMDimensions newDims)
        {
            if (dimensions == null)
            {
                if ((newDims == null) || (!newDims.Any()))
                    return true;
                return false;
            }
            if (newDims == null) return false;
            return dimensions.Equals(newDims);
        }

        /// <summary>
        /// Depth-first search through UsedFunctions from mainVar. It returns true when a chain
        /// reaches a variable named originalVarName, and possiblePrec serves as the second half of
        /// the cache key. A positive result is cached for each node on the successful chain as the
        /// recursion unwinds. A negative result is cached for mainVar when no branch succeeds.
        /// </summary>
        private bool oneDependsOnOther(string originalVarName, ISourceModelVariable mainVar, ISourceModelVariable possiblePrec, List<ISourceModelVariable> stepsExplored)
        {
            // A cached answer for the pair ends the search at once.
            bool? xDependsOnY = dependencyCache.DependsOn(mainVar, possiblePrec);
            if (xDependsOnY.HasValue)
            {
                if (xDependsOnY.Value == true) return true;
                return false;
            }
            //mainVar is the formula we're interested in it. Do we depend on possiblePrec?
            if (mainVar.UsedFunctions != null)
            {
                foreach (ISourceModelVariable useFunc in mainVar.UsedFunctions.Values)
                {
                    // Null names compare as empty strings, so two unnamed variables match.
                    if ((useFunc.Name ?? "") == (originalVarName ?? ""))
                    {
                        //Circular. We just need to eliminate it from somewhere party. 
                        return true;
                    }
                    // stepsExplored holds the current path, which stops a cycle from recursing
                    // forever. A node is removed again when its branch fails, so another branch
                    // may still visit it.
                    if (!stepsExplored.Contains(useFunc))
                    {
                        stepsExplored.Add(useFunc);
                        if (oneDependsOnOther(originalVarName, useFunc, possiblePrec, stepsExplored))
                        {
                            dependencyCache.FlagAsDependsOn(useFunc, possiblePrec);
                            return true;
                        }
                        else
                            stepsExplored.Remove(useFunc);

                    }
                }
            }
            dependencyCache.FlasAsDoesntDependOn(mainVar, possiblePrec);
            return false;
        }

        /// <summary>
        /// Unions the dimensions of every direct precedent, each cast to NativeVariable, skipping a
        /// dimension whose name is already present. For example, precedents with {Region} and
        /// {Region, Product} give {Region, Product}, with Region taken from the first.
        /// </summary>
        private MMDimensions myInheritedDimensions(NativeVariable baseVar)
        {
            // I get the dimensions of the source and give them to everything without any dimensions.

            MMDimensions newDims = new MMDimensions();
            if (baseVar.UsedFunctions != null)
                foreach (NativeVariable depVar2 in baseVar.UsedFunctions.Values)
                {
                    if (depVar2.HasDimensions)
                        for (int i = 0, loopTo = depVar2.Dimensions.Count - 1; i <= loopTo; i++)
                        {
                            MMDimension dep = depVar2.Dimensions[i];
                            if (!newDims.Contains(dep.Name))
                                newDims.Add(dep);
                        }
                }
            return newDims;
        }

        /// <summary>
        /// Checks the precedent's own key first. For a constant, or a variable not calculated
        /// separately per axis, the same name on the other time axis also counts. When neither key
        /// is tracked, KeyNotFoundException propagates to the caller.
        /// </summary>
        private static bool alreadyCreated(Dictionary<VariableNameAndType, bool> createdFormula, KeyValuePair<VariableNameAndType, ISourceModelVariable> tPrec)
        {
            if (createdFormula.ContainsKey(tPrec.Key))
                return createdFormula[tPrec.Key];

            if (tPrec.Value.IsConstant || !tPrec.Value.SeparateCalcsForEachAxis)
            {
                TimeAxis newAxis;
                if (tPrec.Key.Axis == TimeAxis.Primary)
                    newAxis = TimeAxis.Secondary;
                else
                    newAxis = TimeAxis.Primary;
                VariableNameAndType axisAgnostic = new VariableNameAndType(tPrec.Key.VariableName, tPrec.Key.IsReportLine, newAxis);
                if (createdFormula.ContainsKey(axisAgnostic))
                    return createdFormula[axisAgnostic];
            }

            throw new KeyNotFoundException();
        }

        /// <summary>
        /// One sweep over pending formulas. The returned count includes formulas whose translation
        /// failed, since failures are recorded as problems and still marked done.
        /// </summary>
        private int formulasTranslatedThisPass(Dictionary<VariableNameAndType, bool> createdFormula, bool ignoreSomePrecsNotTranslated)
        {
            int translated = 0;
            bool createThisPass;
            List<VariableNameAndType> secondaryToDelete = new List<VariableNameAndType>();

            foreach (KeyValuePair<VariableNameAndType, NativeVariable> formula in formulasOnly())
            {
                if (!createdFormula[formula.Key])
                {
                    createThisPass = true;
                    if (formula.Value.UsedFunctions != null)
                    {
                        foreach (KeyValuePair<VariableNameAndType, ISourceModelVariable> tPrec in formula.Value.UsedFunctions)
                        {
                            // Input and placeholder precedents never block a formula.
                            if ((!(tPrec.Value.IsInput || tPrec.Value.IsPlaceholder)))
                            {
                                if (!(alreadyCreated(createdFormula, tPrec)))
                                {
                                    // A pending corkscrew or delay precedent blocks this pass only
                                    // when oneDependsOnOther returns false for it. Any other
                                    // pending precedent always blocks.
                                    if ((tPrec.Value.IsCorkscrew || tPrec.Value.IsDelayFunction))
                                    {
                                        // This is a new hack. All the variables skipped are corkscrews or delays. It's difficult to do these because we only have 1 time loop at the moment and delays and corkscrews need 2
                                        // But a delay variable can be fixed immediately if it's precedent does not depend on my variable, so let's have a go at that
                                        if (!oneDependsOnOther(tPrec.Value.Name, tPrec.Value, formula.Value, new List<ISourceModelVariable>()))
                                            createThisPass = false;
                                    }
                                    else
                                        createThisPass = false;
                                }
                            }
                        }
                    }

                    if ((createThisPass || ignoreSomePrecsNotTranslated))
                    {
                        // Dimensions come from the direct precedents before translation.
                        formula.Value.Dimensions = myInheritedDimensions(formula.Value);
                        if (formula.Value.IsCorkscrew)
                        {
                            // Corkscrews translate with their initial balance flag name, and their
                            // failures are recorded only as warnings, unlike the critical errors
                            // for other formulas.
                            if (!formula.Value.Translate(false, formula.Value.InitialBalanceFlagName))
                            {
                                foreach (string translationIssue in formula.Value.TranslationIssues)
                                {
                                    _errorsInParsing.Add(new Problem(Severity.Warning, formula.Value.Name, translationIssue, "syntax"));
                                }
                            }
                        }
                        else
                        if (formula.Value.Translate())
                        {
                            // A secondary-axis terminal value set to create a primary equivalent
                            // stands alone after translation. The primary key is marked done and
                            // queued for removal, and the link to it is dropped.
                            if (!formula.Value.OnPrimaryTimeAxis)
                                if (formula.Value.CreatePrimaryEquivalent)
                                    if (formula.Value.IsTerminalValue)
                                    {
                                        VariableNameAndType primaryVarKey = new VariableNameAndType(formula.Value.Name, false, TimeAxis.Primary);
                                        createdFormula[primaryVarKey] = true;
                                        secondaryToDelete.Add(primaryVarKey);
                                        formula.Value.PrimaryEquivalent = null;
                                        formula.Value.CreatePrimaryEquivalent = false;
                                    }
                        }
                        else
                        {
                            foreach (string translationIssue in formula.Value.TranslationIssues)
                                _errorsInParsing.Add(new Problem(Severity.CriticalError, formula.Value.Name, translationIssue, "syntax"));
                        }

                        translated++;
                        createdFormula[formula.Key] = true;
                    }
                }
            }

            // Once removed, these primary entries are no longer seen by later passes or the pass
            // loop's count. The keys are also kept for RemoveUnneededPrimary.
            foreach (VariableNameAndType delVar in secondaryToDelete)
                _functions.Remove(delVar);
            _itemsForDeletion.AddRange(secondaryToDelete);



            return translated;
        }

        /// <summary>
        /// Acts only on keys gathered by earlier translation passes. A primary-axis formula that
        /// uses a removed key gets that variable's secondary equivalent in its place. An initial
        /// balance variable with the removed name is switched to its secondary equivalent.
        /// </summary>
        internal void RemoveUnneededPrimary()
        {
            if (_itemsForDeletion != null)
            {
                foreach (VariableNameAndType delVar in _itemsForDeletion)
                {
                    foreach (KeyValuePair<VariableNameAndType, ISourceModelVariable> formula in _functions)
                    {
                        if (formula.Key.Axis == TimeAxis.Primary)
                        {
                            if (formula.Value.UsedFunctions != null)
                                if (formula.Value.UsedFunctions.ContainsKey(delVar))
                                {
                                    // The replacement is re-keyed by its own name and type when it
                                    // is added back.
                                    ISourceModelVariable replacement = formula.Value.UsedFunctions.Item(delVar).SecondaryEquivalent;
                                    formula.Value.UsedFunctions.Remove(delVar);
                                    formula.Value.UsedFunctions.Add(new VariableNameAndType(replacement), replacement);
                                }

                            if (formula.Value.InitialBalanceVariable != null)
                                if (formula.Value.InitialBalanceVariable.Name == delVar.VariableName)
                                {
                                    ISourceModelVariable replacement = formula.Value.InitialBalanceVariable.SecondaryEquivalent;
                                    formula.Value.InitialBalanceVariable = replacement;
                                }
                        }
                    }
                }
            }
        }
    }
}

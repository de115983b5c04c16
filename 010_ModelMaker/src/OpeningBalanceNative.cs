/*
 * Represents the opening value of a balance variable as a separate model variable whose formula is
 * PREVIOUSVALUE of that balance. The constructor copies units, dimensions, axis and flags from the
 * wrapped balance, appends !!BEG to the name, builds a NativeTranslator for the PREVIOUSVALUE
 * formula and translates it at once, which is why the Translate override does nothing. Row and
 * range lookups are delegated to the balance, and the balance is reported as the only dependency.
 * Several setters throw because these values come from the balance.
 */
using Microsoft.VisualBasic;
using FenbeRo;
using Newtonsoft.Json;
using NetOffice.OfficeApi;
using Parser;
using SpreadsheetGear;
using System;
using System.Linq;

namespace ModelMaker
{
    internal class OpeningBalanceNative : NativeVariable
    {

        /// <summary>
        /// The balance this opening value belongs to; row, range and axis queries are answered from
        /// it.
        /// </summary>
        private NativeVariable _myBalance;

        public override ISourceModelVariable MyBalance
        {
            get
            {
                return _myBalance;
            }
        }

        public override MMDimensions ProjectDimensions => _projectDimensions;
        public override int FirstRowInExcel()
        {
            return _myBalance.FirstRowInExcel();
        }

        public override int FirstRowInExcel(TimeAxis axis)
        {
            return _myBalance.FirstRowInExcel(axis);
        }

        public override int LastRowInExcel()
        {
            return _myBalance.LastRowInExcel(MainAxis);
        }

        public override int LastRowInExcel(TimeAxis axis)
        {
            return _myBalance.LastRowInExcel(axis);
        }


        public override bool AutoSetsPrecedents
        {
            get
            {
                return true;
            }
        }

        public override bool SourceModelInternal
        {
            get { return true; }
        }

        /// <summary>
        /// Builds a separate NativeVariable whose formula is just a reference to this variable by
        /// name, with this object registered as its only used function, and translates it after the
        /// variable is created. The translator gets null project dimensions, so the reference
        /// formula cannot expand a dimension.
        /// </summary>
        public override ISourceModelVariable LocalClone(bool PointToClosingBalance)
        {
            SourceModelVariables theUsedFunctionsLocal = new SourceModelVariables();
            SourceTranslator BalanceTranslator;
            ParseTree parsedswFormula;
            string workFormula = "[" + Name + "]";
            parsedswFormula = ParserCached.ParserTreeFor(workFormula);
            BalanceTranslator = new NativeTranslator(Name, workFormula, parsedswFormula, false, null, _sourceFunctionTranslator.PeriodNumberName, null);

            theUsedFunctionsLocal.Add(new VariableNameAndType(_name, false, MainAxis), this);

            NativeVariable lnextBalance = new NativeVariable(Name, Units, theUsedFunctionsLocal, Group,
                    false, IsConstant, IsSumOfAbove, false, IsBalance, null,
                    Dimensions, BalanceTranslator, true, false, true, "", "");

            BalanceTranslator.Translate(false, "");
            return lnextBalance;
        }


        /// <summary>
        /// Opening balances are created only for balances whose formula calls BEG with no
        /// arguments; a formula with parse errors yields a null tree for this check.
        /// </summary>
        public static bool OpeningBalanceNeeded(NativeVariable Balance)
        {

            return ParseTree.ParsedFormulaContainsBEGFunctionNoArgs(parseFn(Balance.SourceFormula));
        }


        public OpeningBalanceNative(NativeVariable Balance, MMGroup inputGroup) :
            base(Balance.Name, 0, true, false, null, null,
                     StandardNameEnum.None, Balance.PeriodNumberName, "", inputGroup, null)
        {
            _myBalance = Balance;
            // The base constructor received the balance's own name, so it is replaced here with
            // the suffixed name before the translator is built from it.
            _name = _myBalance.Name + "!!BEG";
            _unit = _myBalance.Units;
            _isConstant = false;
            _isSumOfAbove = false;
            Dimensions = _myBalance.Dimensions;
            _group = inputGroup;

            CreatePrimaryEquivalent = Balance.CreatePrimaryEquivalent;
            _mainAxis = Balance.MainAxis;
            // SourceFormula is read only after _myBalance is assigned, since it is built from the
            // balance name; the balance's dimensions serve as the project dimensions for any
            // expansion.
            _sourceFunctionTranslator = new NativeTranslator(_name, SourceFormula, parseFn(SourceFormula), false, null, Balance.PeriodNumberName, Balance.Dimensions);

            _sourceFunctionTranslator.Translate();
        }

        /// <summary>
        /// Null text is parsed as an empty string, and any parser error produces null rather than a
        /// partial tree.
        /// </summary>
        private static ParseTree parseFn(string formulaText)
        {
            if (string.IsNullOrEmpty(formulaText))
            {
                formulaText = "";
            }
            ParseTree resultTree = ParserCached.ParserTreeFor(formulaText);
            if (resultTree.Errors.Any())
            {
                return null;
            }

            return resultTree;
        }

        public override string SourceFormula
        {
            get
            { return "PREVIOUSVALUE(" + VariableNode.varNameInternalFormat(_myBalance.Name) + ")"; }
        }

        public override TimeAxis MainAxis
        {
            get
            {
                return _myBalance.MainAxis;
            }
            set
            {
                throw new InvalidOperationException();
            }
        }

        public override bool IsInput
        {
            get
            {
                return false;
            }
        }

        public override IRange GetWhereInExcel(MMElements subscriptElements, bool matchExactly, TimeAxis axis)
        {
            return _myBalance.GetWhereInExcel(subscriptElements, matchExactly, axis);

        }

        // for non-local summing, such as >> and occasionally <<< , and "SetPrecedentsForNonLocalSums".
        public override SourceModelVariables UsedFunctions
        {
            get
            {
                // A new collection holding only the balance is built on each read, so changes to
                // the returned collection do not persist.
                SourceModelVariables theUsedFunctions = new SourceModelVariables();
                theUsedFunctions.Add(new VariableNameAndType(_myBalance.Name, false, _mainAxis), _myBalance);
                return theUsedFunctions;
            }

            set
            {
                throw new InvalidOperationException();
            }
        }

        public override SourceModelVariables UsedFunctionsLocal
        {
            get
            {
                return UsedFunctions;
            }
            set
            {
                throw new InvalidOperationException();
            }
        }

        /// <summary>
        /// Translation already ran in the constructor, so this reports success without repeating
        /// it.
        /// </summary>
        public override bool Translate()
        {
            return true;
        }

        public override bool IsBalanceButNotCorkscrew
        {
            get
            {
                return false;
            }
            set
            {
                throw new InvalidOperationException();
            }
        }

        public override bool IsOpeningBalancePointer
        {
            get
            {
                return true;
            }
        }
    }
}

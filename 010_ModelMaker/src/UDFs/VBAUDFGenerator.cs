using FenbeRo;
using Parser;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;

namespace ModelMaker.UDFs
{
	/// <summary>
	/// Producess a string containing a User Defined Function (UDF) that is equivalent to a loop defined by
	/// setting <paramref name="brokenLoop"/>. This allows a user to "break" the loop by creating a UDF, and replacing
	/// the original formulae that make up the loop with the UDF.
	/// </summary>
	/// <remarks>
	/// The UDF solves the loop exactly in the same way as the original model would compute the loop. However, a
	/// downside to UDFs is that they will not re-compute the outcomes recursively. The way around this is to insert a
	/// control variable as an extra argument to the original function you are looking to replace. Then every-time you
	/// want to re-compute the result, you need to change the control variable (or use indirect()).
	/// </remarks>
	internal class VBAUDFGenerator:IUDFGenerator
	{
		/// <summary>
		/// Describes one argument of the generated function: a model variable read by the loop but
		/// defined outside it.
		/// </summary>
		private class UDFVar
		{
			internal UDFVar(string name, bool isConstant, int noOfPeriods)
			{
				Name = name;
				IsConstant = isConstant;
				NoOfPeriods = noOfPeriods;
			}

			public string Name { get; }

			public bool IsConstant { get; }

			public int NoOfPeriods { get; }
		}

		/// <summary>
		/// These names appear literally in the generated VBA, so they must not clash with any name
		/// produced by the NameValidator.
		/// </summary>
		private const string diffVariableName = "iterationDifference";
		private const string countVariableName = "iterationsSoFar";

		private readonly int maxIterations;
		private readonly double tolerance;
		private IList<IEquationNode> brokenLoop;
		private ConstantChecker _cChecker;
		private List<UDFVar> _args;
		private OBXToUDFFormula _formulaTranslator;
		private int _maxPeriods;

		/// <summary>
		/// Replaced on every CodeEquivalent call so names from an earlier loop cannot force "_1"
		/// suffixes onto this one.
		/// </summary>
		private NameValidator _nameValidator = new NameValidator();

		internal VBAUDFGenerator(int maxIterations, double tolerance)
		{
			this.maxIterations = maxIterations;
			this.tolerance = tolerance;
		}

		/// <summary>
		/// The first node of the loop is the variable the generated function returns, so its valid
		/// name is also the function name.
		/// </summary>
		private IEquationNode formulaToCalc => brokenLoop.First();

		/// <summary>
		/// The name of the user defined function (and the model variable it calculates).
		/// </summary>
		private string fnName => _nameValidator.GetValidNameFor(formulaToCalc.Name);
		/// <summary>
		/// These flags are reset at the start of every CodeEquivalent call, so they describe only
		/// the most recent call.
		/// </summary>
		public bool TargetWasConstant { get; private set; }
		public bool LoopHasNoDependents { get; private set; }
		public bool UserWantsToBreakLoopWithNoDependents { get; private set; }

		/// <summary>
		/// Used to create a user defined function that 'breaks' a loop
		/// </summary>
		/// <remarks>
		/// All nodes in <paramref name="brokenLoop"/> should be time-series (i.e non-constant). Every node should be
		/// referenced by the previous node in the loop. The first node should be the formulaToCalc, which should be
		/// referenced by the last node in the loop.
		/// </remarks>
		/// <param name="brokenLoop">A list of 'nodes' involved in a loop. There should be at least two nodes - in this
		/// case the first reference the second which references the first.</param>
		/// <returns>A string containing the formula that would calculate the loop</returns>
		public string CodeEquivalent(IList<IEquationNode> brokenLoop)
		{
			if (brokenLoop == null) throw new ArgumentNullException();

			if (!brokenLoop.Any()) throw new ArgumentException();

			this.brokenLoop = brokenLoop;
			TargetWasConstant = false;
			LoopHasNoDependents = false;
			UserWantsToBreakLoopWithNoDependents = false;

			// The validator must be recreated before the translator, because the translator shares
			// this instance and both must map names identically.
			_nameValidator = new NameValidator();
			_cChecker = new ConstantChecker(formulaToCalc.Parent);
			if (!_cChecker.ParseOK()) {
				Messaging.ShowAlert("The model could not be analysed. Cannot create a UDF");
				return "";
			}
			bool? targetIsConstant = _cChecker.VariableIsConstant(formulaToCalc.Name);
			if (targetIsConstant == null) {
				Messaging.ShowAlert("The model could not be analysed. Cannot create a UDF");
				return "";
			}
			_formulaTranslator = new OBXToUDFFormula(_nameValidator);
			// Arguments need _cChecker already parsed, because each precedent is classified as
			// constant or series.
			_args = getArgs(brokenLoop);
			if (_args.Any()) {
				// Every array in the generated code is sized to the longest argument, e.g.
				// arguments with 12 and 24 periods give Redim to 24.
				_maxPeriods = _args.Select(x => x.NoOfPeriods).Max();
			}
			else {
				LoopHasNoDependents = true;
				UserWantsToBreakLoopWithNoDependents =
					Messaging.ShowAlert("The loop does not depend on anything outside it, and so cannot be broken with a UDF. Do you want to make " + formulaToCalc.Name +
										" into a placeholder or input, to break the loop?", Microsoft.VisualBasic.MsgBoxStyle.YesNoCancel) == Microsoft.VisualBasic.MsgBoxResult.Yes;
				return "";
			}

			// A constant target takes a scalar convergence test in doLoop instead of summing
			// differences over periods.
			if (targetIsConstant.Value) {
				TargetWasConstant = true;
				return VBAEquivForConstant();
			}
			return VBAEquivForSeries();
		}

		private string VBAEquivForSeries()
		{
			StringBuilder sb = new StringBuilder();

			sb.AppendLine(optionExplicit());

			sb.AppendLine(openingFunction(fnName, _args));

			sb.AppendLine(definitions(brokenLoop));

			sb.AppendLine(initialiseDifference());

			sb.AppendLine(initialiseCount());

			sb.AppendLine(doLoop(true));

			sb.AppendLine(closingFunction());

			return sb.ToString();
		}

		private string VBAEquivForConstant()
		{
			StringBuilder sb = new StringBuilder();

			sb.AppendLine(optionExplicit());

			sb.AppendLine(openingFunction(fnName, _args));

			sb.AppendLine(definitions(brokenLoop));

			sb.AppendLine(initialiseDifference());

			sb.AppendLine(initialiseCount());

			sb.AppendLine(doLoop(false));

			sb.AppendLine(closingFunction());
			return sb.ToString();
		}

		private string initialiseCount()
		{
			StringBuilder sb = new StringBuilder();

			sb.AppendLine("Dim " + countVariableName + " as Integer");
			sb.AppendLine(countVariableName + "=1");
			sb.AppendLine();

			return sb.ToString();
		}

		private string initialiseDifference()
		{
			StringBuilder sb = new StringBuilder();

			sb.AppendLine("Dim " + diffVariableName + " As Double");
			// Starting the difference well above any normal tolerance ensures the Do While body
			// runs at least once.
			sb.AppendLine(diffVariableName + " = 1000");
			sb.AppendLine("Dim " + oldName(fnName) + " As Variant");
			sb.AppendLine(oldName(fnName) + " = 0");
			sb.AppendLine();
			return sb.ToString();
		}

		private static string optionExplicit()
		{
			StringBuilder sb = new StringBuilder();
			sb.AppendLine("Option Explicit");
			sb.AppendLine();
			return sb.ToString();
		}

		private string openingFunction(string fnName, List<UDFVar> args)
		{
			StringBuilder sb = new StringBuilder();

			sb.Append("Public Function " + fnName + "(");
			if (args.Any()) {
				// Every argument but the last is followed by a comma, so the parameter list has no
				// trailing separator.
				for (int i = 0; i < args.Count - 1; i++) {
					var arg = args[i];
					sb.Append(_nameValidator.GetValidNameFor(arg.Name) + " As Variant");
					sb.Append(", ");
				}
				var lastarg = args.Last();
				sb.Append(_nameValidator.GetValidNameFor(lastarg.Name) + " As Variant");
			}
			sb.AppendLine(") As Variant");
			sb.AppendLine();

			return sb.ToString();
		}

		private static string closingFunction() => "End Function";

		private string definitions(IList<IEquationNode> loop)
		{
			StringBuilder sb = new StringBuilder();
			// Index 0 is skipped because the target is assigned through the function name itself
			// and needs no Dim.
			for (int i = 1; i < loop.Count; i++) {
				IEquationNode eqn = loop[i];
				bool? isConstant = _cChecker.VariableIsConstant(eqn.Name);
				if (isConstant == null) {
					Messaging.ShowAlert("Could not work out whether " + eqn.Name + " should be a constant");
					// On failure the partial declarations are discarded and an empty string is
					// returned, which still gets embedded in the output.
					return "";
				}
				if (isConstant.Value) {
					sb.AppendLine("Dim " + _nameValidator.GetValidNameFor(eqn.Name) + " As Double");
				}
				else {
					string name = _nameValidator.GetValidNameFor(eqn.Name);
					sb.AppendLine("Dim " + name + "() As Double");
					sb.AppendLine("Redim " + name + " (" + _maxPeriods + ")");
				}
			}
			// The shared loop index is declared once here and reused by every For loop generated
			// for balances and series.
			sb.AppendLine("Dim i As Integer");
			sb.AppendLine("Dim j As Integer");
			sb.AppendLine();
			return sb.ToString();
		}

		private List<UDFVar> getArgs(IList<IEquationNode> loop)
		{
			List<UDFVar> args = new List<UDFVar>();
			var loopNames = loop.Select(x => x.Name).ToList();
			foreach (IEquationNode node in loop) {
				// A node with null Precedents contributes no arguments rather than throwing.
				foreach (IEquationNode precNode in (node.Precedents ?? new List<IEquationNode>())) {
					UDFVar newArg = new UDFVar(precNode.Name, _cChecker.VariableIsConstant(precNode.Name) ?? false, precNode.Parent.NumberOfPeriods(precNode.TimeAxis));
					// Loop members are computed inside the function, so they are never arguments;
					// duplicate precedents are added once, in first-seen order.
					if (!args.Where(x => x.Name == newArg.Name).Any() && !loopNames.Contains(newArg.Name))
						args.Add(newArg);
				}
			}
			return args;
		}

		private string doLoop(bool diffSeries)
		{
			StringBuilder sb = new StringBuilder();

			string fnName = this.fnName;
			sb.AppendLine("Do While Abs(" + diffVariableName + ") > " + tolerance.ToString(CultureInfo.InvariantCulture));
			sb.AppendLine(countVariableName + "=" + countVariableName + " +1");
			sb.AppendLine(oldName(fnName) + " = " + fnName);
			sb.Append(insertMainLoop());

			// When the limit is hit the function exits with the current value rather than raising
			// an error.
			sb.AppendLine("If " + countVariableName + " > " + maxIterations + " Then Exit Function");

			if (diffSeries) {
				sb.AppendLine(diffVariableName + " = 0");
				sb.AppendLine("For j = 1 To " + _maxPeriods);
				sb.Append(diffVariableName + " = " + diffVariableName + " + ");
				sb.AppendLine("ABS(" + oldName(fnName) + "(j) - " + fnName + "(j))");
				sb.AppendLine("Next");
			}
			else {
				sb.AppendLine(diffVariableName + " = " + oldName(fnName) + " - " + fnName);
			}

			sb.AppendLine();

			sb.AppendLine("Loop");

			return sb.ToString();
		}
		private string oldName(string funcName) => "old_" + funcName;

		private string insertMainLoop()
		{
			StringBuilder sb = new StringBuilder();
			// Emitted in reverse so each node is computed after the node it references; the
			// target, at index 0, comes last.
			for (int i = brokenLoop.Count - 1; i >= 0; i--) {
				sb.AppendLine(addFormulaForItem(brokenLoop[i]));
			}
			sb.AppendLine();
			return sb.ToString();
		}

		private string addFormulaForItem(IEquationNode sourceModelVariable)
		{
			if (_cChecker.VariableIsConstant(sourceModelVariable.Name) ?? false) {
				return addFormulaForConstant(sourceModelVariable);
			}
			else if (sourceModelVariable.IsBalance) {
				return addFormulaForBalance(sourceModelVariable);
			}
			else {
				return addFormulaForSeries(sourceModelVariable);
			}
		}

		private string addFormulaForBalance(IEquationNode sourceModelVariable)
		{
			StringBuilder sb = new StringBuilder();
			sb.AppendLine("For i = 1 To " + _maxPeriods);
			// Period 1 takes the opening value; later periods use the balance's own formula for
			// that period.
			sb.AppendLine("If i =1 Then");
			sb.AppendLine(addFormulaForOpeningBalance(sourceModelVariable));
			sb.AppendLine("Else");
			sb.AppendLine(addFormulaForCorkscrew(sourceModelVariable, "i"));
			sb.AppendLine("End If");
			sb.AppendLine("Next i");
			return sb.ToString();
		}

		private string addFormulaForCorkscrew(IEquationNode sourceModelVariable, string indexVariable) =>
			addFormulaForSeriesOnePeriod(sourceModelVariable, indexVariable);

		private string addFormulaForOpeningBalance(IEquationNode sourceModelVariable)
		{
			if (!sourceModelVariable.IsBalance) {
				throw new ArgumentException(sourceModelVariable.Name + " is not a balance");
			}
			var openingVar = (sourceModelVariable as StockNode).InitialOpeningVariable;
			// Without an initial opening variable, period 1 is left as whatever the array already
			// holds.
			if (openingVar == null) {
				return "";
			}
			else {
				return _nameValidator.GetValidNameFor(sourceModelVariable.Name) + "(1) = " + _nameValidator.GetValidNameFor(openingVar.Name);
			}
		}

		private string addFormulaForSeries(IEquationNode sourceModelVariable)
		{
			StringBuilder sb = new StringBuilder();
			sb.AppendLine("For i = 1 To " + _maxPeriods);
			sb.AppendLine(addFormulaForSeriesOnePeriod(sourceModelVariable, "i"));
			sb.AppendLine("Next i");
			return sb.ToString();
		}

		private string addFormulaForSeriesOnePeriod(IEquationNode sourceModelVariable, string indexVariable)
		{
			ParseTree equbnTree = ParserCached.ParserTreeFor(sourceModelVariable.EquationOBXInternal);
			return _nameValidator.GetValidNameFor(sourceModelVariable.Name) + "(" + indexVariable + ") = " +
				   _formulaTranslator.AddFormulaForExpression(equbnTree, indexVariable, _cChecker);
		}

		private string addFormulaForConstant(IEquationNode sourceModelVariable)
		{
			ParseTree equbnTree = ParserCached.ParserTreeFor(sourceModelVariable.EquationOBXInternal);
			return _nameValidator.GetValidNameFor(sourceModelVariable.Name) + " = " + _formulaTranslator.AddFormulaForExpression(equbnTree, _cChecker);
		}

		/// <summary>
		/// Assumes CodeEquivalent has produced at least one argument; with none, _args.Last()
		/// throws.
		/// </summary>
		public string OBXFormulaUsingUDF()
		{
			StringBuilder fmla = new StringBuilder();
			fmla.Append("UDF");
			fmla.Append("(");
			fmla.Append("\"");
			fmla.Append(fnName);
			fmla.Append("\"");
			fmla.Append(",");
			for (int i = 0; i < _args.Count - 1; i++) {
				fmla.Append(oneFormulaArg(_args[i]));
				fmla.Append(",");
			}
			fmla.Append(oneFormulaArg(_args.Last()));
			fmla.Append(")");

			return fmla.ToString();

		}

		private static string oneFormulaArg(UDFVar arg)
		{
			StringBuilder fmla = new StringBuilder();
			// Series arguments are wrapped in ALLVALUES so the whole time series reaches the
			// function, not a single period.
			if (arg.IsConstant) {
				fmla.Append(VariableNode.varNameInternalFormat(arg.Name));
			}
			else {
				fmla.Append("ALLVALUES(");
				fmla.Append(VariableNode.varNameInternalFormat(arg.Name));
				fmla.Append(")");
			}
			return fmla.ToString();
		}

	}
}

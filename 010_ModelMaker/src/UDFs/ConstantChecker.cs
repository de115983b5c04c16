using FenbeRo;
using System.Collections.Generic;

namespace ModelMaker.UDFs
{
	internal class ConstantChecker
	{
		private NativeParser _parser;
		private SourceModelVariables _parsedModel;

		private HashSet<ISourceModelVariable> _translatedVars = new HashSet<ISourceModelVariable>();

		/// <summary>
		/// Only the parser is created here; ParseOK must succeed before VariableIsConstant can be
		/// called.
		/// </summary>
		internal ConstantChecker(IProject diagToParse) => _parser = new NativeParser(diagToParse);
		internal bool ParseOK()
		{
			if (!_parser.IsSourceFileValid) { return false; }
			// A true result from ParseFile counts as failure here.
			if (_parser.ParseFile(!ModelMakerOptions.Instance.FastBlockStructure)) { return false; }
			_parsedModel = _parser.ModelMakerVariables;
			return true;
		}

		internal bool? VariableIsConstant(string name)
		{
			var v = _parsedModel.ItemByName(name, false);
			if (v == null)
				return null;
			// A variable whose translation fails is reported as non-constant rather than unknown.
			if (!translateVariableAndAllPrecs(v, new Stack<ISourceModelVariable>()))
				return false;
			return v?.IsConstant;
		}

		/// <summary>
		///  Ensures that the translation of the variable v will not need to query the source file by translating value x
		/// </summary>
		private bool translateVariableAndAllPrecs(ISourceModelVariable variable, Stack<ISourceModelVariable> chain)
		{
			if (_translatedVars.Contains(variable))
				return true;

			// A variable already on the current chain is treated as done, which stops recursion
			// around the loop itself.
			if (chain.Contains(variable)) {  // recursive chain
				return true;
			}

			var usedFunc = variable.UsedFunctions?.Values;
			if (usedFunc == null)
				return true;

			// Inputs and sums of the rows above are accepted without translating their precedents.
			if (variable.IsInput || variable.IsSumOfAbove)
				return true;

			chain.Push(variable);

			foreach (var fun in usedFunc) {
				// On an early failure the chain is not popped, but each public call starts with a
				// fresh stack.
				if (!translateVariableAndAllPrecs(fun, chain))
					return false;
			}

			chain.Pop();
			if (!variable.Translate())
				return false;

			_translatedVars.Add(variable); // remember translated, no need to do this if chaining is lost
			return true;    
		}
	}
}

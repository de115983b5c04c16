/*
 * Translates a parsed formula tree into VBA expression text for a generated user-defined function.
 * AddFormulaForExpression is the entry point: trees without a function are flattened as
 * arithmetic, while other trees are dispatched by token type to function handling or child
 * concatenation, which recurse back into it. Variable leaves are renamed through the shared
 * NameValidator, so they match names declared elsewhere with that same validator. They also get an
 * index suffix unless the ConstantChecker reports them constant.
 */
using System;
using System.Linq;
using System.Text;
using Parser;
using SpreadsheetGear;

namespace ModelMaker.UDFs
{
	internal class OBXToUDFFormula
	{
		private readonly NameValidator nameValidator;

		internal OBXToUDFFormula(NameValidator nameValidator)
		{
			this.nameValidator = nameValidator;
		}

		/// <summary>
		/// Recursively joins the text of all child nodes in order, treating only leaves and percent
		/// literals specially.
		/// </summary>
		private string addFormulaForItemArithmeticExpression(ParseNode parsedFormula, string indexVariable, ConstantChecker constants)
		{
			StringBuilder sb = new StringBuilder();
			if (parsedFormula.Nodes.Count == 0)
			{//leaf node
				return textOfLeafVariableNode(parsedFormula, indexVariable, constants);
			}
			// A number with a percent sign (a Literal of the number and %) is a hundredth of it in VBA.
			if (parsedFormula.Nodes.Count == 2 && parsedFormula.Nodes[1].Token.Type == TokenType.PERCENT)
			{
				// For example, 5% becomes "(5/100)".
				return "(" + addFormulaForItemArithmeticExpression(parsedFormula.Nodes[0], indexVariable, constants) + "/100)";
			}
			for (int i = 0; i < parsedFormula.Nodes.Count; i++)
			{ 
				sb.Append(addFormulaForItemArithmeticExpression(parsedFormula.Nodes[i], indexVariable, constants));
			}
			return sb.ToString();
		}

		private string textOfLeafVariableNode(ParseNode parsedFormula, string indexVariable, ConstantChecker constants)
		{
			if (parsedFormula.Token.Type == TokenType.VARIABLE)
			{
				// For example, Total Buyers with index "i" becomes "Total_Buyers(i)". With an
				// empty index, or when the variable is known constant, it becomes plain
				// "Total_Buyers". An unknown result from the checker counts as not constant, so
				// the index is still added.
				string variableName = VariableNode.VarNameNoBrackets(parsedFormula.Token.Text);
				string equivalentCodeVariable = nameValidator.GetValidNameFor(variableName);
				if ((!String.IsNullOrEmpty(indexVariable)) && !(constants.VariableIsConstant(variableName) ?? false))
				{//some calculations (e.g. Pasive) need not send a index value (e.g balances)
					equivalentCodeVariable += "(" + indexVariable + ")";
				}
				return equivalentCodeVariable;
			}

			// Non-variable leaves such as operators and numbers pass through unchanged.
			return parsedFormula.Token.Text;
		}

		private static bool containsFunction(ParseNode parsedFormula)
		{
			return ParseTree.findChildNodeWithFunctionOfName(parsedFormula, "") != null;
		}

		internal string AddFormulaForExpression(ParseNode parsedFormula, string indexVariableName, ConstantChecker constants)
		{
			// When the search finds no function node, arithmetic flattening is enough and the
			// token type is never examined.
			if (!containsFunction(parsedFormula))
			{
				return addFormulaForItemArithmeticExpression(parsedFormula, indexVariableName, constants); 
			}
			switch (parsedFormula.Token.Type)
			{
				case TokenType.FnWithArgs:
					return addFormulaForFunction(parsedFormula, indexVariableName, constants); 
				case TokenType.VARIABLE:
					return textOfLeafVariableNode(parsedFormula, indexVariableName, constants);
				default:
					return concatenateAllChildren(parsedFormula, indexVariableName, constants);
			}
		}

		private string addFormulaForFunction(ParseNode parsedFormula, string indexVariableName, ConstantChecker constant)
		{
			/* Special cases: 
			* 
			* Allvalues behaves like an identity function, so only its arguments are kept.
			* PreviousValue and Beg refer to the previous period.
			* PastValues, FutureValues and NextValue have no equivalent here.
			* */ 

			string functionName = parsedFormula.Nodes[0].Token.Text.ToUpperInvariant();
			// The name is upper-cased, so both matching and the WorksheetFunction call use the
			// upper-case form.
			switch (functionName)
			{
				case "ALLVALUES":
					return concatenateChildren(parsedFormula, 1, "", constant);
				case "PASTVALUES":
				case "FUTUREVALUES":
				case "NEXTVALUE":
					throw new NotSupportedException(functionName + " cannot be used in a UDF");
				case "PREVIOUSVALUE":
				case "BEG":
					// Children are indexed one period back, so a variable becomes "Name(i -1)".
					return concatenateChildren(parsedFormula, 1, indexVariableName + " -1", constant);
				default:
					// Any other function maps to the Excel worksheet function of the same name,
					// with children translated under the current index.
					return "WorksheetFunction." + functionName + concatenateChildren(parsedFormula, 1, indexVariableName, constant);
			}
		}

		private string concatenateChildren(ParseNode parsedFormula, int startFrom, string indexVariableName, ConstantChecker constants)
		{
			StringBuilder fmla = new StringBuilder(); 
			for (int i = startFrom; i < parsedFormula.Nodes.Count; i++)
			{
				fmla.Append(AddFormulaForExpression(parsedFormula.Nodes[i], indexVariableName, constants));
			}
			return fmla.ToString();
		}

		/// <summary>
		/// The leaf check is needed here because concatenateChildren would return an empty string
		/// for a node with no children.
		/// </summary>
		private string concatenateAllChildren(ParseNode parsedFormula, string indexVariableName, ConstantChecker constants)
		{
			if(parsedFormula.Nodes.Count ==0)
			{//leaf node
				return textOfLeafVariableNode(parsedFormula,indexVariableName,constants);
			}
			return concatenateChildren(parsedFormula, 0, indexVariableName, constants);
		}

		/// <summary>
		/// Passes an empty index, so no variable gets a period suffix. This is used for constant
		/// formulas.
		/// </summary>
		internal string AddFormulaForExpression(ParseNode parsedFormula, ConstantChecker constants)
		{
			return AddFormulaForExpression(parsedFormula,"",constants);
		}
	}
}

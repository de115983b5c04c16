// Custom worksheet functions: a Function added to a workbook set (IWorkbookSet.Add) is evaluated
// wherever a formula of that set calls it by name.
using System;

namespace SpreadsheetGear.CustomFunctions
{
	public abstract class Function
	{
		protected Function(String name, Volatility volatility, ValueType valueType)
		{
			Name = name;
			Volatility = volatility;
			ValueType = valueType;
		}

		public String Name { get; }
		public Volatility Volatility { get; }
		public ValueType ValueType { get; }

		public abstract void Evaluate(IArguments arguments, IValue result);
	}

	/// <summary>The arguments of one call; each is read as its value (a referenced range gives its first cell's value).</summary>
	public interface IArguments
	{
		int Count { get; }
		object this[int index] { get; }
		double GetNumber(int index);
		String GetText(int index);
		bool GetLogical(int index);
	}

	/// <summary>The result of one call: setting a member sets the result's type too.</summary>
	public interface IValue
	{
		double Number { get; set; }
		String Text { get; set; }
		bool Logical { get; set; }
		SpreadsheetGear.ValueError Error { get; set; }
		SpreadsheetGear.ValueType Type { get; }
	}
}

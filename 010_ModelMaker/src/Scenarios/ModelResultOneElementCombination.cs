using SpreadsheetGear;
using System;
using System.Collections.Generic;
using FenbeRo;

namespace ModelMaker.Scenarios {
	/// <summary>
	/// Results of one variable in one model for one element combination - e.g. variable X in diagram Y for country C
	/// </summary>
	/// <remarks>
	/// Either IsConstant is true and ConstantValue represents the result; or IsConstant is false and TimeValue[] represents the result
	/// over time
	/// </remarks>
	[Serializable]
	public partial class ModelResultOneElementCombination:IModelResultOneElementCombination{
		private IRange getEquivRangeInNewBook(IWorkbook newBook, SheetNameAndAddress where) =>  newBook.Worksheets[where.SheetName].Range[where.RangeAddress];

		/// <summary>
		/// Null or non-numeric cells become 0, so text or error values silently count as zero.
		/// </summary>
		private static double tryParseToDouble(object val) => val != null && double.TryParse(val.ToString(), out double result) ? result : 0;

		internal ModelResultOneElementCombination(SheetNameAndAddress item, bool IsConstant, IWorkbook newBook, int numberOfPeriods) {
			this.IsConstant = IsConstant;
			if(IsConstant) {
				ConstantValue = tryParseToDouble(getEquivRangeInNewBook(newBook, item).Value);
			}
			else {
				// Reads one row of numberOfPeriods cells starting at the mapped address;
				// numberOfPeriods must be at least 1.
				var rangeValue = getEquivRangeInNewBook(newBook, item)[0, 0, 0, numberOfPeriods-1].Value;
				var recalculatedValue = rangeValue as object[,] ?? new object[,] { { rangeValue } };
				var tempList = new List<double>();
				// Length covers every cell, so this reads correctly only while the range is a
				// single row.
				for(int i = 0; i < recalculatedValue.Length; i++){
					tempList.Add(tryParseToDouble(recalculatedValue[0,i]));
				}
				TimeValue = tempList.ToArray();
			}
		}

		public ModelResultOneElementCombination(double v) { IsConstant = true; ConstantValue = v; }

		public ModelResultOneElementCombination(double[] v) { IsConstant = false; TimeValue = v; }
		/// <summary>
		/// Only applicable if isConstant is true; otherwise 0
		/// </summary>
		public double ConstantValue { get; }
		/// <summary>
		/// Is the variable constant (in time)?
		/// </summary>
		public bool IsConstant { get; }
		/// <summary>
		/// Only applicable if isconstant is false; otherwise null. This is a time-series.
		/// </summary>
		public double[] TimeValue { get; }
	}

}

using System;
using System.Collections.Generic;

using SpreadsheetGear;
using IRange = SpreadsheetGear.IRange;

using FenbeRo;
using System.Diagnostics.Contracts;

namespace ModelMaker.Issues
{
	/// <summary>
	/// Reads the header and validation rows of an issues sheet through SpreadsheetGear.
	/// </summary>
	internal sealed class IssueSheetScanner
	{
		/// <summary>
		/// Checks that the range holds a header row and a validation row, and reads the
		/// header text and validation of each column. The returned parameter list is empty.
		/// </summary>
		/// <param name="headerAndValidationRange">Range with a header row and a validation row</param>
		/// <returns>The issue parameters found in the header</returns>
		public static List<IIssueParameter> ScanHeader(IRange headerAndValidationRange)
		{
			if (headerAndValidationRange == null)
				throw new ArgumentNullException(nameof(headerAndValidationRange));
			// Row 0 holds the header text and row 1 the validation. The indexer is zero-based.
			if (headerAndValidationRange.RowCount != 2)
				throw new ArgumentException("headerAndValidationRange must have two rows");

			List<IIssueParameter> result = new List<IIssueParameter>();
			for (int x = 0; x < headerAndValidationRange.ColumnCount; x++)
			{
				string rangeHeader = headerAndValidationRange[0, x].Text;
				IValidation validation = headerAndValidationRange[1, x].Validation;
			}

			return result; 
		}
	}
}

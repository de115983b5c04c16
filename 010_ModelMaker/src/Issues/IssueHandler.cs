using System;
using System.Diagnostics.Contracts;
using NetOffice.ExcelApi;
using UINext.Views.Windows;
using UISupport;

using UI = ModelMaker.UI;
using Enums = NetOffice.ExcelApi.Enums;

namespace ModelMaker.Issues
{
	/// <summary>
	/// Provides facility to enter issues in list
	/// </summary>
	public static class IssueHandler
	{

		#region Constants
        /// <summary>
        /// Workbook name marking the log headings. It must exist in the template and in any
        /// workbook the log is added to.
        /// </summary>
        private const string issuesHeadingsNamedRange = "obxIssuesLog";

		/// <summary>
		/// One-based columns within a log row, used through Cells[1, n] relative to the row's first
		/// cell. Their order must match the template headings.
		/// </summary>
		private const int
		indexCol = 1,
		locationColumn = 2,
		descriptionColumn = 3,
		dateColumn = 4,
		raisedByColumn = 5,
		resolvedColumn = 6;
		#endregion

		#region Class level Business Logic
		/// <summary>
		/// Returns the location of the issues log in the workbook
		/// </summary>
		/// <param name="pBook">WorkBook to look for issues in</param>
		/// <returns>Issues Log range, or possibly null</returns>
		#region LocationOfIssuesLog 
        public static Range LocationOfIssuesLog(Workbook pBook) { return GetIssuesLog(pBook); }
		#endregion

		/// <summary>
		/// Right-click menu command to add new issue
		/// </summary>
		public static void AddIssue(Workbook activeWorkbook)
		{
			if (activeWorkbook == null)
				throw new ArgumentNullException(nameof(activeWorkbook));
			
			using (var whereIssuesLog = LocationOfIssuesLog(activeWorkbook))
			{
				// A workbook without the log name gets no issue and no message.
				if (whereIssuesLog == null)
					return;
				
				using (Application xlApplication = activeWorkbook.Application)
				{
					insertNewIssue(whereIssuesLog, xlApplication.ActiveCell);
				}
			}
		}

		private static string workbookLevelAddress(Range xlRange, bool rowAbsolute, bool colAbsolute)
		{
			using (Worksheet xlSheet = xlRange.Worksheet)
				return "'" + xlSheet.Name + "'!" + xlRange.Address(rowAbsolute, colAbsolute, Enums.XlReferenceStyle.xlA1, false);
		}
		private static void insertNewIssue(Range whereIssuesLog, Range whereIssueRange)
		{
			NewIssue dialog = new NewIssue();

			string description;
			// Cancel or close writes nothing. The dialog result is nullable, so only true counts.
			if (dialog.ShowDialog() == true)
			{
				description = dialog.Description;
			}
			else
			{
				return;
			}

			int whereIssuesLogRow = whereIssuesLog.Row;
			Range lastCell = whereIssuesLog.End(Enums.XlDirection.xlDown);
			Range newRowInformation;
			// End(xlDown) from a heading with only empty cells below stops at the sheet's last
			// row, so a row past 1,000,000 means the log holds no issues yet.
			if (lastCell.Row > FenbeRo.GlobalConstants.GMaxRowsExcel2007)
			{
				// looks like new workbook, put first issue immediately below headings.
				newRowInformation = whereIssuesLog.Offset(1);
			}
			else
			{
				// Put a copy of the previous row's formulas before this one.
				newRowInformation = lastCell.Offset(1);
				lastCell.Copy(newRowInformation); // Format row like previous
				newRowInformation.ClearContents(); // but leave cell empty - they'll later be filled with formulas
			}
			int newRow = newRowInformation.Row;
			using (Range indexForNewRW = newRowInformation.Cells[1, indexCol])
			using (Range locationForNewRW = newRowInformation.Cells[1, locationColumn])
			using (Range descriptionForNewRW = newRowInformation.Cells[1, descriptionColumn])
			using (Range dateForNewRW = newRowInformation.Cells[1, dateColumn])
			using (Range raisedByForNewRW = newRowInformation.Cells[1, raisedByColumn])
			using (Range resolvedForNewRW = newRowInformation.Cells[1, resolvedColumn])
			{
				Application xlApplication = newRowInformation.Application;
				// Index is the distance from the heading row: with headings in row 5, an issue in
				// row 8 gets 3.
				indexForNewRW.Formula = newRow - whereIssuesLogRow; // first row is 0

				string location = workbookLevelAddress(whereIssueRange, false, false);
				// The "#" prefix makes the link jump inside this workbook. For cell B7 on sheet
				// Inputs this gives =HYPERLINK("#'Inputs'!B7","'Inputs'!B7").
				locationForNewRW.Formula = "=HYPERLINK(\"#" + location + "\",\"" + location + "\")"; // Just pick a nonempty address for now
				descriptionForNewRW.Formula = description;
				// Value takes the DateTime, so Excel stores a date rather than text.
				dateForNewRW.Value = DateTime.Now;
				raisedByForNewRW.Formula = xlApplication.UserName;
				resolvedForNewRW.Formula = "N";

				FlipToIssuesLog(whereIssueRange);
			}
			lastCell.Dispose();
			newRowInformation.Dispose();
		}

        /// <summary>
        /// Focus on issues log in same workbook as supplied range
        /// </summary>
        /// <param name="pRange">Range whose worksheet contains Issues log</param>
        public static void FlipToIssuesLog(Range pRange)
        {
            if (pRange == null)
                throw new ArgumentNullException(nameof(pRange));

            using (Worksheet activeSheet = pRange.Worksheet)
            {
                FlipToIssuesLog(activeSheet.Parent as Workbook);
            }
        }

		/// <summary>
		/// Focus on issues log in activated workbook
		/// </summary>
        /// <param name="activeWorkbook">Active workbook</param>
		public static void FlipToIssuesLog(Workbook activeWorkbook)
		{
			if (activeWorkbook == null)
				throw new ArgumentNullException(nameof(activeWorkbook));
			
			using (Range issuesLog = GetIssuesLog(activeWorkbook))
			{
				if (issuesLog == null)
				{
					return;
				}
				using (Worksheet issuesSheet = issuesLog.Worksheet)
				{
					issuesSheet.Activate();
					// The sheet must be active before Select, since Excel fails to select a range
					// on an inactive sheet.
					issuesLog.Select();
					issuesLog.Activate();

				}
			}
		}

		
		/// <summary>
		/// Returns the range marked by Issues header name, if that name exists in the workbook. Otherwise null.
		/// </summary>
		/// <param name="activeWorkbook">Workbook to search for Issues log</param>
		/// <returns>Issues log if found, otherwise null.</returns>
        public static Range GetIssuesLog(Workbook activeWorkbook)
		{
			if (activeWorkbook == null)
				throw new ArgumentNullException(nameof(activeWorkbook));
			
			Names wbNames = activeWorkbook.Names;
			
			try
			{
				Range lastRange = wbNames[issuesHeadingsNamedRange].RefersToRange;

				return lastRange;
			}
			catch (Exception)
			{
				// A missing name throws, so any failure here means there is no log.
				return null;
			}


		}

		/// <summary>
		/// Adds the the issues log to the active workbook. 
		/// </summary>
		/// <param name="activeBook">Active workbook</param>
		/// <param name="templateWorkbook">Template workbook</param>
		/// <returns>True if the issues log sheet was moved into the active workbook, otherwise false.</returns>
		public static bool AddIssuesLog(Workbook activeBook, Workbook templateWorkbook)
		{
			if (activeBook == null)
				throw new ArgumentNullException(nameof(activeBook));
			if (templateWorkbook == null)
				throw new ArgumentNullException(nameof(templateWorkbook));
			
			// Find the named range that's the origin of the data.
			Range templateRange;
			
			// Any failure, such as the name missing in the template, returns false.
			try
			{
				using (Names templateNames = templateWorkbook.Names)
				using (Name logNames = templateNames[issuesHeadingsNamedRange])
				using (templateRange = logNames.RefersToRange)
				using (Worksheet templateSheet = templateRange.Worksheet)
				{
					// Open the worksheet in the template, and move it to the active workbook
					object postMoveWorksheet = activeBook.ActiveSheet;
					if (postMoveWorksheet == null)
					{
						return false;
					}
					// Moving removes the sheet from the template and places it after the active
					// sheet.
					templateSheet.Move(null, postMoveWorksheet);

					return true;
				}
			}
			catch (Exception)
			{
				// problem finding range in either template or newly open model
				return false;
			}
		}



		#endregion
	}
	

}

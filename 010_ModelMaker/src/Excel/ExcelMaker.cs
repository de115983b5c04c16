using System;
using System.Collections.Generic;
using System.Linq;
using FenbeRo;
using NetOffice.ExcelApi;
using SpreadsheetGear;
using IRange = SpreadsheetGear.IRange;
using Workbook = NetOffice.ExcelApi.Workbook;
using Worksheet = NetOffice.ExcelApi.Worksheet;
using Application = NetOffice.ExcelApi.Application;

namespace ModelMaker
{
	/// <summary>
	/// Builds the Excel model from a project through the running Excel: checks and parses the
	/// model, writes the workbook (NativeModelConverter), and, when an existing model is being
	/// modified, carries the user's workbook over to the rebuilt one (ExcelEditor). Also the
	/// report copies a build needs for the reports' extra timelines.
	/// </summary>
	public class ExcelMaker
	{
		private readonly Application _excelApp;

		public ExcelMaker(Application excelApp)
		{
			_excelApp = excelApp;
		}

		/// <summary>
		/// Builds the model (createMode) or rebuilds the open workbook named sourceWorkbook from it. Returns the workbook,
		/// or null when the model is not valid, the user stops at a question, or Excel fails.
		/// Items whose embedded constants the user accepts are added to varsWithConstantsToIgnore.
		/// </summary>
		public Workbook MakeOrModifyExcel(IProject project, bool createMode, ModelMakerOptions options, ChangedInputRows changedInputRows,
			ref List<string> varsWithConstantsToIgnore, string sourceWorkbook, bool activateFirstSheet, bool tryFixRefErrors)
		{
			if (project == null) { throw new ArgumentNullException(nameof(project)); }
			if (options == null) { throw new ArgumentNullException(nameof(options)); }
			varsWithConstantsToIgnore = varsWithConstantsToIgnore ?? new List<string>();
			if (changedInputRows != null)
			{
				// Inputs typed into the preview become part of the model before it is built.
				changedInputRows.UpdateOpenBoxFromPreview(project, MainScreen.Instance?.SchematicReportHandler);
			}

			RemoveDuplicateReportNodes(project);
			AddDuplicateReportNodes(project, options.AllReportTimelines);
			try
			{
				var parser = new NativeParser(project);
				if (!parser.IsSourceFileValid) { return null; }
				if (parser.ParseFile(false))
				{
					Messaging.ShowAlert("The model has to be rebuilt to deal with changes to arrays. Please try again.");
					return null;
				}
				project.ProblemsFound = parser.ParseErrors;
				if (parser.HadErrorsDuringParsing)
				{
					var first = parser.ParseErrors.FirstOrDefault();
					Messaging.ShowAlert("The model could not be read: " + (first == null ? "unknown error" : first.Message + " (" + first.FriendlyWhere + ")"));
					return null;
				}

				var embedded = DiagramValidator.embeddedConstantProblems(parser.FormulasWithConstants, varsWithConstantsToIgnore, project);
				if (embedded.Any())
				{
					var answer = Messaging.ShowAlertAllowAlwaysNever(UserMessageType.EmbeddedConstants, embedded.Select(p => p.Message).ToArray(), project);
					if (answer != Microsoft.VisualBasic.MsgBoxResult.Yes) { return null; }
					foreach (var problem in embedded)
					{
						if (problem.Where is IEquationNode node && !varsWithConstantsToIgnore.Contains(node.Name))
						{
							varsWithConstantsToIgnore.Add(node.Name);
						}
					}
				}

				var converter = new NativeModelConverter(_excelApp);
				if (!converter.ReadFunctionsDimensionsOK(parser)) { return null; }
				Workbook book = converter.ConvertSourceModelToExcel(options, project, GetHeaderNames(options.TemplateBook, project),
					project.Password, !string.IsNullOrEmpty(project.Password), parser.PrimaryInputEquivalents, parser.Dimensions,
					parser.TimeCompressionFactorVariables, _excelApp);
				if (book == null) { return null; }

				if (!createMode && !string.IsNullOrEmpty(sourceWorkbook))
				{
					book = ExcelEditor.UpdateWorkbook(_excelApp, book, sourceWorkbook, options, OBZLoadSave.ToJson(project));
					if (book == null) { return null; }
				}
				if (tryFixRefErrors)
				{
					recalculateSheets(book);
				}
				if (activateFirstSheet && book.Worksheets.Count > 0)
				{
					((Worksheet)book.Worksheets[1]).Activate();
				}
				return book;
			}
			finally
			{
				RemoveDuplicateReportNodes(project);
			}
		}

		/// <summary>
		/// Recalculates the whole workbook so names and references written late resolve; when
		/// Excel cannot, the user is told.
		/// </summary>
		private static void recalculateSheets(Workbook book)
		{
			try
			{
				book.Application.CalculateFullRebuild();
			}
			catch (Exception)
			{
				Messaging.ShowAlert(UserMessageType.CouldNotAccessSheet, book.Name);
			}
		}

		/// <summary>
		/// Adds, with allReportTimelines, one copy of each report for each of its timelines after
		/// the first (a report shows the finest of its timelines itself). The copies share the
		/// report's lines and are marked IsDuplicate; nothing is recorded for undo.
		/// </summary>
		public static void AddDuplicateReportNodes(IProject project, bool allReportTimelines)
		{
			if (project?.Reports == null || !allReportTimelines) { return; }
			UndoManager.Instance.PushActiveState(false);
			try
			{
				foreach (var report in project.Reports.OfType<Report>().Where(r => !r.IsDuplicate).ToList())
				{
					var pairs = report.TimeStepYearEndBasisPairs.OrderBy(p => (int)p.TimeStep + (int)p.YearEnd).ToList();
					foreach (var pair in pairs.Skip(1))
					{
						var copy = new Report(report, true);
						copy.TimeStepYearEndBasisPairs = new List<TimeStepPeriodEndBasisPair> { pair };
						copy.Name = Report.GetNameOfValidLength(report.Title, " " + pair.TimeStep);
						copy.IsDuplicate = true;
						project.Reports.Add(copy);
					}
				}
			}
			finally
			{
				UndoManager.Instance.PopActiveState();
			}
		}

		/// <summary>Removes the report copies AddDuplicateReportNodes made.</summary>
		public static void RemoveDuplicateReportNodes(IProject project)
		{
			if (project?.Reports == null) { return; }
			UndoManager.Instance.PushActiveState(false);
			try
			{
				foreach (var copy in project.Reports.Where(r => r != null && r.IsDuplicate).ToList())
				{
					project.Reports.Remove(copy);
				}
			}
			finally
			{
				UndoManager.Instance.PopActiveState();
			}
		}

		/// <summary>
		/// The names of the items in the model's header section (the time rows above every
		/// calculation: period start, period end, ...), in order.
		/// </summary>
		public static List<string> GetHeaderNames(XLTemplateBook templateBook, IProject project)
		{
			var headers = project?.HeadersGroup;
			if (headers == null) { return new List<string>(); }
			return headers.ChildrenEqnNodesIncludingSubGroups().Select(n => n.Name).ToList();
		}

		/// <summary>
		/// Adds the PowerBI sheet: a table with one row per report item, element combination and
		/// period (report, item, elements, period number, period end date, value), each value a
		/// formula pointing at the item's cell in the model. With includeAllItems every built
		/// item is listed, not only those on reports. Throws CalmetoSheetTooBigException when the
		/// table would not fit on a sheet.
		/// </summary>
		public static WorksheetExtended AddPowerBiWorksheet(IWorkbookExtended book, SourceModelVariables tree, ModelMakerOptions options, bool includeAllItems,
			IEnumerable<IReport> reports, int numberOfPeriods, string dateFormat, Dictionary<TimeAxis, string> periodsToExport)
		{
			const int maxRows = 1048575;
			var rows = new List<(string report, ISourceModelVariable item)>();
			foreach (var report in (reports ?? Enumerable.Empty<IReport>()).Where(r => r != null && !r.IsDuplicate))
			{
				foreach (var line in report.ReportLines.Where(l => l != null && !(l is IReportHeader)))
				{
					var item = tree.ItemByName(line.UnNegatedName, TimeAxis.Primary);
					if (item != null) { rows.Add((report.Title, item)); }
				}
			}
			if (includeAllItems)
			{
				foreach (var item in tree.Values.Where(v => v.MainAxis == TimeAxis.Primary && !rows.Any(r => r.item == v)))
				{
					rows.Add(("", item));
				}
			}
			long needed = rows.Sum(r => (long)Math.Max(1, r.item.ElementCombinations().Count)) * Math.Max(1, numberOfPeriods);
			if (needed > maxRows)
			{
				throw new CalmetoSheetTooBigException("The PowerBI table would need " + needed + " rows, more than a worksheet holds.");
			}

			var sheet = (WorksheetExtended)book.WorksheetsExtended.Add();
			sheet.FullName = "PowerBI";
			sheet.Type = MMSheetType.PowerBISheet;
			var cells = sheet.Cells;
			string[] headers = { "Report", "Item", "Elements", "Period", "Period end", "Value" };
			for (int c = 0; c < headers.Length; c++) { cells[0, c].Value = headers[c]; }

			var timeVars = tree.StandardTimeVariables(TimeAxis.Primary);
			IRange periodEnds = timeVars.ContainsKey(StandardNameEnum.ModelPeriodEnd) ? timeVars[StandardNameEnum.ModelPeriodEnd].GetWhereInExcel(null, true, TimeAxis.Primary) : null;
			int row = 1;
			foreach (var (report, item) in rows)
			{
				var combinations = item.ElementCombinations();
				if (!combinations.Any()) { combinations = new List<MMElements> { null }; }
				foreach (var elements in combinations)
				{
					IRange values = item.GetWhereInExcel(elements, true, TimeAxis.Primary);
					if (values == null) { continue; }
					for (int p = 0; p < Math.Max(1, numberOfPeriods); p++)
					{
						cells[row, 0].Value = report;
						cells[row, 1].Value = item.Name;
						cells[row, 2].Value = elements == null ? "" : elements.ToString();
						cells[row, 3].Value = p + 1;
						if (periodEnds != null)
						{
							cells[row, 4].Formula = "=" + reference(periodEnds[0, p]);
							cells[row, 4].NumberFormat = dateFormat;
						}
						var valueCell = item.IsConstant ? values[0, 0] : values[0, p];
						cells[row, 5].Formula = "=" + reference(valueCell);
						row++;
					}
				}
			}
			return sheet;
		}

		private static string reference(IRange cell)
		{
			return "'" + cell.Worksheet.Name.Replace("'", "''") + "'!" + cell.Address;
		}

		/// <summary>Sets the zoom of every worksheet's window.</summary>
		public static void SetZoomLevel(Workbook book, double zoom)
		{
			if (book == null) { return; }
			var active = book.ActiveSheet as Worksheet;
			foreach (var sheet in book.Worksheets.OfType<Worksheet>().ToList())
			{
				sheet.Activate();
				book.Application.ActiveWindow.Zoom = zoom;
			}
			active?.Activate();
		}
	}
}

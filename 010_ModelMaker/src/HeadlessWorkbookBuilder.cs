/*
 * Builds an Excel workbook from a project without any user interface, then reads the computed
 * values back for each variable on the primary time axis. BuildWorkbook checks its inputs and the
 * template, swaps global options through HeadlessOptionsScope, makes sure a start-date constant
 * exists, and adds duplicate report nodes, which it removes again in a finally block.
 * buildAndCapture then runs the parse, build and capture steps inside a FormulaConstancy scope.
 * Once the build succeeds, captureValues reads the cells while holding the workbook-set lock. Most
 * failures come back as FailureReason on the result rather than as exceptions; null arguments
 * throw.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

using FenbeRo;

using SpreadsheetGear;

namespace ModelMaker
{
	/// <summary>
	/// Everything observed from one headless build.
	/// </summary>
	public sealed class HeadlessBuildResult
	{
		public string WorkbookPath;
		/// <summary>
		/// Holds one entry per primary-axis variable and element combination; it stays null if the
		/// build fails before values are captured.
		/// </summary>
		public List<HeadlessSeries> Series;
		public string[] PeriodLabels;          // ISO date string for end of each period, as text
		/// <summary>
		/// Copied from the phase-one build result, and only when that build succeeded.
		/// </summary>
		public bool OptimisationMacroNeeded;
		public string FailureReason;           // null when the build succeeded
		public List<string> Warnings = new List<string>();
	}

	public static class HeadlessWorkbookBuilder
	{
		/// <summary>
		/// allReportTimelines is passed straight to AddDuplicateReportNodes.
		/// </summary>
		public static HeadlessBuildResult BuildWorkbook(IProject project, string outputPath, bool allReportTimelines)
		{
			if (project == null)
				throw new ArgumentNullException("project");
			if (string.IsNullOrEmpty(outputPath))
				throw new ArgumentNullException("outputPath");

			HeadlessBuildResult result = new HeadlessBuildResult();

			// The template is checked before any option is changed, so an early failure leaves
			// global options untouched.
			XLTemplateBook template = ModelMakerOptions.Instance.TemplateBook;
			if (template == null || !template.IsOK)
				return Fail(result, "Excel template unavailable or invalid at '" + ModelMakerOptions.ExcelTemplateLocation + "': " + ModelMakerOptions.MostRecentTemplateIssue);

			// Dispose restores the previous options on every exit from this block, whether through
			// a Fail return, a normal return or an exception.
			using (new HeadlessOptionsScope(outputPath))
			{
				TimePeriod.ResetAlternateStartDates();

				ITimeNode primaryTime = project.TimeNode(TimeAxis.Primary);
				if (primaryTime == null)
					return Fail(result, "the model has no primary time axis");

				// If there is no StartDate standard node, one is created as a visible constant in
				// the inputs group.
				IEquationNode modelStart = project.FindStandardNode(StandardNameEnum.StartDate, true, false);
				if (modelStart == null)
				{
					modelStart = project.AddNewVariable();
					modelStart.Name = StandardNodeNames.StandardNameForNode(StandardNameEnum.StartDate);
					modelStart.IsConstant = true;
					modelStart.Visible = true;
					modelStart.StandardName = StandardNameEnum.StartDate;
					project.InputsGroup.Children.Add(modelStart);
				}
				// The int cast keeps only the whole-day part of the OLE Automation date, so any
				// time of day is dropped.
				modelStart.EquationOBXInternal = ((int)primaryTime.StartDate.ToOADate()).ToString();

				// Removing first stops duplicates from an earlier run piling up; the finally block
				// removes them again so the project never keeps them, even on failure.
				ExcelMaker.RemoveDuplicateReportNodes(project);
				ExcelMaker.AddDuplicateReportNodes(project, allReportTimelines);
				try
				{
					return buildAndCapture(project, result);
				}
				finally
				{
					ExcelMaker.RemoveDuplicateReportNodes(project);
				}
			}
		}

		private static HeadlessBuildResult buildAndCapture(IProject project, HeadlessBuildResult result)
		{
			using (FormulaConstancy.Use(FormulaConstancy.InUseOrWorkOut(project)))
			{
				return parseBuildAndCapture(project, result);
			}
		}

		private static HeadlessBuildResult parseBuildAndCapture(IProject project, HeadlessBuildResult result)
		{
			NativeModelConverter converter = new NativeModelConverter(null);
			NativeParser parser = new NativeParser(project);

			if (!parser.IsSourceFileValid)
				return Fail(result, "the model is not valid for building (NativeParser.IsSourceFileValid)");

			// A true result means the model must be rebuilt for array changes, so the build stops
			// here.
			if (parser.ParseFile(false))
				return Fail(result, "the model needs rebuilding to deal with changes to arrays");

			// The problems are stored on the project before the error check, so callers still see
			// every parse problem when the build fails.
			project.ProblemsFound = parser.ParseErrors;

			if (parser.HadErrorsDuringParsing)
			{
				IProblem first = parser.ParseErrors.FirstOrDefault();
				// Only the first problem appears in the failure message.
				return Fail(result, "parse errors: " + (first == null ? "(unknown)" : first.Message + " @ " + first.FriendlyWhere));
			}
			if (parser.SourceModel == null)
				return Fail(result, "Openbox could not scan the model (no source model after parsing)");

			// Embedded constants only produce warnings; they never stop the build.
			foreach (IProblem embedded in DiagramValidator.embeddedConstantProblems(parser.FormulasWithConstants,
				new List<string>(), project))
				result.Warnings.Add("embedded constant: " + embedded.Message);

			if (!converter.ReadFunctionsDimensionsOK(parser))
				return Fail(result, "could not read the parsed functions/dimensions");

			NativeModelConverter.Phase1BuildResult phase1 = converter.BuildWorkbookHeadless(
				ModelMakerOptions.Instance, project,
				ExcelMaker.GetHeaderNames(ModelMakerOptions.Instance.TemplateBook, project),
				parser.PrimaryInputEquivalents, parser.Dimensions, parser.TimeCompressionFactorVariables,
				"dd-mmm-yyyy");

			if (phase1.FailureReason != null)
				return Fail(result, phase1.FailureReason);

			result.OptimisationMacroNeeded = phase1.NeedsOptimisationMacros;

			// Values are read while the converter's workbook is still live, before the XML source
			// is written and the file saved.
			captureValues(project, converter, result);

			converter.WriteXmlSourceHeadless(project);
			// Only the InsightMaker source format saves and closes the book there; otherwise the
			// file still holds the build as it was before its last steps (dashboards, formatting).
			if (converter.WorkbookIsOpen)
				converter.Spreadsheet.Save();

			// This is read while the options scope is still active, before Dispose restores the
			// previous file name.
			result.WorkbookPath = ModelMakerOptions.Instance.OutputFileName;
			return result;
		}

		private static void captureValues(IProject project, NativeModelConverter converter, HeadlessBuildResult result)
		{
			List<HeadlessSeries> all = new List<HeadlessSeries>();
			List<string> noLocation = new List<string>();

			IWorkbook wb = converter.Spreadsheet;
			// The lock is held for every cell read below and released in the finally block, even
			// if a read throws.
			wb.WorkbookSet.GetLock();
			try
			{
				int periods = converter.TimePeriods[TimeAxis.Primary].NumberOfPeriods;
				ITimeNode time = project.TimeNode(TimeAxis.Primary);

				string[] labels = new string[periods];
				// Periods are 1-based but labels are 0-based: with 12 periods, labels[0..11] come
				// from EndOfPeriodX(1..12).
				for (int p = 1; p <= periods; p++)
					labels[p - 1] = time.EndOfPeriodX(p).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
				result.PeriodLabels = labels;

				// Dedupe name+type keys that share one ISourceModelVariable.
				HashSet<ISourceModelVariable> seen = new HashSet<ISourceModelVariable>();
				foreach (ISourceModelVariable item in converter.FunctionTree.Values)
				{
					// Variables on other axes are skipped, and so is any variable already seen
					// under another name-and-type key.
					if (item.MainAxis != TimeAxis.Primary || !seen.Add(item))
						continue;

					if (item.HasDimensions)
					{
						// A dimensioned variable gives one series for each element combination.
						foreach (MMElements elemComb in item.ElementCombinations())
							all.Add(captureOne(item, elemComb, periods, noLocation));
					}
					else
						all.Add(captureOne(item, new MMElements(), periods, noLocation));
				}
			}
			finally
			{
				wb.WorkbookSet.ReleaseLock();
			}

			if (noLocation.Count > 0)
			{
				// At most ten names are listed; with 13 missing, the first ten appear followed by
				// ", ...".
				string sample = string.Join(", ", noLocation.Take(10).ToArray());
				result.Warnings.Add(noLocation.Count + " variable(s) have no location in the workbook (values unavailable): "
					+ sample + (noLocation.Count > 10 ? ", ..." : ""));
			}
			result.Series = all;
		}

		private static HeadlessSeries captureOne(ISourceModelVariable item, MMElements elemComb, int periods, List<string> noLocation)
		{
			HeadlessSeries series = new HeadlessSeries();
			series.Name = item.Name;
			// Undimensioned variables get a null combination rather than an empty string.
			series.ElementCombination = elemComb.Count == 0 ? null : elemComb.ToString();
			series.Units = item.Units == null ? null : item.Units.ToString();
			series.IsConstant = item.IsConstant;
			series.IsCheck = item.IsCheck;
			series.IsAlert = item.IsAlert;
			series.Axis = 0;

			bool balance = item.IsBalance;
			// Balances are read from their closing location rather than their main one.
			IRange where = balance ? item.GetWhereClosingInExcel(elemComb) : item.GetWhereInExcel(elemComb);
			// With no location, the series keeps an empty Values array, and the name is recorded
			// for the warning.
			if (where == null)
			{
				noLocation.Add(item.Name + (series.ElementCombination == null ? "" : " [" + series.ElementCombination + "]"));
				series.Values = new double?[0];
				return series;
			}

			// A constant is read as a single cell, so Values, Errors and Text each have at most
			// one entry.
			if (item.IsConstant)
			{
				string err, text;
				double? one = readCell(where.Value, out err, out text);
				series.Values = new double?[] { one };
				if (err != null) series.Errors = new string[] { err };
				if (text != null) series.Text = new string[] { text };
			}
			else
			{
				double?[] values = new double?[periods];
				string[] errors = null;     // allocated on first error only
				string[] text = null;

				// The range is one row of `periods` cells starting at the top-left cell of where;
				// if Value is not a 2-D array (for example, a single-cell range), every value
				// stays null.
				object valueObject = where[0, 0, 0, periods - 1].Value;
				object[,] cells = valueObject as object[,];
				if (cells != null)
				{
					int n = cells.GetLength(1);
					// The loop is bounded by both the period count and the number of returned
					// columns, so a shorter range cannot overrun either array.
					for (int i = 0; i < periods && i < n; i++)
					{
						string err, t;
						values[i] = readCell(cells[0, i], out err, out t);
						if (err != null)
						{
							// The errors and text arrays are allocated only when first needed, at
							// full period length, with null in every other slot; if nothing goes
							// wrong they stay null.
							if (errors == null) errors = new string[periods];
							errors[i] = err;
						}
						if (t != null)
						{
							if (text == null) text = new string[periods];
							text[i] = t;
						}
					}
				}
				series.Values = values;
				series.Errors = errors;
				series.Text = text;
			}
			return series;
		}

		/// <summary>
		/// A null cell or ValueError.None gives null, and any other error gives NaN plus its
		/// literal. Doubles, ints and bools become numbers. Anything else is parsed with the
		/// invariant culture: "1,234" gives 1234, while the string "NaN" parses to NaN, is
		/// rejected, and comes back as text with a null value.
		/// </summary>
		private static double? readCell(object val, out string error, out string text)
		{
			error = null;
			text = null;
			if (val == null) return null;

			if (val is ValueError)
			{
				ValueError ve = (ValueError)val;
				if (ve == ValueError.None) return null;
				error = excelErrorLiteral(ve);
				return double.NaN;
			}
			if (val is double) return (double)val;
			if (val is int) return (double)(int)val;
			if (val is bool) return ((bool)val) ? 1d : 0d;

			double parsed;
			if (double.TryParse(val.ToString(), NumberStyles.Any, CultureInfo.InvariantCulture, out parsed)
				&& !double.IsNaN(parsed) && !double.IsInfinity(parsed))
				return parsed;

			string s = val as string;
			if (s != null)
				text = s;
			return null;
		}

		private static string excelErrorLiteral(ValueError valueError)
		{
			switch (valueError)
			{
				case ValueError.Null: return "#NULL!";
				case ValueError.Div0: return "#DIV/0!";
				case ValueError.Value:return "#VALUE!";
				case ValueError.Ref:  return "#REF!";
				case ValueError.Name: return "#NAME?";
				case ValueError.Num:  return "#NUM!";
				case ValueError.NA:   return "#N/A";
				// Any other error is built from its enum name, upper-cased and wrapped in "#" and
				// "!".
				default:              return "#" + valueError.ToString().ToUpperInvariant() + "!";
			}
		}

		/// <summary>
		/// Returns the same result object, so warnings gathered before the failure are kept.
		/// </summary>
		private static HeadlessBuildResult Fail(HeadlessBuildResult result, string why)
		{
			result.FailureReason = why;
			return result;
		}

		// ------------------------------------------------------------------
		// Saves and restores every ModelMakerOptions.Instance / static property this
		// build changes.
		// ------------------------------------------------------------------
		private sealed class HeadlessOptionsScope : IDisposable
		{
			private readonly SpreadsheetGear.FileFormat _oldSaveFormat;
			private readonly string _oldOutputFileName;
			private readonly SourceModelFormat _oldSourceModelFormat;
			private readonly bool _oldPowerBiTable;
			private readonly bool _oldReportExceptions;

			public HeadlessOptionsScope(string outputPath)
			{
				ModelMakerOptions options = ModelMakerOptions.Instance;
				_oldSaveFormat = options.SaveFormat;
				// If the getter throws, the old name is stored as empty, and Dispose then leaves
				// outputPath in place.
				try { _oldOutputFileName = options.OutputFileName; } catch (InvalidOperationException) { _oldOutputFileName = ""; }
				_oldSourceModelFormat = options.SourceModelFormat;
				_oldPowerBiTable = ModelMakerOptions.PowerBITable;
				_oldReportExceptions = ModelMakerOptions.ReportExceptions;

				// The build always saves as an Open XML workbook in ModelMaker source format, with
				// Power BI table output and exception reporting turned off.
				options.SaveFormat = SpreadsheetGear.FileFormat.OpenXMLWorkbook;
				options.OutputFileName = outputPath;
				options.SourceModelFormat = SourceModelFormat.ModelMaker;

				ModelMakerOptions.PowerBITable = false;
				ModelMakerOptions.ReportExceptions = false;
			}

			public void Dispose()
			{
				ModelMakerOptions options = ModelMakerOptions.Instance;
				// Values are restored in the reverse order of their capture.
				ModelMakerOptions.ReportExceptions = _oldReportExceptions;
				ModelMakerOptions.PowerBITable = _oldPowerBiTable;
				options.SourceModelFormat = _oldSourceModelFormat;
				if (!string.IsNullOrEmpty(_oldOutputFileName))
					options.OutputFileName = _oldOutputFileName;
				options.SaveFormat = _oldSaveFormat;
			}
		}
	}
}

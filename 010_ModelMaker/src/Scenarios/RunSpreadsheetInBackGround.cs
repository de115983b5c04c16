/*
 * Recalculates a workbook once per scenario on a private copy and reads named variable values from
 * each run. The constructor saves the workbook to an in-memory stream. Under the workbook set
 * lock, it also records the sheet and address of every primary- or secondary-axis variable and
 * element combination. CalculateResults returns an unstarted task, and running that task opens the
 * copy in a new manual-calculation workbook set. For each scenario the task writes the scenario
 * number into the CASE_ACTIVE cells, runs a full recalculation and waits for the end-calculate
 * event before reading results through ResultsOfOneModel. The completion flag is static, so all
 * instances share it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using FenbeRo;
using SpreadsheetGear;

namespace ModelMaker.Scenarios
{
    class RunSpreadsheetInBackGround
    {
        Stream _modelInMemory;

        /// <summary>
        /// Cleared before each full recalculation and set by the EndCalculate handler; being
        /// static, the same flag is seen by every instance and every workbook set that registered
        /// the handler.
        /// </summary>
        static bool _recalcFinished = false;

        Dictionary<NameAndElements, SheetNameAndAddress> variableToRangeMapping = new Dictionary<NameAndElements, SheetNameAndAddress>();

        public RunSpreadsheetInBackGround(IWorkbook bookToRun, ICollection<ISourceModelVariable> functionTree)
        {
            // The stream is taken before anything else, so the copy reflects the workbook as it is
            // at construction, and every scenario runs on this copy rather than on bookToRun.
            _modelInMemory = bookToRun.SaveToStream(FileFormat.OpenXMLWorkbook);

            try
            {
                // The lock is released in the finally block even if reading a variable's location
                // throws.
                bookToRun.WorkbookSet.GetLock();

                populateVariableToRangeMapping(bookToRun, functionTree);
            }
            finally
            {
                bookToRun.WorkbookSet.ReleaseLock();
            }


        }

        private void populateVariableToRangeMapping(IWorkbook bookToRun, ICollection<ISourceModelVariable> functionTree)
        {
            // A report line is the same variable under a second key of the function tree, so each
            // variable is taken once.
            foreach (var item in functionTree.Distinct())
            {
                // Only variables on the primary or secondary time axis get a mapping; all others
                // are left out of the results.
                if (item.MainAxis != TimeAxis.Primary && item.MainAxis != TimeAxis.Secondary)
                    continue;
                populateVariableToRangeMapping(bookToRun, item);
            }
        }

        private void populateVariableToRangeMapping(IWorkbook bookToRun, ISourceModelVariable item)
        {
            if (item.HasDimensions)
            {
                // A dimensioned variable gets one mapping entry per element combination; a
                // variable without dimensions gets a single entry with empty elements.
                foreach (var combination in item.ElementCombinations(null))
                {
                    populateVariableToRangeMapping(bookToRun, item, combination);
                }
            }
            else
                populateVariableToRangeMapping(bookToRun, item, new MMElements());
        }



        private void populateVariableToRangeMapping(IWorkbook bookToRun, ISourceModelVariable item, MMElements elemComb)
        {
            NameAndElements var = new NameAndElements(item.Name, elemComb, item.IsConstant);
            IRange range = item.GetWhereInExcel(elemComb, false);
            // A variable whose location cannot be found is reported through telemetry and skipped,
            // so its results are absent instead of the whole run failing.
            if (range == null)
            {
                Telemetry.SubmitIssue($"Could not find {item.Name} when calculating scenarios", null);
                return;
            }

            SheetNameAndAddress sh = new SheetNameAndAddress(range);
            // Dictionary.Add throws if the same name and element combination is mapped twice.
            variableToRangeMapping.Add(var, sh);
        }
        internal Task<IResultsOfModels> CalculateResults(List<int> casesToRun, List<int> scenariosToRun, List<string> caseNames, List<string> scenarioNames, int noOfPeriods)
        {
            // The task is created but not started; the caller must start it or await it after
            // starting.
            return new Task<IResultsOfModels>(() => privCalculateResults(casesToRun, scenariosToRun, caseNames, scenarioNames, noOfPeriods));
        }

        private IResultsOfModels privCalculateResults(List<int> casesToRun, List<int> scenariosToRun, List<string> caseNames, List<string> scenarioNames, int noOfPeriods)
        {
            IWorkbookSet wbs;


                // A new workbook set keeps the scenario recalculations apart from the set that
                // holds the original workbook.
                wbs = Factory.GetWorkbookSet();


            // Manual calculation means values change only at CalculateFull, and turning background
            // calculation off makes that recalculation run synchronously before EndCalculate is
            // handled.
            wbs.NeverRecalc = false;
            wbs.EndCalculate += NewBookSet_EndCalculate;
            wbs.BackgroundCalculation = false;
            wbs.Calculation = Calculation.Manual;
            IWorkbook wb = null;

            try
            {
                wbs.GetLock();
                wb = wbs.Workbooks.OpenFromStream(this._modelInMemory);

                ResultsOfModels res = new ResultsOfModels();
                foreach (var item in scenariosToRun)
                {
                    // Scenario indexes are used both to pick the name from scenarioNames and,
                    // through setScenarioChooser, as the value written to the workbook.
                    res.Add(scenarioNames[item], getResults(wb, item, variableToRangeMapping, noOfPeriods));
                }

                return res;
            }
            finally
            {
                // The copy is closed and the lock released even if a scenario fails part way
                // through.
                if (wb != null)
                    wb.Close();
                if (wbs != null)
                    wbs.ReleaseLock();
            }

        }

        private void NewBookSet_EndCalculate(object sender, EndCalculateEventArgs e)
        {
            _recalcFinished = true;
        }

        static IResultsOfOneModel getResults(IWorkbook newBook, int scenarioToRun, Dictionary<NameAndElements, SheetNameAndAddress> variableToRangeMapping, int noOfPeriods)
        {
            setScenarioChooser(newBook, scenarioToRun);

            // The flag is reset before recalculating, and the loop then polls every 10 ms with no
            // time limit until EndCalculate sets it.
            _recalcFinished = false;
            newBook.WorkbookSet.CalculateFull();

            while (!_recalcFinished)
            {
                Thread.Sleep(10);
            }

            return (new ResultsOfOneModel(newBook, variableToRangeMapping, noOfPeriods));
        }



        private static void setScenarioChooser(IWorkbook newBook, int scenarioToRun)
        {
            // The workbook must define the name CASE_ACTIVE. Both its cell and the cell below
            // receive the 1-based number, so scenario index 0 writes 1 into both.
            IRange caseActiveTop = newBook.Names["CASE_ACTIVE"].RefersToRange;
            IRange caseActiveNumber = caseActiveTop.Offset(1, 0);

            caseActiveTop.Value = scenarioToRun + 1;
            caseActiveNumber.Value = scenarioToRun + 1;


        }


    }

    /// <summary>
    /// Keeps a range as plain sheet name and address strings, so a location found in one workbook
    /// can be looked up again in the reopened copy.
    /// </summary>
    class SheetNameAndAddress
    {
        public SheetNameAndAddress(IRange range)
        {
            if (range == null) throw new ArgumentNullException(nameof(range));

            this.SheetName = range.Worksheet.Name;
            this.RangeAddress = range.Address;


        }
        public SheetNameAndAddress(string SheetName, string RangeAddress)
        {
            this.SheetName = SheetName;
            this.RangeAddress = RangeAddress;
        }

        public string SheetName { get; }
        public string RangeAddress { get;  }
    }
}

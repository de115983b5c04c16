using System;
using System.Linq;
using NetOffice.ExcelApi;
using FenbeRo;
using System.Runtime.InteropServices;

namespace DataImportExport
{

    /// <summary>
    /// Adds a copy of the current BI results to a dedicated table
    /// Allows us to run Openbox a number of times in succession without losing our scenarios
    /// Can also evaluate a dedicated worksheet tab (a 'Reporting Menu') and put the results in the table
    /// </summary>
    public class PowerBIScenarioManager
    {
       /// <summary>
       /// Header text of the extra first column in the collecting table, filled with the scenario
       /// label on every pasted row.
       /// </summary>
       private const string scenarioHeaderName = "Scenario";
       
       //  ————————————————————————————————————————————————————————————————————————————————— Public Methods —————————————————————————————————————————————————————————————————————————————————
        
        
        /// <summary>
        /// Hooked up to the Run button, this version presumes a scenario menu exists that must be found and applied before proceeding
        /// </summary>
        /// <param name="model">The model we will operate on</param>
        /// <returns>An error message, or an empty string if everything went well</returns>
        public static string RunScenarioAndCopyToScenarioTable(Workbook model)
        {
            // The chooser cell is the range the workbook name CASE_ACTIVE refers to; it is null
            // when that name is missing.
            using (Range scenarioChooserCell = findScenarioCell(model))
            {
                // a model may have the option to not have a scenario chooser (although we will)
                if (scenarioChooserCell == null)
                {
                    return "Could not find the scenario selection cell in the model. Please check this model was created by Openbox.";
                }
                object scenarioValue = scenarioChooserCell.Value;
                // The current chooser value is reused and no cell is passed, so the model is
                // recalculated with its scenario unchanged.
                return RunScenarioAndCopyToScenarioTable(model, null, scenarioValue);
            }
        }


        /// <summary>
        /// Finds the BI table and the table of all scenarios in the model, then copies the results across
        /// </summary>
        /// <param name="model">The model we will operate on</param>
        /// <returns>An error message, or an empty string if everything went well</returns>
        public static string RunScenarioAndCopyToScenarioTable(Workbook model, Range scenarioCell, object scenarioValue)
        {
            ListObject sourceBITable = findTableOfName(model, "tbl_PowerBiSourceTable",false,null);
            if (sourceBITable == null)
            {
                return "Could not find the PowerBI table in the model";
            }
            // The collecting table is created when missing, copying the source table's headers, so
            // the source table must be found first.
            ListObject tableOfAllScenarios = findTableOfName(model, "tbl_PowerBiTableAllScenarios",true, sourceBITable.HeaderRowRange);
            if (tableOfAllScenarios == null)
            {
                return "Could not find the table of all scenarios in the model";
            }

            //otherwise we have everything, do the main bit!
            return RunScenarioAndCopyToScenarioTable(sourceBITable, tableOfAllScenarios, scenarioCell, scenarioValue);

        }



        /// <summary>
        /// This method allows a model without a scenario selection cell, but instead expects a worksheet (eg Power BI) where the user must cahnge the source and run
        /// </summary>
        /// <param name="sourceBITable">The Table of BI results, expected to be called "tbl_PowerBiSourceTable"</param>
        /// <param name="tableOfAllScenarios">The Table where the results will be pasted</param>
        /// <param name="scenarioChooserCell">a REF to a cell that will contain the name/number of the scenario, this will be put in a header column in the results</param>
        /// <returns>An error message, or an empty string if everything went well</returns>
        public static string RunScenarioAndCopyToScenarioTable(ListObject sourceBITable, ListObject tableOfAllScenarios, Range scenarioChooserCell, object scenarioValue)
        {
            if (sourceBITable == null)
            {
                throw new ArgumentNullException("sourceBITable");
            }
            if (tableOfAllScenarios == null)
            {
                throw new ArgumentNullException("tableOfAllScenarios");
            }

            // Writing the scenario value before recalculating makes the copied results reflect
            // that scenario.
            if (scenarioChooserCell != null)
            {
                scenarioChooserCell.Value = scenarioValue;
            }

            //must recalculate the powerBI table in case we set scenarioChooserCell
            // the pivot table on this table will use the new scenario
            if (!recalculate(sourceBITable))
            {
                return "There was a problem accessing Excel and recalculating the workbook.";
            }

            Range BITableDataRange = null;
            Range firstFreeCell = null;

            try
            {
                
                //get the data range of the BI table:
                BITableDataRange = dataRangeOfTable(sourceBITable);
                //find the first free cell of the results table:
                firstFreeCell = getFirstCellInFirstFreeRow(tableOfAllScenarios);
                // put the data in the scenario table:
                //copy data range of tbl_PowerBiSourceTable
                //needs to be a copy so that we paste and UNLINK it from the source table
                BITableDataRange.Copy();

                // now paste values, offset by one column to leave the first column for the scenario
                pasteValuesIntoTable(firstFreeCell.Offset(0, 1));

                // paste the single value into the first (offset) column in all rows
                if (!pasteScenarioValuesInFirstColumn(firstFreeCell, BITableDataRange, scenarioValue))
                {
                    return "There was a problem pasting the results into the scenarios table";
                }

                // extend the scenario table over the bit we just filled in
                if (!resizeTableToFit(tableOfAllScenarios))
                {
                    return "Unexpected problem resizing the table columns. You may be able to do this manually.";
                }

                return "";

            }
            catch (COMException)
            {
                // Any COM failure in these steps ends up here, and earlier scenario rows may
                // already have been written.
                return "Openbox could not access Excel. It may be busy or have a dialogue box open.";  //possibly a dialogue box is open!!? (rare)
            }
            finally
            {
                if (BITableDataRange != null)
                {
                    DummyMarshal.ReleaseCOMObject(BITableDataRange);
                }
                if (firstFreeCell != null)
                {
                    DummyMarshal.ReleaseCOMObject(firstFreeCell);
                }
            }
        }



        //  ————————————————————————————————————————————————————————————————————————————— Private Methods —————————————————————————————————————————————————————————————————————————————————

       
        //  ——————————————————————————————— Command pasting backs —————————————————————————————
        
        
        /// <summary>
        /// pastes the copied values and number formats, starting at the given cell, with Excel alerts switched off
        /// </summary>
        /// <param name="firstFreeCell">The Top-Left cell that marks where the values to be pasted start</param>
        private static void pasteValuesIntoTable(Range firstFreeCell)
        {
            // Only clears DisplayAlerts if it was on, and only sets it back then, so a setting
            // that was already off is left untouched.
            Application application = null;
            try
            {
                application = firstFreeCell.Application;
                bool displayAlerts = application.DisplayAlerts;
                if (displayAlerts)
                {
                    application.DisplayAlerts = false;
                }

                firstFreeCell.PasteSpecial(NetOffice.ExcelApi.Enums.XlPasteType.xlPasteValuesAndNumberFormats);

                if (displayAlerts)
                {
                    application.DisplayAlerts = true;
                }
                // A COMException during the paste is swallowed, so callers cannot tell whether
                // anything was pasted; alerts may also stay off.
                return;
            }
            catch (COMException)
            {
            }
            finally
            {
                if (application != null)
                {
                    DummyMarshal.ReleaseCOMObject(application);
                }
            }
        }


        /// <summary>
        /// Writes the one scenario value into every cell of a column as tall as the copied block,
        /// starting at the first free cell.
        /// </summary>
        private static bool pasteScenarioValuesInFirstColumn(Range firstFreeCell, Range rangeToCopy, object scenarioValue)
        {
            Range rangeRows = null;
            int rows;
            try
            {
                rangeRows = rangeToCopy.Rows;
                rows = rangeRows.Count;
 
            }
            catch (COMException)
            {
                return false;
            }
            finally
            {
                if (rangeRows != null)
                {
                    DummyMarshal.ReleaseCOMObject(rangeRows);
                }
            }

            Range vertRange = null;
            
            try
            {
                vertRange = firstFreeCell.Resize(rows);

                vertRange.Value = scenarioValue;
            }
            catch (COMException)
            {
                return false;
            }
            finally
            {
                if (vertRange != null)
                {
                    DummyMarshal.ReleaseCOMObject(vertRange);
                }
            }

            return true;
        }

        // returns a Range, row(?) values, each offset by 1 to account for headers to the BI Table we are pasting
        private static Range dataRangeOfTable(ListObject sourceBITable)
        {
            Range headerRowRange = null;
            Range range = null;
            Range rangeRows = null;
            Range resizedRange = null;

            try
            {
                headerRowRange = sourceBITable.HeaderRowRange;
                range = sourceBITable.Range;
                int headerCount = headerRowRange.Rows.Count;
                rangeRows = range.Rows;
                int count = rangeRows.Count;

                // take into account how many tiers there are on the row
                resizedRange = range.Resize(count - headerCount);
                // The offset range is a fresh COM object and is not released in the finally block,
                // unlike the resized range it comes from.
                return resizedRange.Offset(1);
                
            }
            catch (COMException)
            {
                return null;
            }
            finally
            {
                if (headerRowRange != null)
                {
                    DummyMarshal.ReleaseCOMObject(headerRowRange);
                }
                if (range != null)
                {
                    DummyMarshal.ReleaseCOMObject(range);
                }
                if (rangeRows != null)
                {
                    DummyMarshal.ReleaseCOMObject(rangeRows);
                }
                if (resizedRange != null)
                {
                    DummyMarshal.ReleaseCOMObject(resizedRange);
                }
            }
        }


        /// <summary>
        /// CurrentRegion grows to include contiguous cells just pasted beneath or beside the table.
        /// </summary>
        private static bool resizeTableToFit(ListObject tableOfAllScenarios)
        {
            Range currentRegion = null;
            try
            {
                currentRegion = tableOfAllScenarios.Range.CurrentRegion;
                tableOfAllScenarios.Resize(currentRegion);
                return true;
            }
            catch (COMException)
            {
                return false;
            }
        }
            
            
            
        //  ——————————————————————————————— Command Controlled Calculate —————————————————————————————
            

        // gets the top left cell of the first empty region below our scenario results
        private static Range getFirstCellInFirstFreeRow(ListObject tableOfAllScenarios)
        {

            Range lastCell = null;
            try
            {
                // after we have paste the results in the table the last cell in the table should be the last populated cell
                lastCell = getLastCellOfTable(tableOfAllScenarios, false);
                // we need the next free cell
                return lastCell.Offset(1, -lastCell.Column + 1);

            }
            catch (COMException)
            {
                return null;
            }
        }



        // gets the last cell of an identified table
        // if last column is specified having found the blank row at the bottom of the table, returns the end cell for that row (eg offsetting by columns withing the table)
        private static Range getLastCellOfTable(ListObject tableOfAllScenarios, bool lastColumn)
        {
            Range tableRange = null;
            Range lastCell = null;
            try
            {
                // now get the range of the newly packed table
                tableRange = tableOfAllScenarios.Range;
                // first find the last filled row below the header; with no results in our table yet, that is the header
                lastCell = tableRange.Cells[1, 1];
                if (lastCell.Offset(1, 0).Value != null)
                {
                    lastCell = lastCell.End(NetOffice.ExcelApi.Enums.XlDirection.xlDown);
                }
                if (lastColumn)
                {
                    int tableColumns = tableRange.Columns.Count;
                    return lastCell.Offset(0, tableColumns -1);
                }
                return lastCell;
            }
            catch (COMException)
            {
                return null;
            }
        }




        /// <summary>
        /// Recalculates the whole application, not just this table, so every open workbook is
        /// calculated.
        /// </summary>
        private static bool recalculate(ListObject tableObj)
        {
            using (Application application = tableObj.Application)
            {
                try
                {
                    application.Calculate();
                    return true;
                }
                catch (COMException)
                {
                    //seems to be a generic error on calculate - not sure this will ever happen except on dialogue
                    return false;
                }
            }
        }



        // method will never return null, unless it doesn't exist (the caller checks for that)
        private static Name findNameByName(string nameOfName, Names names)
        {
            Name selectedName = null;
            try
            {
                selectedName = names[nameOfName, null, null];
            }
            catch (COMException)
            {
                return null;
            }
            return selectedName;
        }
        
        
        
        
        
        //  ——————————————————————————————— Scenario Applying —————————————————————————————
        
        
        
        
        private static Range findScenarioCell(Workbook model)
        {
            Name scenarioSelector = findNameByName("CASE_ACTIVE", model.Names);

            if (scenarioSelector == null)
            {
                return null;
            }
            else
            {
                
                return scenarioSelector.RefersToRange;
            }
        }



        //  ————————————————— Table Finding and Making _______________
        

        
        private static ListObject findTableOfName(Workbook model, string tableName, bool createIfDoesNotExist, Range oldHeaderRange)
        {
            // Creating a table needs headers to copy, so a missing header range is rejected before
            // any searching.
            if (createIfDoesNotExist && oldHeaderRange == null)
            {
                throw new ArgumentException();
            }

            Sheets sheets = model.Worksheets;
           
            // Workbook.Worksheets can yield non-Worksheet items, so anything that is not a
            // Worksheet is skipped.
            foreach(object o in sheets)
            {
                Worksheet sheet = o as Worksheet ;
                if (sheet != null)
                {
                    ListObject foundTable = findTableIfOnSheet(sheet,tableName);
                    if (foundTable != null)
                    {
                        return foundTable;
                    }

                }
            }

            // getting all the way down here means we didn't find  the table
            if (createIfDoesNotExist)
            {
                return createdTable(model, tableName, oldHeaderRange);
            }
            
            return null;
        }


        /// <summary>
        /// Builds the new table on a new sheet: "Scenario" in A1, the source headers copied from B1
        /// rightwards.
        /// </summary>
        private static ListObject createdTable(Workbook model, string tableName, Range oldHeaderRange)
        {
            Worksheet sheet = null;
            Range firstCell = null;
            ListObjects newSheetTablelObjects = null;

            try
            {
                sheet = model.Worksheets.Add() as Worksheet;
                firstCell = sheet.Range("B1");
                
                oldHeaderRange.Copy(firstCell);
                
                int totalColumns = oldHeaderRange.Columns.Count+1;
                Range htCell = sheet.Range("A1");
                htCell.Value = scenarioHeaderName;
                newSheetTablelObjects = sheet.ListObjects;
                
                // initiales tables with the header row
                ListObject newTable = newSheetTablelObjects.Add(NetOffice.ExcelApi.Enums.XlListObjectSourceType.xlSrcRange, htCell.Resize(1, totalColumns), null, NetOffice.ExcelApi.Enums.XlYesNoGuess.xlYes);
                newTable.Name = tableName;
                
                return newTable;
            }
            catch (COMException)
            {
                return null;
            }
        }


        private static ListObject findTableIfOnSheet(Worksheet tSheet, string tableName)
        {
            ListObjects sheetTableObjects = tSheet.ListObjects;

            // Uses a LINQ check instead of Count to learn whether the sheet has any tables.
            if (!sheetTableObjects.Any())
            {
                // the ListObject interface does not support counts, just a yes-no in foreach
                return null;
            }
            
            try
            {
                return anyTablesHaveName(sheetTableObjects, tableName);
            }
            catch (COMException)
            {
                return null;
            }
        }


        private static ListObject anyTablesHaveName(ListObjects sheetTableObjects, string tableName)
        {
            foreach (ListObject table in sheetTableObjects)
            {
                if (table.Name == tableName)
                {
                    return table;
                }
            }
            return null;
        }
    }
}

/*
 * Colours rows on input sheets, input table sheets and the sheet named "InpC" to mark them as new
 * or modified (green) or deleted (red), and gives each marked row a named range built from a
 * prefix and its row number. Marking is done on request for a selection, or automatically through
 * worksheet change handlers that WireUpSheetChangeEvents attaches and
 * unwireUpSheetChangeEventsForOBXSheets removes. Both paths go through fillExcelRowColor, which
 * hands the first cell of each selected row to setRowColor. The colour is read and written only on
 * the cells from column A up to the column before ModelMakerOptions.Instance.InputNameColumn. All
 * state is static and shared by every workbook.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Linq;
using NetOffice.ExcelApi;
using ExcelManager;
using FenbeRo;

namespace ModelMaker
{
    public sealed class ExcelChangeMarker
    {
        /// <summary>
        /// Prefixes for the per-row names; setRowColor appends an underscore and the row number, so
        /// row 12 gets "obxUserGreen_12" or "obxUserRed_12".
        /// </summary>
        public const string NEWMODIFIEDROWINSTANCENAME = "obxUserGreen";
        public const string DELETEDROWINSTANCENAME = "obxUserRed";

        /// <summary>
        /// Holds each range only while privSetRowColor writes its colour; cellsChange skips any
        /// Target found in this list.
        /// </summary>
        private static List<NetOffice.ExcelApi.Range> _changesBeingProcessed =
            new List<NetOffice.ExcelApi.Range>();

        /// <summary>
        /// Ranges recorded per workbook by noteChangedCellOnNonOBXSheet and read back by
        /// RangesChangedOnNonOBXSheets.
        /// </summary>
        private static Dictionary<Workbook, List<Range>> _rangeChangedNonOBXSheet =
            new Dictionary<Workbook, List<Range>>();

        /// <summary>
        /// Returns a message for the user, or an empty string when the rows were processed or lie
        /// above the first markable row.
        /// </summary>
        public static string FillExcelRowColorForSelection(NetOffice.ExcelApi.Range selectedRange,
                                                     UserChangesType rowType,
                                                     bool toggleColours)
        {
            if (selectedRange == null)
            {
                return "You need to select a range of cells.";
            }

            if (IsOnOpenboxSheet(selectedRange))
            {
                return fillExcelRowColor(rowType, selectedRange, toggleColours);
            }
            else
            {
                return "The sheet you are on is not one that was created by Openbox. You cannot apply Openbox marking to it.";
            }
        }

        /// <summary>
        /// rng is an entire row, so Resize(1, lastCol) starts at column A; with InputNameColumn 5
        /// the block is columns A to D of that row.
        /// </summary>
        private static void privSetRowColor(NetOffice.ExcelApi.Range rng, int colorIndex)
        {
            int lastCol = ModelMakerOptions.Instance.InputNameColumn - 1;
            NetOffice.ExcelApi.Range effectedRange = rng.Resize(1, lastCol);
            _changesBeingProcessed.Add(effectedRange);
            // Zero goes to ColorIndex, while any other value is written to Color as an OLE colour
            // such as the one setRowColor gets from ColorTranslator.ToOle.
            if (colorIndex == 0)
                effectedRange.Interior.ColorIndex = colorIndex;
            else
                effectedRange.Interior.Color = colorIndex;
            _changesBeingProcessed.Remove(effectedRange);
        }

        private static void SetRowColor(NetOffice.ExcelApi.Range rng, int colorIndex)
        {
            ExcelTrier.tryExcelAction(() => 
                             privSetRowColor(rng, colorIndex), true, true);
        }

        /// <summary>
        /// Looks only at the worksheet that holds the range, not at where the range lies on it.
        /// </summary>
        public static bool IsOnOpenboxSheet(NetOffice.ExcelApi.Range selectedRange)
        {
            return IsOpenboxSheet(selectedRange.Worksheet);
        }

        /// <summary>
        /// The sheet counts if SheetGroupLink reports an input sheet or input table sheet, or else
        /// if its name is exactly "InpC" (case-sensitive).
        /// </summary>
        public static bool IsOpenboxSheet(Worksheet tSheet)
        {
            MMSheetType eType = SheetGroupLink.ModelMakerSheetType(tSheet);
            if (eType == MMSheetType.InputSheet || eType == MMSheetType.InputSheetTable)
                return true;

            return IsInpCSheet(tSheet);
        }

        private static bool IsInpCSheet(Worksheet tSheet)
        {
            return (tSheet.Name == "InpC");
        }

        /// <summary>
        /// Marks each row of the selection green with toggling on, so rows that are already green
        /// are cleared instead. Each row goes through FillExcelRowColorForSelection separately, and
        /// its message is discarded; an empty selection does nothing.
        /// </summary>
        public static void MarkSelectionAsNewOrModified(Application xlApp)
        {
            NetOffice.ExcelApi.Range selected = xlApp.Selection as NetOffice.ExcelApi.Range;
            if (selected == null  || Convert.ToInt64(selected.CountLarge) == 0) return;
            NetOffice.ExcelApi.Range rows = selected.Rows;
            for (int i = 1; i <= rows.Count; ++i)
                FillExcelRowColorForSelection(selected.Cells[i, 1], UserChangesType.NewModified, true);
        }

        private static void wireUpSheetChangeEvent(Worksheet tSheet)
        {
            // Event subscription adds the handler again each time it is called, so a sheet wired
            // twice runs cellsChange twice per change.
            tSheet.ChangeEvent += cellsChange;
        }

        private static void unWireUpSheetChangeEvent(Worksheet tSheet)
        {
            tSheet.ChangeEvent -= cellsChange;
        }

        /// <summary>
        /// Automatic marking only applies NewModified without toggling, so editing a row that is
        /// already green leaves it green.
        /// </summary>
        private static void cellsChange(Range Target)
        {
            if (ModelMakerOptions.MarkExcelChangesAutomatically && !_changesBeingProcessed.Contains(Target))
                fillExcelRowColor(UserChangesType.NewModified, Target, false);
        }

        private static void noteChangedCellOnNonOBXSheet(Range target)
        {
            // Each list is keyed by the workbook that is the sheet's parent; a list is created the
            // first time that workbook is seen.
            Workbook book = target.Worksheet.Parent as Workbook;
            if (!_rangeChangedNonOBXSheet.ContainsKey(book))
                _rangeChangedNonOBXSheet.Add(book, new List<Range>());
            _rangeChangedNonOBXSheet[book].Add(target);
        }

        /// <summary>
        /// Returns the stored list itself when one exists; otherwise a new empty list that is not
        /// stored.
        /// </summary>
        internal static List<Range> RangesChangedOnNonOBXSheets(Workbook book)
        {
            if (_rangeChangedNonOBXSheet.ContainsKey(book))
                return _rangeChangedNonOBXSheet[book];
            return new List<Range>();
        }

        /// <summary>
        /// Leaves quietly if the sheets cannot be fetched; entries that are not worksheets are
        /// skipped, and only sheets that pass IsOpenboxSheet are unwired.
        /// </summary>
        public static void unwireUpSheetChangeEventsForOBXSheets(Workbook wb)
        {
            NetOffice.ExcelApi.Sheets wSheets = null;
            try
            {
                wSheets = ExcelTrier.tryGetworksheets(wb, false);
            }
            catch (OfficeException) // we are not able to connect to Excel.
            {
                return;
            }
            foreach (Object o in wSheets)
            {
                if ((o as NetOffice.ExcelApi.Worksheet) != null)
                {
                    Worksheet tempSheet = (o as NetOffice.ExcelApi.Worksheet);
                    if (IsOpenboxSheet(tempSheet))
                    {
                        ExcelChangeMarker.unWireUpSheetChangeEvent(tempSheet);
                    }
                }
            }
        }

        /// <summary>
        /// A null workbook throws. If the sheet collection or its count cannot be read, the user is
        /// alerted and nothing is wired. An OfficeException during the loop is swallowed silently,
        /// while a COMException alerts the user; sheets wired before either exception stay wired.
        /// </summary>
        public static void WireUpSheetChangeEvents(Workbook updatedBook)
        {
            if (updatedBook == null)
                throw new ArgumentNullException("updatedBook");

            NetOffice.ExcelApi.Sheets wSheets = null;
            int? iSheets = null;
            try
            {
                wSheets = ExcelTrier.tryGetworksheets(updatedBook, false);
                if (wSheets == null)
                {
                    Messaging.ShowAlert("There was a problem connecting to Excel to mark changes in this workbook. Openbox may not mark all changes. We suggest closing and reopening the workbook.");
                    return;
                }
                iSheets = ExcelTrier.tryExcelFunction(() => wSheets.Count, false, false);
                if (iSheets == null)
                {
                    Messaging.ShowAlert("There was a problem connecting to Excel to mark changes in this workbook. Openbox may not mark all changes. We suggest closing and reopening the workbook.");
                    return;
                }
                // The index starts at 1, as the sheet collection is indexed from one.
                for (int i = 1; i <= iSheets; ++i)
                {
                    // Each sheet is fetched on its own, so a sheet that cannot be read, or is not
                    // a worksheet, yields null and is skipped while the loop continues.
                    Worksheet tempSheet = ExcelTrier.tryExcelFunction(() => (wSheets[i] as NetOffice.ExcelApi.Worksheet), 
                                                                false, false) as Worksheet; 
                    if (tempSheet != null && IsOpenboxSheet(tempSheet))
                    {
                        wireUpSheetChangeEvent(tempSheet);
                    }
                }
            }
            catch (OfficeException) // we are not able to connect to Excel.
            { }
            catch (COMException) // we are not able to connect to Excel.
            {
                Messaging.ShowAlert("There was a problem connecting to Excel to mark changes in this workbook. Openbox may not mark all changes. We suggest closing and reopening the workbook.");
            }
        }

        /// <summary>
        /// Works through every area of the range and the first cell of each row in it. setRowColor
        /// as written returns an empty string, so every row of every area is processed and the
        /// result is empty.
        /// </summary>
        private static string fillExcelRowColor(UserChangesType rowType,
                                                NetOffice.ExcelApi.Range selectedRange,
                                                bool toggleColours)
        {
            // Only the range's top row is tested, so a selection that starts above the limit is
            // ignored in full, even for rows below it.
            if (tooHighOnSheet(selectedRange))
                return "";

            using (NetOffice.ExcelApi.Areas areas = selectedRange.Areas)
            {
                foreach (Range area in areas)
                {
                    NetOffice.ExcelApi.Range rows = area.Rows;
                    for (int i = 1; i <= rows.Count; ++i)
                    {
                        NetOffice.ExcelApi.Range cellToHighlight = rows.Cells[i, 1];
                        string setRowColorResult = setRowColor(rowType, cellToHighlight, toggleColours);
                        if (!String.IsNullOrEmpty(setRowColorResult))
                            return setRowColorResult;
                    }
                }
            }
            return "";
        }

        private static bool tooHighOnSheet(NetOffice.ExcelApi.Range selectedRange)
        {
            // With FirstInputFunctionRow 10, a range starting on row 8 is too high and one
            // starting on row 10 is not; "InpC" uses the template book's FirstDifferenceRowInpC
            // instead.
            int hRow = selectedRange.Row;
            bool isOnInpCSheet = IsInpCSheet(selectedRange.Worksheet);
            return isOnInpCSheet ? hRow < ModelMakerOptions.Instance.TemplateBook.FirstDifferenceRowInpC
                                 : hRow < ModelMakerOptions.Instance.FirstInputFunctionRow;
        }

        private static string setRowColor(UserChangesType rowType,
                                          NetOffice.ExcelApi.Range cellToHighlight,
                                          bool toggleColours)
        {
            // Both names are built every time, because either branch may delete the name that
            // belongs to the other colour.
            string greenInstanceName = $"{NEWMODIFIEDROWINSTANCENAME}_{cellToHighlight.Row}";
            string redInstanceName = $"{DELETEDROWINSTANCENAME}_{cellToHighlight.Row}";
            switch (rowType)
            {
                case UserChangesType.NewModified:
                    // A row that is already green is cleared to colour 0 and loses its green name,
                    // but only when toggling. Any other row becomes green, loses any red name and
                    // gets a green name, so a red row switches to green.
                    if (GetRowColor(cellToHighlight.EntireRow) == ColorTranslator.ToOle(ExcelEditor.NEWMODIFIEDROW))
                    {
                        if (toggleColours)
                        {
                            SetRowColor(cellToHighlight.EntireRow, 0);
                            NamedRangeHelper.DeleteExcelNamedRange(greenInstanceName,
                                                                      cellToHighlight.EntireRow.Cells[1, 1]);
                        }
                    }
                    else
                    {
                        SetRowColor(cellToHighlight.EntireRow, ColorTranslator.ToOle(ExcelEditor.NEWMODIFIEDROW));
                        NamedRangeHelper.DeleteExcelNamedRange(redInstanceName,
                                                                  cellToHighlight.EntireRow.Cells[1, 1]);
                        NamedRangeHelper.InsertExcelNamedRange(greenInstanceName,
                                                                  cellToHighlight.EntireRow.Cells.Cells[1, 1]);
                    }
                    break;
                case UserChangesType.Deleted:
                    // Mirrors the NewModified case: red rows are cleared only when toggling, and
                    // any other row becomes red with its green name replaced by a red one.
                    if (GetRowColor(cellToHighlight.EntireRow) == ColorTranslator.ToOle(ExcelEditor.DELETEDROW))
                    {
                        if (toggleColours)
                        {
                            SetRowColor(cellToHighlight.EntireRow, 0);
                            NamedRangeHelper.DeleteExcelNamedRange(redInstanceName,
                                                                  cellToHighlight.EntireRow.Cells[1, 1]);
                        }
                    }
                    else
                    {
                        SetRowColor(cellToHighlight.EntireRow, ColorTranslator.ToOle(ExcelEditor.DELETEDROW));
                        NamedRangeHelper.DeleteExcelNamedRange(greenInstanceName,
                                                              cellToHighlight.EntireRow.Cells[1, 1]);
                        NamedRangeHelper.InsertExcelNamedRange(redInstanceName,
                                                              cellToHighlight.EntireRow.Cells[1, 1]);
                    };
                    break;
            }
            return "";
        }

        /// <summary>
        /// Reads the Color of the same block of cells that privSetRowColor colours; if the read
        /// fails, GetValueOrDefault gives 0.
        /// </summary>
        private static int GetRowColor(NetOffice.ExcelApi.Range rng)
        {
            int lastCol = ModelMakerOptions.Instance.InputNameColumn - 1;
            return ExcelTrier.tryExcelFunction(() =>
                                         Convert.ToInt32(rng.Resize(1, lastCol).Interior.Color), true, true)
                                  .GetValueOrDefault();
        }
    }
}

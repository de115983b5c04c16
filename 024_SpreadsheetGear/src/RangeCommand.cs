/*
 * Defines undoable editing commands that act on a target range. Each command stores its arguments
 * when it is built and applies them in Execute, or in DoWorkAsync when it may need to ask the user
 * first. Each command reports a DisplayText label and a set of CommandRangeUndoFlags, which
 * selects the kinds of range state the base command keeps so the change can be undone. Commands
 * override ModifiedRange when the cells they change are not the target range. Every conditional
 * format command calls the shared RefreshFormatCondition before it reads or changes its stored
 * condition. Most setter-based commands record in a private Changes bit mask which properties were
 * set, so Execute writes only those.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using SpreadsheetGear;
using SpreadsheetGear.Shapes;
using SpreadsheetGear.Commands;
using System.Diagnostics;

/// <summary>
/// Shared base for every command below. It gives nested commands the worksheet cast to 澕, the
/// inherited UIManager, a lookup that replaces a stored conditional format with the one the range
/// holds now, and a helper that removes one border edge.
/// </summary>
internal abstract class RangeCommand
    : CommandRange
{
    internal RangeCommand(IRange range)
        : base(range)
    {
    }

    /// <summary>
    /// Casts the range's worksheet to 澕 with a direct cast, so a worksheet of any other type throws
    /// InvalidCastException instead of returning null. ListIndexEntryCommand calls 贼(false) on the
    /// result before it changes a control's list index.
    /// </summary>
    internal 澕 GetWorksheetImpl()
    {
        return (澕)Range.Worksheet;
    }

    /// <summary>
    /// Exposes the inherited UIManager as 絜 to nested commands. EntryCommand awaits its 訧 call with
    /// the validation prompt wrapper when an invalid entry must be shown to the user.
    /// </summary>
    internal 絜 GetUIManager()
    {
        return UIManager;
    }

    /// <summary>
    /// Looks the condition up again in Range.FormatConditions, using the key returned by its 鍦
    /// method. It writes the object found there back through the ref parameter and also returns it.
    /// Callers pass their own field, so afterwards the field and the return value are the same
    /// object and later lines use it. The argument must be a 澕.CellAddress.FormatConditionItem for
    /// the lookup to work, because the as cast yields null for any other type.
    /// </summary>
    protected IFormatCondition RefreshFormatCondition(ref IFormatCondition formatCondition)
    {
        澕.CellAddress.FormatConditionItem item = formatCondition as 澕.CellAddress.FormatConditionItem;
        // The indexer's result replaces the caller's reference, so the object captured when the
        // command was built is never changed directly. Every change goes to whatever the
        // collection holds under that key at the time of the call.
        formatCondition = Range.FormatConditions[item.鍦()];
        item = formatCondition as 澕.CellAddress.FormatConditionItem;
        // 訧(true) is called on every refresh. That includes refreshes made only to read AppliesTo
        // for ModifiedRange, so reading ModifiedRange also has this effect.
        item.訧(true);
        return formatCondition;
    }

    /// <summary>
    /// Removing a border here means setting its LineStyle to LineStyle.None. BordersCommand calls
    /// this on the facing edge of the rows or columns just outside each area of the range.
    /// </summary>
    private void ClearBorder(IBorder border)
    {
        border.LineStyle = LineStyle.None;
    }

    /// <summary>
    /// Adds one comment with the stored text to the range. Undo keeps only comment state, and the
    /// created comment is kept so the caller can read it back after the command has run.
    /// </summary>
    internal class InsertCommentCommand : RangeCommand
    {
        internal InsertCommentCommand(IRange range, string text)
            : base(range)
        {
            this.text = text;
        }

        /// <summary>
        /// Returns null until Execute has run. After that it returns the comment that
        /// Range.AddComment returned on the latest run.
        /// </summary>
        internal IComment GetComment()
        {
            return comment;
        }

        public override string DisplayText
        {
            get
            {
                return "Insert Comment";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.Comments;
            }
        }

        protected override bool Execute()
        {
            // The returned comment overwrites the field, so after each run it refers to the
            // comment made by that run.
            comment = Range.AddComment(text);
            return true;
        }

        private IComment comment;
        private string text;
    }

    /// <summary>
    /// Adds one conditional format to the range's FormatConditions, built from the stored type,
    /// operator and two formula strings. Undo keeps only conditional format state.
    /// </summary>
    internal class AddFormatConditionCommand : RangeCommand
    {
        internal AddFormatConditionCommand(IRange range, IRange appliesTo, FormatConditionType type, FormatConditionOperator conditionOperator, string formula1, string formula2)
            : base(range)
        {
            this.appliesTo = appliesTo;
            this.type = type;
            this.conditionOperator = conditionOperator;
            this.formula1 = formula1;
            this.formula2 = formula2;
        }

        /// <summary>
        /// Null before Execute. After a run it is the condition that FormatConditions.Add returned,
        /// which callers can then configure through the other conditional format commands.
        /// </summary>
        internal IFormatCondition GetFormatCondition()
        {
            return formatCondition;
        }

        public override string DisplayText
        {
            get
            {
                return "Add Conditional Format";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            // Both formula strings are passed exactly as given. With an operator such as Between,
            // formula1 and formula2 are the two bounds. With a single-value operator such as
            // Greater, only formula1 is the value compared.
            formatCondition = Range.FormatConditions.Add(type, conditionOperator, formula1, formula2);
            return true;
        }

        private IRange appliesTo;
        private IFormatCondition formatCondition;
        private FormatConditionType type;
        private FormatConditionOperator conditionOperator;
        private string formula1;
        private string formula2;
    }

    /// <summary>
    /// Extends the source range into destination with the chosen AutoFillType. Undo keeps formats,
    /// values, hyperlinks, merge state, validation and conditional formats, covering every kind of
    /// cell state that the fill can write into destination.
    /// </summary>
    internal class AutoFillCommand : RangeCommand
    {
        internal AutoFillCommand(IRange range, IRange destination, AutoFillType fillType)
            : base(range)
        {
            this.destination = destination;
            this.fillType = fillType;
        }

        public override string DisplayText
        {
            get
            {
                return "Auto Fill";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.Formats | CommandRangeUndoFlags.Values | CommandRangeUndoFlags.Hyperlinks | CommandRangeUndoFlags.MergeState | CommandRangeUndoFlags.Validation | CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            // CheckSingleRange runs before AutoFill, so its check happens before any cell in
            // destination is written.
            CheckSingleRange();
            Range.AutoFill(destination, fillType);
            return true;
        }

        /// <summary>
        /// Reports destination rather than the source as the changed cells, because AutoFill writes
        /// into destination.
        /// </summary>
        public override IRange ModifiedRange
        {
            get
            {
                return destination;
            }
        }

        private IRange destination;
        private AutoFillType fillType;
    }

    /// <summary>
    /// Filters one column of the range's AutoFilter by one or two criteria joined by
    /// filterOperator. Undo keeps only AutoFilter state.
    /// </summary>
    internal class AutoFilterCommand : RangeCommand
    {
        internal AutoFilterCommand(IRange range, int field, object criteria1, object criteria2, AutoFilterOperator filterOperator)
            : base(range)
        {
            this.field = field;
            this.criteria1 = criteria1;
            this.criteria2 = criteria2;
            this.filterOperator = filterOperator;
            // Turns off reselection, so undoing or redoing the filter does not select the range
            // again and the user's current selection stays where it is.
            ReselectOnUndoRedo = false;
        }

        public override string DisplayText
        {
            get
            {
                return "Filter";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.AutoFilters;
            }
        }

        protected override bool Execute()
        {
            // The arguments go in the library's order: field, criteria1, operator, criteria2, then
            // true so the drop-down stays visible. Field counts from 1 at the range's first
            // column, so for a range B2:E20 a field of 2 filters column C.
            Range.AutoFilter(field, criteria1, filterOperator, criteria2, true);
            return true;
        }

        private int field;
        private object criteria1;
        private object criteria2;
        private AutoFilterOperator filterOperator;
    }

    /// <summary>
    /// Turns the AutoFilter drop-downs on or off with the parameterless Range.AutoFilter call. The
    /// same call is made for both values of turnOn, so which way it goes depends on the sheet's
    /// current AutoFilter state. turnOn only chooses the label and whether the range check runs.
    /// </summary>
    internal class ToggleAutoFilterCommand : RangeCommand
    {
        internal ToggleAutoFilterCommand(IRange range, bool turnOn)
            : base(range)
        {
            this.turnOn = turnOn;
        }

        public override string DisplayText
        {
            get
            {
                // For example, turnOn true gives the label "AutoFilter On", and false gives
                // "AutoFilter Off".
                return "AutoFilter " + (turnOn ? "On" : "Off");
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.AutoFilters;
            }
        }

        protected override bool Execute()
        {
            // The range is checked only when the filter is being turned on. Turning it off skips
            // CheckSingleRange entirely.
            if (turnOn)
            {
                CheckSingleRange();
            }
            Range.AutoFilter();
            return true;
        }

        private bool turnOn;
    }

    /// <summary>
    /// Works on the worksheet's existing AutoFilter rather than on the range. It either applies the
    /// stored criteria again or shows every row, depending on apply.
    /// </summary>
    internal class ApplyAutoFilterCommand : RangeCommand
    {
        internal ApplyAutoFilterCommand(IRange range, bool apply)
            : base(range)
        {
            this.apply = apply;
        }

        public override string DisplayText
        {
            get
            {
                return "AutoFilter " + (apply ? "Apply" : "Clear");
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.AutoFilters;
            }
        }

        protected override bool Execute()
        {
            // The AutoFilter is taken from the range's worksheet, so the range passed in only
            // selects which sheet is used.
            IAutoFilter iautoFilter = Range.Worksheet.AutoFilter;
            if (apply)
            {
                // ApplyFilter evaluates the criteria already stored on the AutoFilter again, so
                // rows whose values changed since the last filter are shown or hidden again.
                iautoFilter.ApplyFilter();
            }
            else
            {
                // ShowAllData makes every filtered-out row visible without removing the drop-downs
                // or the stored setup of the AutoFilter.
                iautoFilter.ShowAllData();
            }
            return true;
        }

        private bool apply;
    }

    /// <summary>
    /// Removes every comment in the range. Undo keeps only comment state, so the removed comments
    /// come back on undo.
    /// </summary>
    internal class ClearCommentsCommand : RangeCommand
    {
        internal ClearCommentsCommand(IRange range)
            : base(range)
        {
        }

        public override string DisplayText
        {
            get
            {
                return "Clear Comments";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.Comments;
            }
        }

        protected override bool Execute()
        {
            Range.ClearComments();
            return true;
        }
    }

    /// <summary>
    /// Removes all row and column grouping from the range. Both row info and column info are kept
    /// for undo, because the outline can be changed in either direction.
    /// </summary>
    internal class ClearOutlineCommand : RangeCommand
    {
        internal ClearOutlineCommand(IRange range)
            : base(range)
        {
        }

        public override string DisplayText
        {
            get
            {
                return "Clear Outline";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.RowInfo | CommandRangeUndoFlags.ColumnInfo;
            }
        }

        protected override bool Execute()
        {
            // CheckSingleRange runs before ClearOutline, so its check happens before any grouping
            // is removed.
            CheckSingleRange();
            Range.ClearOutline();
            return true;
        }

        /// <summary>
        /// Reports the whole sheet's cells as changed, because outline levels belong to entire rows
        /// and columns, not only to the selected cells.
        /// </summary>
        public override IRange ModifiedRange
        {
            get
            {
                return Range.Worksheet.Cells;
            }
        }
    }

    /// <summary>
    /// Fills a series through the range by rows or by columns, starting from values already in the
    /// range and advancing by step, with stop as the end value. When trend is true the library fits
    /// the series to the existing values instead of using step.
    /// </summary>
    internal class DataSeriesCommand : RangeCommand
    {
        internal DataSeriesCommand(IRange range, DataSeriesType seriesType, DataSeriesDate dateUnit, bool byRows, bool trend, double step, double stop)
            : base(range)
        {
            this.seriesType = seriesType;
            this.dateUnit = dateUnit;
            this.byRows = byRows;
            this.trend = trend;
            this.step = step;
            this.stop = stop;
        }

        public override string DisplayText
        {
            get
            {
                return "Data Series";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                // The flags are the same set the fill commands use, so undo restores every kind of
                // cell state a series can overwrite.
                return CommandRangeUndoFlags.Formats | CommandRangeUndoFlags.Values | CommandRangeUndoFlags.Hyperlinks | CommandRangeUndoFlags.MergeState | CommandRangeUndoFlags.Validation | CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            CheckSingleRange();
            // Arguments follow the library's order: byRows, type, date unit, step, stop, trend.
            // For example, a Linear series whose first cell is 1, with step 2 and stop 9, gives 1,
            // 3, 5, 7, 9 across five cells. dateUnit matters only when the series type is a date
            // series.
            Range.DataSeries(byRows, seriesType, dateUnit, step, stop, trend);
            return true;
        }

        private DataSeriesType seriesType;
        private DataSeriesDate dateUnit;
        private bool byRows;
        private bool trend;
        private double step;
        private double stop;
    }

    /// <summary>
    /// Deletes one conditional format. Undo keeps conditional format state, so the deleted rule
    /// comes back on undo.
    /// </summary>
    internal class DeleteFormatConditionCommand : RangeCommand
    {
        internal DeleteFormatConditionCommand(IRange range, IFormatCondition formatCondition)
            : base(range)
        {
            this.formatCondition = formatCondition;
        }

        public override string DisplayText
        {
            get
            {
                return "Delete Conditional Format";
            }
        }

        /// <summary>
        /// Refreshes the stored condition before reading AppliesTo, so the reported cells come from
        /// the condition the range holds now. As a side effect the getter also replaces the stored
        /// field.
        /// </summary>
        public override IRange ModifiedRange
        {
            get
            {
                return RefreshFormatCondition(ref formatCondition).AppliesTo;
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            // The refresh must come before Delete. The ref call overwrites the field that the next
            // line deletes, so Delete acts on the collection's current object rather than the one
            // captured at construction.
            RefreshFormatCondition(ref formatCondition);
            formatCondition.Delete();
            return true;
        }

        private IFormatCondition formatCondition;
    }

    /// <summary>
    /// Removes the hyperlinks in the range. Formats and values are kept for undo together with the
    /// hyperlinks, so undo restores all three kinds of cell state.
    /// </summary>
    internal class DeleteHyperlinkCommand : RangeCommand
    {
        internal DeleteHyperlinkCommand(IRange range)
            : base(range)
        {
        }

        public override string DisplayText
        {
            get
            {
                return "Delete Hyperlink";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.Formats | CommandRangeUndoFlags.Values | CommandRangeUndoFlags.Hyperlinks;
            }
        }

        protected override bool Execute()
        {
            Range.Hyperlinks.Delete();
            return true;
        }
    }

    /// <summary>
    /// Removes data validation from every cell of the range. Undo keeps only validation state.
    /// </summary>
    internal class DeleteValidationCommand : RangeCommand
    {
        internal DeleteValidationCommand(IRange range)
            : base(range)
        {
        }

        public override string DisplayText
        {
            get
            {
                return "Delete Validation";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.Validation;
            }
        }

        protected override bool Execute()
        {
            Range.Validation.Delete();
            return true;
        }
    }

    /// <summary>
    /// Writes typed text into the cells in one of three ways. When mode is 룎.謮 the text becomes an
    /// array formula over the whole range. When mode is 룎.訧, or the range has one cell, it goes
    /// only into the active cell. Otherwise it goes into the active cell and is then copied over
    /// the range. After the write, the active cell's validation decides whether the entry stays.
    /// Stored rich text runs are applied to the active cell once the entry is accepted.
    /// </summary>
    internal class EntryCommand : RangeCommand
    {
        /// <summary>
        /// When mode is 룎.訧 the base range is the active cell alone, so undo saves and restores
        /// only that cell. In every other mode the base range is the whole range.
        /// </summary>
        internal EntryCommand(IRange range, IRange activeCell, string text, 룎 mode)
            : base(mode == 룎.訧 ? activeCell : range)
        {
            this.entryText = text;
            this.activeCell = activeCell;
            this.mode = mode;
            // Prompts are on by default. With SetShowValidationPrompt(false), an entry that fails
            // validation is rejected without a dialog whenever a snapshot exists to roll back
            // from.
            this.showValidationPrompt = true;
        }

        public override string DisplayText
        {
            get
            {
                // The entry text goes through 힠.訧 with 32 before its line breaks are turned into
                // spaces, so a multi-line entry shows as one line in the undo list.
                string text = 힠.訧(this.entryText, 32);
                text = text.Replace("\n", " ");
                // 몸.贼 turns the range into the text after "in". Typing x therefore gives a label
                // of the form Entry 'x' in followed by that text.
                string text2 = 몸.贼(Range);
                return string.Concat(new string[]
                {
                "Entry '",
                text,
                "' in ",
                text2
                });
            }
        }

        /// <summary>
        /// Null means the entry is plain text. A non-null value is written as separate runs by
        /// ApplyRichText after the text has been entered and accepted.
        /// </summary>
        internal 仙.RichTextRun GetRichText()
        {
            return this.richText;
        }

        /// <summary>
        /// Must be set before the command runs, because ApplyRichText reads it during DoWorkAsync.
        /// </summary>
        internal void SetRichText(仙.RichTextRun richText)
        {
            this.richText = richText;
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                // Formats are kept along with values and hyperlinks because every path can change
                // formatting. The multi-cell path may paste number formats, and text with a line
                // break turns on WrapText.
                return CommandRangeUndoFlags.Formats | CommandRangeUndoFlags.Values | CommandRangeUndoFlags.Hyperlinks;
            }
        }

        /// <summary>
        /// Disposes a snapshot that is still held, unless it is the same object as the inherited
        /// _rangeState. That object is left for base.Dispose, so it is never disposed twice.
        /// </summary>
        public override void Dispose()
        {
            if (snapshot != null)
            {
                if ((object)snapshot != (object)_rangeState)
                {
                    snapshot.Dispose();
                }
                snapshot = null;
            }
            base.Dispose();
        }

        /// <summary>
        /// Writes, validates and applies rich text inside one retry loop. If any step throws while
        /// text still holds the rewritten formula, the loop tries again once with the raw entry
        /// text, and a failure with the raw text is rethrown. The method returns false only when
        /// validation rejects the entry and rolls it back.
        /// </summary>
        internal override async Task<bool> DoWorkAsync(虷 uiJob, bool redo)
        {
            string text = entryText;
            // Text of at least two characters that starts with + or - is checked only when the
            // range's number format is not Text. It is handed to parser.訧, and if that call
            // returns false an equals sign is put in front. For example, if the call returns false
            // for -A1, the text written becomes =-A1. A single "+" or "-" is never rewritten.
            if (text.Length > 1 && (text[0] == '+' || text[0] == '-') && Range.NumberFormatType != NumberFormatType.Text)
            {
                ᶉ parser = new ᶉ(WorkbookSet.ꃁ(), new ᲂ(text));
                double number = 0.0;
                int length = 0;
                if (!parser.訧(ref number, ref length, true, false))
                {
                    text = "=" + text;
                }
            }
            // The loop runs at most twice. The catch retries only when text differs from entryText
            // and resets it first, so a second pass cannot retry again.
            while (true)
            {
                try
                {
                    // wrapText is worked out from the text being written. An entry containing a
                    // line break therefore turns on WrapText for the cells that receive it.
                    bool wrapText = text.Contains("\n");
                    if (mode == 룎.謮)
                    {
                        // The snapshot and the FormulaArray write both run inside the lambda
                        // passed to WorkbookSet.訧, and the result is awaited through 蝾.谵. This
                        // order makes the snapshot come from the cells as they were before the
                        // write.
                        await 蝾.谵(uiJob, WorkbookSet.訧(uiJob, () =>
                        {
                            CaptureSnapshot(Range);
                            Range.FormulaArray = text;
                        }));
                        // text is reset to entryText straight after the write. From this point an
                        // exception thrown by validation or by rich text sees equal strings in the
                        // catch and is rethrown, not retried.
                        text = entryText;
                        if (!await ValidateEntryAsync(uiJob))
                        {
                            return false;
                        }
                        ApplyRichText();
                    }
                    else
                    {
                        IRange range = Range;
                        // One-cell path, used when mode is 룎.訧 or the range has exactly one cell.
                        // Only activeCell is written, and only activeCell can get WrapText.
                        if (mode == 룎.訧 || range.CellCount == 1L)
                        {
                            CaptureSnapshot(activeCell);
                            // Empty text clears the contents of the whole merge area around the
                            // active cell instead of writing an empty formula. For an unmerged
                            // cell the merge area is the cell itself.
                            if (text.Length != 0)
                            {
                                activeCell.Formula = text;
                            }
                            else
                            {
                                activeCell.MergeArea.ClearContents();
                            }
                            // As in the array path, the reset here means a later failure in
                            // validation or rich text is rethrown instead of retried.
                            text = entryText;
                            if (!await ValidateEntryAsync(uiJob))
                            {
                                return false;
                            }
                            ApplyRichText();
                            // WrapText is set only after validation has passed and rich text has
                            // been applied. A rejected entry therefore never turns on wrapping.
                            if (wrapText)
                            {
                                activeCell.WrapText = true;
                            }
                        }
                        else
                        {
                            // Multi-cell path. The active cell's number format is read before the
                            // write, so the paste below can tell whether writing the text changed
                            // that format.
                            string numberFormat = activeCell.NumberFormat;
                            CaptureSnapshot(activeCell);
                            if (text.Length != 0)
                            {
                                activeCell.Formula = text;
                            }
                            else
                            {
                                // Unlike the one-cell path, an empty entry clears only the active
                                // cell's contents, not its merge area. The copy then spreads that
                                // empty cell over the range.
                                activeCell.ClearContents();
                            }
                            text = entryText;
                            if (!await ValidateEntryAsync(uiJob))
                            {
                                return false;
                            }
                            ApplyRichText();
                            await 蝾.谵(uiJob, WorkbookSet.訧(uiJob, () =>
                            {
                                // If the write left the number format unchanged, only formulas are
                                // pasted. Otherwise number formats are pasted too. For example, if
                                // writing the text changed the active cell from General to 0%,
                                // every cell of the range receives 0% along with the formula.
                                PasteType pasteType = numberFormat.Equals(activeCell.NumberFormat) ? PasteType.Formulas : PasteType.FormulasAndNumberFormats;
                                // Copy with PasteOperation.None, skip-blanks false and transpose
                                // false pastes the active cell over the whole range, including the
                                // active cell itself. Each target cell gets the formula the way a
                                // normal paste would place it.
                                activeCell.Copy(range, pasteType, PasteOperation.None, false, false);
                                if (wrapText)
                                {
                                    // In this path wrapping is set on the whole range, not only on
                                    // the active cell, and only after the paste has succeeded.
                                    range.WrapText = true;
                                }
                            }));
                        }
                    }
                    // Breaking out after a full pass is the only way to reach the final return
                    // true.
                    break;
                }
                catch
                {
                    // A failure while text holds the rewritten formula, such as =-A1, is retried
                    // with the raw entry text. A failure with the raw text itself goes to the
                    // caller.
                    if (text != entryText)
                    {
                        text = entryText;
                        continue;
                    }
                    throw;
                }
            }
            return true;
        }

        /// <summary>
        /// Read by ValidateEntryAsync. When this is false, no dialog is shown and an entry that
        /// fails validation is treated as not accepted.
        /// </summary>
        internal bool GetShowValidationPrompt()
        {
            return this.showValidationPrompt;
        }

        internal void SetShowValidationPrompt(bool showValidationPrompt)
        {
            this.showValidationPrompt = showValidationPrompt;
        }

        /// <summary>
        /// True once a failed validation whose rule has ShowError on has created a prompt wrapper.
        /// It stays true after the command finishes.
        /// </summary>
        internal bool HasValidationPrompt()
        {
            return this.GetValidationPrompt() != null;
        }

        internal 鏒.ValidationWrapper GetValidationPrompt()
        {
            // Null until ValidateEntryAsync builds a wrapper for a failing entry. Afterwards it
            // holds the wrapper and the user's answer from the last prompt.
            return validationPrompt;
        }

        /// <summary>
        /// Prepares the state used to roll back a rejected entry. If the lookup through the
        /// address's 鲥 and 팘 chain for the active cell returns null, nothing happens and any
        /// previous snapshot value stays. If the inherited _rangeState covers the same address, it
        /// is reused instead of making a new copy. Otherwise a new RangeSnapshot of the address is
        /// taken.
        /// </summary>
        private void CaptureSnapshot(IRange range)
        {
            澕.CellAddress address = 죶.訧(range);
            bool found;
            // When this lookup returns null and snapshot is still null, ValidateEntryAsync accepts
            // the entry at once without reading the cell's validation.
            if (address.鲥().팘().訧(죶.訧(activeCell), out found) == null)
            {
                return;
            }
            // Reusing _rangeState avoids copying the same cells twice. Because the object is then
            // shared with the base, every release of snapshot checks identity before calling
            // Dispose.
            if (_rangeState != null && address.謮(_rangeState.訧()))
            {
                snapshot = _rangeState;
                return;
            }
            // UndoFlagsToRangeStateFlags gives the snapshot the same kinds of state as this
            // command's undo flags, which are formats, values and hyperlinks.
            snapshot = new 澕.CellAddress.RangeSnapshot(address, UndoFlagsToRangeStateFlags);
        }

        /// <summary>
        /// Decides whether a written entry stays. It returns true at once when there is no snapshot
        /// or the active cell's validation passes. A failing entry is accepted only when prompts
        /// are on and either the rule has ShowError off or the prompt's answer is v.謮 or v.蹃.
        /// Otherwise, when the snapshot's 訧 gives a value, snapshot.谵 is called and false is
        /// returned.
        /// </summary>
        private async Task<bool> ValidateEntryAsync(虷 uiJob)
        {
            if (snapshot == null)
            {
                return true;
            }
            IValidation validation = activeCell.Validation;
            // validation.Value is true when the cell meets its rule. The snapshot is then no
            // longer needed and is released here, unless it is the base's _rangeState.
            if (validation.Value)
            {
                if ((object)snapshot != (object)_rangeState)
                {
                    snapshot.Dispose();
                }
                snapshot = null;
                return true;
            }
            bool accepted = false;
            if (GetShowValidationPrompt())
            {
                // With ShowError off, an invalid entry is accepted without any dialog, even though
                // the cell does not meet its rule.
                if (!validation.ShowError)
                {
                    accepted = true;
                }
                else
                {
                    // The wrapper is stored in validationPrompt before the UI call, so
                    // HasValidationPrompt and GetValidationPrompt still report it after the dialog
                    // has closed.
                    validationPrompt = new 鏒.ValidationWrapper(validation);
                    await GetUIManager().訧((鏒)validationPrompt);
                    // The answer is read from the wrapper after the await. Any result other than
                    // v.謮 or v.蹃, including the default, leaves accepted false and leads to the
                    // roll-back branch.
                    switch (validationPrompt.訧())
                    {
                        case v.謮:
                        case v.蹃:
                            accepted = true;
                            break;
                    }
                }
            }
            // An accepted entry keeps its new value and the snapshot is dropped. A shared
            // _rangeState is not disposed here because the base still owns it.
            if (accepted)
            {
                if ((object)snapshot != (object)_rangeState)
                {
                    snapshot.Dispose();
                }
                snapshot = null;
            }
            else
            {
                // snapshot.谵 runs only when 訧 on the snapshot gives a value. When the snapshot was
                // the base's _rangeState, that field is cleared as well, so Dispose and the base
                // no longer see it.
                if (snapshot.訧() != null)
                {
                    snapshot.谵();
                    if ((object)snapshot == (object)_rangeState)
                    {
                        _rangeState = null;
                    }
                    snapshot = null;
                    return false;
                }
                // When 訧 gives null, nothing is rolled back and the method returns true, so the
                // entry stays even though it failed validation.
                snapshot = null;
            }
            return true;
        }

        /// <summary>
        /// Writes the stored rich text runs into the active cell one after another, each with its
        /// own font. It returns early when the 괕 of the active cell's address reports IsDisposed,
        /// or when the worksheet's 訧 check for the active cell's row and column returns false.
        /// </summary>
        private void ApplyRichText()
        {
            if (죶.訧(activeCell).괕().IsDisposed)
            {
                return;
            }
            澕 worksheet = (澕)activeCell.Worksheet;
            糰.ProtectionInfo protectionInfo = default(糰.ProtectionInfo);
            if (!((緷)worksheet).訧(activeCell.Row, activeCell.Column, ref protectionInfo))
            {
                return;
            }
            仙.RichTextRun richTextRuns = this.GetRichText();
            // Nothing is written when no runs are stored or when 酘 on the runs returns false.
            if (richTextRuns != null && richTextRuns.酘())
            {
                // start is the character offset of the next run and moves on by each run's length,
                // so runs are placed back to back. For example, runs "ab" and "cde" lead to
                // GetCharacters(0, 2) and then GetCharacters(2, 3).
                int start = 0;
                for (int count = richTextRuns.鑭(), i = 0; i < count; i++)
                {
                    仙 run = richTextRuns.贼(i);
                    string runText = run.陻();
                    int length = runText != null ? runText.Length : 0;
                    // A run with null or empty text is skipped and does not move start, so the
                    // next run begins where the previous non-empty run ended.
                    if (length > 0)
                    {
                        ICharacters characters = activeCell.GetCharacters(start, length);
                        IFont font = characters.Font;
                        // The run's text is written before its font properties are set. Both go
                        // through the same Characters object, whose Font was taken on the line
                        // above.
                        characters.Text = runText;
                        font.Bold = run.颉();
                        font.Italic = run.鍦();
                        font.Name = run.鉟();
                        font.Size = run.酘();
                        font.Strikethrough = run.遑();
                        font.Underline = run.谵();
                        font.Color = run.鞂();
                        start += length;
                    }
                }
            }
        }

        /// <summary>
        /// readonly, so the retry loop in DoWorkAsync can always return to the exact text the user
        /// typed.
        /// </summary>
        private readonly string entryText;
        private IRange activeCell;
        private 룎 mode;
        /// <summary>
        /// Holds the state for rolling back a rejected entry. It may be the same object as the
        /// base's _rangeState, which is why every release compares identity before calling Dispose.
        /// </summary>
        private 澕.CellAddress.RangeSnapshot snapshot;
        private 鏒.ValidationWrapper validationPrompt;
        private bool showValidationPrompt;
        private 仙.RichTextRun richText;
    }

    /// <summary>
    /// Copies the range's top row into the rows below it within the range. Undo keeps every kind of
    /// cell state the copy can overwrite.
    /// </summary>
    internal class FillDownCommand : RangeCommand
    {
        internal FillDownCommand(IRange range)
            : base(range)
        {
        }

        public override string DisplayText
        {
            get
            {
                return "Fill Down";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.Formats | CommandRangeUndoFlags.Values | CommandRangeUndoFlags.Hyperlinks | CommandRangeUndoFlags.MergeState | CommandRangeUndoFlags.Validation | CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            // CheckSingleRange runs before FillDown, so its check happens before any cell changes.
            CheckSingleRange();
            Range.FillDown();
            return true;
        }
    }

    /// <summary>
    /// Copies the range's rightmost column into the columns to its left within the range. It keeps
    /// the same undo flags as the other fill commands.
    /// </summary>
    internal class FillLeftCommand : RangeCommand
    {
        internal FillLeftCommand(IRange range)
            : base(range)
        {
        }

        public override string DisplayText
        {
            get
            {
                return "Fill Left";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.Formats | CommandRangeUndoFlags.Values | CommandRangeUndoFlags.Hyperlinks | CommandRangeUndoFlags.MergeState | CommandRangeUndoFlags.Validation | CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            // CheckSingleRange runs before FillLeft, so its check happens before any cell changes.
            CheckSingleRange();
            Range.FillLeft();
            return true;
        }
    }

    /// <summary>
    /// Copies the range's leftmost column into the columns to its right within the range. It keeps
    /// the same undo flags as the other fill commands.
    /// </summary>
    internal class FillRightCommand : RangeCommand
    {
        internal FillRightCommand(IRange range)
            : base(range)
        {
        }

        public override string DisplayText
        {
            get
            {
                return "Fill Right";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.Formats | CommandRangeUndoFlags.Values | CommandRangeUndoFlags.Hyperlinks | CommandRangeUndoFlags.MergeState | CommandRangeUndoFlags.Validation | CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            // CheckSingleRange runs before FillRight, so its check happens before any cell
            // changes.
            CheckSingleRange();
            Range.FillRight();
            return true;
        }
    }

    /// <summary>
    /// Copies the range's bottom row into the rows above it within the range. It keeps the same
    /// undo flags as the other fill commands.
    /// </summary>
    internal class FillUpCommand : RangeCommand
    {
        internal FillUpCommand(IRange range)
            : base(range)
        {
        }

        public override string DisplayText
        {
            get
            {
                return "Fill Up";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.Formats | CommandRangeUndoFlags.Values | CommandRangeUndoFlags.Hyperlinks | CommandRangeUndoFlags.MergeState | CommandRangeUndoFlags.Validation | CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            // CheckSingleRange runs before FillUp, so its check happens before any cell changes.
            CheckSingleRange();
            Range.FillUp();
            return true;
        }
    }

    /// <summary>
    /// Applies the alignment settings held in an AlignmentFormats.謮 object: merge state, horizontal
    /// and vertical alignment, orientation and wrapping, each only when its switch is on. Before
    /// merging several cells it can ask the user to confirm, and it stops if they decline.
    /// </summary>
    internal class AlignmentCommand : RangeCommand
    {
        internal AlignmentCommand(IRange range)
            : base(range)
        {
            alignmentFormats = new AlignmentFormats.謮();
        }

        public override string DisplayText
        {
            get
            {
                // The label comes from 鑭 on the settings object, so it can describe which
                // alignment settings were chosen.
                return this.GetAlignmentFormats().鑭();
            }
        }

        /// <summary>
        /// Callers fill this object after construction and before the command runs. UndoFlags,
        /// DisplayText and DoWorkAsync all read the same instance.
        /// </summary>
        internal AlignmentFormats.謮 GetAlignmentFormats()
        {
            return alignmentFormats;
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                // The flags follow the settings. A merge change (蹃 true) adds values, hyperlinks
                // and merge state, because merging can drop cell data. Any of the four format
                // switches adds Formats. For example, a wrap-only change yields Formats alone,
                // while a merge with horizontal alignment yields all four flags. With no switch
                // set the result is None.
                CommandRangeUndoFlags commandRangeUndoFlags = CommandRangeUndoFlags.None;
                if (this.GetAlignmentFormats().蹃())
                {
                    commandRangeUndoFlags |= (CommandRangeUndoFlags.Values | CommandRangeUndoFlags.Hyperlinks | CommandRangeUndoFlags.MergeState);
                }
                // The non-short-circuit | evaluates all four getters. The result is the same as
                // with ||.
                if (this.GetAlignmentFormats().鉟() | this.GetAlignmentFormats().遑() | this.GetAlignmentFormats().谵() | this.GetAlignmentFormats().訧())
                {
                    commandRangeUndoFlags |= CommandRangeUndoFlags.Formats;
                }
                return commandRangeUndoFlags;
            }
        }

        internal override async Task<bool> DoWorkAsync(虷 uiJob, bool redo)
        {
            bool merge = false;
            if (this.GetAlignmentFormats().蹃())
            {
                // A confirmation is shown only when merging (轊 true) and 몸.蹃 of the range is above
                // 1. Unmerging never asks.
                bool cancel = this.GetAlignmentFormats().轊() && 몸.蹃(Range) > 1;
                if (cancel)
                {
                    // The message is awaited through 蝾.謮. Any answer other than v.謮 counts as
                    // cancel.
                    cancel = await 蝾.謮<v>(uiJob,
                            ShowConfirmationWithEventAsync(uiJob,
                                "Merging cells will cause all data to be lost except for the upper-left most cell.",
                                괕.謮)) != v.謮;
                }
                if (cancel)
                {
                    // Cancelling returns false before any property is written, so the range is
                    // unchanged.
                    return false;
                }
                // merge is kept in a local so the lambda below sets MergeCells only when the
                // settings asked for a merge change.
                merge = true;
            }
            // All writes run inside the lambda passed to WorkbookSet.訧, and the result is awaited
            // through 蝾.谵, after any confirmation has finished.
            await 蝾.谵(uiJob, WorkbookSet.訧(uiJob, () =>
            {
                if (merge)
                {
                    // MergeCells is set first, so the alignment, orientation and wrap settings
                    // that follow apply to the range in its new merged or unmerged state.
                    Range.MergeCells = this.GetAlignmentFormats().轊();
                }
                if (this.GetAlignmentFormats().鉟())
                {
                    Range.HorizontalAlignment = this.GetAlignmentFormats().鍦();
                }
                if (this.GetAlignmentFormats().遑())
                {
                    Range.VerticalAlignment = this.GetAlignmentFormats().酘();
                }
                if (this.GetAlignmentFormats().谵())
                {
                    Range.Orientation = this.GetAlignmentFormats().贼();
                }
                if (this.GetAlignmentFormats().訧())
                {
                    Range.WrapText = this.GetAlignmentFormats().jqt();
                }
            }));
            return true;
        }

        private AlignmentFormats.謮 alignmentFormats;
    }

    /// <summary>
    /// Applies border settings to the range. When the edge flags ask for it, it also removes the
    /// facing border on the row or column just outside each area. For example, removing a top
    /// border also clears the bottom edge of the row above.
    /// </summary>
    internal class BordersCommand : RangeCommand
    {
        internal BordersCommand(IRange range)
            : base(range)
        {
            borderFormats = new BorderFormats.謮();
        }

        public override string DisplayText
        {
            get
            {
                return this.GetBorderFormats().蹃();
            }
        }

        internal BorderFormats.謮 GetBorderFormats()
        {
            return borderFormats;
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                // FormatBorders is kept along with Formats because Execute also writes borders on
                // cells just outside the range.
                return CommandRangeUndoFlags.Formats | CommandRangeUndoFlags.FormatBorders;
            }
        }

        protected override bool Execute()
        {
            // The settings object first writes the range's own borders. edges is then read from 贼
            // to decide which neighbouring edges to clear.
            this.GetBorderFormats().訧(Range.Borders);
            BorderEdges edges = this.GetBorderFormats().贼();
            // The 酘 bit gates the whole neighbour pass. The 謮, 谵, 蹃 and 贼 bits then choose the row
            // above, the column left, the column right and the row below.
            if ((edges & BorderEdges.酘) != 0)
            {
                IRange cells = Range.Worksheet.Cells;
                // Each area of a multi-area range is handled on its own, so every block's
                // neighbours are cleared against that block's own bounds.
                for (int i = 0; i < Range.AreaCount; i++)
                {
                    IRange area = Range.Areas[i];
                    // Bounds are zero-based and inclusive. For an area starting at row 4 that
                    // spans 3 rows, lastRow is 4 + 3 - 1 = 6.
                    int firstRow = area.Row;
                    int lastRow = firstRow + area.RowCount - 1;
                    int firstColumn = area.Column;
                    int lastColumn = firstColumn + area.ColumnCount - 1;
                    홑 protection = null;
                    // On a sheet with protected contents, protection.鞂 is called before the
                    // neighbour writes. protection.陻 is called in finally, so it still runs if a
                    // write throws.
                    if (Range.Worksheet.ProtectContents)
                    {
                        protection = (홑)Range.Worksheet.Protection;
                        protection.鞂();
                    }
                    try
                    {
                        // The checks keep each neighbour inside the sheet. There is no row above
                        // row 0, no column left of column 0, nothing right of column 16383 and
                        // nothing below row 1048575. For an area starting at row 0, the clear for
                        // the row above is skipped.
                        if ((edges & BorderEdges.謮) != 0 && firstRow > 0)
                        {
                            // The row above loses its bottom edge across exactly the area's
                            // columns, firstColumn to lastColumn.
                            this.ClearBorder(cells[firstRow - 1, firstColumn, firstRow - 1, lastColumn].Borders[BordersIndex.EdgeBottom]);
                        }
                        if ((edges & BorderEdges.谵) != 0 && firstColumn > 0)
                        {
                            // The column to the left loses its right edge across exactly the
                            // area's rows.
                            this.ClearBorder(cells[firstRow, firstColumn - 1, lastRow, firstColumn - 1].Borders[BordersIndex.EdgeRight]);
                        }
                        if ((edges & BorderEdges.蹃) != 0 && lastColumn < 16383)
                        {
                            // The column to the right loses its left edge across exactly the
                            // area's rows.
                            this.ClearBorder(cells[firstRow, lastColumn + 1, lastRow, lastColumn + 1].Borders[BordersIndex.EdgeLeft]);
                        }
                        if ((edges & BorderEdges.贼) != 0 && lastRow < 1048575)
                        {
                            // The row below loses its top edge across exactly the area's columns.
                            this.ClearBorder(cells[lastRow + 1, firstColumn, lastRow + 1, lastColumn].Borders[BordersIndex.EdgeTop]);
                        }
                    }
                    finally
                    {
                        if (protection != null)
                        {
                            protection.陻();
                        }
                    }
                }
            }
            return true;
        }

        private BorderFormats.謮 borderFormats;
    }

    /// <summary>
    /// Sets one fixed width on the range's columns, or auto-fits them to their contents. Undo keeps
    /// only column info.
    /// </summary>
    internal class ColumnWidthCommand : RangeCommand
    {
        internal ColumnWidthCommand(IRange range, double width, bool autoFit)
            : base(range)
        {
            // A negative width is stored as 0, so -5 becomes 0. The stored width is not used when
            // autoFit is true.
            this.width = Math.Max(0.0, width);
            this.autoFit = autoFit;
        }

        public override string DisplayText
        {
            get
            {
                return "Column Width";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.ColumnInfo;
            }
        }

        protected override bool Execute()
        {
            if (autoFit)
            {
                // Auto-fit leaves width unread and sizes each column through Columns.AutoFit.
                Range.Columns.AutoFit();
            }
            else
            {
                Range.ColumnWidth = width;
            }
            return true;
        }

        private double width;
        private bool autoFit;
    }

    /// <summary>
    /// Applies border settings to one conditional format's Borders rather than to the cells' own
    /// borders. Undo keeps only conditional format state.
    /// </summary>
    internal class FormatConditionBordersCommand : RangeCommand
    {
        internal FormatConditionBordersCommand(IRange range, IFormatCondition formatCondition)
            : base(range)
        {
            this.formatCondition = formatCondition;
            this.borderFormats = new BorderFormats.謮();
        }

        public override string DisplayText
        {
            get
            {
                return this.GetBorderFormats().蹃();
            }
        }

        public override IRange ModifiedRange
        {
            get
            {
                // Reads AppliesTo from the refreshed condition, so the reported cells are those
                // the rule covers now. The stored field is replaced as a side effect.
                return this.RefreshFormatCondition(ref formatCondition).AppliesTo;
            }
        }

        internal BorderFormats.謮 GetBorderFormats()
        {
            return this.borderFormats;
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            // The refresh replaces the field before Borders is read, so the settings are written
            // to the collection's current condition.
            this.RefreshFormatCondition(ref formatCondition);
            this.GetBorderFormats().訧(formatCondition.Borders);
            return true;
        }

        private IFormatCondition formatCondition;
        private BorderFormats.謮 borderFormats;
    }

    /// <summary>
    /// Applies font settings to one conditional format's Font, used when the rule matches, rather
    /// than to the cells' own font.
    /// </summary>
    internal class FormatConditionFontCommand : RangeCommand
    {
        internal FormatConditionFontCommand(IRange range, IFormatCondition formatCondition)
            : base(range)
        {
            this.formatCondition = formatCondition;
            this.fontFormats = new FontFormats.謮();
        }

        public override string DisplayText
        {
            get
            {
                return this.GetFontFormats().鍦();
            }
        }

        public override IRange ModifiedRange
        {
            get
            {
                // Reads AppliesTo from the refreshed condition, so the reported cells are those
                // the rule covers now.
                return this.RefreshFormatCondition(ref formatCondition).AppliesTo;
            }
        }

        internal FontFormats.謮 GetFontFormats()
        {
            return this.fontFormats;
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            // The refresh must come before Font is read on the next line, which uses the replaced
            // field.
            this.RefreshFormatCondition(ref formatCondition);
            this.GetFontFormats().訧(formatCondition.Font);
            return true;
        }

        private IFormatCondition formatCondition;
        private FontFormats.謮 fontFormats;
    }

    /// <summary>
    /// Changes a condition's StopIfTrue, links it to another condition through 김.謮, or moves it to
    /// a new AppliesTo range. Only the parts set through the setters are changed.
    /// </summary>
    internal class ConditionalFormatCommand : RangeCommand
    {
        internal ConditionalFormatCommand(IRange range, IFormatCondition formatCondition)
            : base(range)
        {
            this.formatCondition = formatCondition;
            this.changes = Changes.None;
        }

        public override string DisplayText
        {
            get
            {
                return "Conditional Format";
            }
        }

        public override IRange ModifiedRange
        {
            get
            {
                // Collects the cells in three steps. The condition's current AppliesTo, the other
                // condition's AppliesTo and the new appliesTo are each passed as an address to
                // mask.遑. The mask, built with 16383 and 1048575, is then turned into a range on
                // the condition's worksheet. Cells both before and after an AppliesTo move are
                // therefore reported.
                IRange iformatCondition = this.RefreshFormatCondition(ref this.formatCondition).AppliesTo;
                얽 mask = new 얽(16383, 1048575);
                mask.遑(죶.訧(iformatCondition));
                // The other condition and appliesTo are added only when set. The other condition
                // is refreshed here too, which replaces that field as well.
                if (this.otherCondition != null)
                {
                    IRange iformatCondition2 = this.RefreshFormatCondition(ref this.otherCondition).AppliesTo;
                    mask.遑(죶.訧(iformatCondition2));
                }
                if (this.appliesTo != null)
                {
                    mask.遑(죶.訧(this.appliesTo));
                }
                return 澕.CellAddress.訧(iformatCondition.Worksheet as 澕, mask);
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            // Execute changes StopIfTrue first, then the link to the other condition, then the
            // AppliesTo move. The move is therefore made on a condition that already carries the
            // other changes.
            this.RefreshFormatCondition(ref this.formatCondition);
            if (this.IsStopIfTrueChanged())
            {
                this.formatCondition.StopIfTrue = this.stopIfTrue;
            }
            if (this.IsOtherConditionChanged())
            {
                // The other condition is refreshed the same way, so the cast call below receives
                // the collection's current object for it too.
                this.RefreshFormatCondition(ref this.otherCondition);
                (this.formatCondition as 김).謮(this.otherCondition);
            }
            if (this.IsAppliesToChanged())
            {
                // appliesTo must have been set through SetAppliesTo. The change bit guarantees
                // this, because only that setter sets it.
                this.formatCondition.ModifyAppliesToRange(this.appliesTo);
                // After the move, the new AppliesTo range is selected, so the sheet shows where
                // the rule now applies.
                this.appliesTo.Select();
            }
            return true;
        }

        /// <summary>
        /// Each setter stores its value and sets its Changes bit. Execute acts only on set bits, so
        /// fields still at their default values are never written.
        /// </summary>
        internal void SetAppliesTo(IRange appliesTo)
        {
            this.appliesTo = appliesTo;
            changes |= Changes.AppliesTo;
        }

        private bool IsAppliesToChanged()
        {
            return (this.changes & Changes.AppliesTo) != 0;
        }

        internal void SetOtherCondition(IFormatCondition otherCondition)
        {
            this.otherCondition = otherCondition;
            changes |= Changes.OtherCondition;
        }

        private bool IsOtherConditionChanged()
        {
            return (this.changes & Changes.OtherCondition) != 0;
        }

        internal void SetStopIfTrue(bool stopIfTrue)
        {
            this.stopIfTrue = stopIfTrue;
            changes |= Changes.StopIfTrue;
        }

        private bool IsStopIfTrueChanged()
        {
            return (this.changes & Changes.StopIfTrue) != 0;
        }

        private IFormatCondition formatCondition;
        private IFormatCondition otherCondition;
        private IRange appliesTo;
        private bool stopIfTrue;
        private Changes changes;

        /// <summary>
        /// The bits are powers of two so several changes can combine. For example, SetAppliesTo
        /// followed by SetStopIfTrue leaves changes at 1 | 4 = 5.
        /// </summary>
        private enum Changes
        {
            None = 0,
            AppliesTo = 1,
            OtherCondition = 2,
            StopIfTrue = 4,
            All = 255,
        }
    }

    /// <summary>
    /// Changes a condition's type and the arguments that type needs. Execute picks one of four
    /// Modify overloads according to conditionType.
    /// </summary>
    internal class ModifyFormatConditionCommand : RangeCommand
    {
        internal ModifyFormatConditionCommand(IRange range, IFormatCondition formatCondition, FormatConditionType conditionType)
            : base(range)
        {
            this.formatCondition = formatCondition;
            this.conditionType = conditionType;
            // Everything except the type starts as None or null. Callers set only the values that
            // the chosen type's overload reads.
            conditionOperator = FormatConditionOperator.None;
            containsOperator = ContainsOperator.None;
            timePeriod = TimePeriods.None;
            formula1 = null;
            formula2 = null;
            this.text = null;
        }

        public override string DisplayText
        {
            get
            {
                return "Conditional Format";
            }
        }

        public override IRange ModifiedRange
        {
            get
            {
                return this.RefreshFormatCondition(ref this.formatCondition).AppliesTo;
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            // The refresh replaces the field before the switch, so Modify acts on the collection's
            // current condition.
            this.RefreshFormatCondition(ref formatCondition);
            // The switch reads the field directly, while the calls read the getters, which return
            // the same field. A type not listed leaves the condition unchanged, and Execute still
            // returns true.
            switch (conditionType)
            {
                // CellValue and Expression use the overload with an operator and two formulas. For
                // Between, formula1 and formula2 are the two bounds.
                case FormatConditionType.CellValue:
                case FormatConditionType.Expression:
                    formatCondition.Modify(this.GetConditionType(), this.GetOperator(), this.GetFormula1(), this.GetFormula2());
                    break;
                // TextString uses the ContainsOperator and the text set through SetText, and
                // ignores the formulas.
                case FormatConditionType.TextString:
                    formatCondition.Modify(this.GetConditionType(), this.GetContainsOperator(), this.GetText());
                    break;
                // TimePeriod needs only the period, such as TimePeriods.Today.
                case FormatConditionType.TimePeriod:
                    formatCondition.Modify(this.GetConditionType(), this.GetTimePeriod());
                    break;
                // The remaining types change only the type. Their details are then set through the
                // other commands here, for example Top10Command or DatabarCommand.
                case FormatConditionType.ColorScale:
                case FormatConditionType.Databar:
                case FormatConditionType.Top10:
                case FormatConditionType.IconSets:
                case FormatConditionType.UniqueValues:
                case FormatConditionType.BlanksCondition:
                case FormatConditionType.AboveAverageCondition:
                case FormatConditionType.NoBlanksCondition:
                case FormatConditionType.ErrorsCondition:
                case FormatConditionType.NoErrorsCondition:
                    formatCondition.Modify(this.GetConditionType());
                    break;
            }
            return true;
        }

        internal string GetText()
        {
            return this.text;
        }

        internal void SetText(string text)
        {
            this.text = text;
        }

        internal string GetFormula1()
        {
            return formula1;
        }

        internal void SetFormula1(string formula1)
        {
            this.formula1 = formula1;
        }

        internal string GetFormula2()
        {
            return formula2;
        }

        internal void SetFormula2(string formula2)
        {
            this.formula2 = formula2;
        }

        internal FormatConditionOperator GetOperator()
        {
            return conditionOperator;
        }

        internal void SetOperator(FormatConditionOperator conditionOperator)
        {
            this.conditionOperator = conditionOperator;
        }

        internal TimePeriods GetTimePeriod()
        {
            return timePeriod;
        }

        internal void SetTimePeriod(TimePeriods timePeriod)
        {
            this.timePeriod = timePeriod;
        }

        internal ContainsOperator GetContainsOperator()
        {
            return containsOperator;
        }

        internal void SetContainsOperator(ContainsOperator containsOperator)
        {
            this.containsOperator = containsOperator;
        }

        internal FormatConditionType GetConditionType()
        {
            return conditionType;
        }

        internal void SetConditionType(FormatConditionType conditionType)
        {
            this.conditionType = conditionType;
        }

        private IFormatCondition formatCondition;
        private FormatConditionType conditionType;
        private FormatConditionOperator conditionOperator;
        private ContainsOperator containsOperator;
        private TimePeriods timePeriod;
        private string formula1;
        private string formula2;
        private string text;
    }

    /// <summary>
    /// Changes an above-average rule's direction and its number of standard deviations. Only the
    /// values set through the setters are written.
    /// </summary>
    internal class AboveAverageCommand : RangeCommand
    {
        internal AboveAverageCommand(IRange range, IFormatCondition formatCondition)
            : base(range)
        {
            this.formatCondition = formatCondition;
            this.changes = Changes.None;
        }

        public override string DisplayText
        {
            get
            {
                return "Conditional Format";
            }
        }

        public override IRange ModifiedRange
        {
            get
            {
                return this.RefreshFormatCondition(ref formatCondition).AppliesTo;
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            this.RefreshFormatCondition(ref formatCondition);
            // AboveBelow is written before NumStdDev, so the deviation count goes onto a rule that
            // is already in its new mode.
            IAboveAverage iaboveAverage = formatCondition.AboveAverage;
            if (this.IsAboveBelowChanged())
            {
                iaboveAverage.AboveBelow = aboveBelow;
            }
            if (this.IsNumStdDevChanged())
            {
                // The test reads the rule's current mode, which already holds any AboveBelow
                // written above. For example, AboveStdDev with a count of 2 writes 2, while
                // AboveAverage with a count of 2 writes nothing.
                AboveBelow currentAboveBelow = iaboveAverage.AboveBelow;
                if (currentAboveBelow == AboveBelow.AboveStdDev || currentAboveBelow == AboveBelow.BelowStdDev)
                {
                    iaboveAverage.NumStdDev = this.numStdDev;
                }
            }
            return true;
        }

        /// <summary>
        /// Sets the count of standard deviations and marks it changed. Execute writes it only under
        /// the mode condition described above.
        /// </summary>
        internal void SetNumStdDev(int numStdDev)
        {
            this.numStdDev = numStdDev;
            this.changes |= Changes.NumStdDev;
        }

        private bool IsNumStdDevChanged()
        {
            return (this.changes & Changes.NumStdDev) != 0;
        }

        internal void SetAboveBelow(AboveBelow aboveBelow)
        {
            this.aboveBelow = aboveBelow;
            this.changes |= Changes.AboveBelow;
        }

        private bool IsAboveBelowChanged()
        {
            return (this.changes & Changes.AboveBelow) != 0;
        }

        private IFormatCondition formatCondition;
        private AboveBelow aboveBelow;
        private int numStdDev;
        private Changes changes;

        private enum Changes
        {
            None = 0,
            AboveBelow = 1,
            NumStdDev = 2,
            All = 255,
        }
    }

    /// <summary>
    /// Changes a top/bottom rule's direction, percent switch and rank. Only the values set through
    /// the setters are written.
    /// </summary>
    internal class Top10Command : RangeCommand
    {
        internal Top10Command(IRange range, IFormatCondition formatCondition)
            : base(range)
        {
            this.formatCondition = formatCondition;
            this.changes = Changes.None;
        }

        public override string DisplayText
        {
            get
            {
                return "Conditional Format";
            }
        }

        public override IRange ModifiedRange
        {
            get
            {
                return this.RefreshFormatCondition(ref this.formatCondition).AppliesTo;
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            // Writes TopBottom, then Percent, then Rank. Whether Rank counts items or a percentage
            // depends on Percent, so Rank 10 with Percent true marks the top 10 percent.
            this.RefreshFormatCondition(ref this.formatCondition);
            ITop10 top = this.formatCondition.Top10;
            if (this.IsTopBottomChanged())
            {
                top.TopBottom = this.topBottom;
            }
            if (this.IsPercentChanged())
            {
                top.Percent = this.percent;
            }
            if (this.IsRankChanged())
            {
                top.Rank = this.rank;
            }
            return true;
        }

        internal void SetPercent(bool percent)
        {
            this.percent = percent;
            this.changes |= Changes.Percent;
        }

        private bool IsPercentChanged()
        {
            return (this.changes & Changes.Percent) != 0;
        }

        /// <summary>
        /// Stores the rank and marks it changed. Execute writes it as given, without checking the
        /// range here.
        /// </summary>
        internal void SetRank(int rank)
        {
            this.rank = rank;
            this.changes |= Changes.Rank;
        }

        private bool IsRankChanged()
        {
            return (this.changes & Changes.Rank) != 0;
        }

        internal void SetTopBottom(TopBottom topBottom)
        {
            this.topBottom = topBottom;
            this.changes |= Changes.TopBottom;
        }

        private bool IsTopBottomChanged()
        {
            return (this.changes & Changes.TopBottom) != 0;
        }

        private IFormatCondition formatCondition;
        private TopBottom topBottom;
        private bool percent;
        private int rank;
        private Changes changes;

        private enum Changes
        {
            None = 0,
            TopBottom = 1,
            Rank = 2,
            Percent = 4,
            All = 255,
        }
    }

    /// <summary>
    /// Switches a unique-values rule between marking duplicates and marking unique values.
    /// </summary>
    internal class UniqueValuesCommand : RangeCommand
    {
        internal UniqueValuesCommand(IRange range, IFormatCondition formatCondition)
            : base(range)
        {
            this.formatCondition = formatCondition;
            this.changes = Changes.None;
        }

        public override string DisplayText
        {
            get
            {
                return "Conditional Format";
            }
        }

        public override IRange ModifiedRange
        {
            get
            {
                return this.RefreshFormatCondition(ref this.formatCondition).AppliesTo;
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            this.RefreshFormatCondition(ref this.formatCondition);
            // The UniqueValues object is read from the refreshed condition, and only a DupeUnique
            // value set through the setter is written.
            IUniqueValues iuniqueValues = this.formatCondition.UniqueValues;
            if (this.IsDupeUniqueChanged())
            {
                iuniqueValues.DupeUnique = this.dupeUnique;
            }
            return true;
        }

        internal void SetDupeUnique(DupeUnique dupeUnique)
        {
            this.dupeUnique = dupeUnique;
            this.changes |= Changes.DupeUnique;
        }

        private bool IsDupeUniqueChanged()
        {
            return (this.changes & Changes.DupeUnique) != 0;
        }

        private IFormatCondition formatCondition;
        private DupeUnique dupeUnique;
        private Changes changes;

        private enum Changes
        {
            None = 0,
            DupeUnique = 1,
            All = 255,
        }
    }

    /// <summary>
    /// Changes an icon set rule's icon style, icon order and icon-only display. Only the values set
    /// through the setters are written.
    /// </summary>
    internal class IconSetCommand : RangeCommand
    {
        internal IconSetCommand(IRange range, IFormatCondition formatCondition)
            : base(range)
        {
            this.formatCondition = formatCondition;
            this.changes = Changes.None;
        }

        public override string DisplayText
        {
            get
            {
                return "Conditional Format";
            }
        }

        public override IRange ModifiedRange
        {
            get
            {
                return this.RefreshFormatCondition(ref this.formatCondition).AppliesTo;
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            this.RefreshFormatCondition(ref this.formatCondition);
            IIconSetCondition iiconSetCondition = this.formatCondition.IconSetCondition;
            if (this.IsIconSetChanged())
            {
                // The IconSet enum value is looked up in Workbook.IconSets to get the workbook's
                // icon set object, which is what the property takes.
                iiconSetCondition.IconSet = this.Workbook.IconSets[this.iconSet];
            }
            if (this.IsReverseOrderChanged())
            {
                iiconSetCondition.ReverseOrder = this.reverseOrder;
            }
            // With ShowIconOnly true, the cells show the icon without their value.
            if (this.IsShowIconOnlyChanged())
            {
                iiconSetCondition.ShowIconOnly = this.showIconOnly;
            }
            return true;
        }

        internal void SetIconSet(IconSet iconSet)
        {
            this.iconSet = iconSet;
            this.changes |= Changes.IconSet;
        }

        private bool IsIconSetChanged()
        {
            return (this.changes & Changes.IconSet) != 0;
        }

        internal void SetReverseOrder(bool reverseOrder)
        {
            this.reverseOrder = reverseOrder;
            this.changes |= Changes.ReverseOrder;
        }

        private bool IsReverseOrderChanged()
        {
            return (this.changes & Changes.ReverseOrder) != 0;
        }

        internal void SetShowIconOnly(bool showIconOnly)
        {
            this.showIconOnly = showIconOnly;
            this.changes |= Changes.ShowIconOnly;
        }

        private bool IsShowIconOnlyChanged()
        {
            return (this.changes & Changes.ShowIconOnly) != 0;
        }

        private IFormatCondition formatCondition;
        private IconSet iconSet;
        private bool reverseOrder;
        private bool showIconOnly;
        private Changes changes;

        private enum Changes
        {
            None = 0,
            IconSet = 1,
            ReverseOrder = 2,
            ShowIconOnly = 4,
            All = 255,
        }
    }

    /// <summary>
    /// Changes one criterion of an icon set rule, chosen by index, setting its icon, operator,
    /// value type and value.
    /// </summary>
    internal class IconCriterionCommand : RangeCommand
    {
        internal IconCriterionCommand(IRange range, IFormatCondition formatCondition, int index)
            : base(range)
        {
            this.formatCondition = formatCondition;
            // index is passed straight to the IconCriteria indexer in Execute, with no range check
            // here.
            this.index = index;
            this.changes = Changes.None;
        }

        public override string DisplayText
        {
            get
            {
                return "Conditional Format";
            }
        }

        public override IRange ModifiedRange
        {
            get
            {
                return this.RefreshFormatCondition(ref formatCondition).AppliesTo;
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            this.RefreshFormatCondition(ref formatCondition);
            // The criterion is fetched from the refreshed condition on each run, so it belongs to
            // the collection's current rule.
            IIconCriterion iiconCriterion = formatCondition.IconSetCondition.IconCriteria[this.index];
            if (this.IsIconChanged())
            {
                iiconCriterion.Icon = this.icon;
            }
            if (this.IsOperatorChanged())
            {
                iiconCriterion.Operator = this.conditionOperator;
            }
            // Type is written before Value, so the value is stored against the criterion's new
            // type, for example a percent rather than a plain number.
            if (this.IsTypeChanged())
            {
                iiconCriterion.Type = this.valueType;
            }
            if (this.IsValueChanged())
            {
                iiconCriterion.Value = this.value;
            }
            return true;
        }

        internal void SetIcon(Icon icon)
        {
            this.icon = icon;
            this.changes |= Changes.Icon;
        }

        private bool IsIconChanged()
        {
            return (this.changes & Changes.Icon) != 0;
        }

        internal void SetOperator(FormatConditionOperator conditionOperator)
        {
            this.conditionOperator = conditionOperator;
            this.changes |= Changes.Operator;
        }

        private bool IsOperatorChanged()
        {
            return (this.changes & Changes.Operator) != 0;
        }

        internal void SetType(ConditionValueTypes valueType)
        {
            this.valueType = valueType;
            this.changes |= Changes.Type;
        }

        private bool IsTypeChanged()
        {
            return (this.changes & Changes.Type) != 0;
        }

        internal void SetValue(object value)
        {
            this.value = value;
            this.changes |= Changes.Value;
        }

        private bool IsValueChanged()
        {
            return (this.changes & Changes.Value) != 0;
        }

        private IFormatCondition formatCondition;
        private Icon icon;
        private FormatConditionOperator conditionOperator;
        private ConditionValueTypes valueType;
        private object value;
        private Changes changes;
        private int index;

        private enum Changes
        {
            None = 0,
            Icon = 1,
            Operator = 2,
            Type = 4,
            Value = 8,
            All = 255,
        }
    }

    /// <summary>
    /// Changes a data bar's axis position, fill type, border type and negative-bar colour types.
    /// Only the values set through the setters are written.
    /// </summary>
    internal class DatabarCommand : RangeCommand
    {
        internal DatabarCommand(IRange range, IFormatCondition formatCondition)
            : base(range)
        {
            this.formatCondition = formatCondition;
            this.changes = Changes.None;
        }

        public override string DisplayText
        {
            get
            {
                return "Conditional Format";
            }
        }

        public override IRange ModifiedRange
        {
            get
            {
                return this.RefreshFormatCondition(ref formatCondition).AppliesTo;
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            this.RefreshFormatCondition(ref formatCondition);
            IDatabar idatabar = formatCondition.Databar;
            if (this.IsAxisPositionChanged())
            {
                idatabar.AxisPosition = axisPosition;
            }
            if (this.IsFillTypeChanged())
            {
                idatabar.BarFillType = fillType;
            }
            if (this.IsBorderTypeChanged())
            {
                // The border type goes to the BarBorder sub-object and the negative colour types
                // go to NegativeBarFormat, each read fresh from the refreshed condition.
                idatabar.BarBorder.Type = borderType;
            }
            if (this.IsNegativeColorTypeChanged())
            {
                idatabar.NegativeBarFormat.ColorType = negativeColorType;
            }
            if (this.IsNegativeBorderColorTypeChanged())
            {
                idatabar.NegativeBarFormat.BorderColorType = this.negativeBorderColorType;
            }
            return true;
        }

        internal void SetAxisPosition(DataBarAxisPosition axisPosition)
        {
            this.axisPosition = axisPosition;
            this.changes |= Changes.AxisPosition;
        }

        internal bool IsAxisPositionChanged()
        {
            return (this.changes & Changes.AxisPosition) != 0;
        }

        internal void SetFillType(DataBarFillType fillType)
        {
            this.fillType = fillType;
            this.changes |= Changes.FillType;
        }

        private bool IsFillTypeChanged()
        {
            return (this.changes & Changes.FillType) != 0;
        }

        internal void SetBorderType(DataBarBorderType borderType)
        {
            this.borderType = borderType;
            this.changes |= Changes.BorderType;
        }

        private bool IsBorderTypeChanged()
        {
            return (this.changes & Changes.BorderType) != 0;
        }

        internal void SetNegativeColorType(DataBarNegativeColorType negativeColorType)
        {
            this.negativeColorType = negativeColorType;
            this.changes |= Changes.NegativeColorType;
        }

        private bool IsNegativeColorTypeChanged()
        {
            return (this.changes & Changes.NegativeColorType) != 0;
        }

        internal void SetNegativeBorderColorType(DataBarNegativeColorType negativeBorderColorType)
        {
            this.negativeBorderColorType = negativeBorderColorType;
            this.changes |= Changes.NegativeBorderColorType;
        }

        private bool IsNegativeBorderColorTypeChanged()
        {
            return (this.changes & Changes.NegativeBorderColorType) != 0;
        }

        private IFormatCondition formatCondition;
        private DataBarAxisPosition axisPosition;
        private DataBarFillType fillType;
        private DataBarBorderType borderType;
        private DataBarNegativeColorType negativeColorType;
        private DataBarNegativeColorType negativeBorderColorType;
        private Changes changes;

        private enum Changes
        {
            None = 0,
            AxisPosition = 1,
            FillType = 2,
            BorderType = 4,
            NegativeColorType = 8,
            NegativeBorderColorType = 16,
            All = 255,
        }
    }

    /// <summary>
    /// Sets one colour on a data bar. All five setters share one color field. Execute checks the
    /// change bits in the order axis, bar, bar border, negative, negative border, and only the last
    /// set target gets the colour. For example, SetAxisColor followed by SetNegativeColor paints
    /// only the negative bar, with the second colour.
    /// </summary>
    internal class DatabarColorCommand : RangeCommand
    {
        internal DatabarColorCommand(IRange range, IFormatCondition formatCondition)
            : base(range)
        {
            this.formatCondition = formatCondition;
            changes = Changes.None;
        }

        public override string DisplayText
        {
            get
            {
                return "Conditional Format";
            }
        }

        public override IRange ModifiedRange
        {
            get
            {
                return this.RefreshFormatCondition(ref formatCondition).AppliesTo;
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            this.RefreshFormatCondition(ref formatCondition);
            IDatabar idatabar = formatCondition.Databar;
            // The target stays null when no setter was called, and then nothing is written.
            IFormatColor iformatColor = null;
            if (this.IsAxisColorChanged())
            {
                iformatColor = idatabar.AxisColor;
            }
            if (this.IsBarColorChanged())
            {
                iformatColor = idatabar.BarColor;
            }
            if (this.IsBarBorderColorChanged())
            {
                iformatColor = idatabar.BarBorder.Color;
            }
            if (this.IsNegativeColorChanged())
            {
                iformatColor = idatabar.NegativeBarFormat.Color;
            }
            if (this.IsNegativeBorderColorChanged())
            {
                iformatColor = idatabar.NegativeBarFormat.BorderColor;
            }
            // The colour is written through the 괹 cast with a value of type 豙, not through a
            // public IFormatColor property.
            if (iformatColor != null)
            {
                ((괹)iformatColor).訧(this.color);
            }
            return true;
        }

        /// <summary>
        /// Each colour setter overwrites the shared color field, so the colour from the most recent
        /// setter is the one written.
        /// </summary>
        internal void SetAxisColor(豙 color)
        {
            this.color = color;
            this.changes |= Changes.AxisColor;
        }

        private bool IsAxisColorChanged()
        {
            return (this.changes & Changes.AxisColor) != 0;
        }

        internal void SetBarColor(豙 color)
        {
            this.color = color;
            this.changes |= Changes.BarColor;
        }

        private bool IsBarColorChanged()
        {
            return (this.changes & Changes.BarColor) != 0;
        }

        internal void SetBarBorderColor(豙 color)
        {
            this.color = color;
            this.changes |= Changes.BarBorderColor;
        }

        private bool IsBarBorderColorChanged()
        {
            return (this.changes & Changes.BarBorderColor) != 0;
        }

        internal void SetNegativeColor(豙 color)
        {
            this.color = color;
            this.changes |= Changes.NegativeColor;
        }

        private bool IsNegativeColorChanged()
        {
            return (this.changes & Changes.NegativeColor) != 0;
        }

        internal void SetNegativeBorderColor(豙 color)
        {
            this.color = color;
            this.changes |= Changes.NegativeBorderColor;
        }

        private bool IsNegativeBorderColorChanged()
        {
            return (this.changes & Changes.NegativeBorderColor) != 0;
        }

        private IFormatCondition formatCondition;
        private 豙 color;
        private Changes changes;

        private enum Changes
        {
            None = 0,
            AxisColor = 1,
            BarColor = 2,
            BarBorderColor = 4,
            NegativeColor = 8,
            NegativeBorderColor = 16,
            All = 255,
        }
    }

    /// <summary>
    /// Changes how many criteria a colour scale rule has.
    /// </summary>
    internal class ColorScaleCommand : RangeCommand
    {
        internal ColorScaleCommand(IRange range, IFormatCondition formatCondition)
            : base(range)
        {
            this.formatCondition = formatCondition;
            this.changes = Changes.None;
        }

        public override string DisplayText
        {
            get
            {
                return "Conditional Format";
            }
        }

        public override IRange ModifiedRange
        {
            get
            {
                return this.RefreshFormatCondition(ref formatCondition).AppliesTo;
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            this.RefreshFormatCondition(ref formatCondition);
            // ColorScale is cast with as to 澕.HeaderFooterWriter.qi.qr.ColorScaleRule, and the
            // count is handed to its 谵 only when SetCriteriaCount was called.
            澕.HeaderFooterWriter.qi.qr.ColorScaleRule colorScaleRule = formatCondition.ColorScale as 澕.HeaderFooterWriter.qi.qr.ColorScaleRule;
            if (this.IsCriteriaCountChanged())
            {
                colorScaleRule.谵(this.criteriaCount);
            }
            return true;
        }

        internal void SetCriteriaCount(int criteriaCount)
        {
            this.criteriaCount = criteriaCount;
            this.changes |= Changes.CriteriaCount;
        }

        private bool IsCriteriaCountChanged()
        {
            return (this.changes & Changes.CriteriaCount) != 0;
        }

        private IFormatCondition formatCondition;
        private int criteriaCount;
        private Changes changes;

        private enum Changes
        {
            None = 0,
            CriteriaCount = 1,
            All = 255,
        }
    }

    /// <summary>
    /// Changes one criterion of a colour scale, chosen by index: its colour, value type and value.
    /// </summary>
    internal class ColorScaleCriterionCommand : RangeCommand
    {
        internal ColorScaleCriterionCommand(IRange range, IFormatCondition formatCondition, int index)
            : base(range)
        {
            this.formatCondition = formatCondition;
            this.index = index;
            this.changes = Changes.None;
        }

        public override string DisplayText
        {
            get
            {
                return "Conditional Format";
            }
        }

        public override IRange ModifiedRange
        {
            get
            {
                return this.RefreshFormatCondition(ref formatCondition).AppliesTo;
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            this.RefreshFormatCondition(ref formatCondition);
            // index is passed straight to the ColorScaleCriteria indexer, with no range check
            // here.
            IColorScaleCriterion icolorScaleCriterion = formatCondition.ColorScale.ColorScaleCriteria[this.index];
            // Colour is written first, through the 괹 cast of FormatColor. Then Type is written
            // before Value, so the value is stored against the new type.
            if (this.IsColorChanged())
            {
                ((괹)icolorScaleCriterion.FormatColor).訧(this.color);
            }
            if (this.IsTypeChanged())
            {
                icolorScaleCriterion.Type = this.valueType;
            }
            if (this.IsValueChanged())
            {
                icolorScaleCriterion.Value = this.value;
            }
            return true;
        }

        internal void SetColor(豙 color)
        {
            this.color = color;
            this.changes |= Changes.Color;
        }

        private bool IsColorChanged()
        {
            return (this.changes & Changes.Color) != 0;
        }

        internal void SetType(ConditionValueTypes valueType)
        {
            this.valueType = valueType;
            this.changes |= Changes.Type;
        }

        private bool IsTypeChanged()
        {
            return (this.changes & Changes.Type) != 0;
        }

        internal void SetValue(object value)
        {
            this.value = value;
            this.changes |= Changes.Value;
        }

        private bool IsValueChanged()
        {
            return (this.changes & Changes.Value) != 0;
        }

        private IFormatCondition formatCondition;
        private 豙 color;
        private ConditionValueTypes valueType;
        private object value;
        private Changes changes;
        private int index;

        private enum Changes
        {
            None = 0,
            Color = 1,
            Type = 2,
            Value = 4,
            All = 255,
        }
    }

    /// <summary>
    /// Changes the minimum or maximum point of a data bar, chosen by isMaxPoint.
    /// </summary>
    internal class DatabarPointCommand : RangeCommand
    {
        internal DatabarPointCommand(IRange range, IFormatCondition formatCondition, bool isMaxPoint)
            : base(range)
        {
            this.formatCondition = formatCondition;
            this.isMaxPoint = isMaxPoint;
            this.changes = Changes.None;
        }

        public override string DisplayText
        {
            get
            {
                return "Conditional Format";
            }
        }

        public override IRange ModifiedRange
        {
            get
            {
                return this.RefreshFormatCondition(ref formatCondition).AppliesTo;
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            this.RefreshFormatCondition(ref formatCondition);
            IDatabar idatabar = formatCondition.Databar;
            // isMaxPoint chooses MaxPoint when true and MinPoint when false.
            IConditionValue iconditionValue = this.isMaxPoint ? idatabar.MaxPoint : idatabar.MinPoint;
            // Type and value are written together through Modify, and only when both were set.
            // Calling only SetType, or only SetValue, leaves the point unchanged.
            if (this.IsTypeChanged() && this.IsValueChanged())
            {
                iconditionValue.Modify(valueType, this.value);
            }
            return true;
        }

        internal void SetType(ConditionValueTypes valueType)
        {
            this.valueType = valueType;
            this.changes |= Changes.Type;
        }

        private bool IsTypeChanged()
        {
            return (this.changes & Changes.Type) != 0;
        }

        internal void SetValue(object value)
        {
            this.value = value;
            this.changes |= Changes.Value;
        }

        private bool IsValueChanged()
        {
            return (this.changes & Changes.Value) != 0;
        }

        private IFormatCondition formatCondition;
        private ConditionValueTypes valueType;
        private object value;
        private bool isMaxPoint;
        private Changes changes;

        private enum Changes
        {
            None = 0,
            Type = 1,
            Value = 2,
            All = 255,
        }
    }

    /// <summary>
    /// Applies fill settings held in a 끎 object to one conditional format's Interior instead of the
    /// cells' own fill.
    /// </summary>
    internal class FormatConditionInteriorCommand : RangeCommand
    {
        internal FormatConditionInteriorCommand(IRange range, IFormatCondition formatCondition)
            : base(range)
        {
            this.formatCondition = formatCondition;
            this.interiorFormats = new 끎();
        }

        public override string DisplayText
        {
            get
            {
                return this.GetInteriorFormats().陻();
            }
        }

        public override IRange ModifiedRange
        {
            get
            {
                return this.RefreshFormatCondition(ref formatCondition).AppliesTo;
            }
        }

        internal 끎 GetInteriorFormats()
        {
            return this.interiorFormats;
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            this.RefreshFormatCondition(ref formatCondition);
            // The refreshed condition's Interior is passed to the settings object, which writes
            // only what it holds.
            this.GetInteriorFormats().訧(formatCondition.Interior);
            return true;
        }

        private IFormatCondition formatCondition;
        private 끎 interiorFormats;
    }

    /// <summary>
    /// Sets the number format a conditional format applies to matching cells.
    /// </summary>
    internal class FormatConditionNumberFormatCommand : RangeCommand
    {
        internal FormatConditionNumberFormatCommand(IRange range, IFormatCondition formatCondition)
            : base(range)
        {
            this.formatCondition = formatCondition;
            this.numberFormats = new NumberFormatCommands.謮();
        }

        public override string DisplayText
        {
            get
            {
                return this.GetNumberFormats().蹃();
            }
        }

        public override IRange ModifiedRange
        {
            get
            {
                return this.RefreshFormatCondition(ref formatCondition).AppliesTo;
            }
        }

        internal NumberFormatCommands.謮 GetNumberFormats()
        {
            return this.numberFormats;
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.FormatConditions;
            }
        }

        protected override bool Execute()
        {
            this.RefreshFormatCondition(ref formatCondition);
            // The format is written only when the settings object reports a change, so an
            // untouched settings object leaves the rule's format as it was.
            if (this.GetNumberFormats().IsNumberFormatChanged())
            {
                this.formatCondition.NumberFormat = this.GetNumberFormats().贼();
            }
            return true;
        }

        private IFormatCondition formatCondition;
        private NumberFormatCommands.謮 numberFormats;
    }

    /// <summary>
    /// Applies the font settings held in a FontFormats.謮 object to the range's Font. Undo keeps
    /// formats.
    /// </summary>
    internal class FontCommand : RangeCommand
    {
        internal FontCommand(IRange range)
            : base(range)
        {
            fontFormats = new FontFormats.謮();
        }

        public override string DisplayText
        {
            get
            {
                return this.GetFontFormats().鍦();
            }
        }

        internal FontFormats.謮 GetFontFormats()
        {
            return fontFormats;
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.Formats;
            }
        }

        protected override bool Execute()
        {
            // The settings object receives Range.Font and writes only the font properties it
            // holds.
            this.GetFontFormats().訧(Range.Font);
            return true;
        }

        private FontFormats.謮 fontFormats;
    }

    /// <summary>
    /// Adds or edits the range's hyperlink from the settings held in a HyperlinkFormats.訧 object.
    /// Formats, values and hyperlinks are kept for undo.
    /// </summary>
    internal class HyperlinkCommand : RangeCommand
    {
        internal HyperlinkCommand(IRange range)
            : base(range)
        {
            hyperlinkFormats = new HyperlinkFormats.訧();
            // isNew is measured once, when the command is built, so the label stays "Add
            // Hyperlink" even when the command runs again after the link exists.
            this.isNew = (range.Hyperlinks.Count == 0);
        }

        public override string DisplayText
        {
            get
            {
                if (!isNew)
                {
                    return "Edit Hyperlink";
                }
                return "Add Hyperlink";
            }
        }

        internal HyperlinkFormats.訧 GetHyperlinkFormats()
        {
            return hyperlinkFormats;
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.Formats | CommandRangeUndoFlags.Values | CommandRangeUndoFlags.Hyperlinks;
            }
        }

        protected override bool Execute()
        {
            // jsl on the settings object writes the hyperlink into the range.
            this.GetHyperlinkFormats().jsl(Range);
            return true;
        }

        private HyperlinkFormats.訧 hyperlinkFormats;
        private bool isNew;
    }

    /// <summary>
    /// Applies the fill settings held in a 끎 object to the range's Interior. Undo keeps formats.
    /// </summary>
    internal class InteriorCommand : RangeCommand
    {
        internal InteriorCommand(IRange range)
            : base(range)
        {
            interiorFormats = new 끎();
        }

        public override string DisplayText
        {
            get
            {
                return this.GetInteriorFormats().陻();
            }
        }

        internal 끎 GetInteriorFormats()
        {
            return interiorFormats;
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.Formats;
            }
        }

        protected override bool Execute()
        {
            this.GetInteriorFormats().訧(Range.Interior);
            return true;
        }

        private 끎 interiorFormats;
    }

    /// <summary>
    /// Sets the range's number format from the settings held in a NumberFormatCommands.謮 object.
    /// </summary>
    internal class NumberFormatCommand : RangeCommand
    {
        internal NumberFormatCommand(IRange range)
            : base(range)
        {
            numberFormats = new NumberFormatCommands.謮();
        }

        public override string DisplayText
        {
            get
            {
                return this.GetNumberFormats().蹃();
            }
        }

        internal NumberFormatCommands.謮 GetNumberFormats()
        {
            return numberFormats;
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.Formats;
            }
        }

        protected override bool Execute()
        {
            // The format is written only when the settings report a change. Otherwise Execute
            // changes nothing and still returns true.
            if (this.GetNumberFormats().IsNumberFormatChanged())
            {
                Range.NumberFormat = this.GetNumberFormats().贼();
            }
            return true;
        }

        private NumberFormatCommands.謮 numberFormats;
    }

    /// <summary>
    /// Sets the Locked and FormulaHidden cell formats on the range. Only the values set through the
    /// setters are written, and undo keeps formats.
    /// </summary>
    internal class ProtectionCommand : RangeCommand
    {
        internal ProtectionCommand(IRange range)
            : base(range)
        {
            this.changes = Changes.None;
        }

        public override string DisplayText
        {
            get
            {
                return "Format Protection";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.Formats;
            }
        }

        protected override bool Execute()
        {
            if (this.IsLockedChanged())
            {
                // Locked and FormulaHidden are written independently, so setting only one leaves
                // the other as it was on each cell.
                Range.Locked = this.locked;
            }
            if (this.IsFormulaHiddenChanged())
            {
                Range.FormulaHidden = this.formulaHidden;
            }
            return true;
        }

        internal void SetLocked(bool locked)
        {
            this.locked = locked;
            this.changes |= Changes.Locked;
        }

        internal void SetFormulaHidden(bool formulaHidden)
        {
            this.formulaHidden = formulaHidden;
            this.changes |= Changes.FormulaHidden;
        }

        private bool IsLockedChanged()
        {
            return (this.changes & Changes.Locked) != 0;
        }

        private bool IsFormulaHiddenChanged()
        {
            return (this.changes & Changes.FormulaHidden) != 0;
        }

        private bool locked;
        private bool formulaHidden;
        private Changes changes;

        private enum Changes
        {
            None = 0,
            Locked = 1,
            FormulaHidden = 2,
            All = 255,
        }
    }

    /// <summary>
    /// Sets one fixed height on the range's rows, or auto-fits them to their contents. Undo keeps
    /// only row info.
    /// </summary>
    internal class RowHeightCommand : RangeCommand
    {
        internal RowHeightCommand(IRange range, double height, bool autoFit)
            : base(range)
        {
            // A negative height is stored as 0, so -3 becomes 0. The stored height is not used
            // when autoFit is true.
            this.height = Math.Max(0.0, height);
            this.autoFit = autoFit;
        }

        public override string DisplayText
        {
            get
            {
                return "Row Height";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.RowInfo;
            }
        }

        protected override bool Execute()
        {
            if (this.autoFit)
            {
                // Auto-fit leaves height unread and sizes each row through Rows.AutoFit.
                Range.Rows.AutoFit();
            }
            else
            {
                Range.RowHeight = this.height;
            }
            return true;
        }

        private double height;
        private bool autoFit;
    }

    /// <summary>
    /// Applies the data validation settings held in a ValidationCommands.訧 object to the range.
    /// When the range holds more than one kind of validation, it asks the user first.
    /// </summary>
    internal class ApplyValidationCommand : RangeCommand
    {
        internal ApplyValidationCommand(IRange range)
            : base(range)
        {
            validationSettings = new ValidationCommands.訧();
        }

        public override string DisplayText
        {
            get
            {
                return "Validation";
            }
        }

        internal ValidationCommands.訧 GetValidationSettings()
        {
            return this.validationSettings;
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.Validation;
            }
        }

        internal override async Task<bool> DoWorkAsync(虷 uiJob, bool redo)
        {
            // ValidationDefined false is handled as a mixed selection. The user is asked, and any
            // answer other than v.謮 returns false with nothing applied.
            if (!Range.ValidationDefined)
            {
                v result = await ShowConfirmationWithEventAsync(uiJob, "The selection contains more than one type of validation.\r\n\r\nAll validation will be replaced.", 괕.謮);
                if (result != v.謮)
                {
                    return false;
                }
            }
            // ApplyValidation is passed to WorkbookSet.訧 as a delegate, and the result is awaited
            // before true is returned.
            await WorkbookSet.訧(uiJob, new Action(this.ApplyValidation));
            return true;
        }

        private void ApplyValidation()
        {
            // ApplyTo writes the stored settings over every cell of the range, replacing any
            // validation those cells had.
            this.GetValidationSettings().ApplyTo(Range);
        }

        private ValidationCommands.訧 validationSettings;
    }

    /// <summary>
    /// Selects an item in a form control's list by index. Undo keeps the range's formats, values
    /// and hyperlinks.
    /// </summary>
    internal class ListIndexEntryCommand : RangeCommand
    {
        internal ListIndexEntryCommand(IRange range, IControlFormat controlFormat, int listIndex)
            : base(range)
        {
            this.controlFormat = controlFormat;
            this.listIndex = listIndex;
        }

        public override string DisplayText
        {
            get
            {
                return "Entry";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.Formats | CommandRangeUndoFlags.Values | CommandRangeUndoFlags.Hyperlinks;
            }
        }

        protected override bool Execute()
        {
            // 贼(false) is called on the worksheet before the list index is set.
            this.GetWorksheetImpl().贼(false);
            this.controlFormat.ListIndex = this.listIndex;
            return true;
        }

        private IControlFormat controlFormat;
        private int listIndex;
    }

    /// <summary>
    /// Sets a form control's numeric value. Undo keeps the range's formats, values and hyperlinks.
    /// </summary>
    internal class ControlValueEntryCommand : RangeCommand
    {
        internal ControlValueEntryCommand(IRange range, IControlFormat controlFormat, double value)
            : base(range)
        {
            this.controlFormat = controlFormat;
            this.value = value;
        }

        public override string DisplayText
        {
            get
            {
                return "Entry";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.Formats | CommandRangeUndoFlags.Values | CommandRangeUndoFlags.Hyperlinks;
            }
        }

        protected override bool Execute()
        {
            this.controlFormat.Value = this.value;
            return true;
        }

        private IControlFormat controlFormat;
        private double value;
    }

    /// <summary>
    /// Records the result of a goal seek. The base range is the set cell, while the cell written is
    /// changingCell, which ModifiedRange reports. Undo keeps values only.
    /// </summary>
    internal class GoalSeekCommand : RangeCommand
    {
        internal GoalSeekCommand(GoalSeekCommand.IGoalSeekUndoHandler undoHandler, IRange setCell, IRange changingCell)
            : base(setCell)
        {
            this.undoHandler = undoHandler;
            this.changingCell = changingCell;
        }

        public override string DisplayText
        {
            get
            {
                return "Goal Seek";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.Values;
            }
        }

        /// <summary>
        /// undoHandler.OnBeforeUndo is called before the base's own before-undo work, so the
        /// handler always runs first.
        /// </summary>
        internal override Task BeforeUndoAsync(虷 uiJob)
        {
            undoHandler.OnBeforeUndo();
            return base.BeforeUndoAsync(uiJob);
        }

        protected override bool Execute()
        {
            // Execute writes savedValue back only after SaveChangingValue has stored a non-null
            // value. Before that it changes nothing and still returns true.
            if (this.savedValue != null)
            {
                this.changingCell.Value = this.savedValue;
            }
            return true;
        }

        public override IRange ModifiedRange
        {
            get
            {
                return this.changingCell;
            }
        }

        internal IRange GetChangingCell()
        {
            return this.changingCell;
        }

        internal IRange GetSetCell()
        {
            return Range;
        }

        /// <summary>
        /// Stores whatever the changing cell holds at the moment of the call. A later Execute
        /// writes exactly that value back into the cell.
        /// </summary>
        internal void SaveChangingValue()
        {
            savedValue = this.changingCell.Value;
        }

        private GoalSeekCommand.IGoalSeekUndoHandler undoHandler;
        private IRange changingCell;
        private object savedValue;

        /// <summary>
        /// Implemented by the goal seek caller, which is called just before this command is undone.
        /// </summary>
        internal interface IGoalSeekUndoHandler
        {
            void OnBeforeUndo();
        }
    }

    /// <summary>
    /// Hides the entire rows or entire columns that the range touches. The label is "Row Height" or
    /// "Column Width", the same as the size commands, and undo keeps only the info for that
    /// direction.
    /// </summary>
    internal class HideCommand : RangeCommand
    {
        internal HideCommand(IRange range, bool rows)
            : base(range)
        {
            this.rows = rows;
        }

        public override string DisplayText
        {
            get
            {
                if (!rows)
                {
                    return "Column Width";
                }
                return "Row Height";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                if (!rows)
                {
                    return CommandRangeUndoFlags.ColumnInfo;
                }
                return CommandRangeUndoFlags.RowInfo;
            }
        }

        protected override bool Execute()
        {
            if (this.rows)
            {
                // EntireRow extends the range to whole rows, so a selection of B2:C3 hides rows 2
                // and 3 completely.
                this.Range.EntireRow.Hidden = true;
            }
            else
            {
                this.Range.EntireColumn.Hidden = true;
            }
            return true;
        }

        private bool rows;
    }

    /// <summary>
    /// Shows the entire rows or entire columns that the range touches. Labels and undo flags follow
    /// the same rows switch as HideCommand.
    /// </summary>
    internal class UnhideCommand : RangeCommand
    {
        internal UnhideCommand(IRange range, bool rows)
            : base(range)
        {
            this.rows = rows;
        }

        public override string DisplayText
        {
            get
            {
                if (!rows)
                {
                    return "Column Width";
                }
                return "Row Height";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                if (!rows)
                {
                    return CommandRangeUndoFlags.ColumnInfo;
                }
                return CommandRangeUndoFlags.RowInfo;
            }
        }

        protected override bool Execute()
        {
            if (this.rows)
            {
                // EntireRow extends the range to whole rows, so every row the range touches
                // becomes visible.
                this.Range.EntireRow.Hidden = false;
            }
            else
            {
                this.Range.EntireColumn.Hidden = false;
            }
            return true;
        }

        private bool rows;
    }

    /// <summary>
    /// Groups the entire rows or entire columns of the range one outline level deeper. Undo keeps
    /// only the info for the grouped direction.
    /// </summary>
    internal class GroupCommand : RangeCommand
    {
        internal GroupCommand(IRange range, bool rows)
            : base(range)
        {
            this.rows = rows;
        }

        public override string DisplayText
        {
            get
            {
                return "Group";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                if (!rows)
                {
                    return CommandRangeUndoFlags.ColumnInfo;
                }
                return CommandRangeUndoFlags.RowInfo;
            }
        }

        protected override bool Execute()
        {
            // CheckSingleRange runs before grouping, so its check happens before any outline level
            // changes.
            CheckSingleRange();
            if (this.rows)
            {
                this.Range.EntireRow.Group();
            }
            else
            {
                this.Range.EntireColumn.Group();
            }
            return true;
        }

        private bool rows;
    }

    /// <summary>
    /// Removes one outline level from the entire rows or entire columns of the range. Undo keeps
    /// only the info for that direction.
    /// </summary>
    internal class UngroupCommand : RangeCommand
    {
        internal UngroupCommand(IRange range, bool rows)
            : base(range)
        {
            this.rows = rows;
        }

        public override string DisplayText
        {
            get
            {
                return "Ungroup";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                if (!rows)
                {
                    return CommandRangeUndoFlags.ColumnInfo;
                }
                return CommandRangeUndoFlags.RowInfo;
            }
        }

        protected override bool Execute()
        {
            // CheckSingleRange runs before ungrouping, so its check happens before any outline
            // level changes.
            CheckSingleRange();
            if (this.rows)
            {
                this.Range.EntireRow.Ungroup();
            }
            else
            {
                this.Range.EntireColumn.Ungroup();
            }
            return true;
        }

        private bool rows;
    }

    /// <summary>
    /// Expands or collapses an outline group through ShowDetail on entire rows or entire columns.
    /// The caller supplies which cells to report as changed.
    /// </summary>
    internal class ShowDetailCommand : RangeCommand
    {
        internal ShowDetailCommand(IRange range, IRange modifiedRange, bool rows, bool showDetail)
            : base(range)
        {
            this.modifiedRange = modifiedRange;
            this.rows = rows;
            this.showDetail = showDetail;
        }

        public override string DisplayText
        {
            get
            {
                if (!showDetail)
                {
                    return "Hide Detail";
                }
                return "Show Detail";
            }
        }

        public override IRange ModifiedRange
        {
            get
            {
                // The caller passes the rows or columns whose visibility changes, which can be
                // larger than the summary range the command acts on.
                return this.modifiedRange;
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                // Both row info and column info are kept for undo, whichever direction rows
                // selects.
                return CommandRangeUndoFlags.RowInfo | CommandRangeUndoFlags.ColumnInfo;
            }
        }

        protected override bool Execute()
        {
            if (this.rows)
            {
                this.Range.EntireRow.ShowDetail = this.showDetail;
            }
            else
            {
                this.Range.EntireColumn.ShowDetail = this.showDetail;
            }
            return true;
        }

        private IRange modifiedRange;
        private bool rows;
        private bool showDetail;
    }

    /// <summary>
    /// Sorts the range by one or more keys, along rows or columns, with or without case matching.
    /// Formats and values are kept for undo because sorting moves both.
    /// </summary>
    internal class SortCommand : RangeCommand
    {
        internal SortCommand(IRange range, 眲 sortSettings)
            : base(range)
        {
            this.orientation = sortSettings.鉟();
            this.matchCase = sortSettings.鑭();
            // ToArray copies the keys when the command is built, so later changes to the settings'
            // key sequence do not reach this command.
            this.keys = sortSettings.贼().ToArray();
        }

        internal SortCommand(IRange range, SortOrientation orientation, bool matchCase, SortKey[] keys)
            : base(range)
        {
            this.orientation = orientation;
            this.matchCase = matchCase;
            // The passed array is stored as is, so changes the caller makes to it later are seen
            // by Execute.
            this.keys = keys;
        }

        public override string DisplayText
        {
            get
            {
                return "Sort";
            }
        }

        protected override CommandRangeUndoFlags UndoFlags
        {
            get
            {
                return CommandRangeUndoFlags.Formats | CommandRangeUndoFlags.Values;
            }
        }

        protected override bool Execute()
        {
            // CheckSingleRange runs before Sort, so its check happens before any row or column
            // moves.
            CheckSingleRange();
            // keys[0] is the primary sort key, and each later key breaks ties left by the keys
            // before it.
            Range.Sort(this.orientation, this.matchCase, this.keys);
            return true;
        }

        private SortOrientation orientation;
        private SortKey[] keys;
        private bool matchCase;
    }
}

/*
 * Abstract command handler that keeps navigation state between two overridden phases. The 稣
 * override runs the base logic, then stores either a pending view target or, when no target is
 * found, a pending detail, both looked up from the args' two coordinates. The 笪 override consumes
 * whichever is set: it selects whole rows or columns, builds a Command with one of the static
 * builders, runs it, and for a detail may change the pane's ScrollRow or ScrollColumn. 簱 discards
 * both pending values, and the nested class forwards the two phases only for one operation kind.
 */
using System;
using System.Threading.Tasks;
using SpreadsheetGear;
using SpreadsheetGear.Commands;

internal abstract class 柉 : 憟
{
    /// <summary>
    /// Set in 稣 and consumed in 笪, so 稣 must run first; a non-null target takes precedence, and the
    /// detail is only looked up when the target lookup returns null.
    /// </summary>
    private 샢.ViewTarget pendingTarget;

    private 샢.ViewTarget.ViewTargetDetail pendingDetail;

    internal 柉(棐 view, 繣 context) : base(view, context) { }

    /// <summary>
    /// Returns 낖.谵 whatever the args hold.
    /// </summary>
    internal override 낖 砕(鼟 args) => 낖.谵;

    internal override Task<bool> 礜(虷 operation, 鼟 args) => global::蝾.訧(this.陻().鍦(args.贼(), args.谵()));

    internal override async Task<坙> 稣(虷 operation, 鼟 args)
    {
        // The base result is awaited first and returned unchanged on every path below.
        坙 result = await global::蝾.謮<坙>(operation, base.稣(operation, args));
        if (!((坙)this).遑() || ((坙)this).酘().bpn())
        {
            return result;
        }
        // Both fields are cleared before the lookups so that a detail left from an earlier call
        // cannot survive alongside a new target.
        this.pendingTarget = null;
        this.pendingDetail = null;
        this.pendingTarget = this.陻().蹃(args.贼(), args.谵());
        if (this.pendingTarget == null)
        {
            this.pendingDetail = this.陻().轊(args.贼(), args.谵());
        }
        return result;
    }

    internal override async Task<坙> 笪(虷 operation, 鼟 args)
    {
        坙 result = await global::蝾.謮<坙>(operation, base.笪(operation, args));
        // The target branch clears only the target, because 稣 never stores a detail when it found
        // a target.
        if (this.pendingTarget != null)
        {
            // The command is built and run only when the row or column selection reports that it
            // was applied.
            if (await this.SelectLinesAsync(operation, this.pendingTarget.鍦()))
            {
                Command command = 柉.訧(this.轊(), this.pendingTarget);
                await global::蝾.謮<bool>(operation, this.訧(operation, command, true));
            }
            this.pendingTarget = null;
            args.訧(true);
            return result;
        }
        if (this.pendingDetail == null)
        {
            return result;
        }
        if (await this.SelectLinesAsync(operation, this.pendingDetail.馐()))
        {
            // Read before the command runs; when true, no scrolling is done, and the builder also
            // passes activate as false.
            bool skipScroll = this.pendingDetail.鮞();
            Command command = 柉.訧(this.轊(), this.pendingDetail);
            await global::蝾.謮<bool>(operation, this.訧(operation, command, false));
            if (!skipScroll)
            {
                // The same active index the builder used for the active cell.
                int index = this.pendingDetail.谵();
                this.谵().颉();
                櫞 layout = this.鞂();
                쓾 runs = layout.骗();
                IPane pane = layout.ꨀ();
                if (this.pendingDetail.馐())
                {
                    int firstRow = runs.FindRowRunStart();
                    // An index before the first visible run becomes the new top line, e.g.
                    // firstRow 10 and index 4 give ScrollRow 4.
                    if (index < firstRow)
                    {
                        pane.ScrollRow = index;
                    }
                    else
                    {
                        // When 骗() is false, the detail's 轊() value, which is the builder's
                        // unswapped last, is brought into view first if it lies above the visible
                        // start, and layout, runs and pane are read again because that scroll
                        // changes them.
                        if (!this.pendingDetail.骗())
                        {
                            int fallbackRow = this.pendingDetail.轊();
                            if (fallbackRow < firstRow)
                            {
                                pane.ScrollRow = fallbackRow;
                                this.谵().颉();
                                layout = this.鞂();
                                runs = layout.骗();
                                pane = layout.ꨀ();
                            }
                        }
                        int lastRow = runs.馐();
                        if (index > lastRow)
                        {
                            // The 謮() and 訧() calls bracket the top-row computation, and finally
                            // makes sure 訧() runs even if that computation throws.
                            勵 token = this.謮();
                            try
                            {
                                int topRow = runs.訧(token, index);
                                pane.ScrollRow = topRow;
                            }
                            finally
                            {
                                this.訧();
                            }
                        }
                    }
                }
                else
                {
                    // Mirrors the row branch using columns.
                    int firstColumn = runs.FindColumnRunStart();
                    if (index < firstColumn)
                    {
                        pane.ScrollColumn = index;
                    }
                    else
                    {
                        if (!this.pendingDetail.骗())
                        {
                            int fallbackColumn = this.pendingDetail.轊();
                            if (fallbackColumn < firstColumn)
                            {
                                pane.ScrollColumn = fallbackColumn;
                                this.谵().颉();
                                layout = this.鞂();
                                runs = layout.骗();
                                pane = layout.ꨀ();
                            }
                        }
                        int lastColumn = runs.鍦();
                        if (index > lastColumn)
                        {
                            勵 token = this.謮();
                            try
                            {
                                int leftColumn = runs.謮(token, index);
                                pane.ScrollColumn = leftColumn;
                            }
                            finally
                            {
                                this.訧();
                            }
                        }
                    }
                }
            }
        }
        this.pendingDetail = null;
        args.訧(true);
        return result;
    }

    /// <summary>
    /// Passes rows and its negation as the first two arguments; if the call throws, the exception
    /// goes to the handler and false is returned.
    /// </summary>
    private async Task<bool> SelectLinesAsync(虷 operation, bool rows)
    {
        bool applied = false;
        try
        {
            applied = this.蹃().訧(rows, !rows, true, true);
        }
        catch (Exception ex)
        {
            await global::蝾.谵(operation, ((坙)this).謮().뷱(operation, ex));
        }
        return applied;
    }

    /// <summary>
    /// Clears both pending values so that a later 笪 only runs the base logic, and returns 蝾.iry
    /// directly.
    /// </summary>
    internal override Task 簱(虷 operation, bool flag)
    {
        this.pendingTarget = null;
        this.pendingDetail = null;
        return global::蝾.iry;
    }

    internal static Command 訧(IWorksheet worksheet, 샢.ViewTarget.ViewTargetDetail detail)
    {
        bool rows = detail.馐();
        bool activate = !detail.鮞();
        int active = detail.谵();
        int first = detail.贼();
        int last = detail.轊();
        if (first > last)
        {
            int swap = first;
            first = last;
            last = swap;
        }
        IRange activeCell;
        IRange range;
        if (rows)
        {
            activeCell = worksheet.Cells[active, 0];
            range = worksheet.Cells[first, 0, last, 0].EntireRow;
        }
        else
        {
            activeCell = worksheet.Cells[0, active];
            range = worksheet.Cells[0, first, 0, last].EntireColumn;
        }
        return new 铙.붅(activeCell, range, rows, activate) { ReselectOnUndoRedo = false };
    }

    /// <summary>
    /// target.鍦() decides the axis: true puts 酘() in the row with column 0, false puts it in the
    /// column with row 0.
    /// </summary>
    internal static Command 訧(IWorksheet worksheet, 샢.ViewTarget target)
    {
        int row;
        int column;
        if (target.鍦())
        {
            row = target.酘();
            column = 0;
        }
        else
        {
            row = 0;
            column = target.酘();
        }
        return new 鰊.轊(worksheet, row, column);
    }

    /// <summary>
    /// Forwards both phases to 柉 only when args.轊() equals OperationKind.ꃁ; for any other kind it
    /// returns 坙.CompletedNullTask, so no pending state is set or consumed.
    /// </summary>
    internal abstract class FilteredNavigationCommand : 柉
    {
        internal FilteredNavigationCommand(棐 view, 繣 context) : base(view, context) { }

        internal override Task<坙> 稣(虷 operation, 鼟 args)
        {
            if (args.轊() == global::虷.OperationKind.ꃁ)
            {
                return base.稣(operation, args);
            }
            return 坙.CompletedNullTask;
        }

        internal override Task<坙> 笪(虷 operation, 鼟 args)
        {
            if (args.轊() == global::虷.OperationKind.ꃁ)
            {
                return base.笪(operation, args);
            }
            return 坙.CompletedNullTask;
        }
    }
}

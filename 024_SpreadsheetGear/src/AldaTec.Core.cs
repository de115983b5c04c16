/*
 * Computes, draws and hit-tests the circular handles and header resize grips around a single
 * selected cell, and wraps work in a nesting-counted update scope. SelectionGrippers stores four
 * rectangles that only UpdateLayout sets, and Draw calls UpdateLayout first, so HitTest and
 * BeginResizeAsync use the rectangles from the latest draw. BeginResizeAsync enters its 虷 action
 * through 韮, which UpdateScope overrides to call Enter. It then holds the layout with 颉 and 陻
 * while it reads row or column runs, and leaves through 飵. UpdateScope counts entries in irs and
 * calls 袅.訧 on a first entry of kind 谵 or on any entry of kind 謮.
 */
using System;
using System.Threading.Tasks;

    internal class SelectionGrippers
    {
        /// <summary>
        /// Set by UpdateLayout from SelectionState().謮(Cell()); when true, both handles move to the
        /// horizontal middle of the selection and a row resize grip may be shown.
        /// </summary>
        private bool isLeftEdge;
        private bool isTopEdge;
        /// <summary>
        /// The single selected area found by the latest UpdateLayout; left unchanged when that
        /// method returns before reaching it.
        /// </summary>
        private CellIndex cell;
        /// <summary>
        /// Bounds of Cell() from View().訧(cell, true); BeginResizeAsync reads its starting size and
        /// drag position from here.
        /// </summary>
        private 智 cellBounds;
        /// <summary>
        /// Each of the four rectangles below is reset to 智.grp by ClearHandles on every layout
        /// pass, and an empty rectangle means the item is neither drawn nor hit.
        /// </summary>
        private 智 endHandle;
        private 智 startHandle;
        private 智 rowResizeGrip;
        private 智 columnResizeGrip;
        private 爏 view;
        internal SelectionGrippers(爏 view)
        {
            this.view = view;
        }

        [System.Runtime.CompilerServices.SpecialName]
        internal bool IsLeftEdge()
        {
            return this.isLeftEdge;
        }

        [System.Runtime.CompilerServices.SpecialName]
        internal void SetIsLeftEdge(bool value)
        {
            this.isLeftEdge = value;
        }

        [System.Runtime.CompilerServices.SpecialName]
        internal bool IsTopEdge()
        {
            return this.isTopEdge;
        }

        [System.Runtime.CompilerServices.SpecialName]
        internal void SetIsTopEdge(bool value)
        {
            this.isTopEdge = value;
        }

        [System.Runtime.CompilerServices.SpecialName]
        internal CellIndex Cell()
        {
            return this.cell;
        }

        [System.Runtime.CompilerServices.SpecialName]
        internal void SetCell(CellIndex value)
        {
            this.cell = value;
        }

        internal bool HitTest(int x, int y, 坙 scale)
        {
            // A handle hit wins first; only when HitTestHandle returns the zero value are the
            // column grip and then the row grip checked.
            return 0 == this.HitTestHandle(x, y) ? this.HitTestResizeGrip(x, y, false, scale) || this.HitTestResizeGrip(x, y, true, scale) : true;
        }

        /// <summary>
        /// Checks the end handle before the start handle, so a point inside both overlapping
        /// rectangles reports the end handle.
        /// </summary>
        internal 옩 HitTestHandle(int x, int y)
        {
            if (this.HasEndHandle())
            {
                智 bounds = this.EndHandle();
                // The hit area is grown in proportion to the handle: 75 percent of 遑(), so a value
                // of 20 gives 15 with integer division.
                int margin = bounds.遑() * 75 / 100;
                bounds.謮(margin, margin);
                if (bounds.谵(x, y))
                    return 옩.酘;
            }
            if (this.HasStartHandle())
            {
                智 bounds = this.StartHandle();
                int margin = bounds.遑() * 75 / 100;
                bounds.謮(margin, margin);
                if (bounds.谵(x, y))
                    return 옩.遑;
            }
            return 옩.訧;
        }

        /// <summary>
        /// Returns false at once for an empty grip, so a grip that UpdateLayout did not place can
        /// never be hit.
        /// </summary>
        internal bool HitTestResizeGrip(int x, int y, bool isRow, 坙 scale)
        {
            智 bounds = isRow ? this.RowResizeGrip() : this.ColumnResizeGrip();
            if (bounds.訧())
                return false;
            // The column grip is thin along x, so the larger scaled allowance goes on x; for the
            // row grip, which is thin along y, the swap moves it onto y.
            int width = scale.謮(150);
            int height = scale.訧(75);
            if (isRow)
            {
                int swap = width;
                width = height;
                height = swap;
            }
            bounds.謮(width, height);
            return bounds.谵(x, y);
        }

        /// <summary>
        /// Returns null when the pointer misses the grip, a run value set to 0 when the cell has no
        /// size, and otherwise the run found for the row or column index.
        /// </summary>
        internal async System.Threading.Tasks.Task<옅> BeginResizeAsync(虷 action, int x, int y, bool isRow, 撴 drag)
        {
            // Drag state is reset before the hit test, so a miss returns null with the reset
            // values still in place.
            drag.訧(-1);
            drag.訧(false);
            옅 result = null;
            // The cast requires drag to also be a 坙; otherwise it throws InvalidCastException.
            if (!this.HitTestResizeGrip(x, y, isRow, (坙) drag))
                return result;
            int index;
            int size;
            if (isRow)
            {
                index = this.Cell().镴();
                size = this.CellBounds().轊();
                drag.訧(this.CellBounds().謮());
                drag.酘 = 0;
                // Stores the gap between Metrics().蹃(y) and the pointer y, so 120 for y = 115
                // stores 5; the other axis offset stays 0.
                drag.鉟 = this.Metrics().蹃(y) - y;
            }
            else
            {
                index = this.Cell().鶬();
                size = this.CellBounds().遑();
                drag.訧(this.CellBounds().贼());
                drag.酘 = this.Metrics().轊(x) - x;
                drag.鉟 = 0;
            }
            // A zero or negative size skips entering the action and reading runs, and sets the
            // drag flag to true instead.
            if (size <= 0)
            {
                result = new 옅();
                result.訧(index, 0);
                drag.訧(true);
                return result;
            }
            // Must pair with the 飵 call in the finally block; UpdateScope's 韮 raises its nesting
            // count through Enter.
            await 蝾.谵(action, action.韮(虷.ActionKind.谵));
            // 颉 runs before the run lookup and 陻 runs in finally, so the layout is released even
            // if the lookup throws, and before the action is left.
            this.Layout().颉();
            try
            {
                result = isRow ? this.Panes().RowRuns().訧(index) : this.Panes().ColumnRuns().訧(index);
            }
            finally
            {
                this.Layout().陻();
                await 蝾.谵(action, action.飵());
            }
            return result;
        }

        internal void Draw(嘊 graphics)
        {
            // Rebuilds every rectangle before painting, so stale handles from a previous selection
            // are never drawn.
            this.UpdateLayout(graphics);
            if (this.HasEndHandle())
            {
                Brush brush = graphics.䂿(䎌.鶬);
                慗 pen = graphics.䧾(䊅.轊);
                graphics.匽(brush, pen, this.EndHandle());
            }
            if (this.HasStartHandle())
            {
                Brush brush = graphics.䂿(䎌.鶬);
                慗 pen = graphics.䧾(䊅.轊);
                graphics.匽(brush, pen, this.StartHandle());
            }
            if (this.HasColumnResizeGrip())
            {
                慗 pen = graphics.䧾(䊅.鑭);
                智 grip = this.ColumnResizeGrip();
                // The column grip is shifted up by the vertical offset and drawn as two vertical
                // lines at its left and right edges.
                grip.訧(0, -this.OffsetY());
                int left = grip.鉟();
                int right = grip.贼();
                int top = grip.酘();
                int bottom = grip.謮();
                graphics.坙(pen, left, top, left, bottom);
                graphics.坙(pen, right, top, right, bottom);
            }
            if (!this.HasRowResizeGrip())
                return;
            慗 rowPen = graphics.䧾(䊅.鑭);
            智 rowGrip = this.RowResizeGrip();
            // The row grip is shifted left by the horizontal offset and drawn as two horizontal
            // lines at its top and bottom edges.
            rowGrip.訧(-this.OffsetX(), 0);
            int rowLeft = rowGrip.鉟();
            int rowRight = rowGrip.贼();
            int rowTop = rowGrip.酘();
            int rowBottom = rowGrip.謮();
            graphics.坙(rowPen, rowLeft, rowTop, rowRight, rowTop);
            graphics.坙(rowPen, rowLeft, rowBottom, rowRight, rowBottom);
        }

        /// <summary>
        /// One 智.grp value is shared by all four setters so that every Has… check reports false
        /// until UpdateLayout sets them again.
        /// </summary>
        private void ClearHandles()
        {
            智 empty;
            this.SetColumnResizeGrip(empty = 智.grp);
            this.SetRowResizeGrip(empty);
            this.SetStartHandle(empty);
            this.SetEndHandle(empty);
        }

        [System.Runtime.CompilerServices.SpecialName]
        private bool HasRowResizeGrip()
        {
            return !this.RowResizeGrip().訧();
        }

        [System.Runtime.CompilerServices.SpecialName]
        private bool HasColumnResizeGrip()
        {
            return !this.ColumnResizeGrip().訧();
        }

        [System.Runtime.CompilerServices.SpecialName]
        private bool HasEndHandle()
        {
            return !this.EndHandle().訧();
        }

        [System.Runtime.CompilerServices.SpecialName]
        private bool HasStartHandle()
        {
            return !this.StartHandle().訧();
        }

        [System.Runtime.CompilerServices.SpecialName]
        private 뮿 Headers()
        {
            return this.View().轊();
        }

        [System.Runtime.CompilerServices.SpecialName]
        private int OffsetX()
        {
            return this.Layout().짙();
        }

        [System.Runtime.CompilerServices.SpecialName]
        private int OffsetY()
        {
            return this.Layout().죒();
        }

        [System.Runtime.CompilerServices.SpecialName]
        private 櫞 Layout()
        {
            return this.View().贼();
        }

        [System.Runtime.CompilerServices.SpecialName]
        private 智 CellBounds()
        {
            return this.cellBounds;
        }

        [System.Runtime.CompilerServices.SpecialName]
        private void SetCellBounds(智 value)
        {
            this.cellBounds = value;
        }

        [System.Runtime.CompilerServices.SpecialName]
        private 智 EndHandle()
        {
            return this.endHandle;
        }

        [System.Runtime.CompilerServices.SpecialName]
        private void SetEndHandle(智 value)
        {
            this.endHandle = value;
        }

        [System.Runtime.CompilerServices.SpecialName]
        private 智 StartHandle()
        {
            return this.startHandle;
        }

        [System.Runtime.CompilerServices.SpecialName]
        private void SetStartHandle(智 value)
        {
            this.startHandle = value;
        }

        [System.Runtime.CompilerServices.SpecialName]
        private 智 RowResizeGrip()
        {
            return this.rowResizeGrip;
        }

        [System.Runtime.CompilerServices.SpecialName]
        private void SetRowResizeGrip(智 value)
        {
            this.rowResizeGrip = value;
        }

        [System.Runtime.CompilerServices.SpecialName]
        private 智 ColumnResizeGrip()
        {
            return this.columnResizeGrip;
        }

        [System.Runtime.CompilerServices.SpecialName]
        private void SetColumnResizeGrip(智 value)
        {
            this.columnResizeGrip = value;
        }

        [System.Runtime.CompilerServices.SpecialName]
        private 쓾 Panes()
        {
            return this.View().谵();
        }

        [System.Runtime.CompilerServices.SpecialName]
        private 쏷 Metrics()
        {
            return this.Layout().ꟲ();
        }

        [System.Runtime.CompilerServices.SpecialName]
        private 爏 View()
        {
            return this.view;
        }

        [System.Runtime.CompilerServices.SpecialName]
        private 䓛 Control()
        {
            return this.View().謮();
        }

        [System.Runtime.CompilerServices.SpecialName]
        private 뭷 SelectionState()
        {
            return ((琝) this.Selection()).轊();
        }

        [System.Runtime.CompilerServices.SpecialName]
        private 繣 Selection()
        {
            return this.View().訧();
        }

        /// <summary>
        /// Places items only when the control reports DragPhase.謮, exactly one area is selected,
        /// SelectionState().訧 rejects the cell, and the cell bounds are not empty; any failed check
        /// leaves everything cleared.
        /// </summary>
        private void UpdateLayout(嘊 graphics)
        {
            this.ClearHandles();
            if (this.Control().䦒() != DragPhase.謮)
                return;
            繣 selection = this.Selection();
            윌 areas = selection.쟋().谵();
            if (areas.謮() != 1)
                return;
            this.SetCell(areas.贼());
            if (this.SelectionState().訧(this.Cell()))
                return;
            this.SetCellBounds(this.View().訧(this.Cell(), true));
            if (this.CellBounds().訧())
                return;
            勵 scaler = graphics.鑭();
            쓾 panes = this.Panes();
            뮿 headers = this.Headers();
            int offsetX = this.OffsetX();
            int offsetY = this.OffsetY();
            int right = this.CellBounds().贼();
            int bottom = this.CellBounds().謮();
            // Half of the scaled 210, so an unscaled 210 gives a radius of 105 on each side of the
            // centre point.
            int radius = scaler.轊(210) / 2;
            this.SetIsLeftEdge(this.SelectionState().謮(this.Cell()));
            this.SetIsTopEdge(this.SelectionState().谵(this.Cell()));
            int middleX = this.Metrics().贼(selection.iws() + ((琝) selection).ꛫ() / 2);
            int middleY = this.Metrics().谵(((琝) selection).ꟲ() + ((琝) selection).ꗤ() / 2);
            // On the left edge the end handle sits at the selection's horizontal middle; otherwise
            // it sits at the cell's right edge, and the same rule uses the bottom edge for y.
            int endX = this.IsLeftEdge() ? middleX : right;
            int endY = this.IsTopEdge() ? middleY : bottom;
            // The pane test adds the layout offsets, while the stored rectangle stays in unshifted
            // coordinates.
            if (panes.贼(endX + offsetX, endY + offsetY))
            {
                int handleLeft = endX - radius;
                int handleTop = endY - radius;
                int handleRight = endX + radius;
                int handleBottom = endY + radius;
                this.SetEndHandle(智.訧(handleLeft, handleTop, handleRight, handleBottom));
            }
            int startX = this.IsLeftEdge() ? middleX : this.CellBounds().蹃();
            int startY = this.IsTopEdge() ? middleY : this.CellBounds().谵();
            // Beyond the pane test, the start handle also needs an edge flag, headers.轊() being
            // false, or a cell position past the run end that FindRowRunEnd or FindColumnRunEnd
            // returns.
            if (panes.贼(startX + offsetX, startY + offsetY) && (this.IsTopEdge() || this.IsLeftEdge() || !headers.轊() || this.Cell().陻() > panes.FindRowRunEnd() || this.Cell().麳() > panes.FindColumnRunEnd()))
            {
                int handleLeft = startX - radius;
                int handleTop = startY - radius;
                int handleRight = startX + radius;
                int handleBottom = startY + radius;
                this.SetStartHandle(智.訧(handleLeft, handleTop, handleRight, handleBottom));
            }
            // A column grip needs the top edge, headers.ꇈ() and the cell's right edge within
            // panes.뭷(); the row grip mirrors this with the left edge and bottom.
            bool showColumnGrip = this.IsTopEdge() && headers.ꇈ() && right <= panes.뭷();
            bool showRowGrip = this.IsLeftEdge() && headers.骗() && bottom <= panes.뱾();
            if (!(showColumnGrip | showRowGrip))
                return;
            int gripThickness = scaler.遑(45);
            int gripLength = scaler.轊(270);
            int gripMargin = scaler.轊(30);
            if (showColumnGrip)
            {
                int headerStart = headers.ꃁ();
                int headerEnd = headers.ꗤ();
                // Centres the grip in the header but keeps at least the margin: with ꓝ at 400,
                // length 270 and margin 30 the inset is 65, and with ꓝ at 300 it is 30.
                int inset = System.Math.Max((headers.ꓝ() - gripLength) / 2, gripMargin);
                // The column grip starts one margin to the right of the cell and is gripThickness
                // wide.
                int gripLeft = right + gripMargin;
                int gripTop = headerStart + inset;
                int gripRight = gripLeft + gripThickness;
                int gripBottom = headerEnd - inset;
                this.SetColumnResizeGrip(智.訧(gripLeft, gripTop, gripRight, gripBottom));
            }
            if (!showRowGrip)
                return;
            int rowHeaderStart = headers.颉();
            int rowHeaderEnd = headers.鮞();
            // Same centring rule as the column grip, using 馐 along the row header.
            int rowInset = System.Math.Max((headers.馐() - gripLength) / 2, gripMargin);
            int rowGripLeft = rowHeaderStart + rowInset;
            int rowGripTop = bottom + gripMargin;
            int rowGripRight = rowHeaderEnd - rowInset;
            int rowGripBottom = rowGripTop + gripThickness;
            this.SetRowResizeGrip(智.訧(rowGripLeft, rowGripTop, rowGripRight, rowGripBottom));
        }
    }
internal sealed class UpdateScope : 虷
{
    /// <summary>
    /// A direct cast, so passing a 虷 that is not an UpdateScope throws InvalidCastException.
    /// </summary>
    internal static UpdateScope From(虷 action)
    {
        return (UpdateScope) action;
    }

    [System.Runtime.CompilerServices.SpecialName]
    internal 䓛 Control()
    {
        return (䓛) this.iru;
    }

    [System.Runtime.CompilerServices.SpecialName]
    internal 絜 WorkbookSet()
    {
        return (絜) this.鑭();
    }

    /// <summary>
    /// Exactly one of control and workbook set is given; Control() and WorkbookSet() cast those
    /// base values back.
    /// </summary>
    internal UpdateScope(䓛 control)
      : base(false, (볥) control, (絜) null)
    {
    }

    internal UpdateScope(絜 workbookSet)
      : base(false, (볥) null, workbookSet)
    {
    }

    /// <summary>
    /// A control-backed scope calls the control's 歹, and any other scope calls 谵 on 鑭(), before the
    /// nesting count in irs goes up.
    /// </summary>
    internal void Enter(ActionKind kind = ActionKind.谵)
    {
        䓛 control = this.Control();
        if (control != null)
            control.歹();
        else
            this.鑭().谵();
        this.irs++;
        // Example: kind 谵 at depth 1 calls 袅.訧, kind 谵 at depth 2 returns, and kind 謮 calls it at
        // any depth.
        if (kind != ActionKind.謮 && (this.irs != 1 || kind != ActionKind.谵))
            return;
        袅.訧(((륩) this.WorkbookSet()).訧((虷) this));
    }

    internal void Execute(Action action, ActionKind kind = ActionKind.谵)
    {
        this.Enter(kind);
        try
        {
            action();
        }
        finally
        {
            // Runs in finally, so the scope is left even when action throws.
            base.訧(true);
        }
    }

    /// <summary>
    /// The action runs synchronously before 蝾.iry is returned, so its exceptions surface from this
    /// call rather than through the task.
    /// </summary>
    internal Task ExecuteAsync(Action action)
    {
        this.Enter(ActionKind.谵);
        try
        {
            action();
        }
        finally
        {
            base.訧(true);
        }
        return 蝾.iry;
    }

    internal async Task ExecuteAsync(Func<Task> action)
    {
        this.Enter(ActionKind.谵);
        try
        {
            // The returned task is awaited, so the scope is left only when its task finishes.
            await action();
        }
        finally
        {
            base.訧(true);
        }
    }

    /// <summary>
    /// Enters the scope and returns 蝾.iry without other work; BeginResizeAsync reaches this through
    /// 蝾.谵.
    /// </summary>
    internal override Task 韮(ActionKind kind)
    {
        this.Enter(kind);
        return 蝾.iry;
    }

    /// <summary>
    /// Only the outermost scope, with irs at 1, awaits 鑭().늤 before base.訧(false) runs; nested
    /// exits skip that await.
    /// </summary>
    internal override async Task 飵()
    {
        if (this.irs == 1)
            await this.鑭().늤(this, true, true);
        base.訧(false);
    }
}

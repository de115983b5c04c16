/*
 * Lays out a pane's heading and frozen sub-panels, works out its scroll ranges, and runs its
 * multi-pass render. The layout method 홵 builds four panel rectangles and one label rectangle from
 * the pane's row/column state and passes them to SetPanelBounds and SetLabelBounds, which clamp
 * the sizes. 흼 derives scroll values from an index's run count and the visible range, then hands
 * them to 谵().뱾. RenderAsync and RenderRangeAsync first fill the shared pendingIndexes list from
 * the cell group and then run RenderPassesAsync. That method ORs together the per-index state
 * flags and, when a change is reported, awaits the abstract 釄 that subclasses implement.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Threading.Tasks;
using SpreadsheetGear;
using Type = System.Type;

internal abstract partial class 滺 : 泬
{
    #region Private Fields
    /// <summary>
    /// Reused buffer: each RenderAsync or RenderRangeAsync call refills it through the cell group
    /// and passes it on to RenderPassesAsync and 釄, so only the most recent fill is meaningful.
    /// </summary>
    List<櫞>    pendingIndexes;
    #endregion

    #region Abstract Methods
    /// <summary>
    /// Awaited by RenderPassesAsync only when A_8 is set and a pass reported a change; A_3 to A_5
    /// receive the accumulated bFCC, bResCols and bResRows flags.
    /// </summary>
    internal abstract Task 釄(虷 A_0, 櫞.CellGroup A_1, List<櫞> A_2, bool A_3, bool A_4, bool A_5);
    /// <summary>
    /// Awaited at the start of RenderPassesAsync when A_8 is true, before any per-index state is
    /// reset.
    /// </summary>
    internal abstract Task 岠(虷 A_0);
    #endregion

    #region Constructor
    internal 滺(瀁 A_0) : base(A_0)
    {
        // Capacity 1 is only the initial size; the list grows as the cell group adds entries.
        pendingIndexes = new List<櫞>(1);
    }
    #endregion

    #region Helper Properties/Methods
    /// <summary>
    /// Casting through object lets the result be converted to 繣 without a compile-time conversion,
    /// and throws InvalidCastException at runtime if the object is not a 繣.
    /// </summary>
    internal 繣 謮()                                 { return (繣)(object)酘(); }
    internal 櫞.CellGroup 訧()                      { return 謮().颉(); }
    #endregion

	/// <summary>
	/// Returns A_3 unchanged when the view accepts it (蹃 when A_1, 遑 otherwise); otherwise one of
	/// four pane lookups replaces it, e.g. A_1 true and A_2 false gives pane.酘(A_3).
	/// </summary>
	internal override int 邽(bool A_0, bool A_1, bool A_2, int A_3)
	{
		繣 pane = 謮();
		澕 view = pane.鶬();

		if (!(A_1 ? view.蹃(A_3) : view.遑(A_3)))
		{
			if (A_1)
				A_3 = A_2 ? pane.鍦(A_3) : pane.酘(A_3);
			else
				A_3 = A_2 ? pane.鑭(A_3) : pane.鉟(A_3);
		}

		return A_3;
	}

    #region Layout and scrolling
    // Vertical source.
    internal override void 홵(double A_0, int A_1, int A_2, bool A_3, bool A_4, bool A_5)
    {
        櫞.CellGroup idxs       = 訧();
        bool isHeadingOnBottom  = 謮().뾓();
        // Row and column checks are gated by A_4 and A_5, so a false flag disables that side's
        // logic even when the pane reports it.
        bool isFrozenRow        = A_4 && 謮().ꃁ();            // Has a frozen row.
        bool isFrozenCol        = A_5 && 謮().龺();            // Has a frozen column.

        // Example: A_4 true with a frozen row and the heading on the bottom gives false, so the
        // row heading panel is zeroed below.
        bool fxrowheads         = A_4 && (!isFrozenRow || !isHeadingOnBottom);  // Draw row heading for fixed cells.
        bool fxcolheads         = A_5 && (!isFrozenCol || !isHeadingOnBottom);  // Draw col heading for fixed cells.
        // fxnobounds is the fourth flag for the two row-side panels, and fyBounds the one for the
        // two column-side panels.
        bool fxnobounds         = fxrowheads & isFrozenRow;
        bool fyBounds           = fxcolheads & isFrozenCol;

        // These three values are read once and reused as start positions and offsets in every
        // branch below.
        int vrowhy  = 遑().ꓝ();
        int vColFy  = 遑().龺();
        int vRowFy  = 遑().ꃁ();

        // Column bottom.
        if (fxcolheads)
        {
            // Each of the four branches picks its entry with a different flag pair: (true,true),
            // (false,true), (true,false) and (false,false).
            櫞 rp = idxs.訧(true, true);
            int vbow    = vColFy;
            int sidx    = rp.얽();
            int bidx    = rp.ꟲ().龺();
            int boS     = A_1;      // boundsOffset.
            int boE     = rp.쎯();  // boundsOffSetAfter
            this.SetPanelBounds(true, true, true, fyBounds, vbow, vColFy, sidx, bidx, boS, boE);
        }
        else
        {
            this.SetPanelBounds(true, true, false, fyBounds, 0, 0, 0, 0, 0, 0);
        }

        // Row right.
        if (isFrozenCol)
        {
            櫞 rp = idxs.訧(false, true);
            int vtoRef  = vColFy;
            // The start index is one past the column heading's 얽() when headings are drawn;
            // otherwise it comes from the pane itself.
            int sidx    = fxcolheads ? rp.얽() + 1 : ((琝)謮()).ꟲ();
            int bidx    = rp.ꟲ().龺();
            int boS     = A_1;
            // The span is measured from sidx, so a negative result is clamped to 0 by
            // SetPanelBounds.
            int boE     = rp.슨() - sidx;
            this.SetPanelBounds(false, true, true, fyBounds, vtoRef, vColFy, sidx, bidx, boS, boE);
        }
        else
        {
            this.SetPanelBounds(false, true, false, fyBounds, 0, 0, 0, 0, 0, 0);
        }

        // vrowfy becomes the label's end position; when A_3 is set, the heading branches below may
        // overwrite it with a scaled value.
        int vrowfy = vColFy;
        if (A_5)
            vrowfy += A_1;

        // Row heading.
        if (fxrowheads)
        {
            櫞 rp       = idxs.訧(true, false);
            int sy;     // scrollableY
            if (A_3)
                vrowfy = sy = (int)(A_0 * rp.쒶());
            else
                sy = rp.웄();
            int sx      = rp.ꟲ().ꃁ();
            int by      = vRowFy;
            int bx      = rp.쒶();
            // The length runs from sy to rp.송(); a negative value is clamped to 0.
            int fx      = rp.송() - sy;
            int fy      = A_2;
            this.SetPanelBounds(true, false, true, fxnobounds, sy, sx, by, bx, fx, fy);
        }
        else
        {
            this.SetPanelBounds(true, false, false, fxnobounds, 0, 0, 0, 0, 0, 0);
        }

        // Column heading.
        if (isFrozenRow)
        {
            櫞 fyRng = idxs.訧(false, false);

            int sx, sy;
            // The start follows the row heading's 웄() plus one when row headings are drawn, is
            // scaled by A_0 when A_3 is set, and otherwise comes from the pane's iws().
            if (fxrowheads)
                sx = fyRng.웄() + 1;
            else  if (A_3)
                sx = vrowfy = (int)(A_0 * ((琝)謮()).ꛫ());
            else
                sx = 謮().iws();

            sy      = fyRng.ꟲ().ꃁ();
            int by  = vRowFy;
            int bx  = ((琝)謮()).ꛫ();
            int fx  = fyRng.송() - sx;
            int fy  = A_2;

            this.SetPanelBounds(false, false, true, fxnobounds, sx, sy, by, bx, fx, fy);
        }
        else
        {
            this.SetPanelBounds(false, false, false, fxnobounds, 0, 0, 0, 0, 0, 0);
        }

        // Vertical label.
        if (A_3)
        {
            int sx      = vrowhy;
            int sy      = vRowFy;
            // The label width is vrowfy minus vrowhy; SetLabelBounds clamps a negative width to 0.
            int fx      = vrowfy - sx;
            int fy      = A_2;
            this.SetLabelBounds(true, sx, sy, fx, fy);
        }
        else
        {
            this.SetLabelBounds(false, 0, 0, 0, 0);
        }
    }
    // Scrolling.
    internal override void 흼(bool A_0, bool A_1)
    {
        // Nothing is recomputed unless 谵().뱾(A_0, A_1) returns true.
        if (谵().뱾(A_0, A_1))
        {
            櫞 idx      = 訧().訧(A_0, A_1);
            쓾 hs       = idx.骗();
            // A_1 selects row runs or column runs; a zero count skips the update entirely.
            int len     = A_1 ? hs.RowRuns().鉟() : hs.ColumnRuns().鉟();

            if (len > 0)
            {
                IRange vp               = 謮().鶬().dpp();

                int ory, ocx, vpdx, vpdy, vpy, vpdydx;
                if (A_1)
                {
                    ory         = hs.FindRowRunEnd();
                    ocx         = hs.颉();
                    vpdx        = idx.괕();
                    vpdy        = idx.넱();
                    vpy         = vp.Row + vp.RowCount - 1;
                    // 20 for rows and 8 for columns act only as a lower floor on cy.
                    vpdydx      = 20;
                }
                else
                {
                    ory         = hs.FindColumnRunEnd();
                    ocx         = hs.鉟();
                    vpdx        = idx.꼣();
                    vpdy        = idx.댿();
                    vpy         = vp.Column + vp.ColumnCount - 1;
                    vpdydx      = 8;
                }

                int cx          = vpdx;
                int cy          = ocx;

                // In case the row / column is not in view...
                cy              = Math.Max(cy, vpy);
                cy              = Math.Max(cy, vpdydx);

                cy              = Math.Min(cy, vpdy);
                int cybega      = 1;
                // The default count is the gap strictly between cx and cy.
                int cynumX      = cy - cx - 1;
                int cypSibRngX;

                if (ocx < cy)
                {
                    // The 勵 obtained from the pane is paired with ((琝)謮()).谵() in the finally
                    // block, which runs even if the lookup throws.
                    勵 pMgr		= ((琝)謮()).贼();
                    try
                    {
                        int vpdycx      = cy;
                        int cynmX       = (A_1 ? hs.訧(pMgr, vpdycx) : hs.謮(pMgr, vpdycx)) - ory;

                        // The count is replaced only when the lookup lands past ory; otherwise the
                        // default stays.
                        if (cynmX > 0)
                            cynumX = cy - cynmX - ory + 1;
                    }
                    finally
                    {
                        ((琝)謮()).谵();
                    }
                }
                else
                {
                    // Without the lookup, the count is capped at the run count.
                    cynumX      = Math.Min(cynumX, len);
                }

                // The count never drops below 1.
                cynumX          = Math.Max(cynumX, 1);
                cypSibRngX      = 힠.訧(cx, ory, cy);

                // No scrollable region to scroll through yet.
                if (cy <= cx)
                {
                    int sdf = 1;
                    cynumX  = sdf;
                    cybega  = sdf;
                    cypSibRngX= sdf;
                    cy      = sdf;
                    cx      = sdf;
                }

                谵().뱾(A_0, A_1, cx, cy, cybega, cynumX, cypSibRngX);
            }
        }
    }
    #endregion

    #region Rendering
    /// <summary>
    /// Passes true as A_8, so RenderPassesAsync runs 岠 first and may run 釄; A_5 is forwarded as
    /// A_7.
    /// </summary>
    internal override Task<bool> RenderAsync(虷 A_0, bool A_1, Direction A_2, bool A_3, int A_4, bool A_5)
    {
        櫞.CellGroup idxs = 訧();
        idxs.訧(pendingIndexes, A_1);
        return 蝾.謮(A_0, RenderPassesAsync(A_0, idxs, pendingIndexes, A_1, A_2, A_3, A_4, A_5, true));
    }

    /// <summary>
    /// Unlike RenderAsync, the caller decides through A_7 whether the pre-pass and expansion awaits
    /// run.
    /// </summary>
    internal override Task<bool> RenderRangeAsync(虷 A_0, bool A_1, bool A_2, Direction A_3, bool A_4, int A_5, bool A_6, bool A_7)
    {
        櫞.CellGroup idxs = 訧();
        idxs.訧(pendingIndexes, A_1, A_2);
        return 蝾.謮(A_0, RenderPassesAsync(A_0, idxs, pendingIndexes, A_2, A_3, A_4, A_5, A_6, A_7));
    }

    internal async Task<bool> RenderPassesAsync(虷 A_0, 櫞.CellGroup A_1, List<櫞> A_2, bool A_3, Direction A_4, bool A_5, int A_6, bool A_7, bool A_8)
    {
        bool bSR        = false;
        bool bFCC       = false;
        bool bResCols   = false;
        bool bResRows   = false;
        // The pending count is captured once, so the loops below see a fixed length.
        int ToH         = A_2.Count;

        if (A_8)
            await 蝾.谵(A_0, 岠(A_0));

        // Every cell-group entry is reset before the pending indexes are rendered.
        for (int i = 0; i < A_1.Count; i++)
            A_1[i].ꛫ().蹃().鲥();

        for (int i = 0; i < ToH; i++)
            A_2[i].骗().訧(A_3, A_4, A_5, A_6, A_7);

        for (int i = 0; i < ToH; i++)
        {
            줚 RS       = A_2[i].骗().蹃();
            // The flags are ORed across indexes, so one change anywhere marks the whole pass.
            bSR        |= RS.骗();
            bFCC       |= RS.镴();
            bResCols   |= RS.鍦();
            bResRows   |= RS.遑();

            // With A_8, once any earlier index has set a flag, later indexes skip RS.鶬(): with
            // indexes 0 to 2 and index 1 reporting bSR, only index 0 gets it.
            if (!A_8 || !(bSR | bResCols | bResRows))
                RS.鶬();
        }

        if (bSR | bResCols | bResRows)
        {
            if (A_8)
            {
                // The group is switched off with 訧(false) and each pending index is marked with
                // 谵(true) around the awaited 釄, then the group is restored with 訧(true).
                A_1.訧(false);
                for (int i = 0; i < ToH; i++)
                    A_2[i].谵(true);

                await 蝾.谵(A_0, 釄(A_0, A_1, A_2, bFCC, bResCols, bResRows));

                A_1.訧(true);
            }
            ((泬)this).訧();
        }

        // bFCC and bResRows are excluded from the result: a pass where only rows resized returns
        // false even though 釄 ran.
        return bSR | bResCols;
    }
    #endregion
}

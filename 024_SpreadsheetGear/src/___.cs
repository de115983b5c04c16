/*
 * Completes 滺 with the PassRenderer expansion pass and the two clamping helpers used by the layout
 * code. PassRenderer.釄 first calls 妋, then re-bounds each cell-group entry and rebuilds the
 * context of each modified index, sending rectangles through 訧(櫞, 智, 智), which trims them before
 * passing them to 媒. Any exception is held until 宙 has been awaited and is then rethrown.
 * SetPanelBounds and SetLabelBounds keep the last two sizes at zero or above before forwarding to
 * 谵().뱾.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Runtime.ExceptionServices;

using Type = System.Type;

internal abstract partial class 滺 : 泬
{
    internal abstract class PassRenderer : 滺
    {
        internal PassRenderer(瀁 A_0) : base(A_0) { }

        internal abstract void 妋(bool A_0);
        internal abstract void 媒(智 A_0, 智 A_1);
        internal abstract Task 宙(虷 A_0, 櫞.CellGroup A_1);

        /// <summary>
        /// A_2 is loaded from the index state and A_1 from the index's coordinates; along each
        /// axis, d is the larger overshoot of the two rectangles past their limits, and both shrink
        /// by d. Example: A_2.贼() = 110 against a limit of 100 and an A_1 overshoot of -3 gives d =
        /// 10.
        /// </summary>
        internal void 訧(櫞 A_0, 智 A_1, 智 A_2)
        {
            줚  state   = A_0.ꛫ().蹃();

            A_2.訧(state.蹃(), state.贼());
            int x   = A_0.謮(false);
            int y   = A_0.訧(false);
            A_1.訧(x, y);

            int d   = Math.Max(A_2.贼() - (state.蹃() + A_0.ꛫ().슨() + state.谵() + 1), A_1.贼() - (x + A_0.ꛫ().뭷() + 1));
            if (d > 0)
            {
                A_2.贼(A_2.遑() - d);
                A_1.贼(A_1.遑() - d);
            }

            // The same trim is applied along the second axis, using 謮() against 송() and 뱾().
            d   = Math.Max(A_2.謮() - (state.贼() + A_0.ꛫ().송() + state.謮() + 1), A_1.謮() - (y + A_0.ꛫ().뱾() + 1));
            if (d > 0)
            {
                A_2.谵(A_2.轊() - d);
                A_1.谵(A_1.轊() - d);
            }
            // 媒 receives the rectangles only after both trims.
            媒(A_1, A_2);
        }
        #region Expansion Code
        internal override async Task 釄(虷 ring, 櫞.CellGroup idxs, List<櫞> modifiedIndexes, bool fy, bool proc, bool prep)
        {
            // 妋 is called before any work, even when neither flag is set.
            妋(fy | proc);

            // The exception is captured instead of propagating so that 宙 is still awaited.
            Exception exc 	= null;
            try
            {
                if (fy | proc)
                {
                    for (int i = 0; i < idxs.Count; i++)
                    {
                        櫞 curr = idxs[i];

                        if (!modifiedIndexes.Contains(curr))
                        {
                            智 bounds = curr.轊();
                            // An entry not in the modified list uses its own bounds as both
                            // rectangles.
                            訧(curr, bounds, bounds);
                        }
                        else
                        {
                            줚 rs   = curr.ꛫ().蹃();
                            if (rs.镴() || rs.鍦())
                            {
                                if (rs.馐() || rs.酘())
                                {
                                    뮿 rID  = curr.며();

                                    if (rID.ꇈ())
                                    {
                                        // The heading rectangle is built from 며() values, with the
                                        // last two extended by one; it is used only when rID.ꇈ()
                                        // is true.
                                        智 hiddenHeadingRC  = 智.訧(rID.颉(), rID.ꃁ(), rID.ꏖ() + 1, rID.ꗤ() + 1);
                                        訧(curr, hiddenHeadingRC, hiddenHeadingRC);
                                    }
                                }
                                else if (rs.颉() || rs.鉟())
                                {
                                    뮿 cID  = curr.며();

                                    if (cID.骗())
                                    {
                                        智 hiddenHeadingCR  = 智.訧(cID.颉(), cID.ꃁ(), cID.鮞() + 1, cID.麳() + 1);
                                        訧(curr, hiddenHeadingCR, hiddenHeadingCR);
                                    }
                                }
                            }
                        }
                    }
                }

                // This loop runs whether or not fy or proc is set.
                for (int i = 0; i < modifiedIndexes.Count; i++)
                {
                    櫞 curr = modifiedIndexes[i];

                    줚 rs   = curr.ꛫ().蹃();
                    // The non-short-circuit | evaluates both state checks.
                    if (rs.骗() | rs.鍦())
                    {
                        CellIndex prefHeading  = default(CellIndex);
                        // prefHeading is filled by rs.訧; its bool result is ignored here.
                        rs.訧(ref prefHeading, false, false);

                        뢪 flags        = 뢪.謮 | 뢪.贼 | 뢪.蹃;
                        秿 mode         = 秿.贼;
                        邙 kind         = 邙.訧;
                        뻔 cxtB         = curr.띛();
                        cxtB.訧(flags, mode, kind);
                        cxtB.镴().謮(prefHeading);

                        if (rs.镴() | rs.鍦())
                        {
                            智 outerBounds  = rs.訧();
                            智 vSibRngs     = rs.轊();

                            // The whole update is skipped when vSibRngs.訧() is true.
                            if (!vSibRngs.訧())
                            {
                                CellIndex cv    = default(CellIndex);
                                if (rs.訧(ref cv, true, true))
                                {
                                    // Which parts cv takes from prefHeading depends on 馐() or 颉(),
                                    // and a positive 酘() count decides between the two remaining
                                    // setters.
                                    if (rs.馐())
                                    {
                                        cv.轊(prefHeading.麳());
                                        cv.蹃(prefHeading.鶬());
                                        if (rs.鞂().酘() > 0)
                                            cv.谵(prefHeading.镴());
                                        else
                                        {
                                            cv.贼(prefHeading.陻());
                                        }
                                    }
                                    else if (rs.颉())
                                    {
                                        cv.贼(prefHeading.陻());
                                        cv.谵(prefHeading.镴());
                                        if (rs.陻().酘() > 0)
                                            cv.蹃(prefHeading.鶬());
                                        else
                                        {
                                            cv.轊(prefHeading.麳());
                                        }
                                    }

                                    // cv is added to the context only when it passes 轊().
                                    if (cv.轊())
                                        cxtB.镴().訧(cv);
                                }
                                // Runs even when rs.訧 did not fill cv.
                                訧(curr, vSibRngs, outerBounds);
                            }
                        }
                    }
                }
            }
            catch (Exception rex)
            { exc     = rex; }

            await 宙(ring, idxs);

            // ExceptionDispatchInfo rethrows with the original stack trace rather than resetting
            // it.
            if (exc != null) 
                ExceptionDispatchInfo.Capture(exc).Throw();
        }
        #endregion
    }

    #region Sibling Frozen Panel Access Helpers.
    private void SetPanelBounds(bool A_0, bool A_1, bool A_2, bool A_3, int A_4, int A_5, int A_6, int A_7, int A_8, int A_9)
    {
        // Example: a computed length of -4 is sent as 0; the four start values are forwarded
        // unchanged.
        A_8 = Math.Max(0, A_8);
        A_9 = Math.Max(0, A_9);
        谵().뱾(A_0, A_1, A_2, A_3, A_4, A_5, A_6, A_7, A_8, A_9);
    }

    private void SetLabelBounds(bool A_0, int A_1, int A_2, int A_3, int A_4)
    {
        // Only the width and height are clamped; the enable flag and start coordinates pass
        // through as given.
        A_3 = Math.Max(0, A_3);
        A_4 = Math.Max(0, A_4);
        谵().뱾(A_0, A_1, A_2, A_3, A_4);
    }
    #endregion
}

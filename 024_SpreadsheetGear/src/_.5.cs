/*
 * Handles pointer input on shapes. A hit test at the event point, or a direct call to
 * 訧(虷,int,bool), records currentShapeId and flags, and 紸, 縿, 稣 and 笪 then resolve that id through
 * 訧(虷), so one of these must run first. 稣 climbs from the hit shape through its parent groups to
 * pick a target, then chooses a selection mode from 遑(), the modifiers and A_1.酘(), and applies it
 * through 贼(). pendingMode is cleared by 謮(), set only in 稣 and applied then cleared in 笪.
 * ShapeSelectionGuard passes a press on to 稣 only for some operation kinds.
 */
using System;
using System.Threading.Tasks;
using SpreadsheetGear.Shapes;

internal abstract class 屼 : 孵
{
    /// <summary>
    /// Holds -1 after a hit test that finds no shape, so 訧(虷) is then asked for id -1.
    /// </summary>
    private int currentShapeId;

    /// <summary>
    /// True only when the first lookup in FindShapeAt found the shape, or when 訧(虷,int,bool) was
    /// passed true.
    /// </summary>
    private bool hitSelectedShape;

    private bool textEditable;

    private bool replacesResult;

    private bool targetSelected;

    /// <summary>
    /// 쩅.訧 means no mode is pending.
    /// </summary>
    private 쩅 pendingMode;

    internal abstract Task 쐿(虷 A_0, IShape A_1, bool A_2);

    internal 屼(棐 A_0, 猖 A_1)
        : base(A_0, A_1)
    {
    }

    internal override bool 眎()
    {
        return targetSelected;
    }

    internal bool 谵()
    {
        return hitSelectedShape;
    }

    internal void 謮()
    {
        SetPendingMode(쩅.訧);
    }

    /// <summary>
    /// hitSelectedShape is checked before textEditable, so a shape found by the first lookup gives
    /// 낖.轊 even when it is editable text.
    /// </summary>
    internal override 낖 砕(鼟 A_0)
    {
        if (hitSelectedShape)
        {
            return 낖.轊;
        }
        if (textEditable)
        {
            return 낖.蹃;
        }
        return 낖.謮;
    }

    internal 茾 訧(虷 A_0)
    {
        return base.謮().蹃(A_0, currentShapeId);
    }

    /// <summary>
    /// The result is only whether a shape was found, but the lookup also overwrites currentShapeId
    /// and the hit flags.
    /// </summary>
    internal override Task<bool> 礜(虷 A_0, 鼟 A_1)
    {
        return global::蝾.訧(FindShapeAt(A_0, A_1) != null);
    }

    internal Task<Tuple<bool, 茾>> 轊(虷 A_0, 鼟 A_1)
    {
        茾 shape = FindShapeAt(A_0, A_1);
        return global::蝾.訧(new Tuple<bool, 茾>(shape != null, shape));
    }

    /// <summary>
    /// Sets the target without a hit test and leaves textEditable and replacesResult as they are.
    /// </summary>
    internal Task<bool> 訧(虷 A_0, int A_1, bool A_2)
    {
        currentShapeId = A_1;
        hitSelectedShape = A_2;
        return global::蝾.訧(A_2);
    }

    /// <summary>
    /// Tries base.谵().訧(x, y) first and falls back to the overload that takes 謮(75).
    /// hitSelectedShape is cleared first, so a miss never keeps an earlier true.
    /// </summary>
    private 茾 FindShapeAt(虷 A_0, 鼟 A_1)
    {
        hitSelectedShape = false;
        int x = A_1.贼();
        int y = A_1.谵();
        茾 shape = base.谵().訧(x, y);
        if (shape != null)
        {
            hitSelectedShape = true;
        }
        else
        {
            shape = base.谵().訧(謮(75), x, y);
        }
        if (shape != null)
        {
            currentShapeId = shape.鮞();
            // Passing false never changes replacesResult. It clears textEditable for shapes other
            // than Comment and TextBox, and leaves a Comment or TextBox with its earlier value.
            UpdateShapeState(shape, false);
        }
        else
        {
            currentShapeId = -1;
        }
        return shape;
    }

    internal override async Task 紸(虷 A_0, 鼟 A_1)
    {
        await global::蝾.谵(A_0, base.紸(A_0, A_1));
        茾 shape = 訧(A_0);
        // 쐿 runs only when the resolved shape's 谵() is false. 紸 passes true and 縿 passes false.
        if (shape != null && !((痣)shape).谵())
        {
            await global::蝾.谵(A_0, 쐿(A_0, shape.鲥(), true));
        }
    }

    internal override async Task 縿(虷 A_0, 鼟 A_1)
    {
        await global::蝾.谵(A_0, base.縿(A_0, A_1));
        茾 shape = 訧(A_0);
        if (shape != null && !((痣)shape).谵())
        {
            await global::蝾.谵(A_0, 쐿(A_0, shape.鲥(), false));
        }
    }

    internal override async Task<坙> 稣(虷 A_0, 鼟 A_1)
    {
        坙 result = await global::蝾.謮<坙>(A_0, base.稣(A_0, A_1));
        茾 shape = 訧(A_0);
        // Returns the base result when no shape was resolved or when neither 遑() nor ((坙)this).贼()
        // holds.
        if (shape == null || (!遑() && !((坙)this).贼()))
        {
            return result;
        }
        謮();
        耩 selection = 贼().GetRefreshedState();
        // Climbs parent groups and stops at a group that selection.謮(parentGroup, false) accepts.
        // It also stops at a parent whose 谵() is true when no modifier is held or the group is in
        // the selection: a FormControl stops there only when 贼() holds, other shapes only when it
        // does not. In that case, with 遑() and A_1.酘() equal to 1, 쩅.謮 is left pending for 笪.
        while (shape.骗().IsChild)
        {
            IShape parentGroup = shape.骗().ParentGroup;
            if (selection.謮(parentGroup, false))
            {
                break;
            }
            int parentId = parentGroup.ID;
            茾 parentShape = base.謮().蹃(A_0, parentId);
            if (((痣)parentShape).谵() && ((!A_1.镴() && !A_1.鍦()) || selection.訧(parentGroup)))
            {
                if (shape.陻() == ShapeType.FormControl)
                {
                    if (((坙)this).贼())
                    {
                        break;
                    }
                }
                else if (!((坙)this).贼())
                {
                    if (遑() && A_1.酘() == 1)
                    {
                        SetPendingMode(쩅.謮);
                    }
                    break;
                }
            }
            currentShapeId = parentId;
            shape = parentShape;
        }
        // gut() is called here and again in the finally block, on whichever shape the climb ended
        // at.
        shape.gut();
        targetSelected = ((痣)shape).谵();
        UpdateShapeState(shape, true);
        try
        {
            // Edit-text path. It needs a shape not found by the first lookup, no modifier, 遑() and
            // textEditable, which UpdateShapeState(shape, true) has just recomputed.
            if (!hitSelectedShape && !A_1.镴() && !A_1.鍦() && 遑() && textEditable)
            {
                if (!await global::蝾.謮<bool>(A_0, 酘().谵(A_0)))
                {
                    return result;
                }
                await global::蝾.谵(A_0, base.謮().蹃(A_0));
                await global::蝾.謮<bool>(A_0, 贼().訧(A_0, shape.鲥(), 쩅.謮, 줾.訧, 긜.謮 | 긜.谵));
                await global::蝾.謮<bool>(A_0, 贼().贼(A_0));
                await global::蝾.謮<bool>(A_0, 酘().訧(A_0, 뒲.贼));
                return result;
            }
            if (shape.ꋏ())
            {
                return result;
            }
            if (!await global::蝾.謮<bool>(A_0, 酘().谵(A_0)))
            {
                return result;
            }
            await global::蝾.谵(A_0, base.謮().蹃(A_0));
            // When A_1.酘() is 2, no selection mode is applied, and ShapeExplorer is opened only if
            // it is allowed.
            if (A_1.酘() == 2)
            {
                if (遑() && ((坙)this).訧().AllowShapeExplorer)
                {
                    訧("ShapeExplorer");
                }
                return result;
            }
            // Worked cases with 遑(): a modifier on a selected shape gives 쩅.贼 with 줾.谵, a modifier
            // on an unselected shape gives 쩅.谵, and no modifier on an unselected shape gives 쩅.謮.
            // No modifier on a selected shape keeps 쩅.訧, so nothing is applied.
            if (GetPendingMode() == 쩅.訧)
            {
                쩅 mode = 쩅.訧;
                줾 kind = 줾.訧;
                bool selected = ((痣)shape).谵();
                if (遑())
                {
                    if (A_1.镴() || A_1.鍦())
                    {
                        if (selected)
                        {
                            mode = 쩅.贼;
                            kind = 줾.谵;
                        }
                        else
                        {
                            mode = 쩅.谵;
                        }
                    }
                    else if (!selected)
                    {
                        mode = 쩅.謮;
                    }
                }
                else if ((A_1.镴() || A_1.鍦()) && ((坙)this).贼() && shape.陻() == ShapeType.FormControl)
                {
                    if (selected)
                    {
                        mode = 쩅.贼;
                        kind = 줾.谵;
                    }
                    else
                    {
                        mode = 쩅.谵;
                    }
                }
                else if (!selected)
                {
                    mode = 쩅.謮;
                }
                if (mode != 쩅.訧)
                {
                    await global::蝾.謮<bool>(A_0, 贼().訧(A_0, shape.鲥(), mode, kind, 긜.謮 | 긜.谵));
                }
                if (((坙)this).贼())
                {
                    await 贼().贼(A_0);
                    // Re-read because 贼().贼 may have changed the shape's selection.
                    targetSelected = ((痣)shape).谵();
                }
            }
            // With 遑(), no modifier and a shape whose ꃁ() is false, the result becomes a fresh
            // 贼().龺() set up from this object.
            if (遑() && !A_1.镴() && !A_1.鍦() && replacesResult)
            {
                坙 replacement = 贼().龺();
                replacement.訧((坙)this);
                result = replacement;
            }
            return result;
        }
        finally
        {
            shape.gut();
        }
    }

    internal override async Task<坙> 笪(虷 A_0, 鼟 A_1)
    {
        坙 result = await global::蝾.謮<坙>(A_0, base.笪(A_0, A_1));
        // Applies the mode left by 稣 with 줾.谵 and 긜.訧, then clears it so it runs once.
        if (GetPendingMode() != 쩅.訧)
        {
            茾 shape = 訧(A_0);
            await global::蝾.謮<bool>(A_0, 贼().訧(A_0, shape.鲥(), GetPendingMode(), 줾.谵, 긜.訧));
            謮();
        }
        if (await global::蝾.謮<bool>(A_0, 贼().贼(A_0)))
        {
            A_1.訧(true);
        }
        return result;
    }

    /// <summary>
    /// Returns true whenever 贼() reports no active mode.
    /// </summary>
    internal override bool 罆(鼟 A_0)
    {
        if (贼().IsModeActive())
        {
            return 贼().谵();
        }
        return true;
    }

    internal override async Task 簱(虷 A_0, bool A_1)
    {
        // Only when A_1 is false is 贼().谵 awaited and any pending mode dropped.
        if (!A_1)
        {
            await global::蝾.谵(A_0, 贼().谵(A_0));
            謮();
        }
    }

    private 쩅 GetPendingMode()
    {
        return pendingMode;
    }

    private void SetPendingMode(쩅 A_0)
    {
        pendingMode = A_0;
    }

    /// <summary>
    /// replacesResult and textEditable are recomputed only when A_1 is true. Other shape types
    /// always clear textEditable.
    /// </summary>
    private void UpdateShapeState(茾 A_0, bool A_1)
    {
        if (A_1)
        {
            replacesResult = !A_0.ꃁ();
        }
        ShapeType shapeType = A_0.陻();
        if (shapeType == ShapeType.Comment || shapeType == ShapeType.TextBox)
        {
            if (A_1)
            {
                textEditable = !A_0.ꇈ();
            }
        }
        else
        {
            textEditable = false;
        }
    }

    internal abstract class ShapeSelectionGuard : 屼
    {
        private bool deferredSelect;

        internal ShapeSelectionGuard(棐 A_0, 猖 A_1)
            : base(A_0, A_1)
        {
        }

        internal override bool 聍()
        {
            return deferredSelect;
        }

        internal override 낖 砕(鼟 A_0)
        {
            return 낖.谵;
        }

        /// <summary>
        /// deferredSelect is reset on every press. Kind ꃁ always proceeds. Kind ꋏ proceeds only for
        /// a shape whose 谵() is true, and otherwise records deferredSelect for 聍(). Every other
        /// case returns 坙.CompletedNullTask.
        /// </summary>
        internal override Task<坙> 稣(虷 A_0, 鼟 A_1)
        {
            deferredSelect = false;
            茾 shape = 訧(A_0);
            if (shape != null)
            {
                bool proceed;
                switch (A_1.轊())
                {
                    case global::虷.OperationKind.ꃁ:
                        proceed = true;
                        break;
                    case global::虷.OperationKind.ꋏ:
                        proceed = ((痣)shape).谵();
                        deferredSelect = !((痣)shape).谵();
                        break;
                    default:
                        proceed = false;
                        break;
                }
                if (proceed)
                {
                    return base.稣(A_0, A_1);
                }
            }
            return 坙.CompletedNullTask;
        }
    }
}

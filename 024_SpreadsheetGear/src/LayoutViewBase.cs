/// <summary>
/// Lays out and scrolls a view by passing integer sizes to the 谵().뱾 overloads. 홵 reads six sizes
/// from 遑(), derives band sizes from them and from its arguments, and makes a fixed sequence of 뱾
/// calls. 흼 turns the scroll state from 訧() into a minimum, maximum, steps and a clamped value.
/// Both scroll entry points go through TryScroll, which runs the abstract 墄 and then base.訧(), but
/// only after a scroll succeeds.
/// </summary>
internal abstract class LayoutViewBase : 泬
{
    // Abstract Methods: 

    protected abstract void 墄();

    // Constructors: 

    internal LayoutViewBase(瀁 owner)
        : base(owner) { }

    // Properties: 

    internal 辶 訧()
    {
        return this.酘() as 辶;
    }

    // Methods: 

    internal override void 홵(
        double ratio, int extraSize, int length, bool useRatio, bool showSecond, bool showFirst)
    {
        int 
            mandatory1 = this.遑().ꓝ(), 
            mandatory2 = this.遑().ꏖ(), 
            mandatory3 = this.遑().龺(), 
            mandatory4 = this.遑().ꃁ(),
            mandatory5 = this.遑().ꋏ(), 
            mandatory6 = this.遑().ꇈ();

        this.谵().뱾(false, true, false, false, 0, 0, 0, 0, 0, 0);
        this.谵().뱾(false, false, false, false, 0, 0, 0, 0, 0, 0);
        if (showFirst)
        {
            int num1 = mandatory3, num2 = mandatory2, num3 = extraSize, num4 = mandatory6;

            this.谵().뱾(true, true, true, false, num1, num1, num2, num2, num3, num4);
        }
        else
            this.谵().뱾(true, true, false, false, 0, 0, 0, 0, 0, 0);

        // num holds the size given to the final 뱾 call. It starts as mandatory3, grows by
        // extraSize when showFirst holds, and is replaced by the ratio size when both showSecond
        // and useRatio hold.
        int num = mandatory3;
        if (showFirst)
            num = mandatory3 + extraSize;

        if (showSecond)
        {
            int num1;
            if (useRatio)
            {
                // The int cast truncates toward zero: a ratio of 0.5 with mandatory5 = 301 gives
                // 150.
                num1 = (int)(ratio * (double)mandatory5);
                num = num1;
            }
            else
                num1 = mandatory1;

            int num2 = mandatory4, num3 = mandatory3 - num1, num4 = length;

            this.谵().뱾(true, false, true, false, num1, num1, num2, num2, num3, num4);
        }
        else
            this.谵().뱾(true, false, false, false, 0, 0, 0, 0, 0, 0);

        if (useRatio)
        {
            // Continuing the example with mandatory1 = 20, num3 is 150 - 20 = 130. With useRatio
            // set but showSecond not set, num is still mandatory3, or mandatory3 + extraSize.
            int num1 = mandatory1, num2 = mandatory4, num3 = num - num1, num4 = length;

            this.谵().뱾(true, num1, num2, num3, num4);
        }
        else
            this.谵().뱾(false, 0, 0, 0, 0);
    }

    internal override void 흼(bool primary, bool columns)
    {
        if (this.谵().뱾(primary, columns))
        {
            辶.ScrollState oColumn1Area = this.訧().ColumnOffset();
            int position, extent, last;
            if (columns)
            {
                position = oColumn1Area.謮();
                extent = oColumn1Area.訧();
                last = ((琝)this.訧()).LastColumn();
            }
            else
            {
                position = oColumn1Area.贼();
                extent = oColumn1Area.谵();
                last = ((琝)this.訧()).LastRow();
            }

            // maximum is last plus extent: a last of 100 and an extent of 20 give 120, and a
            // position of 130 is then clamped to 120.
            int minimum = 0, maximum = last + extent, smallStep = 1, largeStep = extent, value = position;

            if (largeStep < 1)
                largeStep = 1;

            value = 힠.訧(minimum, value, maximum);

            // A maximum of 0 or below collapses every value to 1 rather than passing an empty
            // range.
            if (maximum <= minimum)
                smallStep = largeStep = value = maximum = minimum = 1;

            this.谵().뱾(primary, columns, minimum, maximum, smallStep, largeStep, value);
        }
    }

    internal override System.Threading.Tasks.Task<bool> ScrollAsync(
        虷 context, bool columns, Direction direction, bool byPage, int count, bool animate)
    {
        return 蝾.訧(this.TryScroll(columns, direction, byPage, count));
    }

    internal override System.Threading.Tasks.Task<bool> ScrollStepAsync(虷 context,
        bool primary, bool columns, Direction direction, bool byPage, int count, bool animate, bool extend)
    {
        return 蝾.訧(this.TryScroll(columns, direction, byPage, count));
    }

    private bool TryScroll(bool columns, Direction direction, bool byPage, int count)
    {
        // 墄 runs before base.訧(), and neither runs when 訧().訧 reports no scroll. Both async
        // callers get this same bool.
        bool flag = this.訧().訧(columns, direction, byPage, count);
        if (flag)
        {
            this.墄();
            base.訧();
        }

        return flag;
    }
}

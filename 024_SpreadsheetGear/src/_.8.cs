/*
 * 淳 is an abstract 泬 whose layout sets sub-panel and label bounds from six values read from 遑()
 * and the six arguments, calling 谵().뱾 directly rather than going through clamping helpers. Its
 * scroll handler passes constant range values, and both render methods return a completed false
 * through 蝾.訧 without touching any index.
 */
using System;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

using Type = System.Type;

internal abstract class 淳 : 泬
{
    // Constructor.
    internal 淳(瀁 A_0) : base(A_0)
    {
    }
    #region Layout and scrolling
    // Vertical.  
    internal override void 홵(double A_0, int A_1, int A_2, bool A_3, bool A_4, bool A_5)
    {
        var gridPanel                   = 谵();
            
        int rowHeadingColor             = 遑().ꓝ();
        int gridlinesColorRows          = 遑().ꃁ();
        int gridlinesColorCols          = 遑().龺();
        int colHeadingColor             = 遑().ꏖ();
        int rowHeightHPixels            = 遑().ꋏ();
        int colWidthHPixels             = 遑().ꇈ();


        // The two panels whose first flag is false are always disabled here.
        gridPanel.뱾(false, true, false, false, 0, 0, 0, 0, 0, 0);
        gridPanel.뱾(false, false, false, false, 0, 0, 0, 0, 0, 0);


        int colHeadingOrGridlineCol;
        if (A_5)
        {
            colHeadingOrGridlineCol = gridlinesColorCols;
            int squareColor = colHeadingColor;
            int fillColor = A_1;
            int fillSize = colWidthHPixels;
            // Both start values use the same column value, and A_1 with colWidthHPixels fill the
            // last two slots.
            gridPanel.뱾(true, true, true, false, colHeadingOrGridlineCol, colHeadingOrGridlineCol, squareColor, squareColor, fillColor, fillSize);
        }
        else
            gridPanel.뱾(true, true, false, false, 0, 0, 0, 0, 0, 0);


        // The variable is reused as the label's end position: it is offset by A_1 when A_5 is set
        // and replaced by the scaled height when A_3 is set.
        colHeadingOrGridlineCol = gridlinesColorCols;
        if (A_5)
            colHeadingOrGridlineCol += A_1;

        if (A_4)
        {
            int h;
            int rowHeadingSize;
            if (A_3)
            {
                // Example: A_0 = 1.5 and rowHeightHPixels = 20 give 30, used both as the heading
                // size and as the label end.
                h = (int)(A_0 * rowHeightHPixels);
                colHeadingOrGridlineCol = h;
                rowHeadingSize = h;
            }
            else
            {
                rowHeadingSize = rowHeadingColor;
            }
            int squareColor = gridlinesColorRows;
            // No clamp is applied, so this size is negative when rowHeadingSize exceeds
            // gridlinesColorCols.
            int fillSize = gridlinesColorCols - rowHeadingSize;
            int fillStart = A_2;
            gridPanel.뱾(true, false, true, false, rowHeadingSize, rowHeadingSize, squareColor, squareColor, fillSize, fillStart);
        }
        else
        {
            gridPanel.뱾(true, false, false, false, 0, 0, 0, 0, 0, 0);
        }

        // Vertical label.
        if (A_3)
        {
            // The label width is the end position minus rowHeadingColor.
            gridPanel.뱾(true, rowHeadingColor, gridlinesColorRows, colHeadingOrGridlineCol - rowHeadingColor, A_2);
        }
        else
        {
            gridPanel.뱾(false, 0, 0, 0, 0);
        }
    }

    // Scrolling.
    internal override void 흼(bool A_0, bool A_1)
    {
        if (谵().뱾(A_0, A_1))
            谵().뱾(A_0, A_1, 0, 9, 1, 10, 0);
    }

    internal override Task<bool> RenderAsync(虷 A_0, bool A_1, Direction A_2, bool A_3, int A_4, bool A_5)
    {
        // Reports no change, so callers of this type never trigger an expansion pass.
        return 蝾.訧(false);
    }

    internal override Task<bool> RenderRangeAsync(虷 A_0, bool A_1, bool A_2, Direction A_3, bool A_4, int A_5, bool A_6, bool A_7)
    {
        return 蝾.訧(false);
    }

    #endregion
}

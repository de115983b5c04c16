/*
 * Supplies the brushes a sheet painter uses for headings, gridlines, selection, buttons, borders,
 * drawing handles and automatic colors. SystemTheme hands out shared system brushes, which it
 * never disposes. It also creates its own solid brushes for gridlines, borders and the translucent
 * selection on first use. ReleaseBrushes disposes only those created brushes and clears their
 * fields, so the next read creates them again. ProfessionalTheme swaps in a professional-colors
 * highlight for selected headings and buttons, and releases that brush before the base ones. The
 * Blue, Silver and Black themes add nothing to ProfessionalTheme.
 */
using System.Drawing;
using System.Windows.Forms;

internal abstract class ScaledTheme
{
    internal abstract Brush HeadingBackBrush { get; }

    internal abstract Brush HeadingSelectedBackBrush { get; }

    internal abstract Brush HeadingTopBackBrush { get; }

    internal abstract Brush HeadingLineBrush { get; }

    internal abstract SolidBrush GridlineBrush { get; }

    internal abstract Brush HeadingSelectedForeBrush { get; }

    internal abstract Brush SelectionBackBrush { get; }

    internal abstract Brush SelectionBorderBrush { get; }

    internal abstract Brush ButtonBackBrush { get; }

    internal abstract Brush ButtonSelectedBackBrush { get; }

    internal abstract Brush BorderBrush { get; }

    internal abstract Brush DrawingHandleBackBrush { get; }

    internal abstract Brush DrawingHandleGripBackBrush { get; }

    internal abstract Brush DrawingHandleGripForeBrush { get; }

    internal abstract SolidBrush AutoBackBrush { get; }

    internal abstract SolidBrush AutoForeBrush { get; }

    internal abstract void ReleaseBrushes();
}

internal class SystemTheme : ScaledTheme
{
    /// <summary>
    /// These four fields hold brushes this theme creates and therefore disposes; every other brush
    /// is a shared system or stock brush.
    /// </summary>
    private SolidBrush gridlineBrush;
    private Brush borderBrush;
    private Brush selectionBackBrush;
    private Brush selectionBorderBrush;

    override internal Brush HeadingBackBrush
    {
        get { return SystemBrushes.Control; }
    }

    override internal Brush HeadingSelectedBackBrush
    {
        get { return SystemBrushes.Highlight; }
    }

    override internal Brush HeadingTopBackBrush
    {
        get { return SystemBrushes.Control; }
    }

    override internal Brush HeadingLineBrush
    {
        get { return SystemBrushes.ControlDark; }
    }

    override internal SolidBrush GridlineBrush
    {
        get
        {
            if (gridlineBrush == null)
                gridlineBrush = new SolidBrush(Color.FromArgb(208, 208, 208));
            return gridlineBrush;
        }
    }

    override internal Brush HeadingSelectedForeBrush
    {
        get { return SystemBrushes.HighlightText; }
    }

    override internal Brush SelectionBackBrush
    {
        get
        {
            if (selectionBackBrush == null)
                selectionBackBrush = new SolidBrush(Color.FromArgb(96, SystemColors.Highlight));
            return selectionBackBrush;
        }
    }

    override internal Brush SelectionBorderBrush
    {
        get
        {
            if (selectionBorderBrush == null)
                selectionBorderBrush = new SolidBrush(Color.FromArgb(166, SystemColors.WindowText));
            return selectionBorderBrush;
        }
    }

    override internal Brush ButtonBackBrush
    {
        get { return SystemBrushes.Control; }
    }

    override internal Brush ButtonSelectedBackBrush
    {
        get { return SystemBrushes.Highlight; }
    }

    override internal Brush BorderBrush
    {
        get
        {
            if (borderBrush == null)
                borderBrush = new SolidBrush(Color.FromArgb(208, 208, 208));
            return borderBrush;
        }
    }

    override internal Brush DrawingHandleBackBrush
    {
        get { return SystemBrushes.Control; }
    }

    override internal Brush DrawingHandleGripBackBrush
    {
        get { return SystemBrushes.Highlight; }
    }

    override internal Brush DrawingHandleGripForeBrush
    {
        get { return SystemBrushes.HighlightText; }
    }

    override internal SolidBrush AutoBackBrush
    {
        // The system window and window-text brushes are cast to SolidBrush to match the abstract
        // signature; they are shared and not released here.
        get { return (SolidBrush)SystemBrushes.Window; }
    }

    override internal SolidBrush AutoForeBrush
    {
        get { return (SolidBrush)SystemBrushes.WindowText; }
    }

    override internal void ReleaseBrushes()
    {
        if (gridlineBrush != null)
        {
            gridlineBrush.Dispose();
            gridlineBrush = null;
        }
        if (selectionBackBrush != null)
        {
            selectionBackBrush.Dispose();
            selectionBackBrush = null;
        }
        if (selectionBorderBrush != null)
        {
            selectionBorderBrush.Dispose();
            selectionBorderBrush = null;
        }
        if (borderBrush != null)
        {
            borderBrush.Dispose();
            borderBrush = null;
        }
    }
}

internal class ProfessionalTheme : SystemTheme
{
    private Brush headingSelectedBackBrush;

    override internal Brush HeadingSelectedBackBrush
    {
        get
        {
            if (headingSelectedBackBrush == null)
                headingSelectedBackBrush = new SolidBrush(ProfessionalColors.ButtonSelectedGradientEnd);
            return headingSelectedBackBrush;
        }
    }

    override internal Brush HeadingSelectedForeBrush
    {
        get { return SystemBrushes.WindowText; }
    }

    override internal Brush ButtonSelectedBackBrush
    {
        // Buttons share the heading brush instance, so releasing that one brush covers both.
        get { return HeadingSelectedBackBrush; }
    }

    override internal Brush DrawingHandleGripBackBrush
    {
        get { return Brushes.White; }
    }

    override internal Brush DrawingHandleGripForeBrush
    {
        get { return Brushes.Black; }
    }

    override internal void ReleaseBrushes()
    {
        if (headingSelectedBackBrush != null)
        {
            headingSelectedBackBrush.Dispose();
            headingSelectedBackBrush = null;
        }
        // The derived brush is released first, then the base ones, so one call clears every brush
        // this theme created.
        base.ReleaseBrushes();
    }
}

internal class ProfessionalBlueTheme : ProfessionalTheme
{
}

internal class ProfessionalSilverTheme : ProfessionalTheme
{
}

internal class ProfessionalBlackTheme : ProfessionalTheme
{
}

/*
 * Renders a sheet in layers, keeping the background layer in a cached bitmap that is reused
 * between renders and blitted to the screen before the text, overflow, gridline, page-break and
 * foreground layers are drawn on top. RenderAsync brackets the work with the base BeginRenderAsync
 * and EndRenderAsync, running each async layer call synchronously. The bitmap is filled by
 * DrawSheetToImage, either through the screen painter retargeted at the bitmap or through a
 * temporary painter built by CreatePainterSheetViewEx. The bitmap is dropped at page end, so the
 * next render or PostPageEnd rebuilds it at the current clip size.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Threading.Tasks;

using SpreadsheetGear.Windows.Forms;

internal class CachedRenderer : SheetRenderer
{
    /// <summary>
    /// Owned by this renderer; null until DrawSheetToImage first creates it and again after
    /// ReleaseSheetImage, which forces a new bitmap sized to the clip in force at the next draw.
    /// </summary>
    private Bitmap sheetImage;

    internal CachedRenderer(RenderHost renderHost) : base(renderHost)
    {
    }

    internal Bitmap SheetImage
    {
        get { return sheetImage; }
        set 
        { 
            // The old bitmap is disposed before the new one replaces it, so callers hand ownership
            // of the assigned bitmap to this renderer.
            if (sheetImage != null)
                sheetImage.Dispose();
            sheetImage = value; 
        }
    }

    new internal WorkbookView WorkbookView { get { return (WorkbookView)base.WorkbookView; } }

    /// <summary>
    /// Paints with the control's own Graphics; passing false means the painter does not hook paint
    /// completion, and page breaks are shown.
    /// </summary>
    override internal Painter CreatePainterSheetView()
    {
        Graphics graphics = WorkbookView.CreateGraphics();

        return CreatePainterSheetViewEx(graphics, false, true);
    }

    internal PainterSheetView CreatePainterSheetViewEx(Graphics graphics, bool disposeGraphics, bool showPageBreaks)
    {
        // Only painters that own their Graphics, as the temporary bitmap painter does, hook paint
        // completion.
        if (disposeGraphics)
			HookPaintComplete();

        WorkbookView workbookView = WorkbookView;
        ScaledTheme scaledTheme = workbookView.Theme;

        PainterSheetView psv = new PainterSheetView();

        InvalidateCache invalidateCache = base.InvalidateCache;
        // With no shared invalidate cache from the base renderer, a fresh SheetViewCache is built
        // from the workbook's format context and used by this painter only.
        if (invalidateCache == null)
        {
            FormatContext formatContext = ((WorkbookHandle)base.WorkbookView).GetFormatContext();
            SheetViewCache sheetViewCache = new SheetViewCache();
            sheetViewCache.Initialize(formatContext, null, graphics, false, 100);
            invalidateCache = sheetViewCache;
        }

        psv.Initialize(graphics, invalidateCache, false, false, showPageBreaks);
		psv.Initialize((WorkbookHandle)workbookView);
        psv.HeadingBackBrush = scaledTheme.HeadingBackBrush;
        psv.HeadingSelectedBackBrush = scaledTheme.HeadingSelectedBackBrush;
        psv.HeadingTopBackBrush = scaledTheme.HeadingTopBackBrush;
        psv.HeadingLineBrush = scaledTheme.HeadingLineBrush;
        psv.GridlineBrush = scaledTheme.GridlineBrush;
        psv.HeadingSelectedForeBrush = scaledTheme.HeadingSelectedForeBrush;
        psv.SelectionBackBrush = scaledTheme.SelectionBackBrush;
        psv.SelectionBorderBrush = scaledTheme.SelectionBorderBrush;
        psv.ButtonBackBrush = scaledTheme.ButtonBackBrush;
        psv.ButtonSelectedBackBrush = scaledTheme.ButtonSelectedBackBrush;
        // Unlike the other brushes, the area outside the sheet takes its brush from the view
        // rather than the theme.
        psv.OutsideSheetBrush = workbookView.SheetExtraBrush;
        psv.DrawingHandleBackBrush = scaledTheme.DrawingHandleBackBrush;
        psv.DrawingHandleGripBackBrush = scaledTheme.DrawingHandleGripBackBrush;
        psv.DrawingHandleGripForeBrush = scaledTheme.DrawingHandleGripForeBrush;
        psv.AutoBackBrush = scaledTheme.AutoBackBrush;
        psv.AutoForeBrush = scaledTheme.AutoForeBrush;
        // Set last, after the Graphics, cache and every brush are assigned.
        psv.IsInitialized = true;

        return psv;
    }

    override internal void OnPageEnd()
    {
        base.OnPageEnd();
        ReleaseSheetImage();
    }

    override internal Task RenderAsync(RenderContext context, Painter painter)
    {
        PainterSheetView psv = (PainterSheetView)painter;
        HookPaintComplete();
        TaskRunner.RunSynchronously(context, base.BeginRenderAsync(context));
        // The background layer always goes into the cached bitmap, even when this painter misses
        // the clip bounds, so the bitmap stays current.
        DrawSheetToImage(context, psv);
        bool draw = painter.Intersects(base.ClipBounds);
        if (draw)
        {
            Bitmap image = SheetImage;
            Graphics graphics = psv.Graphics;
            // SourceCopy overwrites the destination pixels, alpha included, rather than blending
            // the bitmap over them.
            graphics.CompositingMode = CompositingMode.SourceCopy;
            graphics.DrawImage(image, OffsetZoomClipX, OffsetZoomClipY);
            // SourceOver is restored so that the layers drawn next blend onto the background.
            graphics.CompositingMode = CompositingMode.SourceOver;
        }
        // Each layer is recorded in ImageQuality even when draw is false, so every layer counts as
        // handled whether or not it was painted.
        DrawText(context, painter, draw);
        DrawOverflow(context, painter, draw);
        DrawGridlines(context, painter, draw);
        DrawPageBreaks(context, painter, draw);
        DrawForeground(context, painter, draw);
        base.WorkbookView.GetPaintTracker().EndPaint();
        TaskRunner.RunSynchronously(context, base.EndRenderAsync(context));
        // Every step above has already run synchronously, so an already completed task is
        // returned.
        return CompletedTasks.Default;
    }

    internal void PostPageEnd(RenderContext context)
    {
        base.ResetPage();
        RedrawSheetImage(context);
    }

    internal void RedrawSheetImage(RenderContext context)
    {
        DrawSheetToImage(context, null);
    }

    override protected CellRenderer AllocHeaderRenderer()
    {
        return new HeaderCellRenderer(this);
    }

    override protected CellRenderer AllocFooterRenderer()
    {
		return new FooterCellRenderer(this);
    }

    override protected CellRenderer AllocBodyRenderer()
    {
		return new BodyCellRenderer(this);
    }

    override protected void OnPageEndComplete()
    {
        base.OnPageEndComplete();
        ReleaseSheetImage();
    }

    internal void ReleaseSheetImage()
    {
        if (sheetImage != null)
        {
            sheetImage.Dispose();
            sheetImage = null;
        }
    }

    private void DrawSheetToImage(RenderContext context, PainterSheetView psvForImage)
    {
        if (ImageQuality.Draw)
        {
            if (sheetImage == null)
            {
                // Clamped to at least 1 because a System.Drawing Bitmap cannot be created with a
                // zero width or height.
                int width = Math.Max(OffsetZoomClipWidth, 1);
                int height = Math.Max(OffsetZoomClipHeight, 1);
                sheetImage = CreateBitmap(width, height);
            }

            using (Graphics graphics = Graphics.FromImage(sheetImage))
            {
                // Shifts sheet coordinates so the clip origin lands on bitmap pixel 0,0; with a
                // clip X of 120, sheet x 120 is drawn at bitmap x 0.
                graphics.TranslateTransform(-OffsetZoomClipX, -OffsetZoomClipY);

                // A null painter means a temporary one is built here (no page breaks) and disposed
                // afterwards; a given painter is instead pointed at the bitmap only for this
                // layer.
                bool disposeGraphics = psvForImage == null;
                Graphics savedGraphics = disposeGraphics ? null : psvForImage.Graphics;
                try
                {
                    if (disposeGraphics)
                        psvForImage = CreatePainterSheetViewEx(graphics, true, false);
                    else
                        psvForImage.Initialize(graphics);

                    TaskRunner.RunSynchronously(context, DrawLayerAsync(context, psvForImage, DrawLayer.Background, true));
                }
                finally
                {
                    if (disposeGraphics)
						((Painter)psvForImage).Dispose();
                    else
                        psvForImage.Initialize(savedGraphics);
                }
            }
            ImageQuality.Record(DrawLayers.Background);
        }
    }

    internal Bitmap CreateBitmap(int width, int height)
    {
        return new Bitmap(width, height);
    }

    void DrawText(RenderContext context, Painter painter, bool draw)
    {
        // When draw is false the layer is skipped but still recorded below; the four methods that
        // follow work the same way for their own layers.
        if (draw)
        {
            TaskRunner.RunSynchronously(context, DrawLayerAsync(context, painter, DrawLayer.Text, true));
        }
        ImageQuality.Record(DrawLayers.Text);
    }

    void DrawOverflow(RenderContext context, Painter painter, bool draw)
    {
        if (draw)
        {
            TaskRunner.RunSynchronously(context, DrawLayerAsync(context, painter, DrawLayer.Overflow, true));
        }
        ImageQuality.Record(DrawLayers.Overflow);
    }

    void DrawGridlines(RenderContext context, Painter painter, bool draw)
    {
        if (draw)
        {
            TaskRunner.RunSynchronously(context, DrawLayerAsync(context, painter, DrawLayer.Gridlines, true));
        }
        ImageQuality.Record(DrawLayers.Gridlines);
    }

    void DrawPageBreaks(RenderContext context, Painter painter, bool draw)
    {
        if (draw)
        {
            TaskRunner.RunSynchronously(context, DrawLayerAsync(context, painter, DrawLayer.PageBreaks, true));
        }
        ImageQuality.Record(DrawLayers.PageBreaks);
    }

    void DrawForeground(RenderContext context, Painter painter, bool draw)
    {
        if (draw)
        {
            TaskRunner.RunSynchronously(context, DrawLayerAsync(context, painter, DrawLayer.Foreground, true));
        }
        ImageQuality.Record(DrawLayers.Foreground);
    }
}

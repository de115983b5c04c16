/*
 * Declares the drawing operations a graphics back end supplies: bounds and scale setup, pen and
 * brush selection, line, polygon and path drawing, rotation and translation, and point and
 * rectangle visibility tests. GraphicsAdapter creates these objects and passes them to its brush
 * and path-drawing methods.
 */
using SpreadsheetGear.Shapes;

internal abstract class GraphicsSurface
{
    protected GraphicsSurface() { }

    internal abstract void SetBounds(int left, int top, int width, int height, float scaleX, float scaleY);
    internal abstract void DrawLines(扞[] points);
    internal abstract void DrawLine(扞 start, 扞 end);
    internal abstract void FillPolygon(扞[] points);
    internal abstract void DrawPolyline(扞[] points, bool closed);
    internal abstract void DrawPath(智 path);
    internal abstract void SetPen(极 pen);
    internal abstract void FillPath(智 path);
    internal abstract void SetBrush(极 brush);
    internal abstract void RotateBy(double angle, double centerX, double centerY);
    internal abstract void TranslateBy(double offsetX, double offsetY);
    internal abstract void Save();
    internal abstract 极 GetPen();
    internal abstract bool IsPointVisible(int x, int y);
    internal abstract bool IsRectVisible(int x, int y, int size);
    internal abstract void Restore();
}

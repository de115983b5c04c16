/*
 * Adapts a GDI+ GraphicsPath to the 唃 path interface the renderer draws with. Each add method
 * appends a figure to the wrapped path in place, the rotate and translate methods transform every
 * point added so far, and the hit tests query the accumulated path. The static factories wrap a
 * fresh path or a unit-sized shape built by 蚛; for shape types 蚛 does not build, the wrapper holds
 * a null path.
 */
using System.Drawing.Printing;
using System.Drawing;
using SpreadsheetGear.Shapes;
using System.Drawing.Drawing2D;
using SpreadsheetGear.Geometry;

internal class 设 : 唃
{
    private readonly GraphicsPath path;

    internal 设(GraphicsPath path) => this.path = path;

    internal GraphicsPath 謮() => this.path;

    internal override void __n7e538b1c41c7ccea6be77bc4(
    int x,
    int y,
    int width,
    int height,
    float startAngle,
    float sweepAngle)
    {
      this.謮().AddPie(x, y, width, height, startAngle, sweepAngle);
    }

    internal override void __n771909230b22a323ba29a675(扞[] points)
    {
      this.謮().AddPolygon(蚛.訧(points, 0, points.Length));
    }

    internal override void __n313c7c49d5adb86f969820bc(扞 start, 扞 end)
    {
      this.謮().AddLine(new Point(start.谵(), start.謮()), new Point(end.谵(), end.謮()));
    }

    internal override void __n26e3102f546644303ae602d5(扞[] points)
    {
      this.__ne6f1a6a72055b7627a152f3c(points, false);
    }

    internal override void __ne6f1a6a72055b7627a152f3c(扞[] points, bool close)
    {
      // AddLines joins the points as one open figure; CloseFigure then adds the segment from the
      // last point back to the first.
      this.謮().AddLines(蚛.訧(points, 0, points.Length));
      if (!close)
        return;
      this.謮().CloseFigure();
    }

    internal override void __n9f9c7a2e686adf0ab0b3243e(智 rectangle)
    {
      this.謮().AddRectangle(蚛.訧(rectangle));
    }

    internal override void __n97d4b0bcc4fd605a26bd446c(极 rectangle)
    {
      this.謮().AddRectangle(蚛.訧(rectangle));
    }

    internal override void __n85e1f66f88c8e8c1a7442146(智 rectangle)
    {
      this.謮().AddEllipse(蚛.訧(rectangle));
    }

    internal override void __n09e8e564a9eadc77183e5167(极 rectangle)
    {
      this.謮().AddEllipse(蚛.訧(rectangle));
    }

    /// <summary>
    /// Rotation is in degrees about the given center and affects only figures already added, not
    /// later ones.
    /// </summary>
    internal override void __n25dfdac88b8b144d17b0e95c(double angle, double centerX, double centerY)
    {
      Matrix matrix = new Matrix();
      matrix.RotateAt((float) angle, new PointF((float) centerX, (float) centerY));
      this.謮().Transform(matrix);
    }

    internal override void __nd4b31f031b86889d2ac6e2f8(double offsetX, double offsetY)
    {
      Matrix matrix = new Matrix();
      matrix.Translate((float) offsetX, (float) offsetY);
      this.謮().Transform(matrix);
    }

    internal override void ⰳ() => this.謮().Dispose();

    internal override 极 ⴺ() => 蚛.訧(this.謮().GetBounds());

    internal override bool __ncda842b848a2838328f0f822(int x, int y)
    {
      return this.謮().IsVisible(x, y);
    }

    /// <summary>
    /// Hit-tests the outline as if stroked with a pen width pixels wide, so a wider width catches
    /// points farther from the edge.
    /// </summary>
    internal override bool __n09eae5ff603489396d834b98(int x, int y, int width)
    {
      using (Pen pen = new Pen(Color.Black, (float) width))
        return this.謮().IsOutlineVisible(x, y, pen);
    }

    /// <summary>
    /// Clears all figures and restores winding fill so the object can be reused for a new shape.
    /// </summary>
    internal override void く()
    {
      this.謮().Reset();
      this.謮().FillMode = FillMode.Winding;
    }

    internal static 唃 訧() => 设.訧(new GraphicsPath());

    internal static 唃 訧(AutoShapeType shapeType)
    {
      return 设.訧(蚛.訧(shapeType));
    }

    internal static 唃 訧(AutoShapeType shapeType, bool filled)
    {
      return 设.訧(蚛.訧(shapeType, filled));
    }

    internal static 唃 訧(ShapeType shapeType)
    {
      return 设.訧(蚛.訧(shapeType));
    }

    internal static 唃 訧(GraphicsPath path) => (唃) new 设(path);
}

/*
 * Collects static GDI+ helpers for the renderer. It creates a measuring renderer bound to a
 * caller's Graphics for a worksheet, builds paths in the square from (-1,-1) to (1,1) for a few
 * shape types, and a transform helper then scales, flips, rotates and moves such a path into a
 * target rectangle. Other helpers convert points, rectangles and sizes between the internal
 * geometry types and System.Drawing, map internal enums to GDI+ caps, joins, hatches and
 * smoothing, build pens, re-encode images as PNG, read metafile and picture sizes, and copy
 * default printer settings into a page setup.
 */
using System.Drawing.Printing;
using System.Drawing.Text;
using System.Drawing;
using SpreadsheetGear.Shapes;
using SpreadsheetGear.Charts;
using System.IO;
using SpreadsheetGear.Printing;
using System.Drawing.Imaging;
using SpreadsheetGear.Ɒ;
using System.Drawing.Drawing2D;
using SpreadsheetGear.Geometry;

internal class 蚛 : 䞨
{
    /// <summary>
    /// Measuring format that keeps trailing spaces and allows wrapping; 誷 uses it for its default
    /// text measurement.
    /// </summary>
    internal static readonly StringFormat t;

    static 蚛()
    {
      蚛.t = new StringFormat();
      蚛.t.FormatFlags = StringFormatFlags.MeasureTrailingSpaces;
    }

    internal static 勵 訧(
    Graphics graphics,
    SpreadsheetGear.IWorksheet worksheet,
    bool flag,
    int zoom)
    {
      return 蚛.訧(graphics, 죶.訧(worksheet), flag, zoom, 0);
    }

    internal static 勵 訧(
    Graphics graphics,
    SpreadsheetGear.IWorksheet worksheet,
    bool flag,
    int zoom,
    int reserved)
    {
      return 蚛.訧(graphics, 죶.訧(worksheet), flag, zoom, reserved);
    }

    /// <summary>
    /// The renderer measures on the caller's Graphics; since it owns no bitmap, its cleanup leaves
    /// that Graphics open.
    /// </summary>
    private static 勵 訧(
    Graphics graphics,
    澕 sheet,
    bool flag,
    int zoom,
    int reserved)
    {
      誷 renderer = new 誷();
      renderer.訧(sheet, graphics, flag, zoom);
      return (勵) renderer;
    }

    internal static GraphicsPath 訧(AutoShapeType shapeType, bool filled)
    {
      // Only Arc is built here and any other type yields null. The ellipse box (-3,-1,4,4) has
      // center (-1,1) and radius 2, so the quarter from -90 to 0 degrees runs from (-1,-1) to
      // (1,1), filling the same unit square as the other shapes; filled adds the wedge back to the
      // center.
      if (shapeType != AutoShapeType.Arc)
        return (GraphicsPath) null;
      GraphicsPath path = new GraphicsPath();
      if (filled)
        path.AddPie(-3, -1, 4, 4, -90f, 90f);
      else
        path.AddArc(-3, -1, 4, 4, -90f, 90f);
      return path;
    }

    internal static GraphicsPath 訧(AutoShapeType shapeType)
    {
      // Oval and connector are the ellipse inscribed in the square from (-1,-1) to (1,1); other
      // types use the polygon points from 笆.谵.
      if (shapeType == AutoShapeType.Oval || shapeType == AutoShapeType.FlowchartConnector)
      {
        GraphicsPath path = new GraphicsPath();
        path.AddEllipse(-1, -1, 2, 2);
        return path;
      }
      捥[] points = 笆.谵(shapeType);
      GraphicsPath path1 = new GraphicsPath();
      path1.AddPolygon(蚛.訧(points, 0, points.Length));
      return path1;
    }

    internal static GraphicsPath 訧(ShapeType shapeType)
    {
      // Only Line is built, as the diagonal of the unit square; other types yield null.
      if (shapeType != ShapeType.Line)
        return (GraphicsPath) null;
      GraphicsPath path = new GraphicsPath();
      path.AddLine(-1f, -1f, 1f, 1f);
      return path;
    }

    internal static byte[] 訧(byte[] imageData)
    {
      // Decodes any format GDI+ can read and re-encodes it as PNG bytes.
      using (Image image = Image.FromStream((Stream) new MemoryStream(imageData)))
      {
        ㇱ output = new ㇱ();
        image.Save((Stream) output, ImageFormat.Png);
        return ((MemoryStream) output).ToArray();
      }
    }

    internal static bool 訧(
    byte[] metafileData,
    out double x,
    out double y,
    out double width,
    out double height,
    out double horizontalResolution,
    out double verticalResolution)
    {
      using (MemoryStream memoryStream = new MemoryStream(metafileData))
      {
        using (Metafile metafile = new Metafile((Stream) memoryStream))
        {
          // GetBounds writes its unit back through the ref argument, so the returned rectangle is
          // in whatever unit GDI+ reports there.
          GraphicsUnit display = GraphicsUnit.Display;
          RectangleF bounds = metafile.GetBounds(ref display);
          x = (double) bounds.X;
          y = (double) bounds.Y;
          width = (double) bounds.Width;
          height = (double) bounds.Height;
          horizontalResolution = (double) metafile.HorizontalResolution;
          verticalResolution = (double) metafile.VerticalResolution;
        }
      }
      // Always true when reached; an unreadable metafile throws instead of returning false.
      return true;
    }

    internal static void 訧(IPictureFormat pictureFormat, out double width, out double height, out double horizontalResolution, out double verticalResolution)
    {
      using (Image image = SpreadsheetGear.Drawing.Image.GetImage(pictureFormat))
      {
        width = (double) image.Width;
        height = (double) image.Height;
        horizontalResolution = (double) image.HorizontalResolution;
        verticalResolution = (double) image.VerticalResolution;
      }
    }

    internal static void 訧(SpreadsheetGear.IPageSetup pageSetup)
    {
      澕.ꓝ target = pageSetup as 澕.ꓝ;
      using (PrintDocument printDocument = new PrintDocument())
      {
        PageSettings defaultPageSettings = printDocument.DefaultPageSettings;
        target.訧(defaultPageSettings.Landscape ? SpreadsheetGear.PageOrientation.Landscape : SpreadsheetGear.PageOrientation.Portrait);
        target.骗 = defaultPageSettings.PaperSize.Kind;
        PrinterResolution printerResolution = defaultPageSettings.PrinterResolution;
        target.麳 = (ushort) printerResolution.X;
        // The vertical resolution is stored only when it differs: 600 x 600 sets just 麳, while 600
        // x 1200 also sets 龺 to 1200.
        if ((int) printerResolution.X == (int) printerResolution.Y)
          return;
        target.龺 = (ushort) printerResolution.Y;
      }
    }

    internal static RectangleF 訧(Point[] points)
    {
      // Needs at least one point. The else-if is enough because the maxima start equal to the
      // minima; points (2,5), (-1,3), (4,4) give the box at (-1,3) sized 5 x 2.
      Point first = points[0];
      int minX = first.X;
      int minY = first.Y;
      int maxX = minX;
      int maxY = minY;
      for (int index = 1; index < points.Length; ++index)
      {
        Point point = points[index];
        if (point.X < minX)
          minX = point.X;
        else if (point.X > maxX)
          maxX = point.X;
        if (point.Y < minY)
          minY = point.Y;
        else if (point.Y > maxY)
          maxY = point.Y;
      }
      return new RectangleF((float) minX, (float) minY, (float) (maxX - minX), (float) (maxY - minY));
    }

    internal static RectangleF 訧(PointF[] points)
    {
      PointF first = points[0];
      float minX = first.X;
      float minY = first.Y;
      float maxX = minX;
      float maxY = minY;
      for (int index = 1; index < points.Length; ++index)
      {
        PointF point = points[index];
        if ((double) point.X < (double) minX)
          minX = point.X;
        else if ((double) point.X > (double) maxX)
          maxX = point.X;
        if ((double) point.Y < (double) minY)
          minY = point.Y;
        else if ((double) point.Y > (double) maxY)
          maxY = point.Y;
      }
      return new RectangleF(minX, minY, maxX - minX, maxY - minY);
    }

    /// <summary>
    /// Requires a 誷 renderer.
    /// </summary>
    internal static Font 訧(勵 renderer, 鯂 fontInfo) => ((object) renderer as 誷).謮(fontInfo);

    internal static Pen 訧(
      Color color,
      double width,
      LineCap cap,
      LineJoin join,
      LineDashStyle lineDashStyle)
    {
      Pen pen = new Pen(color, 䞨.謮(width));
      // Both ends share the cap; with a custom dash pattern each dash gets round ends for a round
      // cap and flat ends otherwise.
      pen.StartCap = cap;
      pen.EndCap = cap;
      pen.LineJoin = join;
      DashStyle dashStyle;
      float[] dashPattern;
      蚛.訧(lineDashStyle, out dashStyle, out dashPattern);
      pen.DashStyle = dashStyle;
      if (dashStyle == DashStyle.Custom)
      {
        pen.DashCap = cap == LineCap.Round ? DashCap.Round : DashCap.Flat;
        pen.DashPattern = dashPattern;
      }
      return pen;
    }

    internal static 艿 訧(__n8fda32daa00b283f6ad3ee84 value) => (艿) value;

    internal static 跌 訧(堘 value) => (跌) value;

    /// <summary>
    /// Unwraps a 设, passing null through.
    /// </summary>
    internal static GraphicsPath 訧(唃 path) => path == null ? (GraphicsPath) null : ((设) path).謮();

    internal static Pen 謮(慗 value) => 蚛.訧(value).訧();

    internal static 鏶 訧(慗 value) => (鏶) value;

    internal static Point 訧(扞 point) => new Point(point.谵(), point.謮());

    internal static PointF 訧(捥 point) => new PointF(point.谵(), point.謮());

    /// <summary>
    /// Copies count points beginning at start; the source must hold at least start + count items.
    /// </summary>
    internal static Point[] 訧(扞[] points, int start, int count)
    {
      Point[] pointArray = new Point[count];
      for (int index = 0; index < pointArray.Length; ++index)
        pointArray[index] = new Point(points[start + index].谵(), points[start + index].謮());
      return pointArray;
    }

    internal static PointF[] 訧(捥[] points, int start, int count)
    {
      PointF[] pointFArray = new PointF[count];
      for (int index = 0; index < pointFArray.Length; ++index)
        pointFArray[index] = new PointF(points[start + index].谵(), points[start + index].謮());
      return pointFArray;
    }

    /// <summary>
    /// Writes in place into existing 捥 entries, X through 謮 and Y through 訧; the target's length
    /// decides how many, so the source must be at least as long.
    /// </summary>
    internal static void 訧(PointF[] source, 捥[] target)
    {
      for (int index = 0; index < target.Length; ++index)
      {
        target[index].謮(source[index].X);
        target[index].訧(source[index].Y);
      }
    }

    /// <summary>
    /// Arguments follow Rectangle's order: 鉟 and 酘 give the origin, 遑 and 轊 the size.
    /// </summary>
    internal static Rectangle 訧(智 rectangle) => new Rectangle(rectangle.鉟(), rectangle.酘(), rectangle.遑(), rectangle.轊());

    internal static RectangleF 訧(极 rectangle) => new RectangleF(rectangle.酘(), rectangle.遑(), rectangle.轊(), rectangle.蹃());

    internal static 智 訧(Rectangle rectangle) => new 智(rectangle.X, rectangle.Y, rectangle.Width, rectangle.Height);

    internal static 极 訧(RectangleF rectangle) => new 极(rectangle.X, rectangle.Y, rectangle.Width, rectangle.Height);

    internal static Size 訧(溲 size)
    {
      return new Size(size.谵(), size.謮());
    }

    internal static SmoothingMode 訧(䁷 mode)
    {
      // Only 䁷.薯 turns on anti-aliasing; every other mode, including 鲥, draws without it.
      switch (mode)
      {
        case 䁷.鲥:
          return SmoothingMode.None;
        case 䁷.薯:
          return SmoothingMode.AntiAlias;
        default:
          return SmoothingMode.None;
      }
    }

    internal static void 訧(
    LineDashStyle lineDashStyle,
    out DashStyle dashStyle,
    out float[] dashPattern)
    {
      dashPattern = 䞨.訧(lineDashStyle);
      dashStyle = dashPattern == null ? DashStyle.Solid : DashStyle.Custom;
    }

    internal static HatchStyle 訧(僃 pattern)
    {
      // Unlisted patterns fall back to Percent25, the same hatch as 僃.薯.
      switch (pattern)
      {
        case 僃.鲥:
          return HatchStyle.Percent05;
        case 僃.謮:
          return HatchStyle.Percent10;
        case 僃.訧:
          return HatchStyle.Percent20;
        case 僃.薯:
          return HatchStyle.Percent25;
        case 僃.袩:
          return HatchStyle.Percent30;
        case 僃.誷:
          return HatchStyle.Percent40;
        case 僃.谵:
          return HatchStyle.Percent50;
        case 僃.贼:
          return HatchStyle.Percent60;
        case 僃.蹃:
          return HatchStyle.Percent70;
        case 僃.轊:
          return HatchStyle.Percent75;
        case 僃.鏶:
          return HatchStyle.Percent80;
        case 僃.鬍:
          return HatchStyle.Percent90;
        case 僃.㗋:
          return HatchStyle.DarkHorizontal;
        case 僃.㗇:
          return HatchStyle.DarkVertical;
        case 僃.㗍:
          return HatchStyle.DarkDownwardDiagonal;
        case 僃.㗎:
          return HatchStyle.DarkUpwardDiagonal;
        case 僃.㗪:
          return HatchStyle.SmallCheckerBoard;
        case 僃.㗴:
          return HatchStyle.Trellis;
        case 僃.㗌:
          return HatchStyle.LightHorizontal;
        case 僃.㗏:
          return HatchStyle.LightVertical;
        case 僃.㗙:
          return HatchStyle.LightDownwardDiagonal;
        case 僃.㗚:
          return HatchStyle.LightUpwardDiagonal;
        case 僃.㗒:
          return HatchStyle.NarrowHorizontal;
        case 僃.㗓:
          return HatchStyle.NarrowVertical;
        case 僃.㗤:
          return HatchStyle.SmallGrid;
        case 僃.㗬:
          return HatchStyle.OutlinedDiamond;
        case 僃.㗊:
          return HatchStyle.Horizontal;
        case 僃.㗉:
          return HatchStyle.Vertical;
        default:
          return HatchStyle.Percent25;
      }
    }

    internal static LineCap 訧(凊 cap)
    {
      switch (cap)
      {
        case 凊.謮:
          return LineCap.Round;
        case 凊.訧:
          return LineCap.Square;
        default:
          // Any cap other than 謮 and 訧 draws flat.
          return LineCap.Flat;
      }
    }

    internal static LineJoin 訧(勑 join)
    {
      switch (join)
      {
        case 勑.謮:
          return LineJoin.Miter;
        case 勑.訧:
          return LineJoin.Round;
        default:
          // Unlisted joins fall back to Bevel.
          return LineJoin.Bevel;
      }
    }

    internal static bool 訧()
    {
      // True only when the system window color is pure black; alpha is not checked.
      Color window = SystemColors.Window;
      return window.R == (byte) 0 && window.G == (byte) 0 && window.B == (byte) 0;
    }

    internal static void 訧(唃 path, 智 bounds, double rotation, bool flipHorizontal, bool flipVertical)
    {
      // Unwraps both arguments to GDI+ types and applies the same transform to the wrapped path in
      // place.
      蚛.訧(蚛.訧(path), 蚛.訧(bounds), rotation, flipHorizontal, flipVertical);
    }

    internal static void 訧(
    GraphicsPath path,
    Rectangle bounds,
    double rotation,
    bool flipHorizontal,
    bool flipVertical)
    {
      using (Matrix matrix = new Matrix())
      {
        // Maps a path drawn in the (-1,-1)-(1,1) square onto bounds: scale by half size, mirror,
        // rotate, then move to the center, each appended after the last so flips and rotation act
        // about the shape's own center. With bounds (10,20,100,50), the corner (1,1) scales to
        // (50,25) and moves to (110,70), the bottom-right corner.
        double halfWidth = (double) bounds.Width * 0.5;
        double halfHeight = (double) bounds.Height * 0.5;
        double centerX = (double) (bounds.X + bounds.Right) * 0.5;
        double centerY = (double) (bounds.Y + bounds.Bottom) * 0.5;
        matrix.Scale(䞨.謮(halfWidth), 䞨.謮(halfHeight), MatrixOrder.Append);
        if (flipHorizontal)
        {
          using (Matrix matrix1 = new Matrix(-1f, 0.0f, 0.0f, 1f, 0.0f, 0.0f))
            matrix.Multiply(matrix1, MatrixOrder.Append);
        }
        if (flipVertical)
        {
          using (Matrix matrix2 = new Matrix(1f, 0.0f, 0.0f, -1f, 0.0f, 0.0f))
            matrix.Multiply(matrix2, MatrixOrder.Append);
        }
        // Rotation is in degrees and turns clockwise on screen because GDI+ y grows downward.
        matrix.Rotate(䞨.謮(rotation), MatrixOrder.Append);
        matrix.Translate(䞨.謮(centerX), 䞨.謮(centerY), MatrixOrder.Append);
        path.Transform(matrix);
      }
    }
}

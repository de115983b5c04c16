/*
 * Measures text and supplies GDI+ paths, fonts and pictures to the rendering base 勵. A Graphics is
 * either supplied by the caller or taken from an owned 1x1 bitmap, and its DPI is handed to the
 * base during setup, so a setup method must run before any measurement. Fonts are cached on each
 * font description and rebuilt when the renderer's scale value changes. Rich text is measured run
 * by run and combined side by side or, for stacked orientation 255, top to bottom.
 */
using System.Drawing.Printing;
using System.Drawing.Text;
using System.Drawing;
using SpreadsheetGear.Shapes;
using SpreadsheetGear.Charts;
using System;
using SpreadsheetGear.Printing;
using SpreadsheetGear.Ɒ;
using SpreadsheetGear.Geometry;

internal class 誷 : 勵
{
    private Graphics graphics;
    private System.Drawing.Bitmap bitmap;
    /// <summary>
    /// Single-line format with no wrapping or clipping, used to measure one character at a time.
    /// </summary>
    internal static readonly StringFormat 谵;
    internal static readonly StringFormat 贼;
    private static readonly 够 sharedProvider = (够) new 軓();
    /// <summary>
    /// Set once a string over 32000 characters has failed to measure; from then on every longer
    /// string is cut to 32000 before it is measured.
    /// </summary>
    internal static bool 轊;

    internal 誷()
      : base(false)
    {
      Ⳳ.訧(typeof (誷), (聱) 1);
    }

    static 誷()
    {
      誷.谵 = new StringFormat();
      誷.谵.FormatFlags = StringFormatFlags.MeasureTrailingSpaces | StringFormatFlags.NoWrap | StringFormatFlags.NoClip;
      誷.贼 = new StringFormat();
      誷.贼.FormatFlags = StringFormatFlags.MeasureTrailingSpaces | StringFormatFlags.LineLimit;
    }

    internal override bool 푃() => false;

    internal Graphics 謮() => this.graphics;

    internal override 彉 쇅() => (彉) new 郡();

    /// <summary>
    /// Only a Graphics made from the owned bitmap is disposed: with no bitmap the method returns
    /// first, leaving a caller-supplied Graphics to its owner.
    /// </summary>
    internal override void 檖()
    {
      base.檖();
      if (this.bitmap == null)
        return;
      this.bitmap.Dispose();
      this.bitmap = (System.Drawing.Bitmap) null;
      if (this.graphics == null)
        return;
      this.graphics.Dispose();
      this.graphics = (Graphics) null;
    }

    internal override int Ộ(SpreadsheetGear.Color.KnownColor knownColor)
    {
      return SpreadsheetGear.Drawing.Color.GetDrawingColor(knownColor).ToArgb();
    }

    internal Font 謮(鯂 fontInfo) => this.訧(fontInfo).謮();

    /// <summary>
    /// The cached entry is reused only if it is a 袩 built under the current base.轊() value;
    /// otherwise it is disposed and replaced, so after that value changes the next lookup yields a
    /// freshly sized font.
    /// </summary>
    internal 袩 訧(鯂 fontInfo)
    {
      䳋 cached = fontInfo.롢();
      if (cached != null)
      {
        if (cached.訧 == base.轊() && cached.GetType() == typeof (袩))
          return cached as 袩;
        cached.榏();
      }
      袩 created = new 袩(this, fontInfo);
      fontInfo.訧((䳋) created);
      return created;
    }

    internal override int 쓚(䚡 kind, 鯂 fontInfo)
    {
      int height = this.訧(fontInfo).訧();
      // Padding is added for two kinds only; a font height of 300 becomes 330 for 䚡.㗛, and other
      // kinds return it unchanged.
      switch (kind)
      {
        case 䚡.袩:
          height += 20;
          break;
        case 䚡.㗛:
          height += 30;
          break;
      }
      return height;
    }

    internal override 堘 엡(IPictureFormat pictureFormat) => 跌.訧(pictureFormat);

    internal override 堘 웨(IGraphic graphic) => 跌.訧(graphic);

    internal override 唃 쟯() => 设.訧();

    internal override 唃 죶(AutoShapeType shapeType) => 设.訧(shapeType);

    internal override 唃 짽(AutoShapeType shapeType, bool filled)
    {
      return 设.訧(shapeType, filled);
    }

    internal override 唃 쬄(ShapeType shapeType) => 设.訧(shapeType);

    internal override 够 __n03204d48b0294b38dce7c6b4() => 誷.sharedProvider;

    internal static void 訧() => 勵.訧(誷.sharedProvider);

    internal override void 찋(SpreadsheetGear.IPageSetup pageSetup) => 蚛.訧(pageSetup);

    /// <summary>
    /// Returns the widest single character among the first count characters, scaled by 1.5, so
    /// widths 10 and 14 give 21; count must not exceed text.Length.
    /// </summary>
    internal double 訧(string text, int count, Font font)
    {
      double maxWidth = 0.0;
      for (int index = 0; index < count; ++index)
      {
        double width;
        double height;
        this.訧(((object) text[index]).ToString(), font, 0.0, 誷.谵, out width, out height);
        maxWidth = Math.Max(maxWidth, width * 1.5);
      }
      return maxWidth;
    }

    internal override void 촒(Ⳳ workbook, 鯂 fontInfo, bool flag, int zoom)
    {
      // The 1x1 bitmap supplies a Graphics to measure with when no device is given; 檖 later
      // disposes both.
      this.bitmap = new System.Drawing.Bitmap(1, 1);
      Graphics graphics = Graphics.FromImage((Image) this.bitmap);
      this.訧(workbook, fontInfo, graphics, flag, zoom);
    }

    internal void 訧(
      Ⳳ workbook,
      鯂 fontInfo,
      Graphics graphics,
      bool flag = false,
      int zoom = 100)
    {
      this.graphics = graphics;
      this.graphics.TextRenderingHint = TextRenderingHint.AntiAlias;
      base.訧(workbook, fontInfo, flag, zoom, (double) graphics.DpiX, (double) graphics.DpiY);
    }

    internal void 訧(
      澕 sheet,
      Graphics graphics,
      bool flag,
      int zoom)
    {
      this.訧(((緷) sheet).謮, ((緷) sheet).贼.송(), graphics, flag, zoom);
      sheet.訧((勵) this);
    }

    internal override void 츙(IChart chart) => new 蒍(chart).訧((勵) this);

    internal override void 켠(
      䚡 kind,
      string text,
      鯂 fontInfo,
      out double width,
      out double height)
    {
      this.訧(text, this.謮(fontInfo), out width, out height);
    }

    internal override void 퀧(
      䚡 kind,
      string text,
      鯂 fontInfo,
      double wrapWidth,
      out double width,
      out double height)
    {
      this.訧(text, this.謮(fontInfo), wrapWidth, out width, out height);
    }

    internal override void 턮(
      䚡 kind,
      ᲂ.訧[] runs,
      ref ᲂ text,
      鯂 fontInfo,
      int orientation,
      double wrapWidth,
      out double width,
      out double height)
    {
      width = height = 0.0;
      int runIndex = 0;
      int position = 0;
      int length = text.鲥();
      while (position < length)
      {
        // Each run's 訧() is the position where the next font starts and its 謮() is the font used
        // from there: with length 10 and one run at 4, characters 0-3 use the passed font and 4-9
        // use the run's font, the last segment taking the rest of the text.
        int count = Math.Min((runIndex < runs.Length ? runs[runIndex].訧() : length) - position, length - position);
        string segment = text.訧(position, count);
        // Orientation 255 stacks segments vertically (widest width, summed heights); any other
        // orientation lays them side by side (summed widths, tallest height).
        if (orientation == (int) byte.MaxValue)
        {
          double segmentWidth;
          double segmentHeight;
          this.팼(kind, segment, fontInfo, out segmentWidth, out segmentHeight);
          if (segmentWidth > width)
            width = segmentWidth;
          height += segmentHeight;
        }
        else
        {
          double segmentWidth;
          double segmentHeight;
          this.퀧(kind, segment, fontInfo, wrapWidth, out segmentWidth, out segmentHeight);
          width += segmentWidth;
          if (segmentHeight > height)
            height = segmentHeight;
        }
        position += count;
        if (runIndex < runs.Length)
          fontInfo = runs[runIndex].謮();
        ++runIndex;
      }
      base.謮((double) orientation, ref width, ref height);
    }

    internal override void 툵(큋 value)
    {
    }

    internal override void 팼(
      䚡 kind,
      string text,
      鯂 fontInfo,
      out double width,
      out double height)
    {
      // Stacked text: width is the widest character times 1.5 and height is one line per
      // character, so 3 characters at line height 12 give 36.
      int length = text.Length;
      Font font = this.謮(fontInfo);
      width = this.訧(text, length, font);
      height = (double) font.GetHeight(this.謮()) * (double) length;
    }

    internal void 訧(
      string text,
      Font font,
      out double width,
      out double height)
    {
      this.訧(text, font, 0.0, out width, out height);
    }

    internal void 訧(
      string text,
      Font font,
      double wrapWidth,
      out double width,
      out double height)
    {
      this.訧(text, font, wrapWidth, 蚛.t, out width, out height);
    }

    internal void 訧(
      string text,
      Font font,
      double wrapWidth,
      StringFormat format,
      out double width,
      out double height)
    {
      while (true)
      {
        try
        {
          // Traced: 50000 characters with the flag clear are tried whole; if GDI+ throws, the text
          // is cut to 32000, the flag is set and the loop retries. Later strings over 32000 are
          // cut before any attempt, and a failure on 32000 or fewer characters yields a zero size.
          if (!誷.轊 || text.Length <= 32000)
          {
            SizeF sizeF = this.謮().MeasureString(text, font, (int) wrapWidth, format);
            width = (double) sizeF.Width;
            height = (double) sizeF.Height;
            break;
          }
        }
        catch
        {
          if (text.Length <= 32000)
          {
            width = height = 0.0;
            break;
          }
        }
        text = text.Substring(0, 32000);
        誷.轊 = true;
      }
    }

    internal void 訧(
    string text,
    Font font,
    double maxWidth,
    double maxHeight,
    StringFormat format,
    out int charactersFitted,
    out int linesFilled,
    out double width,
    out double height)
    {
      try
      {
        SizeF size = new SizeF(䞨.謮(maxWidth), 䞨.謮(maxHeight));
        SizeF sizeF = this.謮().MeasureString(text, font, size, format, out charactersFitted, out linesFilled);
        width = (double) sizeF.Width;
        height = (double) sizeF.Height;
      }
      catch
      {
        width = height = linesFilled = charactersFitted = 0;
      }
    }

    internal override void 핊(唃 path, 智 bounds, double rotation, bool flipHorizontal, bool flipVertical)
    {
      蚛.訧(path, bounds, rotation, flipHorizontal, flipVertical);
    }
}

/*
 * Builds and owns a GDI+ font for one font description, sized by the renderer's scale value
 * captured at construction, and works out its line height once; 榏 releases the font.
 */
using System.Drawing.Printing;
using System.Drawing.Text;
using System.Drawing;
using SpreadsheetGear.Shapes;
using SpreadsheetGear.Charts;
using System;
using SpreadsheetGear.Printing;
using SpreadsheetGear.Ɒ;
using System.Drawing.Drawing2D;
using SpreadsheetGear.Geometry;

internal class 袩 : 䳋
{
    private readonly Font font;
    private readonly int height;

    internal 袩(勵 renderer, 鯂 fontInfo)
    {
      base.訧 = renderer.轊();
      string name = fontInfo.땍();
      // Mask 11 keeps Bold, Italic and Strikeout and drops Underline, so 7 (bold, italic,
      // underline) & 11 = 3.
      FontStyle style = (FontStyle) ((int) fontInfo.酘() & 11);
      float size = (float) (fontInfo.띛() * (double) base.訧);
      this.font = 釨.訧(name, style, (double) size, fontInfo.륩());
      this.height = (int) Math.Ceiling((double) this.font.GetHeight(1440f) * (double) renderer.蹃());
    }

    internal Font 謮() => this.font;

    internal int 訧() => this.height;

    internal override void 榏() => this.font.Dispose();
}

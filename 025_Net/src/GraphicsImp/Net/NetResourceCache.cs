/*
 * Caches GDI+ pens, fonts, string formats and brushes for one renderer, so repeated drawing reuses
 * objects instead of creating new ones. Each list-based lookup first checks the most recently
 * returned item, then scans the list, and finally creates and stores a new item that becomes the
 * most recent. Brush definitions marked cacheable are kept in a dictionary instead. Dispose
 * releases everything stored, so objects handed out must not be used afterwards or disposed by
 * callers.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using SpreadsheetGear.Shapes;

namespace GraphicsImp.Net
{
	internal partial class NetResourceCache : global::System.IDisposable
	{
		private NetRenderer renderer;

		private global::System.Collections.Generic.List<global::System.Drawing.Pen> pens;

		private global::System.Drawing.Pen lastPen;

		private global::System.Collections.Generic.List<NetFont> fonts;

		private global::System.Collections.Generic.List<global::System.Drawing.StringFormat> stringFormats;

		private NetFont lastFont;

		private global::System.Drawing.StringFormat lastStringFormat;

		internal NetResourceCache(NetRenderer renderer) : base()
		{
			this.renderer = renderer;
			this.pens = new global::System.Collections.Generic.List<global::System.Drawing.Pen>();
			this.brushes = new global::System.Collections.Generic.Dictionary<BrushDefinition, GraphicsBrush>();
			this.hatchBrushes = new global::System.Collections.Generic.List<NetBrush>();
			this.solidBrushes = new global::System.Collections.Generic.List<NetBrush>();
			this.fonts = new global::System.Collections.Generic.List<NetFont>();
			this.stringFormats = new global::System.Collections.Generic.List<global::System.Drawing.StringFormat>();
		}

		/// <summary>
		/// Pens match on ARGB color, width, cap (start and end must both equal lineCap), join and
		/// dash style. The scan is linear, so the cost grows with the number of distinct pens.
		/// </summary>
		internal global::System.Drawing.Pen GetPen(global::System.Drawing.Color color, double width, global::System.Drawing.Drawing2D.LineCap lineCap, global::System.Drawing.Drawing2D.LineJoin lineJoin, global::SpreadsheetGear.Shapes.LineDashStyle dashStyle)
		{
			if (!this.Matches(this.lastPen, color, width, lineCap, lineJoin, dashStyle))
			{
				for (int i = 0; i < this.pens.Count; i++)
				{
					global::System.Drawing.Pen pen = this.pens[i];
					if (this.Matches(pen, color, width, lineCap, lineJoin, dashStyle))
					{
						return this.lastPen = pen;
					}
				}
				this.lastPen = NetDrawingHelper.CreatePen(color, width, lineCap, lineJoin, dashStyle);
				this.pens.Add(this.lastPen);
			}
			return this.lastPen;
		}

		internal NetFont GetFont(string name, TextStyle style, double size)
		{
			if (!this.Matches(this.lastFont, name, style, size))
			{
				for (int i = 0; i < this.fonts.Count; i++)
				{
					NetFont cachedFont = this.fonts[i];
					if (this.Matches(cachedFont, name, style, size))
					{
						this.lastFont = cachedFont;
						return this.lastFont;
					}
				}
				// The TextStyle value is cast directly to FontStyle, so its bit values are used as
				// they are. The character set passed is 0.
				global::System.Drawing.Font font = CreateFont(name, (global::System.Drawing.FontStyle)style, size, 0);
				this.lastFont = new NetFont(this.renderer, font, name, style, size);
				this.fonts.Add(this.lastFont);
			}
			return this.lastFont;
		}

		private bool Matches(NetFont font, string name, TextStyle style, double size)
		{
			return font != null && font.GetStyle() == style && font.GetSize() == size && global::System.String.Equals(font.GetName(), name);
		}

		/// <summary>
		/// Returned formats are shared with every other caller that asks for the same settings.
		/// Changing one would also break later matches, which compare its alignment, line
		/// alignment, flags and trimming.
		/// </summary>
		internal global::System.Drawing.StringFormat GetStringFormat(global::System.Drawing.StringAlignment alignment, global::System.Drawing.StringAlignment lineAlignment, global::System.Drawing.StringFormatFlags flags, global::System.Drawing.StringTrimming trimming)
		{
			if (!this.Matches(this.lastStringFormat, alignment, lineAlignment, flags, trimming))
			{
				for (int i = 0; i < this.stringFormats.Count; i++)
				{
					global::System.Drawing.StringFormat stringFormat = this.stringFormats[i];
					if (this.Matches(stringFormat, alignment, lineAlignment, flags, trimming))
					{
						return this.lastStringFormat = stringFormat;
					}
				}
				this.lastStringFormat = new global::System.Drawing.StringFormat(flags);
				this.lastStringFormat.Alignment = alignment;
				this.lastStringFormat.LineAlignment = lineAlignment;
				this.lastStringFormat.Trimming = trimming;
				this.stringFormats.Add(this.lastStringFormat);
			}
			return this.lastStringFormat;
		}

		private bool Matches(global::System.Drawing.StringFormat stringFormat, global::System.Drawing.StringAlignment alignment, global::System.Drawing.StringAlignment lineAlignment, global::System.Drawing.StringFormatFlags flags, global::System.Drawing.StringTrimming trimming)
		{
			return stringFormat != null && stringFormat.Alignment == alignment && stringFormat.LineAlignment == lineAlignment && stringFormat.FormatFlags == flags && stringFormat.Trimming == trimming;
		}

		/// <summary>
		/// Tries up to four ways to build the font and stops at the first that succeeds, ignoring
		/// any exception. Attempt 0 uses the requested name and style. Attempt 1 retries four
		/// listed names as italic. Attempt 2 uses a fixed named family, and attempt 3 the generic
		/// serif family. Attempt 4 does nothing, so the result is null if every attempt fails.
		/// </summary>
		internal static global::System.Drawing.Font CreateFont(string name, global::System.Drawing.FontStyle style, double size, byte charSet)
		{
			global::System.Drawing.Font font = null;
			for (int attempt = 0; attempt <= 4; attempt++)
			{
				if (font != null)
				{
					break;
				}
				try
				{
					switch (attempt)
					{
					case 0:
						font = new global::System.Drawing.Font(name, NumberHelper.ToSingle(size), style, global::System.Drawing.GraphicsUnit.Point, charSet);
						break;
					case 1:
					{
						string upperName = name.ToUpper();
						if (global::System.String.Equals(upperName, "BERLIN SANS FB DEMI") || global::System.String.Equals(upperName, "BRUSH SCRIPT MT") || global::System.String.Equals(upperName, "PALACE SCRIPT MT") || global::System.String.Equals(upperName, "MONOTYPE CORSIVA"))
						{
							font = new global::System.Drawing.Font(name, NumberHelper.ToSingle(size), global::System.Drawing.FontStyle.Italic, global::System.Drawing.GraphicsUnit.Point, charSet);
							// The continue statements move on to the next attempt, and the loop's
							// null check at the top stops it once a font exists.
							continue;
						}
						continue;
					}
					case 2:
						font = new global::System.Drawing.Font("Arial", NumberHelper.ToSingle(size), style, global::System.Drawing.GraphicsUnit.Point, charSet);
						break;
					case 3:
						font = new global::System.Drawing.Font(global::System.Drawing.FontFamily.GenericSerif, NumberHelper.ToSingle(size), style, global::System.Drawing.GraphicsUnit.Point, charSet);
						break;
					}
				}
				catch (global::System.Exception)
				{
				}
			}
			return font;
		}

		internal GraphicsBrush GetHatchBrush(global::System.Drawing.Drawing2D.HatchStyle hatchStyle, global::System.Drawing.Color foreColor, global::System.Drawing.Color backColor)
		{
			if (!this.Matches(this.lastHatchBrush, hatchStyle, foreColor, backColor))
			{
				for (int i = 0; i < this.hatchBrushes.Count; i++)
				{
					NetBrush brush = this.hatchBrushes[i];
					if (this.Matches(brush, hatchStyle, foreColor, backColor))
					{
						return this.lastHatchBrush = brush;
					}
				}
				this.lastHatchBrush = new NetBrush(new global::System.Drawing.Drawing2D.HatchBrush(hatchStyle, foreColor, backColor));
				this.hatchBrushes.Add(this.lastHatchBrush);
			}
			return this.lastHatchBrush;
		}

		/// <summary>
		/// Cacheable definitions are looked up by value in the dictionary, and a hit calls UseBrush
		/// on the definition. Non-cacheable definitions get a new brush on every call that is not
		/// stored here, so this cache never releases it.
		/// </summary>
		internal GraphicsBrush GetBrush(BrushDefinition definition)
		{
			bool cacheable = definition.IsCacheable();
			GraphicsBrush brush;
			if (cacheable && this.brushes.TryGetValue(definition, out brush))
			{
				definition.UseBrush(brush);
			}
			else
			{
				brush = definition.CreateBrush();
				if (cacheable)
				{
					this.brushes.Add(definition, brush);
				}
			}
			return brush;
		}

		internal GraphicsBrush GetSolidBrush(global::System.Drawing.Color color)
		{
			if (!this.Matches(this.lastSolidBrush, color))
			{
				for (int i = 0; i < this.solidBrushes.Count; i++)
				{
					NetBrush brush = this.solidBrushes[i];
					if (this.Matches(brush, color))
					{
						return this.lastSolidBrush = brush;
					}
				}
				this.lastSolidBrush = new NetBrush(new global::System.Drawing.SolidBrush(color));
				this.solidBrushes.Add(this.lastSolidBrush);
			}
			return this.lastSolidBrush;
		}

		private bool Matches(global::System.Drawing.Pen pen, global::System.Drawing.Color color, double width, global::System.Drawing.Drawing2D.LineCap lineCap, global::System.Drawing.Drawing2D.LineJoin lineJoin, global::SpreadsheetGear.Shapes.LineDashStyle dashStyle)
		{
			bool result;
			// Colors are compared as ARGB integers, and the stored float width is compared against
			// the requested double.
			if (pen != null && pen.Color.ToArgb() == color.ToArgb() && pen.Width == width && pen.StartCap == lineCap && pen.EndCap == lineCap)
			{
				result = (pen.LineJoin == lineJoin);
			}
			else
			{
				result = false;
			}
			if (result)
			{
				global::System.Drawing.Drawing2D.DashStyle expectedStyle;
				float[] expectedPattern;
				NetDrawingHelper.GetDashStyle(dashStyle, out expectedStyle, out expectedPattern);
				result = (pen.DashStyle == expectedStyle);
				// Only custom dash styles compare their dash pattern arrays. For preset styles the
				// style itself is enough.
				if (result && expectedStyle == global::System.Drawing.Drawing2D.DashStyle.Custom)
				{
					result = NumberHelper.ArraysEqual(pen.DashPattern, expectedPattern);
				}
			}
			return result;
		}

		private bool Matches(NetBrush brush, global::System.Drawing.Drawing2D.HatchStyle hatchStyle, global::System.Drawing.Color foreColor, global::System.Drawing.Color backColor)
		{
			bool result;
			// The brush is read as a hatch brush, comparing foreground and background as ARGB and
			// then the hatch style.
			if ((object)brush != null && brush.AsHatchBrush().ForegroundColor.ToArgb() == foreColor.ToArgb() && brush.AsHatchBrush().BackgroundColor.ToArgb() == backColor.ToArgb())
			{
				result = (brush.AsHatchBrush().HatchStyle == hatchStyle);
			}
			else
			{
				result = false;
			}
			return result;
		}

		private bool Matches(NetBrush brush, global::System.Drawing.Color color)
		{
			return (object)brush != null && brush.AsSolidBrush().Color.ToArgb() == color.ToArgb();
		}

		/// <summary>
		/// Pens and string formats are disposed, and brushes and fonts are released or disposed,
		/// before every collection is cleared.
		/// </summary>
		public void Dispose()
		{
			for (int i = 0; i < this.pens.Count; i++)
			{
				this.pens[i].Dispose();
			}
			foreach (global::System.Collections.Generic.KeyValuePair<BrushDefinition, GraphicsBrush> entry in this.brushes)
			{
				entry.Value.Release();
			}
			for (int j = 0; j < this.hatchBrushes.Count; j++)
			{
				this.hatchBrushes[j].Release();
			}
			for (int k = 0; k < this.solidBrushes.Count; k++)
			{
				this.solidBrushes[k].Release();
			}
			this.pens.Clear();
			this.brushes.Clear();
			this.hatchBrushes.Clear();
			this.solidBrushes.Clear();
			for (int l = 0; l < this.fonts.Count; l++)
			{
				this.fonts[l].Dispose();
			}
			for (int m = 0; m < this.stringFormats.Count; m++)
			{
				this.stringFormats[m].Dispose();
			}
			this.fonts.Clear();
			this.stringFormats.Clear();
		}
	}
}

/*
 * Measures and paints the text of cell-like items through a NetRenderer. MeasureText works out the
 * text's size, rotated size, line and character counts and truncation, and stores them on the
 * CellItem. DrawText reads some of those stored values back (truncation, character count, text
 * width and height) to place, rotate and shorten the string it draws. DrawCell paints the
 * background, then the optionally clipped text, then the border. Helper methods map spreadsheet
 * horizontal and vertical alignments to GDI+ StringFormat settings, and the renderer caches the
 * resulting formats.
 */
using System;
using System.Drawing;
using SpreadsheetGear;
using SpreadsheetGear.Drawing;

namespace GraphicsImp.Net
{
	internal class NetCellTextRenderer
	{
		private NetRenderer renderer;

		internal NetCellTextRenderer(NetRenderer renderer)
		{
			this.renderer = renderer;
		}

		/// <summary>
		/// Paints in a fixed order: fill, text, border. Because the border is drawn last it sits on
		/// top of any text that reaches the cell edge.
		/// </summary>
		internal void DrawCell(CellItem item, GraphicsBrush brush, GraphicsPen pen)
		{
			int left = item.GetLeft();
			int top = item.GetTop();
			int width = item.GetWidth();
			int height = item.GetHeight();
			this.Renderer.FillRectangle(brush, left, top, width, height);
			if (item.HasText())
			{
				bool clip = item.NeedsClip();
				if (clip)
				{
					// The shared clip rectangle is overwritten on every call. It is inset by one
					// pixel at the left and top so the text cannot cover the border line.
					ClipRectangle clipRectangle = ClipRectangle.Shared;
					clipRectangle.SetX(left + 1);
					clipRectangle.SetY(top + 1);
					clipRectangle.SetWidth(width - 1);
					clipRectangle.SetHeight(height - 1);
					this.Renderer.PushClip(clipRectangle);
				}
				this.DrawText(item);
				// PopClip runs only when PushClip ran, so the clip stack stays balanced.
				if (clip)
				{
					this.Renderer.PopClip();
				}
			}
			this.Renderer.DrawRectangle(pen, left, top, width, height);
		}

		/// <summary>
		/// Computes text metrics and writes them onto the item, then clears its measure-pending
		/// flag. An unbounded item uses a 0 x 0 layout box, which the vertical branch treats as
		/// having no line limit.
		/// </summary>
		internal void MeasureText(CellItem item)
		{
			item.GetKind();
			TextMeasurer measurer = this.Measurer;
			NetFont netFont = this.Renderer.GetFont(item);
			System.Drawing.Font font = netFont.GetFont();
			double lineHeight = netFont.GetLineHeight();
			string text = item.GetText();
			bool multiLine = item.IsMultiLine();
			bool unbounded = item.IsUnbounded();
			bool rotated = item.IsRotated();
			bool vertical = item.IsVertical();
			bool wrapText = item.IsWrapText();
			double rotation = item.GetRotation();
			int charactersFitted;
			int linesFilled;
			double textWidth = 0.0;
			double textHeight = 0.0;
			double layoutWidth;
			double layoutHeight;
			if (unbounded)
			{
				layoutWidth = (layoutHeight = 0.0);
			}
			else
			{
				layoutWidth = item.GetLayoutWidth();
				layoutHeight = item.GetLayoutHeight();
			}
			double width;
			double height;
			double rotatedWidth;
			double rotatedHeight;
			if (multiLine)
			{
				if (vertical)
				{
					// Stacked vertical text places one character on each line, so the number of
					// lines also gives the number of characters that fit. For example, a layout
					// height of 50 and a line height of 12 allow 4 lines. With a 10-character text
					// that gives linesFilled = 4, charactersFitted = 4 and textHeight = 48. The
					// minimum of 1 keeps at least one line even when the box is shorter than a
					// line.
					int length = text.Length;
					int minimumLines = 1;
					int maximumLines;
					if (layoutHeight > 0.0)
					{
						maximumLines = (int)(layoutHeight / lineHeight);
					}
					else
					{
						maximumLines = length;
					}
					linesFilled = Math.Min(maximumLines, length);
					linesFilled = Math.Max(linesFilled, minimumLines);
					charactersFitted = linesFilled;
					textWidth = measurer.MeasureStackedWidth(text, linesFilled, font);
					textHeight = lineHeight * (double)linesFilled;
				}
				else
				{
					if (!unbounded)
					{
						// If the item supplies no bounds that are already rotated, the layout box
						// is rotated here. The height is then raised to at least 1.5 lines (18 for
						// a line height of 12) so that one line can always fit.
						if (rotated && !item.HasRotatedBounds())
						{
							NumberHelper.RotateSize(rotation, ref layoutWidth, ref layoutHeight);
						}
						layoutHeight = Math.Max(lineHeight * 1.5, layoutHeight);
					}
					System.Drawing.StringFormat stringFormat = TextMeasurer.WrapFormat;
					measurer.MeasureWrapped(text, font, layoutWidth, layoutHeight, stringFormat, out charactersFitted, out linesFilled, out textWidth, out textHeight);
					// If the wrapped measure fits nothing, or either size is under one unit,
					// everything is cleared. Setting text to the empty string also means the
					// truncation test below cannot fire.
					if (linesFilled == 0 || charactersFitted == 0 || textWidth < 1.0 || textHeight < 1.0)
					{
						text = "";
						linesFilled = (charactersFitted = 0);
						textWidth = (textHeight = 0.0);
					}
				}
				// Text is truncated when fewer characters fit than it has. For non-vertical
				// auto-fit items, single-line text is realigned to the left and multi-line text
				// drops its center position. Inside this branch IsAutoFit is true, so overflow is
				// switched off.
				if (charactersFitted < text.Length)
				{
					item.SetTruncated(true);
					if (!vertical && item.IsAutoFit())
					{
						if (linesFilled == 1)
						{
							item.SetHorizontalAlignment(SpreadsheetGear.HAlign.Left);
						}
						else
						{
							item.SetHasCenterPosition(false);
						}
						item.SetOverflow(!item.IsAutoFit());
					}
				}
			}
			else if (vertical)
			{
				// Single-line vertical text stacks every character, with no limit from the layout
				// height.
				linesFilled = (charactersFitted = text.Length);
				textWidth = measurer.MeasureStackedWidth(text, linesFilled, font);
				textHeight = lineHeight * (double)linesFilled;
			}
			else
			{
				linesFilled = 1;
				charactersFitted = text.Length;
				// Wrapping single-line text takes the layout box as its size and returns early.
				// This skips the rotated sizes, the line and character counts, and the measuring
				// below.
				if (wrapText)
				{
					item.SetTextWidth(item.GetLayoutWidth());
					item.SetTextHeight(item.GetLayoutHeight());
					item.SetMeasurePending(false);
					return;
				}
				// The layout width is cut to a whole number before measuring. The measured height
				// is then replaced by the font's line height, so every single line gets the same
				// height.
				measurer.MeasureLine(text, font, (double)((int)layoutWidth), TextMeasurer.DefaultFormat, out textWidth, out textHeight);
				textHeight = lineHeight;
			}
			if (textWidth == 0.0 && textHeight == 0.0)
			{
				rotatedHeight = (rotatedWidth = (height = (width = 0.0)));
			}
			else
			{
				// Width and height stay unrotated. Only the rotated pair is turned by the rotation
				// angle.
				width = (rotatedWidth = textWidth);
				height = (rotatedHeight = textHeight);
				if (rotated)
				{
					measurer.RotateSize(rotation, ref rotatedWidth, ref rotatedHeight);
				}
			}
			item.SetTextWidth(NumberHelper.ToSingle(width));
			item.SetTextHeight(NumberHelper.ToSingle(height));
			item.SetRotatedWidth(NumberHelper.ToSingle(rotatedWidth));
			item.SetRotatedHeight(NumberHelper.ToSingle(rotatedHeight));
			// Only multi-line items resize themselves, rounding up so nothing is cut off (a
			// rotated width of 40.2 becomes 41).
			if (multiLine)
			{
				item.SetWidth((int)Math.Ceiling(rotatedWidth));
				item.SetHeight((int)Math.Ceiling(rotatedHeight));
			}
			// A line height of zero or less marks an unusable font, so both counts are reported as
			// zero.
			if (lineHeight > 0.0)
			{
				item.SetCharacterCount(charactersFitted);
				item.SetLineCount(linesFilled);
			}
			else
			{
				item.SetLineCount(0);
				item.SetCharacterCount(0);
			}
			item.SetMeasurePending(false);
		}

		/// <summary>
		/// Builds a layout rectangle and a StringFormat, applies rotation, picks the brush,
		/// shortens truncated text with dots, and draws. There are two layout modes. UsesCellLayout
		/// fills the cell's inner bounds and lets the StringFormat do the alignment. Otherwise the
		/// item's own layout size is positioned by hand inside the cell.
		/// </summary>
		internal void DrawText(CellItem item)
		{
			TextMeasurer measurer = this.Measurer;
			ElementKind kind = item.GetKind();
			int left;
			int top;
			int width;
			int height;
			item.GetBounds(BoundsKind.Inner, out left, out top, out width, out height);
			int right = item.GetRight();
			int bottom = item.GetBottom();
			bool rotated = item.IsRotated();
			bool vertical = item.IsVertical();
			bool plainText = item.IsPlainText();
			int rotation = item.GetRotation();
			System.Drawing.StringFormat stringFormat;
			// The shared layout rectangle is rewritten on each call and changed again in place for
			// rotation and ellipsis widening.
			LayoutRectangle layout = LayoutRectangle.Shared;
			bool useRectangle;
			if (item.UsesCellLayout())
			{
				layout.SetX(NumberHelper.ToSingle((double)(left + 1)));
				layout.SetY(NumberHelper.ToSingle((double)(top + 1)));
				layout.SetWidth(NumberHelper.ToSingle((double)width));
				layout.SetHeight(NumberHelper.ToSingle((double)height));
				System.Drawing.StringAlignment alignment = ToAlignment(item);
				System.Drawing.StringAlignment lineAlignment = ToLineAlignment(item);
				if (vertical)
				{
					alignment = System.Drawing.StringAlignment.Center;
				}
				else if (rotated && item.IsRotatedAlignment())
				{
					System.Drawing.StringAlignment newAlignment = lineAlignment;
					System.Drawing.StringAlignment newLineAlignment = alignment;
					if (rotation == 90)
					{
						if (alignment == System.Drawing.StringAlignment.Near)
						{
							newLineAlignment = System.Drawing.StringAlignment.Far;
						}
						else if (alignment == System.Drawing.StringAlignment.Far)
						{
							newLineAlignment = System.Drawing.StringAlignment.Near;
						}
					}
					else if (rotation == -90)
					{
						if (lineAlignment == System.Drawing.StringAlignment.Near)
						{
							newAlignment = System.Drawing.StringAlignment.Far;
						}
						else if (lineAlignment == System.Drawing.StringAlignment.Far)
						{
							newAlignment = System.Drawing.StringAlignment.Near;
						}
					}
					else
					{
						newLineAlignment = System.Drawing.StringAlignment.Center;
						newAlignment = System.Drawing.StringAlignment.Center;
					}
					alignment = newAlignment;
					lineAlignment = newLineAlignment;
				}
				System.Drawing.StringFormatFlags formatFlags = GetFormatFlags(item);
				System.Drawing.StringTrimming trimming = System.Drawing.StringTrimming.None;
				stringFormat = this.Renderer.GetStringFormat(alignment, lineAlignment, formatFlags, trimming);
				useRectangle = true;
			}
			else
			{
				// The item is laid out first so its layout width and height are current before
				// they are used for positioning.
				item.Layout(this.Renderer, null);
				double layoutWidth = item.GetLayoutWidth();
				double layoutHeight = item.GetLayoutHeight();
				double x;
				switch (item.GetHorizontalAlignment())
				{
				case SpreadsheetGear.HAlign.Center:
				case SpreadsheetGear.HAlign.CenterAcrossSelection:
				case SpreadsheetGear.HAlign.Distributed:
					// Centered text uses the item's center position when it has one. Otherwise it
					// is centered in the inner box: left 10, width 100 and layout width 40 give x
					// = 11 + 30 = 41. Right-aligned text ends at the cell's right edge.
					if (item.HasCenterPosition())
					{
						x = item.GetCenterPosition() - layoutWidth / 2.0 + 1.0;
					}
					else
					{
						x = (double)(left + 1) + ((double)width - layoutWidth) / 2.0;
					}
					break;
				case SpreadsheetGear.HAlign.Right:
					x = (double)right - layoutWidth;
					break;
				default:
					x = (double)(left + 1);
					break;
				}
				double y;
				// Top and justify start at the inner top, center and distributed are centered in
				// the inner height, and any other value places the text's bottom on the cell's
				// bottom.
				switch (item.GetVerticalAlignment())
				{
				case SpreadsheetGear.VAlign.Top:
				case SpreadsheetGear.VAlign.Justify:
					y = (double)top;
					break;
				case SpreadsheetGear.VAlign.Center:
				case SpreadsheetGear.VAlign.Distributed:
					y = (double)(top + 1) + ((double)height - layoutHeight) / 2.0;
					break;
				default:
					y = (double)bottom - layoutHeight;
					break;
				}
				layout.SetX(NumberHelper.ToSingle(x));
				layout.SetY(NumberHelper.ToSingle(y));
				layout.SetWidth(NumberHelper.ToSingle(layoutWidth));
				layout.SetHeight(NumberHelper.ToSingle(layoutHeight));
				if (vertical)
				{
					System.Drawing.StringAlignment centerAlignment = System.Drawing.StringAlignment.Center;
					System.Drawing.StringAlignment lineAlignment = ToLineAlignment(item);
					System.Drawing.StringFormatFlags noClip = System.Drawing.StringFormatFlags.NoClip;
					System.Drawing.StringTrimming trimming = System.Drawing.StringTrimming.None;
					stringFormat = this.Renderer.GetStringFormat(centerAlignment, lineAlignment, noClip, trimming);
					useRectangle = true;
				}
				else
				{
					System.Drawing.StringAlignment alignment = ToAlignment(item);
					// Left-aligned or plain text uses the default format and is drawn at a point,
					// unless it is rotated, in which case it needs a rectangle. Other alignments
					// get a format that measures trailing spaces, so spaces count toward the
					// aligned width.
					if (alignment == System.Drawing.StringAlignment.Near | plainText)
					{
						stringFormat = TextMeasurer.DefaultFormat;
						useRectangle = rotated;
					}
					else
					{
						System.Drawing.StringAlignment nearAlignment = System.Drawing.StringAlignment.Near;
						System.Drawing.StringFormatFlags formatFlags = GetFormatFlags(item) | System.Drawing.StringFormatFlags.MeasureTrailingSpaces;
						System.Drawing.StringTrimming trimming = System.Drawing.StringTrimming.None;
						stringFormat = this.Renderer.GetStringFormat(alignment, nearAlignment, formatFlags, trimming);
						useRectangle = true;
					}
				}
			}
			if (rotated)
			{
				// The rotation turns around the layout box. The box is then shrunk to the measured
				// text size and centered in the old box: a box at x 0 and width 100 with text 60
				// wide gives x 20. The transform pushed here is popped after drawing.
				item.Layout(this.Renderer, null);
				GraphicsTransform transform = this.Renderer.CreateRotation((double)rotation, layout);
				this.Renderer.PushTransform(transform);
				double boxX = layout.GetX();
				double boxY = layout.GetY();
				double boxWidth = layout.GetWidth();
				double boxHeight = layout.GetHeight();
				double textWidth = item.GetTextWidth();
				double textHeight = item.GetTextHeight();
				layout.SetX(NumberHelper.ToSingle(boxX + (boxWidth - textWidth) / 2.0));
				layout.SetY(NumberHelper.ToSingle(boxY + (boxHeight - textHeight) / 2.0));
				layout.SetWidth(NumberHelper.ToSingle(textWidth));
				layout.SetHeight(NumberHelper.ToSingle(textHeight));
			}
			NetFont netFont = this.Renderer.GetFont(item);
			System.Drawing.Font font = netFont.GetFont();
			GraphicsBrush brush = this.Renderer.GetBrush(item.GetTextColor(), true);
			// Selected list and combo items draw with the system highlight-text color, and
			// selected tabs with the control-text color. Everything else keeps the item's own text
			// color.
			if (item.IsSelected())
			{
				switch (kind)
				{
				case ElementKind.ListItem:
				case ElementKind.ComboItem:
					brush = this.Renderer.GetSystemBrush(SystemColorKind.HighlightText);
					break;
				case ElementKind.Tab:
					brush = this.Renderer.GetSystemBrush(SystemColorKind.ControlText);
					break;
				}
			}
			string text = item.GetDisplayText();
			if (vertical)
			{
				// Vertical text is turned into stacked form, limited to the fitted character count
				// when the text is truncated.
				int count = item.IsTruncated() ? item.GetCharacterCount() : text.Length;
				text = measurer.ToStackedText(text, count, false);
			}
			// Truncated text is cut and three dots are appended after trimming trailing
			// whitespace. Vertical text drops its last character. Auto-fit text keeps all fitted
			// characters and widens the layout by the ellipsis width so the dots still fit. Other
			// text gives up four characters: 10 fitted leaves 6 plus the dots. The Max guard turns
			// a negative length, such as 2 - 4, into 0, which leaves only the dots.
			if (item.IsTruncated())
			{
				int length;
				if (vertical)
				{
					length = text.Length - 1;
				}
				else if (item.IsAutoFit())
				{
					length = item.GetCharacterCount();
					layout.SetWidth(layout.GetWidth() + netFont.GetEllipsisWidth(this.Renderer));
				}
				else
				{
					length = item.GetCharacterCount() - 4;
				}
				length = Math.Max(0, length);
				int dotCount = 3;
				int capacity = length + dotCount;
				TextBuilder builder = new TextBuilder(capacity);
				builder.Append(text, 0, length);
				builder.TrimEnd();
				builder.Append('.', dotCount);
				text = builder.ToString();
			}
			if (useRectangle)
			{
				this.Renderer.DrawString(text, font, brush, NetDrawingHelper.ToRectangleF(layout), stringFormat);
			}
			else
			{
				this.Renderer.DrawString(text, font, brush, (double)layout.GetX(), (double)layout.GetY(), stringFormat);
			}
			// This pops the transform pushed for rotated text above, keeping the transform stack
			// balanced.
			if (rotated)
			{
				this.Renderer.PopTransform();
			}
		}

		private NetRenderer Renderer
		{
			get
			{
				return this.renderer;
			}
		}

		private TextMeasurer Measurer
		{
			get
			{
				// This is null if the renderer's measurer is not a TextMeasurer.
				return this.Renderer.GetTextMeasurer() as TextMeasurer;
			}
		}

		private System.Drawing.Graphics Graphics
		{
			get
			{
				return this.Renderer.GetGraphics();
			}
		}

		/// <summary>
		/// Center, center-across-selection and distributed map to Center, and Right maps to Far.
		/// Any other horizontal alignment maps to Near.
		/// </summary>
		private static System.Drawing.StringAlignment ToAlignment(CellText cellText)
		{
			System.Drawing.StringAlignment result;
			switch (cellText.GetHorizontalAlignment())
			{
			case SpreadsheetGear.HAlign.Center:
			case SpreadsheetGear.HAlign.CenterAcrossSelection:
			case SpreadsheetGear.HAlign.Distributed:
				result = System.Drawing.StringAlignment.Center;
				break;
			case SpreadsheetGear.HAlign.Right:
				result = System.Drawing.StringAlignment.Far;
				break;
			default:
				result = System.Drawing.StringAlignment.Near;
				break;
			}
			return result;
		}

		/// <summary>
		/// Top and justify map to Near, and center and distributed map to Center. Any other
		/// vertical alignment maps to Far.
		/// </summary>
		private static System.Drawing.StringAlignment ToLineAlignment(CellText cellText)
		{
			System.Drawing.StringAlignment result;
			switch (cellText.GetVerticalAlignment())
			{
			case SpreadsheetGear.VAlign.Top:
			case SpreadsheetGear.VAlign.Justify:
				result = System.Drawing.StringAlignment.Near;
				break;
			case SpreadsheetGear.VAlign.Center:
			case SpreadsheetGear.VAlign.Distributed:
				result = System.Drawing.StringAlignment.Center;
				break;
			default:
				result = System.Drawing.StringAlignment.Far;
				break;
			}
			return result;
		}

		/// <summary>
		/// Wrapping text gets only NoClip. Non-wrapping text gets only NoWrap, because the value is
		/// replaced rather than combined.
		/// </summary>
		private static System.Drawing.StringFormatFlags GetFormatFlags(CellText cellText)
		{
			System.Drawing.StringFormatFlags result = System.Drawing.StringFormatFlags.NoClip;
			if (!cellText.IsWrapText())
			{
				result = System.Drawing.StringFormatFlags.NoWrap;
			}
			return result;
		}
	}
}

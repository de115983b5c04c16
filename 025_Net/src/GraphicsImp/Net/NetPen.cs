/*
 * Wraps a GDI+ Pen as a GraphicsPen and draws lines, paths and rectangles on the renderer's
 * current Graphics. The pen is either one passed in or one built from a brush and width. Release
 * disposes it in both cases and sets it to null. LineColor always reports the empty color, and
 * Validate does nothing.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

namespace GraphicsImp.Net
{
	internal class NetPen : GraphicsPen
	{
		private global::System.Drawing.Pen pen;

		internal NetPen(global::System.Drawing.Pen pen) : base()
		{
			this.pen = pen;
		}

		/// <summary>
		/// The double width is narrowed to float for GDI+.
		/// </summary>
		internal NetPen(global::System.Drawing.Brush brush, double width) : base()
		{
			this.pen = new global::System.Drawing.Pen(brush, NumberHelper.ToSingle(width));
		}

		internal override global::SpreadsheetGear.Color LineColor
		{
			get
			{
				return global::SpreadsheetGear.Colors.Empty;
			}
		}

		internal global::System.Drawing.Pen Pen
		{
			get
			{
				return this.pen;
			}
		}

		internal override float Width
		{
			get
			{
				return this.pen.Width;
			}
		}

		internal void DrawLine(NetRenderer renderer, int x1, int y1, int x2, int y2)
		{
			renderer.GetGraphics().DrawLine(this.pen, x1, y1, x2, y2);
		}

		internal void DrawLine(NetRenderer renderer, LineSegment line)
		{
			renderer.GetGraphics().DrawLine(this.pen, line.GetX1(), line.GetY1(), line.GetX2(), line.GetY2());
		}

		internal void DrawPath(NetRenderer renderer, global::System.Drawing.Drawing2D.GraphicsPath path)
		{
			renderer.GetGraphics().DrawPath(this.pen, path);
		}

		internal void DrawRectangle(NetRenderer renderer, global::System.Drawing.Rectangle rectangle)
		{
			renderer.GetGraphics().DrawRectangle(this.pen, rectangle);
		}

		internal void DrawRectangle(NetRenderer renderer, int x, int y, int width, int height)
		{
			renderer.GetGraphics().DrawRectangle(this.pen, x, y, width, height);
		}

		/// <summary>
		/// The other pen must be a NetPen. Pens count as the same only when they hold the same Pen
		/// object, so two pens with equal settings but separate objects differ.
		/// </summary>
		internal override bool IsSame(GraphicsPen other)
		{
			return ((NetPen)other).Pen == this.Pen;
		}

		internal override void Release()
		{
			if (this.pen != null)
			{
				this.pen.Dispose();
				this.pen = null;
			}
		}

		internal override void Validate()
		{
		}
	}
}

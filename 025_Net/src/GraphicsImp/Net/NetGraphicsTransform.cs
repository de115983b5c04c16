/*
 * Implements GraphicsTransform on a GDI+ Matrix that it owns. Rotations are appended after the
 * existing transform, while Translate uses the Matrix default order, which prepends. Point
 * transforms convert doubles to floats, apply the matrix and copy the results back. Release
 * disposes the matrix once and sets it to null.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using SpreadsheetGear;
using SpreadsheetGear.Drawing;

namespace GraphicsImp.Net
{
	internal class NetGraphicsTransform : GraphicsTransform
	{
		private global::System.Drawing.Drawing2D.Matrix matrix;

		private global::System.Drawing.PointF[] pointBuffer;

		internal NetGraphicsTransform() : base()
		{
			this.matrix = new global::System.Drawing.Drawing2D.Matrix();
		}

		internal global::System.Drawing.Drawing2D.Matrix Matrix
		{
			get
			{
				return this.matrix;
			}
		}

		internal override void Release()
		{
			if (this.matrix != null)
			{
				this.matrix.Dispose();
				this.matrix = null;
			}
		}

		internal override void Reset()
		{
			this.Matrix.Reset();
		}

		/// <summary>
		/// The angle is in degrees around (x, y), and Append applies the rotation after whatever
		/// the matrix already holds.
		/// </summary>
		internal override void RotateAt(double angle, double x, double y)
		{
			global::System.Drawing.PointF center = global::System.Drawing.PointF.Empty;
			center.X = global::System.Convert.ToSingle(x);
			center.Y = global::System.Convert.ToSingle(y);
			this.Matrix.RotateAt(global::System.Convert.ToSingle(angle), center, global::System.Drawing.Drawing2D.MatrixOrder.Append);
		}

		internal override void Translate(double offsetX, double offsetY)
		{
			this.Matrix.Translate(global::System.Convert.ToSingle(offsetX), global::System.Convert.ToSingle(offsetY));
		}

		/// <summary>
		/// A one-element buffer is reused across calls so single-point transforms allocate only
		/// once per instance.
		/// </summary>
		internal override void TransformPoint(double x, double y, out double transformedX, out double transformedY)
		{
			global::System.Drawing.PointF[] points;
			if ((points = this.pointBuffer) == null)
			{
				points = (this.pointBuffer = new global::System.Drawing.PointF[1]);
			}
			points[0] = new global::System.Drawing.PointF(global::System.Convert.ToSingle(x), global::System.Convert.ToSingle(y));
			this.Matrix.TransformPoints(points);
			transformedX = (double)points[0].X;
			transformedY = (double)points[0].Y;
		}

		/// <summary>
		/// The points are copied to a float array, transformed, and written back into the caller's
		/// array in place.
		/// </summary>
		internal override void TransformPoints(GraphicsPoint[] points)
		{
			global::System.Drawing.PointF[] array = NetDrawingHelper.ToPointFArray(points, 0, points.Length);
			this.Matrix.TransformPoints(array);
			NetDrawingHelper.CopyPoints(array, points);
		}
	}
}

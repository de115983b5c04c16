/*
 * Computes an anchor point on an entity's bounding box. GetPoint sets x and y separately from the
 * MinPoint and MaxPoint of Bounds. It picks each coordinate by testing the Align value against
 * groups with the In extension. A missing Bounds value or Align.None gives no point, and
 * BoundingPoint then falls back to the origin.
 */
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace BrimeRix.Acad.Tools
{
	public static class EntityBounding
	{
		public enum Align : byte
		{
			// ReSharper disable once InconsistentNaming
			None = 0,
            TopLeft = 1,
			TopCenter = 2,
			TopRight = 3,
			MiddleLeft = 4,
			MiddleCenter = 5,
			/// <summary>
			/// Center is an alias of MiddleCenter, since both equal 5, so either name passes the
			/// same checks.
			/// </summary>
			Center = 5,
			MiddleRight = 6,
			BottomLeft = 7,
			BottomCenter = 8,
			BottomRight = 9,
		}

        public enum Mode : byte
        {
            // ReSharper disable once InconsistentNaming
            None = 0,
            /// <summary>
            /// Shares the value 0 with None: the live preview starts with no mode, until a button or
            /// the rotate box of the dialog chooses Move or MoveAndRotate.
            /// </summary>
            Inside = 0,
            Move = 1,
            Rotate = 2,
            MoveAndRotate = 3
        }

        /// <summary>
        /// Example: a box from (0,0) to (10,4) with MiddleRight gives x = 10 and y = 0 + (4 - 0) /
        /// 2 = 2, so the result is (10, 2, 0). Z is always 0.
        /// </summary>
        private static Point3d? GetPoint(Entity ent, Align boundingAlign)
		{
			var b = ent.Bounds;
			if (b == null) return null; 
			if (boundingAlign == Align.None) return null;

		    double x = 0;
		    double y = 0;

            if (boundingAlign.In(new object[] { Align.TopLeft, Align.TopCenter, Align.TopRight }))
                y = b.Value.MaxPoint.Y;

            if (boundingAlign.In(new object[] { Align.BottomLeft, Align.BottomCenter, Align.BottomRight }))
                y = b.Value.MinPoint.Y;

            if (boundingAlign.In(new object[] { Align.TopLeft, Align.MiddleLeft, Align.BottomLeft }))
                x = b.Value.MinPoint.X;

            if (boundingAlign.In(new object[] { Align.TopRight, Align.MiddleRight, Align.BottomRight }))
                x = b.Value.MaxPoint.X;

            if (boundingAlign.In(new object[] { Align.MiddleLeft, Align.MiddleRight, Align.Center, Align.MiddleCenter }))
            {
                var yVal = (b.Value.MaxPoint.Y - b.Value.MinPoint.Y) / 2;
                y = b.Value.MinPoint.Y + yVal;
            }

            if (boundingAlign.In(new object[] { Align.TopCenter, Align.BottomCenter, Align.Center, Align.MiddleCenter }))
            {
                var xVal = (b.Value.MaxPoint.X - b.Value.MinPoint.X) / 2;
                x = b.Value.MinPoint.X + xVal;
            }

		    return new Point3d(x, y, 0);
		}

		/// <summary>
		/// Matches only an element of the same runtime type that Equals obj. A boxed int 5
		/// therefore does not match Align.MiddleCenter. A null obj or a null array returns false.
		/// </summary>
		public static bool In(this object obj, params object[] objects)
		{
			if (objects == null || obj == null) return false;
			return (objects.FirstOrDefault(o => o.GetType().Equals(obj.GetType()) && o.Equals(obj)) != null);
		}

		/// <summary>
		/// Gets an object's bounding point
		/// </summary>
		public static Point3d BoundingPoint(this Entity ent, Align boundingAlign)
		{
			// Falls back to (0, 0, 0) when GetPoint returns null.
			return (GetPoint(ent, boundingAlign) ?? new Point3d(0, 0, 0));
		}
	}
}

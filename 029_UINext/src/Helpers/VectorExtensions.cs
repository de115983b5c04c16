using System.Windows;

namespace UINext.Helpers
{
	public static class VectorExtensions
	{
        /// <summary>
        /// Example: (1, 0) gives (0, -1), and RightPerpendicular gives (0, 1). vec is read but
        /// never changed.
        /// </summary>
        public static Vector LeftPerpendicular(ref Vector vec)
        {
            return new Vector(vec.Y, -vec.X);
        }

        public static Vector RightPerpendicular(ref Vector vec)
        {
            return new Vector(-vec.Y, vec.X);
        }

        public static Point AsPoint(ref Vector vec)
        {
            return new Point(vec.X, vec.Y);
        }
    }
}

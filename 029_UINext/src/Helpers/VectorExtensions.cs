/*
 * Turns vectors a quarter turn in either direction and converts a vector to a point with the same
 * coordinates.
 */
using System.Windows;

namespace UINext.Helpers
{
	public static class VectorExtensions
	{
        public static Vector LeftPerpendicular(this ref Vector vec)
        {
            // For example, (1,0) gives (0,-1).
            return new Vector(vec.Y, -vec.X);
        }

        public static Vector RightPerpendicular(this ref Vector vec)
        {
            return new Vector(-vec.Y, vec.X);
        }

        public static Point AsPoint(this ref Vector vec)
        {
            return new Point(vec.X, vec.Y);
        }
    }
}

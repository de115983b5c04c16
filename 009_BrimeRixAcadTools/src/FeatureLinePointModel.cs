/*
 * Carries one feature line point's index, coordinates, distance and point type, and converts
 * explicitly to an AutoCAD Point3d built from X, Y and Z only.
 */
using System;

using Autodesk.AutoCAD.Geometry;

namespace BrimeRix.Acad.Tools
{
	public class FeatureLinePointModel
	{
		public int Index { get; set; }
		public double X { get; set; }
		public double Y { get; set; }
		public double Z { get; set; }
		public double Distance { get; set; }
		public FeatureLinePointType Type { get; set; }

		public static explicit operator Point3d(FeatureLinePointModel m)
		{
			return new Point3d(m.X, m.Y, m.Z);
		}
	}
}

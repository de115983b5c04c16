using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;

namespace BrimeRix.ACADLib
{
    /// <summary>Elevations along a chain of points, by their distance in plan.</summary>
    public static class Geom
    {
        /// <summary>Sets the elevations of the points between from and to on the straight grade between those two.</summary>
        public static void Interpolate(int from, int to, List<Point3d> points)
        {
            if (to < from) { var t = from; from = to; to = t; }
            double total = PlanLength(points, from, to);
            double z0 = points[from].Z, z1 = points[to].Z, run = 0;
            for (int i = from + 1; i < to; i++)
            {
                run += PlanDistance(points[i - 1], points[i]);
                double z = total == 0 ? z0 : z0 + (z1 - z0) * run / total;
                points[i] = new Point3d(points[i].X, points[i].Y, z);
            }
        }

        /// <summary>
        /// Carries the grade of the first span (between the first two indexes) back to the start of
        /// the chain, and the grade of the last span on to its end.
        /// </summary>
        public static void Extrapolate(List<int> indexes, List<Point3d> points)
        {
            if (indexes.Count < 2) return;
            int a = indexes[0], b = indexes[1];
            double grade = Grade(points, a, b);
            for (int i = a - 1; i >= 0; i--)
            {
                double z = points[i + 1].Z - grade * PlanDistance(points[i], points[i + 1]);
                points[i] = new Point3d(points[i].X, points[i].Y, z);
            }
            a = indexes[indexes.Count - 2]; b = indexes[indexes.Count - 1];
            grade = Grade(points, a, b);
            for (int i = b + 1; i < points.Count; i++)
            {
                double z = points[i - 1].Z + grade * PlanDistance(points[i - 1], points[i]);
                points[i] = new Point3d(points[i].X, points[i].Y, z);
            }
        }

        private static double Grade(List<Point3d> points, int a, int b)
        {
            double run = PlanLength(points, a, b);
            return run == 0 ? 0 : (points[b].Z - points[a].Z) / run;
        }

        private static double PlanLength(List<Point3d> points, int from, int to)
        {
            double l = 0;
            for (int i = from + 1; i <= to; i++) l += PlanDistance(points[i - 1], points[i]);
            return l;
        }

        private static double PlanDistance(Point3d a, Point3d b)
        {
            return new Point2d(a.X, a.Y).GetDistanceTo(new Point2d(b.X, b.Y));
        }
    }
}

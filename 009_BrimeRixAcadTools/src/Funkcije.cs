using Autodesk.AutoCAD.Geometry;

namespace BrimeRix.Acad.Tools;

internal static class Funkcije
{
    /// <summary>
    /// Rotates an arc (defined 3D space with a central point) by computing the angle between points via cross product.
    /// </summary>
    /// <param name="lok">Arc.</param>
    /// <param name="center">Central point.</param>
    /// <param name="normala">Normal, or Z-coordinate.</param>
    /// <param name="EdgePoint">X or Y point on the circumference.</param>
    public static void Rotate(this CircularArc3d lok, Point3d center, Vector3d normala, Point3d EdgePoint)
    {
        // Sweeps from the edge point to the arc's end point, both taken relative to the center.
        var vektor1 = EdgePoint.GetAsVector() - center.GetAsVector();
        var vektor2 = lok.EndPoint.GetAsVector() - center.GetAsVector();
        // GetAngleTo is unsigned (0 to pi), so the direction of the turn is decided below.
        var kut = vektor1.GetAngleTo(vektor2);
        var pomak1 = normala - vektor1.CrossProduct(vektor2);
        var pomak2 = normala + vektor1.CrossProduct(vektor2);
        // If the cross product points along the normal, the end point lies counterclockwise of the
        // edge point. The angle is then negated, which brings the end point back onto the edge
        // point's direction.
        if (pomak1.Length < pomak2.Length) kut = -kut;
        lok.TransformBy(Matrix3d.Rotation(kut, normala, center));
    }
}

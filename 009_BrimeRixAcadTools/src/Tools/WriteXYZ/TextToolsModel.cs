/*
 * Declares a nested BlockData value type that pairs a 3D location with a double and a string; the
 * outer class holds no state.
 */
namespace BrimeRix.Acad.Tools.Tools.WriteXYZ
{
    using Autodesk.AutoCAD.Geometry;

    public class TextToolsModel
    {
        public TextToolsModel() { }

        public struct BlockData
        {
            public double Visina;

            public string Oznaka;
            public Point3d Location;
        }
    }
}

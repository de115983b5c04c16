/*
 * Snapshots the editor's current user coordinate system when constructed. It exposes the UCS
 * matrix, its coordinate system and its axes transformed into world coordinates. It also exposes
 * the X axis's angle on the world XY plane. Transformation reads the Z axis and the X axis's Y
 * component to rotate entities within the UCS plane.
 */
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;

namespace BrimeRix.Acad.Tools
{
    public class UCS
    {
        public UCS()
        {
            var matrix = _editor.CurrentUserCoordinateSystem;
            Matrix = matrix;
            var docUcs = matrix.CoordinateSystem3d;
            CoordinateSystem = docUcs;
            var pln = new Plane(Point3d.Origin, Vector3d.ZAxis);

            ////Easier if all are converted in plane in UCS we are considering.
            Xaxis = Vector3d.XAxis.TransformBy(matrix);
            Yaxis = Vector3d.YAxis.TransformBy(matrix);
            Zaxis = Vector3d.ZAxis.TransformBy(matrix);
            // Angle of the UCS X axis within the world XY plane.
            Angle = docUcs.Xaxis.AngleOnPlane(pln);

            ////release the unmanaged objects
            pln.Dispose();
        }

        #region Public Properties
        public Matrix3d Matrix { get; }

        public CoordinateSystem3d CoordinateSystem { get; }

        public Vector3d Xaxis { get; }

        public Vector3d Yaxis { get; }

        public Vector3d Zaxis { get; }

        public Point3d Origin => CoordinateSystem.Origin;

        public double Angle { get; }

        /// <summary>
        /// X, Y and Z are components of the X axis, not of the origin; Transformation uses Y to
        /// tell whether the axis points up or down.
        /// </summary>
        public double X => Xaxis.X;

        public double Y => Xaxis.Y;

        public double Z => Xaxis.Z;
        #endregion

        #region Private Properties

        /// <summary>
        /// Field initializers run before the constructor body, so the editor is available when the
        /// constructor reads its UCS.
        /// </summary>
        private readonly Editor _editor = Application.DocumentManager.MdiActiveDocument.Editor;
        #endregion
    }
}

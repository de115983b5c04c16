/*
 * Wraps one entity and applies a move or rotation toward a guide curve, remembering the point,
 * axis and angle used so Revert can undo the changes. Every change opens the entity through the
 * database's top transaction, so callers must have a transaction open. Points are taken from
 * EntityBounding.BoundingPoint, chosen by the Align value, and projected onto the guideline's
 * infinite extension.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace BrimeRix.Acad.Tools
{
    public class TransformationEntity
    {
        public TransformationEntity(Entity ent)
        {
            Entity = ent;
        }

        public Entity Entity { get; }

        public ObjectId ObjectId => Entity.ObjectId;

        public Point3d ClosestPoint(Curve guideline, EntityBounding.Align align)
        {
            // Passing true extends the guideline, so the point may lie beyond its ends.
            return guideline.GetClosestPointTo(EntityBounding.BoundingPoint(Entity, align), true);
        }

        #region Transformations
        /// <summary>
        /// Displaces the entity from its bounding point to that point's projection on the extended
        /// guideline, storing both points for Revert. Align.None leaves the entity untouched.
        /// </summary>
        public void Move(Curve guideline, EntityBounding.Align align)
        {
            if (align == EntityBounding.Align.None) return;

            var fromBp = EntityBounding.BoundingPoint(Entity, align);
            _boundingPoint = fromBp;
            var toBp = ClosestPoint(guideline, align);
            _closestPoint = toBp;
            if (OpenForWriting(out var e))
            {
                e.TransformBy(Matrix3d.Displacement(fromBp.GetVectorTo(toBp)));
            }
        }

        /// <summary>
        /// Rotates about the projection of the bounding point and records the point, axis and angle
        /// for Revert.
        /// </summary>
        public void Rotate(EntityBounding.Align align, double angle, Vector3d zAxis, Curve guideline)
        {
            if (align == EntityBounding.Align.None) return;

            var rotationPoint = ClosestPoint(guideline, align);
            _rotationPoint = rotationPoint;
            _zAxis = zAxis;
            _angle = angle;
            if (OpenForWriting(out var e))
            {
                e.TransformBy(Matrix3d.Rotation(angle, zAxis, rotationPoint));
            }
        }

        /// <summary>
        /// Undoes the rotation first and then the move, the reverse of Evaluate's order. The
        /// rotation is undone with the negated angle about the same point and axis, and the move
        /// with the vector from the closest point back to the bounding point. Each state is cleared
        /// once undone, so a second call does nothing.
        /// </summary>
        public void Revert()
        {
            if ((_boundingPoint == null || _closestPoint == null) && _rotationPoint == null) return;
            if (!OpenForWriting(out var ge)) return;
            if (_rotationPoint != null && _zAxis != null && _angle != null)
            {
                var rotationBoundingPoint = _rotationPoint.Value;
                var rotationAngle = _angle.Value * -1;
                var rotationZAxis = _zAxis.Value;
                ge.TransformBy(Matrix3d.Rotation(rotationAngle, rotationZAxis, rotationBoundingPoint));
                _rotationPoint = null;
                _angle = null;
                _zAxis = null;
            }
            if (_boundingPoint != null && _closestPoint != null)
            {
                var bp = _boundingPoint.Value;
                var cp = _closestPoint.Value;
                ge.TransformBy(Matrix3d.Displacement(cp.GetVectorTo(bp)));
                _boundingPoint = null;
                _rotationPoint = null;
            }
        }
        #endregion

        #region Extension
        /// <summary>
        /// Compares the closest point on the extended guideline with the closest point on the curve
        /// itself. When they differ by more than the global point tolerance, the projection lies
        /// beyond an end.
        /// </summary>
        public bool GuideLineNeedsExtension(Curve guideline, EntityBounding.Align align)
        {
            if (align == EntityBounding.Align.None) return false;

            var bp = EntityBounding.BoundingPoint(Entity, align);
            var p1 = guideline.GetClosestPointTo(bp, true);
            var p2 = guideline.GetClosestPointTo(bp, false);
            return (p1 - p2).Length > Tolerance.Global.EqualPoint;
        }
        #endregion

        #region Private Methods
        private bool OpenForWriting(out Entity e)
        {
            // ObjectId.GetObject opens through the top transaction, so this works only inside one;
            // a non-entity or a read-only open returns false.
            e = ObjectId.GetObject(OpenMode.ForWrite) as Entity;
            return e != null && e.IsWriteEnabled;
        }
        #endregion

        #region Private Properties
        private Point3d? _boundingPoint;
        private Point3d? _closestPoint;
        private Point3d? _rotationPoint;
        private double? _angle;
        private Vector3d? _zAxis;
        #endregion
    }
}

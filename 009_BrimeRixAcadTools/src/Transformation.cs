/*
 * Aligns a set of entities to a guide curve. Depending on AlignMode, each entity is moved so a
 * chosen bounding point lands on the guideline's extended line, rotated to the guideline's
 * direction, or both. TransformationEntity applies each move and rotation and records it, so
 * ClearPreview can undo it. Helper graphics collect in _extensions: bounding boxes, and lines
 * bridging a guideline end to a point beyond it. They are appended to the current space inside the
 * running transaction and later erased by ClearPreview. Preview clears the previous result before
 * evaluating again, so repeated previews don't stack transformations.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Mitero.Translations;

namespace BrimeRix.Acad.Tools
{
    public class Transformation
    {
        #region Constants
        private const int LineExtensionColorIndex = 3;
        private const int LineExtensionTransparency = 26;
        private const int BoundingBoxColorIndex = 2;
        private const int BoundingBoxTransparency = 46;
        #endregion

        #region Construction
        /// <summary>
        /// A null guideline throws at once. Otherwise the guideline's start-to-end vector is
        /// computed through AddGuideLine, and extension lines stay off until
        /// VisualizeLineExtensions enables them.
        /// </summary>
        public Transformation(Curve guideLine, EntityBounding.Align align = EntityBounding.Align.None, EntityBounding.Mode mode = EntityBounding.Mode.None)
        {
            if (guideLine == null)
            {
                throw new NullReferenceException("Transformation cannot be done without a guideline.".Translate());                
            }

            _trm = _database.TransactionManager;
            _ucs = new UCS();
            _visualizeLineExtensions = false;
            AlignBy = align;
            AlignMode = mode;
            AddGuideLine(guideLine);
        }

        /// <summary>
        /// Chains to the main constructor first, so the guideline exists before AddEntities checks
        /// for it.
        /// </summary>
        public Transformation(Curve guideLine, List<Entity> ent, EntityBounding.Align align = EntityBounding.Align.None, EntityBounding.Mode mode = EntityBounding.Mode.None) : this(guideLine, align, mode)
        {
            AddEntities(ent);
        }
        #endregion

        #region Properties
        /// <summary>
        /// Falls back to a new, unsaved Line, so callers never receive null.
        /// </summary>
        public Curve GuideLine => _guideLine ?? new Line();

        public EntityBounding.Align AlignBy { get; set; }

        public EntityBounding.Mode AlignMode { get; set; }

        public int Count => _entities.Count;
        #endregion

        #region Methods
        /// <summary>
        /// The start-to-end vector is the direction Evaluate rotates entities towards; passing null
        /// keeps the previous vector.
        /// </summary>
        internal void AddGuideLine(Curve guideLine)
        {
            _guideLine = guideLine;
            if (_guideLine != null)
            {
                _vGuideLine3d = _guideLine.StartPoint.GetVectorTo(_guideLine.EndPoint);
            }
        }

        /// <summary>
        /// Wraps each entity without filtering duplicates, so an entity listed twice is transformed
        /// twice. Returns false when the list is null or no guideline is set.
        /// </summary>
        internal bool AddEntities(List<Entity> ent)
        {
            if (ent == null) return false;
            if (_guideLine == null) return false;

            foreach (var e in ent)
            {
                _entities.Add(new TransformationEntity(e));
            }
            return true;
        }

        internal void VisualizeLineExtensions(bool allow = true)
        {
            _visualizeLineExtensions = allow;
        }

        /// <summary>
        /// Builds one box per entity, then appends them all in a single transaction and regenerates
        /// the display.
        /// </summary>
        internal void ShowBoundingBoxes()
        {
            foreach (var ent in _entities)
            {
                VisualizeBoundingBox(ent);
            }
            using (var tr = _trm.StartTransaction())
            {
                AppendExtensions(tr);
                tr.Commit();
                _editor.Regen();
            }
        }

        /// <summary>
        /// Clearing first reverts earlier transformations and erases old helpers, so each preview
        /// starts from the entities' original positions.
        /// </summary>
        public void Preview()
        {
            ClearPreview();
            Evaluate(preview: true);
            _editor.Regen();
        }

        /// <summary>
        /// Returns early when no helpers exist, and in that case entities are not reverted either.
        /// Reverting runs inside the transaction because TransformationEntity opens its objects
        /// through the database's top transaction. With debug set, the reverts are committed but
        /// the helpers are kept in the drawing and in the list.
        /// </summary>
        public void ClearPreview(bool debug = false)
        {
            if (_extensions.Count == 0) return;

            var ed = new ObjectIdCollection();

            using (var tr = _trm.StartTransaction())
            {
                foreach (var ent in _entities)
                {
                    ent.Revert();
                }

                if (debug)
                {
                    tr.Commit();
                    return;
                }
                // Helpers that are disposed, erased or never added to the database are skipped,
                // because only database-resident objects can be opened and erased.
                foreach (Entity ge in _extensions)
                {
                    if (ge == null) continue;
                    if (ge.IsDisposed) continue;
                    if (ge.ObjectId == ObjectId.Null) continue;
                    if (ge.IsErased) continue;
                    var entityExtension = tr.GetObject(ge.ObjectId, OpenMode.ForWrite) as Entity;
                    if (entityExtension == null) continue;
                    ed.Add(entityExtension.ObjectId);
                    entityExtension.Erase();
                }
                tr.Commit();
                _extensions.Clear();
                ed.Clear();
            }
        }

        /// <summary>
        /// Processes each entity in turn: move, then rotate, then the optional box and extension
        /// line, then appending new helpers. Everything runs in one transaction, so any exception
        /// aborts it and rolls back every entity's change.
        /// </summary>
        public void Evaluate(bool preview = false)
        {
            if (_entities == null || _entities.Count == 0)
            {
                Spit("Nothing to align!".Translate());
                return;
            }
            if (_guideLine == null)
            {
                Spit("Transformation cannot be done without a guideline.".Translate());
                return;
            }

            using (var tr = _trm.StartTransaction())
            {
                try
                {
                    foreach (var ent in _entities)
                    {
                        if (AlignMode == EntityBounding.Mode.MoveAndRotate || AlignMode == EntityBounding.Mode.Move)
                        {
                            ent.Move(_guideLine, AlignBy);
                        }
                        if (AlignMode == EntityBounding.Mode.MoveAndRotate || AlignMode == EntityBounding.Mode.Rotate)
                        {
                            _ucs = new UCS();
                            // GetAngleTo with the UCS Z axis as reference returns a
                            // counter-clockwise angle in [0, 2π). The next check folds an angle of
                            // exactly 2π back to 0.
                            var angle = _ucs.Xaxis.GetAngleTo(_vGuideLine3d, _ucs.Zaxis);

                            if (angle >= 2 * Math.PI)
                                angle -= 2 * Math.PI;

                            const Direction down = Direction.Down;
                            const Direction up = Direction.Up;
                            // Flips the angle by π so text-like entities don't end upside down.
                            // With a world UCS, the X axis has Y = 0, so the direction counts as
                            // Up. A guideline at 3π/4 falls in [π/2, π) with Up and becomes −π/4,
                            // while one at π/4 stays unchanged.
                            if (IsInRange(angle, 0, Math.PI / 2, down) ||
                                IsInRange(angle, Math.PI / 2, Math.PI, up) ||
                                IsInRange(angle, Math.PI, 3 * Math.PI / 2, up) ||
                                IsInRange(angle, 3 * Math.PI / 2, 2 * Math.PI, down))
                            {
                                angle -= Math.PI;
                            }

                            // The angle is applied as an absolute rotation about the entity's
                            // closest point on the guideline, regardless of the entity's current
                            // orientation.
                            ent.Rotate(AlignBy, angle, _ucs.Zaxis, _guideLine);
                        }
                        if (preview)
                            VisualizeBoundingBox(ent);

                        // An extension line is drawn when the bounding point projects beyond the
                        // guideline's ends, and only if extensions are enabled or this is a
                        // preview.
                        if (ent.GuideLineNeedsExtension(_guideLine, AlignBy) && (_visualizeLineExtensions | preview))
                        {
                            CreateLineExtension(ent);
                        }
                        // Called per entity, but AppendExtensions adds only helpers not yet in the
                        // database, so nothing is appended twice.
                        AppendExtensions(tr);
                    }
                    tr.Commit();
                }
                catch (Exception)
                {
                    Spit("Something is wrong. Please try again.".Translate());
                    tr.Abort();
                }
            }
        }

        internal void Spit(string msg)
        {
            _editor.WriteMessage(msg + "\n");
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Draws a line from the nearer guideline endpoint to the point on the extended guideline.
        /// For example, with the projection 2 units past the end point, it bridges that 2-unit gap.
        /// </summary>
        private void CreateLineExtension(TransformationEntity selectedEntity)
        {
            var p1 = selectedEntity.ClosestPoint(_guideLine, AlignBy);
            var endpoint = p1.DistanceTo(_guideLine.StartPoint) < p1.DistanceTo(_guideLine.EndPoint) ? _guideLine.StartPoint : _guideLine.EndPoint;
            var ge = new Line(endpoint, p1)
            {
                ColorIndex = LineExtensionColorIndex,
                Transparency = new Transparency(LineExtensionTransparency)
            };
            _extensions.Add(ge);
        }

        /// <summary>
        /// The rectangle uses only X and Y of the entity's bounds. Vertices are each inserted at
        /// index 0, so the final order is (max,min), (max,max), (min,max), (min,min), and the
        /// polyline is closed. Entities without bounds get no box.
        /// </summary>
        private void VisualizeBoundingBox(TransformationEntity selectedEntity)
        {
            if (selectedEntity.Entity.Bounds == null) return;

            var minPoint = selectedEntity.Entity.Bounds.Value.MinPoint;
            var maxPoint = selectedEntity.Entity.Bounds.Value.MaxPoint;

            var ge = new Polyline(4)
            {
                Closed = true,
                ColorIndex = BoundingBoxColorIndex,
                Transparency = new Transparency(BoundingBoxTransparency)
            };
            ge.AddVertexAt(0, new Point2d(minPoint.X, minPoint.Y), 0, 0, 0);
            ge.AddVertexAt(0, new Point2d(minPoint.X, maxPoint.Y), 0, 0, 0);
            ge.AddVertexAt(0, new Point2d(maxPoint.X, maxPoint.Y), 0, 0, 0);
            ge.AddVertexAt(0, new Point2d(maxPoint.X, minPoint.Y), 0, 0, 0);
            _extensions.Add(ge);
        }

        /// <summary>
        /// Appends pending helpers to the current space, whether model or paper space. The
        /// ObjectId.Null filter selects only helpers not yet added to the database.
        /// </summary>
        private void AppendExtensions(Transaction tr)
        {
            if (tr == null || tr.IsDisposed) return;
            if (_extensions.Count == 0) return;
            if (!(tr.GetObject(_database.CurrentSpaceId, OpenMode.ForWrite) is BlockTableRecord btr)) return;
            foreach (var ge in _extensions.Where(ge => (!ge.IsDisposed && ge.ObjectId == ObjectId.Null)))
            {
                btr.AppendEntity(ge);
                tr.AddNewlyCreatedDBObject(ge, true);
            }
        }

        enum Direction : sbyte
        {
            Down = -1,
            Up = 1
        }

        /// <summary>
        /// True when the number lies in the half-open range [min, max) and the UCS X axis points up
        /// or down as requested. The UCS direction is read from the Y component of the X axis, with
        /// zero counting as Up.
        /// </summary>
        private bool IsInRange(double number, double min, double max, Direction verticalDirection)
        {
            var currentDirection = _ucs.Y >= 0 ? Direction.Up : Direction.Down;
            if (number >= min && number < max && currentDirection == verticalDirection)
            {
                return true;
            }
            return false;
        }
        #endregion

        #region Private Properties
        private readonly Database _database = Application.DocumentManager.MdiActiveDocument.Database;
        private readonly Editor _editor = Application.DocumentManager.MdiActiveDocument.Editor;
        private readonly TransactionManager _trm;
        /// <summary>
        /// Entities wrapped by AddEntities; their recorded transformations let ClearPreview put
        /// them back.
        /// </summary>
        private readonly List<TransformationEntity> _entities = new List<TransformationEntity>();
        /// <summary>
        /// Helper graphics both waiting to be appended and already in the drawing; ClearPreview
        /// erases the latter and empties the list.
        /// </summary>
        private readonly List<Entity> _extensions = new List<Entity>();
        private Curve _guideLine;
        private Vector3d _vGuideLine3d;
        private bool _visualizeLineExtensions;
        /// <summary>
        /// Replaced on each rotation so the current UCS is read afresh; IsInRange relies on the
        /// instance set just before it runs.
        /// </summary>
        private UCS _ucs;
        #endregion
    }
}

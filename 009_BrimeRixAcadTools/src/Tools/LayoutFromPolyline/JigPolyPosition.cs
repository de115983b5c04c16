/*
 * Drags a polyline to a picked insertion point and works out where the viewport centre lands for
 * the current rotation. Sampler reads each cursor point, stores it as the bottom-left corner and
 * derives _CenterPoint from w, h, scale and mRotation, which the caller must set before dragging.
 * Update then moves the entity by the distance from the last applied point, so the two methods
 * share _loc and _BottomLeftPt.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Mitero.Translations;
using System;

namespace BrimeRix.Acad.Tools.Tools.LayoutFromPolyline
{
    public class JigPolyPosition : EntityJig
    {
        /// <summary>
        /// Last point the entity was moved to. It starts at the constructor's base point, so the
        /// first Update shifts the polyline from there.
        /// </summary>
        Point3d _loc;
        public Point3d _CenterPoint;
        public Point3d _BottomLeftPt;
        public double mRotation;
        Database _db = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database;
        Editor _ed = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;
        public double w;
        public double h;
        public double scale;
        public bool rotateMode;

        public JigPolyPosition(Polyline ent, Point3d basePt) : base(ent)
        {
            _loc = basePt;
        }
        protected override bool Update()
        {
            // Get the WCS coordinate system of current UCS
            CoordinateSystem3d cs = _ed.CurrentUserCoordinateSystem.CoordinateSystem3d;

            // Vector from last point to new point
            Vector3d vec = _BottomLeftPt - _loc;

            // Move viewport to new location
            _loc = _BottomLeftPt;
            // Moves by the difference only, because the entity has already been moved to every
            // earlier point.
            Matrix3d mat = Matrix3d.Displacement(vec);

            Entity.TransformBy(mat);
            return (true);
        }
        protected override SamplerStatus Sampler(JigPrompts prompts)
        {
            JigPromptPointOptions jigOpts = new JigPromptPointOptions();
            jigOpts.BasePoint = _BottomLeftPt;
            jigOpts.UseBasePoint = true;
            jigOpts.UserInputControls = (UserInputControls.Accept3dCoordinates
                | UserInputControls.NullResponseAccepted
                | UserInputControls.NoNegativeResponseAccepted);
            jigOpts.Message = "\n" + "Pick viewport insertion point".Translate() + " ";
            PromptPointResult res = prompts.AcquirePoint(jigOpts);

            if (res.Status == PromptStatus.Cancel)
                return (SamplerStatus.Cancel);

            // Check if it has changed
            if (res.Value.Equals(_BottomLeftPt))
                return (SamplerStatus.NoChange);
            else
            {
                _BottomLeftPt = res.Value;
                // Half the scaled width and height give the unrotated centre. For example, w=20,
                // h=10, scale=2 gives an offset of (5, 2.5).
                Point3d centerPt = new Point3d(_BottomLeftPt.X + ((w / scale) / 2), _BottomLeftPt.Y + ((h / scale) / 2), 0);
                Vector3d v = _BottomLeftPt.GetVectorTo(centerPt);
                // Turning the corner-to-centre offset by mRotation about Z keeps the centre
                // correct for a rotated viewport. With rotation 0 it stays (5, 2.5).
                Vector3d v1 = v.RotateBy(mRotation, Vector3d.ZAxis);
                _CenterPoint = _BottomLeftPt.Add(v1);

            }

            return (SamplerStatus.OK);
        }
    }
}

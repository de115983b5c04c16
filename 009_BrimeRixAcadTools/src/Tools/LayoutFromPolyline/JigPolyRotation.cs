/*
 * Rotates a polyline about _BottomLeftPt while the user gives an angle. Sampler stores the latest
 * angle in mRotation, and Update turns the entity by only the change since the last call. This way
 * the total rotation always equals the most recent angle. _BottomLeftPt must be set before
 * dragging, since it is both the prompt's base point and the pivot.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Mitero.Translations;
using System;

namespace BrimeRix.Acad.Tools.Tools.LayoutFromPolyline
{
    public class JigPolyRotation : EntityJig
    {
        public Point3d mInputPoint;
        public Point3d mRotationPoint;
        public Point3d _BottomLeftPt = new Point3d();
        public double mRotation;
        Database _db = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database;
        Editor _ed = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;
        public double w;
        public double h;
        public double scale;
        public bool rotateMode = false;
        /// <summary>
        /// Angle already applied to the entity, kept so that each Update adds only the difference.
        /// </summary>
        double prevRotation;
        public JigPolyRotation(Polyline ent) : base(ent)
        {
            prevRotation = 0;
        }

        protected override bool Update()
        {
            // Get the WCS coordinate system of current UCS
            Matrix3d mat1 = _ed.CurrentUserCoordinateSystem;
            CoordinateSystem3d cs = mat1.CoordinateSystem3d;

            // Compute rotation...
            double mRot = mRotation - prevRotation;
            // For example, angles of 0.3 and then 0.5 turn the entity by 0.3 and then by 0.2,
            // ending at 0.5.
            prevRotation = mRotation;


            // Rotate entity
            Entity.TransformBy(Matrix3d.Rotation(mRot, cs.Zaxis, _BottomLeftPt));
            // The rotation axis is the current UCS Z axis, so the polyline turns in the user's
            // drawing plane.
            return (true);
        }

        protected override SamplerStatus Sampler(JigPrompts prompts)
        {
            rotateMode = false;
            JigPromptAngleOptions jigOpts = new JigPromptAngleOptions("\nEnter angle:".Translate());
            jigOpts.BasePoint = _BottomLeftPt;
            // A default of 0 means an empty reply leaves the entity unrotated.
            jigOpts.DefaultValue = 0;
            jigOpts.UseBasePoint = true;
            jigOpts.UserInputControls = (UserInputControls.Accept3dCoordinates
                | UserInputControls.NullResponseAccepted
                | UserInputControls.NoNegativeResponseAccepted);
            PromptDoubleResult res = prompts.AcquireAngle(jigOpts);

            if (res.Status == PromptStatus.Cancel)
                return (SamplerStatus.Cancel);

            // Check if it has changed
            if (res.Value.Equals(mInputPoint))
                return (SamplerStatus.NoChange);
            else
            {
                mRotation = res.Value;
            }
            return (SamplerStatus.OK);
        }
    }
}

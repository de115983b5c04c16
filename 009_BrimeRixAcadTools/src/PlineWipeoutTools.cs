/*
 * Builds wipeout masks around selected lines, polylines, arcs and circles. run first loads the
 * settings and asks for an offset, then the objects. Inside one transaction it copies the curves
 * into the lists fields, rejects self-intersecting input and, for a single curve, lets the user
 * drag out a start and end station. The chosen curves become flat 2D polylines, each is offset to
 * both sides into a closed outline, and every outline becomes a Wipeout in model space. The source
 * objects are then moved to the top of the draw order. The lists are never cleared, so a second
 * run on the same instance keeps the earlier curves and frames.
 */
using System.Collections.Generic;
using BrimeRix.Acad.registration;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using System;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Runtime;
using Mitero.Translations;
using AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using System.Windows.Forms;

namespace BrimeRix.Acad.Tools
{
    public class PlineWipeoutTools
    {
        /// <summary>
        /// Created in run; EnterBuffer, EnterMidOrdDist and the grading call all read it, so they
        /// need run to have set it first.
        /// </summary>
        public MySettingsWipeout _mySettings;
        private string _settingsFileName = "BrimeRixPolylineWipeoutSettings";

        // A global for the doc in focus
        private Autodesk.AutoCAD.ApplicationServices.Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.
                                                 Application.DocumentManager.MdiActiveDocument;

        // A pointer to the editor for the doc in focus
        private Autodesk.AutoCAD.EditorInput.Editor acDocEd = Autodesk.AutoCAD.ApplicationServices.Core.
                                                 Application.DocumentManager.MdiActiveDocument.Editor;

        // A pointer to the database for the doc in focus
        private Autodesk.AutoCAD.DatabaseServices.Database acDatab = Autodesk.AutoCAD.ApplicationServices.Core.
                                                 Application.DocumentManager.MdiActiveDocument.Database;

        /// <summary>
        /// offset value, user input
        /// </summary>
        public double offset;
        /// <summary>
        /// Each entry is one closed outline built by MakeBoxAroundLineInternal and turned into a
        /// wipeout by Wipeout.
        /// </summary>
        private List<Point2dCollection> framePointsCol = new List<Point2dCollection>();
        /// <summary>
        /// Flat 2D polyline copies of the selected curves, filled by
        /// CheckSelectedEntityAndExtractData.
        /// </summary>
        private List<Polyline> mirrorLineCol = new List<Polyline>();
        private Polyline3d mirrorline3d = new Polyline3d();
        /// <summary>
        /// The polylines that get framed: either the dragged region of a single curve or the whole
        /// mirrorLineCol list.
        /// </summary>
        public List<Polyline> ClippedLineCol = new List<Polyline>();
        /// <summary>
        /// Ids moved to the top of the draw order at the end, so the source curves stay visible
        /// over their own wipeouts.
        /// </summary>
        private ObjectIdCollection objectsToFront = new ObjectIdCollection();
        public string ObjType;
        /// <summary>
        /// Several methods overwrite this flag, so it only reflects the object handled last.
        /// </summary>
        public bool PLineIsClosed;
        private DBObjectCollection _markers;
        /// <summary>
        /// Stations along the single selected curve, taken from the jig and passed as the start and
        /// end to the grading call.
        /// </summary>
        public double RegionStart;
        public double RegionEnd = -1;
        public bool IntersectTest;
        /// <summary>
        /// Curves from the selection, opened read-only in the run transaction.
        /// </summary>
        private List<Curve> listOfCurves = new List<Curve>();
        /// <summary>
        /// Matched by exact runtime type, so only these six classes pass, not their subclasses.
        /// </summary>
        public static List<Type> compatibleTypes = new List<Type>() { typeof(Polyline), typeof(Polyline3d), typeof(Polyline2d), typeof(Line),
                                                                typeof(Arc), typeof(Circle)};


        public bool run()
        {
            // Settings must load before EnterBuffer, which offers the stored offset as the
            // default.
            _mySettings = new MySettingsWipeout(_settingsFileName);

            if (EnterBuffer())
            {
                var selectionResult = SelectPolylines(); // polyline selection for operations

                if (selectionResult != null)
                {
                    // All reads and new entities share this transaction, so an early return that
                    // disposes it without committing leaves the drawing unchanged.
                    using (var tr = acDatab.TransactionManager.StartTransaction())
                    {
                        var blockTable = tr.GetObject(acDatab.BlockTableId, OpenMode.ForRead) as BlockTable;
                        // Model space is opened for write because line copies and the wipeouts are
                        // appended to it.
                        var modelSpace = tr.GetObject(blockTable[BlockTableRecord.ModelSpace],
                                                          OpenMode.ForWrite) as BlockTableRecord;
                        // An unsupported type makes ExtractPlDataInternal dispose the transaction
                        // itself, hence the IsDisposed check; an empty curve list commits instead.
                        if (!ExtractPlDataInternal(tr, selectionResult))
                        {
                            if (!tr.IsDisposed)
                            {
                                tr.Commit();
                            }
                            return false;
                        }

                        if (CheckForIntersecting())
                        {
                            acDocEd.WriteMessage(TranslationExtensions.Translate("\nWipeout of self-intersecting lines not supported."));
                            tr.Commit();
                            return false;
                        }

                        // A cancel in the start/end step disposes without commit, which drops any
                        // copies already appended.
                        if (!SelectStartEnd(tr, modelSpace))
                        {
                            tr.Dispose();
                            return false;
                        }


                        // The order matters: frames need ClippedLineCol from SelectStartEnd, and
                        // the wipeouts must exist before the source curves are moved above them.
                        MakeBoxAroundLine();
                        Wipeout(tr, modelSpace);

                        ChangeDrawOrder(tr, modelSpace); // Change drawing order to uncover the mirrorline

                        tr.Commit();
                    }

                }
                else
                {
                    return false;
                }

            }
            else
            {
                return false;
            }

            // Settings are written to disk only on the success path, so an offset typed before a
            // cancel is not kept.
            _mySettings.SaveSettings();
            return true;
        }


        private bool EnterBuffer()
        {
            PromptDoubleOptions distOptions = new PromptDoubleOptions("");
            distOptions.Keywords.Add("Frame", TranslationExtensions.Translate("Frame", null));
            distOptions.Keywords.Add("Mid-ordinate", TranslationExtensions.Translate("Mid-ordinate", null));
            distOptions.Message = TranslationExtensions.Translate("\nEnter offset value or") + " ";
            // Enter without a value and without a default gives the status None, which reaches the
            // final else and ends the command.
            distOptions.AllowNone = true;


            // A stored offset of 0 counts as "no default".
            if (_mySettings.Settings.Offset != 0)
            {
                distOptions.DefaultValue = _mySettings.Settings.Offset;
            }
            PromptDoubleResult pdr = acDocEd.GetDouble(distOptions);

            if (pdr.Status == PromptStatus.OK)
            {
                offset = pdr.Value;
                _mySettings.Settings.Offset = offset;
            }
            else if (pdr.Status == PromptStatus.Keyword)
            {
                if (pdr.StringResult == "Frame")
                {
                    // The Frame keyword runs WIPEOUTFRAME and then reuses the stored offset, so
                    // run continues as if that value had been typed.
                    acDocEd.Command("WIPEOUTFRAME");
                    offset = _mySettings.Settings.Offset;
                }
                else if (pdr.StringResult == "Mid-ordinate")
                {
                    EnterMidOrdDist();
                    // The offset is asked for again once the distance is stored, so the keyword
                    // can be chosen before a value is finally typed.
                    EnterBuffer();
                }
            }
            else
            {
                return false;
            }

            return true;
        }

        private void EnterMidOrdDist()
        {
            PromptDoubleOptions midOrdDistOpt = new PromptDoubleOptions(TranslationExtensions.Translate("\nEnter Mid-ordinate Distance:"));
            midOrdDistOpt.AllowNone = true;

            // As with the offset, a stored 0 means no default is offered.
            if (_mySettings.Settings.midOrdDist != 0)
            {
                midOrdDistOpt.DefaultValue = _mySettings.Settings.midOrdDist;
            }
            PromptDoubleResult pdr = acDocEd.GetDouble(midOrdDistOpt);
            if (pdr.Status == PromptStatus.OK)
            {
                double midOrdDist = pdr.Value;
                // This value is passed to the grading call whenever a curve is turned into
                // vertices, so it controls how finely arcs are split.
                _mySettings.Settings.midOrdDist = midOrdDist;
            }
        }

        private PromptSelectionResult SelectPolylines()
        {
            try
            {
                PromptSelectionOptions options = new PromptSelectionOptions();
                // LWPOLYLINE matches Polyline, and POLYLINE matches both Polyline2d and
                // Polyline3d.
                SelectionFilter filter = new SelectionFilter(new TypedValue[]
                    {
                            new TypedValue((int)DxfCode.Operator, "<or"), // filter type - must be "or"
                            new TypedValue((int)DxfCode.Start, "LWPOLYLINE"),
                            new TypedValue((int)DxfCode.Start, "POLYLINE"),
                            new TypedValue((int)DxfCode.Start, "LINE"),
                            new TypedValue((int)DxfCode.Start, "ARC"),
                            new TypedValue((int)DxfCode.Start, "CIRCLE"),
                            new TypedValue((int)DxfCode.Operator, "or>"), // Close the filter list
                    });

                string keywordMessage = options.Keywords.GetDisplayString(true);

                options.MessageForAdding = TranslationExtensions.Translate("\nSelect objects:") + keywordMessage;
                options.MessageForRemoval = TranslationExtensions.Translate("\nRemove objects:") + keywordMessage;

                // Any status other than OK, or an exception, makes this method return null, which
                // run treats as a cancel.
                var result = acDocEd.GetSelection(options, filter);

                // Will wait here until the user responds, hits RETURN etc
                if (result.Status == PromptStatus.OK)
                {
                    return result;
                }
            }
            catch (System.Exception)
            {
                return null;
            }

            return null;
        }


        private bool ExtractPlDataInternal(Transaction tr, PromptSelectionResult result)
        {
            foreach (SelectedObject acSSObj in result.Value)
            {
                var dBObject = tr.GetObject(acSSObj.ObjectId, OpenMode.ForRead);
                // The POLYLINE filter also matches polyline-based meshes, which are not in
                // compatibleTypes; the first such object stops the whole run here.
                if (!compatibleTypes.Contains(dBObject.GetType()))
                {
                    acDocEd.WriteMessage(TranslationExtensions.Translate("Wipeout of {0} not supported!"), dBObject.GetType().ToString());
                    tr.Dispose();
                    return false;
                }
                if (dBObject is Curve p)
                {
                    listOfCurves.Add(p);
                }
            }


            if (listOfCurves.Count == 0)
            {
                return false;
            }
            else
            {
                return true;
            }
        }


        private bool CheckSelectedEntityAndExtractData(ObjectId id, Transaction tr, BlockTableRecord btr)
        {
            var dBObject = tr.GetObject(id, OpenMode.ForRead);
            // The Line and Polyline2d branches fill this fresh polyline directly.
            Polyline plLine = new Polyline();

            // The Contains check stops the same id from being queued twice when both
            // SelectStartEnd and this method add it.
            if (!objectsToFront.Contains(id))
            {
                objectsToFront.Add(id);
            }
            if (dBObject is Polyline pl)
            {
                // Bulged segments are replaced by grading vertices from station 0 to the full
                // length, so arcs become straight pieces.
                if (((Polyline)dBObject).HasBulges)
                {
                    Polyline3d p3d = GetPolylineFromObjectId(tr, ObjectToPolyline3dObjId(dBObject, 0, pl.Length));
                    mirrorLineCol.Add(Convert3DPLtoPL(p3d, tr));
                }
                else
                {
                    plLine = pl.Clone() as Polyline;
                    // A closed polyline, or one whose ends lie within 0.000001 of each other, gets
                    // its start point appended, so the vertex list ends where it begins.
                    if (plLine.Closed || IsPointEqual(plLine.GetPoint2dAt(0), plLine.GetPoint2dAt(plLine.NumberOfVertices - 1)))
                    {
                        plLine.AddVertexAt(pl.NumberOfVertices, new Point2d(pl.StartPoint.X, pl.StartPoint.Y), 0, 0, 0);
                        PLineIsClosed = true;
                    }

                    mirrorLineCol.Add(plLine);
                }
            }
            else if (dBObject is Line)
            {
                var line = dBObject as Line;
                double len = line.Length;

                // A Line becomes a two-vertex polyline, and this is the only branch that also adds
                // its copy to model space.
                plLine.AddVertexAt(0, new Point2d(line.GetPointAtDist(0).X, line.GetPointAtDist(0).Y), 0, 0, 0);
                plLine.AddVertexAt(1, new Point2d(line.GetPointAtDist(len).X, line.GetPointAtDist(len).Y), 0, 0, 0);
                AppendToBlkTblRec(tr, btr, plLine);
                mirrorLineCol.Add(plLine);
            }
            else if (dBObject is Polyline2d)
            {
                var pl2d = dBObject as Polyline2d;
                int i = 0;
                foreach (ObjectId item in pl2d)
                {
                    Vertex2d vR = (Vertex2d)tr.GetObject(item, OpenMode.ForRead);
                    // Only vertex positions are copied, so any bulges in a 2D polyline are
                    // dropped.
                    plLine.AddVertexAt(i, new Point2d(vR.Position.X, vR.Position.Y), 0, 0, 0);
                    i++;
                }

                if (pl2d.Closed || IsPointEqual(plLine.GetPoint2dAt(0), plLine.GetPoint2dAt(plLine.NumberOfVertices - 1)))
                {
                    plLine.AddVertexAt(i, new Point2d(pl2d.StartPoint.X, pl2d.StartPoint.Y), 0, 0, 0);
                    PLineIsClosed = true;
                }

                mirrorLineCol.Add(plLine);
                pl2d.Dispose();
            }
            else if (dBObject is Polyline3d)
            {
                var p3d = dBObject as Polyline3d;
                plLine = Convert3DPLtoPLInternal(p3d, tr);
                mirrorLineCol.Add(plLine);
            }
            else if (dBObject is Arc myArc)
            {
                double len = myArc.Length;
                // Arcs and circles are graded from station 0 to their length, giving a vertex
                // polyline that is flattened below.
                var p3d = GetPolylineFromObjectId(tr, ObjectToPolyline3dObjIdInternal(dBObject, 0, len));
                mirrorLineCol.Add(Convert3DPLtoPLInternal(p3d, tr));

                myArc.Dispose();
                p3d.Dispose();

            }
            else if (dBObject is Circle circle)
            {
                double len = circle.Circumference;
                ObjectId obID = ObjectToPolyline3dObjIdInternal(dBObject, 0, len);
                Polyline3d p3d = GetPolylineFromObjectId(tr, obID);
                PLineIsClosed = p3d.Closed;
                mirrorLineCol.Add(Convert3DPLtoPLInternal(p3d, tr));

                circle.Dispose();
                p3d.Dispose();

            }
            else
            {
                return false;
            }
            return true;
        }


        public Polyline Convert3DPLtoPL(Polyline3d polyline3d, Transaction tr)
        {
            return Convert3DPLtoPLInternal(polyline3d, tr);
        }
        private Polyline Convert3DPLtoPLInternal(Polyline3d polyline3d, Transaction tr)
        {
            Polyline plL = new Polyline();
            int i = 0;
            // Z values are dropped, so the result lies in the XY plane.
            foreach (ObjectId objId in polyline3d)
            {
                PolylineVertex3d vR = (PolylineVertex3d)tr.GetObject(objId, OpenMode.ForRead);
                plL.AddVertexAt(i, new Point2d(vR.Position.X, vR.Position.Y), 0, 0, 0);
                i++;
            }

            // Example: a closed 3D square with 4 vertices gives 5 points here, the last equal to
            // the first, with Closed set as well.
            if (polyline3d.Closed || IsPointEqual(plL.GetPoint2dAt(0), plL.GetPoint2dAt(plL.NumberOfVertices - 1))) // if first and last vertex are equal
            {
                plL.AddVertexAt(i, new Point2d(polyline3d.StartPoint.X, polyline3d.StartPoint.Y), 0, 0, 0);
                plL.Closed = true;
                PLineIsClosed = true;
            }

            return plL;
        }

        public ObjectId ObjectToPolyline3dObjId(DBObject obj, double startST, double endST)
        {
            return ObjectToPolyline3dObjIdInternal(obj, startST, endST);
        }
        private ObjectId ObjectToPolyline3dObjIdInternal(DBObject obj, double startST, double endST)
        {
            // The returned id is read by GetPolylineFromObjectId, which keeps the object only if
            // it is a Polyline3d and erases it either way.
            return MyCommands.mitero_autocadgrading(obj.ObjectId, 0, 0, 0, startST, endST, _mySettings.Settings.midOrdDist);
        }

        private bool SelectStartEnd(Transaction tr, BlockTableRecord BTR)
        {
            bool ret = true;
            Polyline polyclip = null;  //polyline which is followed by the draggermarker
            // The interactive region step runs only for exactly one selected curve; with several
            // curves all are taken whole.
            if (listOfCurves.Count == 1)
            {
                objectsToFront.Add(listOfCurves[0].ObjectId);
                var dragger = new CJigRegion(new Line(new Point3d(), new Point3d()));
                try
                {
                    // region start point selection and marker generation

                    dragger.mPline = listOfCurves[0].GetOrthoProjectedCurve(new Plane(new Point3d(), new Vector3d(0, 0, 1)));
                    dragger.mStation = offset;
                    dragger.mTxt = TranslationExtensions.Translate("\nSelect wipeout START point or") + " ";
                }
                catch
                {
                    // If setting up the jig throws, only a message is shown and the drag below
                    // still runs.
                    MessageBox.Show(TranslationExtensions.Translate("No valid entity selected!"));
                }
                var ppr = acDocEd.Drag(dragger);

                // The Entire keyword copies the whole curve, and that copy becomes the clip.
                if (ppr.Status == PromptStatus.Keyword && ppr.StringResult == "Entire")
                {
                    ret = CreateCurveCopy(tr, BTR);
                    if (ret)
                    {
                        polyclip = mirrorLineCol[0];
                    }
                    else
                    {
                        return false;
                    }
                }
                else if (ppr.Status == PromptStatus.Cancel)
                {
                    ret = false;
                }
                else if (ppr.Status == PromptStatus.OK)
                {
                    // region end point selection and marker generation
                    dragger.mStartPtSet = true;
                    // The first drag fixes the start; its station is kept as RegionStart for the
                    // grading call.
                    dragger.mReionStart = dragger.mEndPoint;
                    RegionStart = dragger.mStation;

                    _markers = new DBObjectCollection();
                    var line = new Line(dragger.mStartPoint, dragger.mEndPoint);
                    var td = TransientManager.CurrentTransientManager;
                    var intCol = new IntegerCollection();
                    // A highlighted transient line marks the chosen start while the end is
                    // dragged.
                    td.AddTransient(line, TransientDrawingMode.Highlight, 128, intCol);
                    _markers.Add(line);
                    dragger.mTxt = TranslationExtensions.Translate("\nSelect wipeout END point:");
                    ppr = acDocEd.Drag(dragger);

                    // Even after a cancel here the clip is still built below, but the false result
                    // makes run dispose the transaction.
                    if (ppr.Status == PromptStatus.Cancel)
                    {
                        ret = false;
                    }

                    RegionEnd = dragger.mStation;

                    #region removing Jig

                    // removing markers 
                    if (null != _markers)
                    {
                        foreach (DBObject obj in _markers)
                        {
                            td.EraseTransient(obj, intCol);
                            obj.Dispose();
                        }
                    }
                    // removing footprints
                    if (null != dragger._markers)
                    {

                        foreach (DBObject obj in dragger._markers)
                        {
                            td.EraseTransient(obj, intCol);
                            obj.Dispose();
                        }
                    }

                    #endregion

                    // create polylineclip
                    var poly3d = ObjectToPolyline3dObjIdInternal(listOfCurves[0], RegionStart, RegionEnd);

                    // If no clip was created, polyclip stays null and the whole-curve branch below
                    // is used instead.
                    if (poly3d != ObjectId.Null)
                    {

                        polyclip = Convert3DPLtoPLInternal(GetPolylineFromObjectId(tr, poly3d), tr);
                    }
                }
            }



            if (polyclip != null)
            {
                ClippedLineCol.Add(polyclip);
            }
            else if (ret)
            {
                // Any status not handled above, such as None, also ends here and frames the whole
                // curves.
                ret = CreateCurveCopy(tr, BTR);
                // This assigns the same list object, not a copy, so ClippedLineCol and
                // mirrorLineCol then share their contents.
                ClippedLineCol = mirrorLineCol;
            }


            return ret;
        }

        private bool CreateCurveCopy(Transaction tr, BlockTableRecord btr)
        {
            foreach (var item in listOfCurves)
            {
                // The first curve that cannot be converted stops the loop and fails the step.
                if (!CheckSelectedEntityAndExtractData(item.ObjectId, tr, btr))
                {
                    return false;
                }
            }
            return true;
        }


        public void MakeBoxAroundLine()
        {
            MakeBoxAroundLineInternal();
        }
        private void MakeBoxAroundLineInternal()
        {
            foreach (Polyline pipeLine in ClippedLineCol)
            {
                Point2dCollection framePoints = new Point2dCollection();
                // The outline below closes itself whatever this flag says; the value is only
                // stored.
                PLineIsClosed = pipeLine.Closed;


                // Offset to left //
                foreach (var item in pipeLine.GetOffsetCurves(offset))
                {
                    Polyline subPoly;
                    subPoly = item as Polyline;

                    if (subPoly != null)
                    {
                        subPoly.ColorIndex = 1;
                        CollectPointsFromSub1(subPoly, framePoints);
                    }
                }
                // Offset to right //
                foreach (var item in pipeLine.GetOffsetCurves(-offset))
                {
                    Polyline subPoly;
                    subPoly = item as Polyline;

                    if (subPoly != null)
                    {
                        subPoly.ColorIndex = 6;
                        CollectPointsFromSub2(subPoly, framePoints);
                    }
                }

                // Repeating the first point closes the outline for the wipeout boundary.
                framePoints.Add(framePoints[0]);
                framePointsCol.Add(framePoints);
            }
        }

        public void WipeoutTest(Transaction tr, BlockTableRecord BTR)
        {
            Wipeout(tr, BTR);
        }
        private void Wipeout(Transaction tr, BlockTableRecord BTR)
        {
            foreach (Point2dCollection item in framePointsCol)
            {
                Wipeout wipeout = new Wipeout();
                wipeout.SetDatabaseDefaults(acDatab);
                // Each outline is passed as the boundary, with a Z-pointing normal vector.
                wipeout.SetFrom(item, new Vector3d(0, 0, 0.1));
                AppendToBlkTblRec(tr, BTR, wipeout);
            }
        }
        private void ChangeDrawOrder(Transaction tr, BlockTableRecord BTR)
        {
            DrawOrderTable doT = tr.GetObject(BTR.DrawOrderTableId, OpenMode.ForWrite) as DrawOrderTable;
            // Only ids added during extraction or region selection move, and all of them go above
            // the new wipeouts.
            doT.MoveToTop(objectsToFront);
        }

        private bool CheckForIntersecting()
        {
            foreach (Curve curve in listOfCurves)
            {
                if (CheckIfPolyIsIntersecting(curve))
                {
                    return true;
                }
            }
            return false;
        }

        private bool CheckIfPolyIsIntersecting(Curve curve)
        {
            // A line or a circle cannot cross itself, so both skip the test.
            if (curve.GetType() == typeof(Line) || curve.GetType() == typeof(Circle))
            {
                return false;
            }

            DBObjectCollection dBObjCol2 = new DBObjectCollection();
            try
            {
                // The curve is exploded into its segments; if exploding throws, the curve is
                // treated as not self-intersecting.
                curve.Explode(dBObjCol2);
            }
            catch (System.Exception)
            {
                return false;
            }

            for (int i = 0; i < dBObjCol2.Count; i++)
            {
                for (int k = 0; k < dBObjCol2.Count; k++)
                {
                    Curve curve1 = dBObjCol2[i] as Curve;
                    Curve curve2 = dBObjCol2[k] as Curve;
                    Point3dCollection pts3d = new Point3dCollection();
                    curve1.IntersectWith(curve2, Intersect.OnBothOperands, pts3d, IntPtr.Zero, IntPtr.Zero);

                    foreach (Point3d point in pts3d)
                    {

                        // A point that is an endpoint of both segments, such as a shared vertex,
                        // is ignored; any other hit counts.
                        if ((!(point == curve1.StartPoint || point == curve1.EndPoint))||
                            ((!(point == curve2.StartPoint || point == curve2.EndPoint))))
                        {
                            // A pair whose second segment directly follows the first is skipped.
                            if (k != i + 1)
                            {
                                return true;
                            }
                        }

                    }
                }
            }
            dBObjCol2.Dispose();
            return false;
        }


        private bool IsPointEqual(Point2d p1, Point2d p2)
        {
            Vector2d pt = p1 - p2;
            // Points count as equal when they lie within 0.000001 drawing units of each other.
            if ((pt).Length <= 0.000001)
            {
                return true;
            }
            return false;
        }
        private void CollectPointsFromSub1(Polyline subPoly, Point2dCollection framePoints)
        {
            for (int i = 0; i < subPoly.NumberOfVertices; i++)
            {
                framePoints.Add(subPoly.GetPoint2dAt(i));
                // A closed offset curve gets its first point repeated at the end so that its side
                // of the outline is complete.
                if (subPoly.Closed && i == subPoly.NumberOfVertices - 1)
                {
                    framePoints.Add(subPoly.GetPoint2dAt(0));
                }
            }
        }
        private void CollectPointsFromSub2(Polyline subPoly, Point2dCollection framePoints)
        {
            // The second side is walked backwards so that the outline runs around the shape
            // instead of zigzagging across it.
            for (int i = subPoly.NumberOfVertices - 1; i > -1; i--)
            {
                // For a closed offset curve the first point is added ahead of the last vertex,
                // mirroring CollectPointsFromSub1.
                if (subPoly.Closed && i == subPoly.NumberOfVertices - 1)
                {
                    framePoints.Add(subPoly.GetPoint2dAt(0));
                }

                framePoints.Add(subPoly.GetPoint2dAt(i));
            }
        }


        public Polyline3d GetPolylineFromObjectId(Transaction tr, ObjectId id)
        {
            return GetPolylineFromObjectIdInternal(tr, id);
        }
        private Polyline3d GetPolylineFromObjectIdInternal(Transaction tr, ObjectId id)
        {
            Polyline3d pl = new Polyline3d();
            // The object is opened for write because it is erased after being fetched.
            var obj = tr.GetObject(id, OpenMode.ForWrite);
            if (obj != null)
            {
                // If the object is not a Polyline3d, a new empty Polyline3d is returned instead.
                if (obj.GetType() == typeof(Polyline3d))
                {
                    pl = obj as Polyline3d;
                }
                // The graded object only serves as a temporary source of vertices, so it is erased
                // and not left in the drawing on commit.
                obj.Erase();
            }
            return pl;
        }

        private void AppendToBlkTblRec(Transaction tr, BlockTableRecord acBlkTblRec, Entity ent)
        {
            acBlkTblRec.AppendEntity(ent);
            // Registering the entity with the transaction makes it commit or roll back together
            // with everything else in run.
            tr.AddNewlyCreatedDBObject(ent, true);
        }
    } // end of class

} // end of namespace

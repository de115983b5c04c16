/*
 * Rounds the corners of an AutoCAD 3D polyline by replacing chosen interior vertices with points
 * sampled along a circular arc tangent to both adjoining segments. RunBusiness drives the work. It
 * picks the polyline, then either lets the user pick vertices one at a time, asking a radius for
 * each and previewing every arc as a transient, or, through the Tessellate keyword on the first
 * pick, fillets every non-straight interior vertex at once. Pending arcs sit in a sorted map keyed
 * by vertex index. Previews share that key, so a vertex picked again replaces its arc, and
 * MaxRadius reads the map so a new arc cannot run into a neighbour's. UpdatePolyline writes all
 * arcs into the polyline only at the end, inside the single transaction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Mitero.Translations;

namespace BrimeRix.Acad.Tools
{
    /// <summary>
    /// State lives in instance fields that RunBusiness sets, so the private methods only work while
    /// a RunBusiness call is in progress.
    /// </summary>
    public class Poly3dFillet
    {
        /// <summary>
        /// A picked point counts as lying on a vertex when it is within this distance (1e-5 drawing
        /// units). A maximum radius below it is treated as nothing to fit.
        /// </summary>
        private readonly double _toleranca = Math.Pow(10, -5);
        private Document _doc;
        private Editor _ed;
        private TransientManager _tm;
        /// <summary>
        /// Previews currently on screen, keyed by the same vertex index as the pending arcs, so a
        /// vertex picked again can have its preview erased. ClearTransients erases, disposes and
        /// empties them.
        /// </summary>
        private Dictionary<int, Polyline3d> _transientPolys = new Dictionary<int, Polyline3d>();
        /// <summary>
        /// The same collection goes to every AddTransient and EraseTransient call, so each erase
        /// matches the viewport list used when adding.
        /// </summary>
        private readonly IntegerCollection _ic = new IntegerCollection();

        /// <summary>
        /// Recreated on every run from the stored settings. IzberiRadij updates DefaultRadius by
        /// reference, MidOrdinateDistance controls arc sampling, and SaveSettings persists both.
        /// </summary>
        public SettingsFillet _mySettings;

        public void RunBusiness()
        {
            _doc = Application.DocumentManager.MdiActiveDocument;
            _ed = _doc.Editor;
            _tm = TransientManager.CurrentTransientManager;
            _mySettings = new SettingsFillet("BrimeRixPoly3dFillettSettings", "FILLETPOLY3D");
            using (_doc.LockDocument())
            {

                object osmode = Application.GetSystemVariable("osmode");
                if (Convert.ToInt32(osmode.ToString()) % 2 == 0)
                {
                    Application.SetSystemVariable("osmode", Convert.ToInt32(osmode.ToString()) + 1);
                }
                using (Transaction tr = _doc.Database.TransactionManager.StartTransaction())
                {
                    Polyline3d pl3d;

                    // Returns null on an empty pick or a cancelled prompt. Committing then just
                    // closes the transaction, in which nothing was changed.
                    pl3d = GetOriginalPoly(tr);
                    if (pl3d == null)
                    {
                        tr.Commit();
                        return;
                    }
                    ClearTransients(_tm);

                    // Pending arc points per vertex index. Sorting makes UpdatePolyline walk the
                    // vertices in ascending order.
                    SortedDictionary<int, Point3dCollection> tessellatedPolys = new SortedDictionary<int, Point3dCollection>();

                    // Counts accepted fillets. Once it is non-zero, SelectPoint allows Enter to
                    // finish and stops offering Tessellate.
                    int vertexCount = 0;
                    bool finish = false;
                    bool tessellatedAll = false;

                    do
                    {
                        int vertexIndex = 0;
                        // SelectPoint sets vertexIndex to the parameter of the picked vertex, and
                        // that value becomes this fillet's key.
                        PromptPointResult selectedVertex = SelectPoint(pl3d, vertexCount, tessellatedPolys, ref vertexIndex, tr);

                        // Cancel drops every pending fillet without touching the polyline and
                        // keeps only the settings.
                        if (selectedVertex.Status == PromptStatus.Cancel)
                        {
                            ClearTransients(_tm);
                            _mySettings.SaveSettings();
                            tr.Commit();
                            return;
                        }
                        else if (selectedVertex.StringResult == "Tessellate".Translate())
                        {
                            // Tessellate is offered only on the first pick, so no individual
                            // fillets exist yet. If TessellateAll produced nothing (cancelled, or
                            // every corner straight), the command ends without changes.
                            TessellateAll(pl3d, tessellatedPolys);
                            if (tessellatedPolys.Count > 0)
                            {
                                tessellatedAll = true;
                                break;
                            }
                            else
                            {
                                tr.Commit();
                                return;
                            }
                        }
                        else if (selectedVertex.Status == PromptStatus.None)
                        {
                            // Enter is accepted only after at least one fillet. It ends the loop
                            // and applies the pending fillets.
                            finish = true;
                            break;
                        }
                        Point3d tocka3d = selectedVertex.Value;

                        // Reading previous, picked and next vertex is safe because SelectPoint has
                        // already rejected the first and last vertices.
                        PolylineVertex3d[] neighbourVertices = FindNeighbourVertices(tocka3d, pl3d, tr);
                        
                        Point3d center;
                        // Returns the radius whose tangent points lie half the shorter adjoining
                        // segment away from the vertex, plus that circle's center. Zero marks a
                        // straight or fold-back corner.
                        double radius_halfShorter = HalfShorterRadius(neighbourVertices, out  center);
                        if (radius_halfShorter == 0)
                        {
                            _ed.WriteMessage("\nSegments around vertex are colinear. There is nothing to fit.".Translate());
                            continue;
                        }
                        // The largest radius that still fits the full shorter segment after
                        // subtracting the room taken by arcs already pending at the two
                        // neighbouring vertices.
                        double maxRadius = MaxRadius(neighbourVertices, tessellatedPolys, vertexIndex);
                        if (maxRadius < _toleranca)
                        {
                            _ed.WriteMessage("\nThere is nothing to fit. Two vertices on the same spot?".Translate());
                            continue;
                        }




                        // The stored default radius is passed by reference, so the user's choice
                        // carries over to the next vertex and, once saved, to the next run.
                        PromptDoubleResult radiusInput = IzberiRadij(maxRadius, radius_halfShorter, ref _mySettings.Settings.DefaultRadius,
                        center, neighbourVertices);
                        double radius;
                        if (radiusInput.Status == PromptStatus.Cancel)
                        {
                            // Cancel at the radius prompt abandons only this vertex and returns to
                            // vertex picking.
                            continue;
                        }
                        else if (radiusInput.StringResult == "Half-shorter".Translate())
                        {
                            radius = radius_halfShorter;
                        }
                        else if (radiusInput.StringResult == "Max-radius".Translate())
                        {
                            radius = maxRadius;
                        }
                        else
                        {
                            radius = radiusInput.Value;
                        }
                        // Moves the half-shorter center along the bisector in proportion to the
                        // chosen radius, so the arc stays tangent to both segments.
                        Point3d centerGood = GetCenter(radius_halfShorter, center, radius, tocka3d);
                        // When the maximum radius was chosen, the first sample point is left out
                        // of the arc.
                        Point3dCollection tessellatedPolyPointCollection = GetTessellatedPolyPointCollection(centerGood, radius, neighbourVertices, radius == maxRadius);
                        // A vertex picked again already had its entry removed in SelectPoint, so
                        // Add does not meet a duplicate key.
                        tessellatedPolys.Add(vertexIndex, tessellatedPolyPointCollection);

                        // The preview of the accepted arc stays visible until ClearTransients runs
                        // or the vertex is picked again.
                        Polyline3d tempPolyline = new Polyline3d(Poly3dType.SimplePoly, tessellatedPolyPointCollection, false);
                        _tm.AddTransient(tempPolyline, TransientDrawingMode.Main, 0, _ic);
                        _transientPolys.Add(vertexIndex, tempPolyline);

                        vertexCount++;
                    }
                    while (!finish);

                    // Tessellate can only follow zero accepted fillets, so in that case no
                    // previews were added to the map.
                    if (!tessellatedAll)
                    {
                        ClearTransients(_tm);
                    }

                    // All pending arcs are written in one pass while the original vertex ids still
                    // match the map keys.
                    UpdatePolyline(pl3d, tessellatedPolys, tr);
                    _mySettings.SaveSettings();
                    _ed.WriteMessage("\nDone".Translate());
                    tr.Commit();
                }
                Application.SetSystemVariable("osmode", Convert.ToInt32(osmode.ToString()));
            }
        }

        /// <summary>
        /// Uses the pickfirst selection when it holds exactly one object that is a 3D polyline.
        /// Otherwise it prompts, with AddAllowedClass set to accept exactly Polyline3d.
        /// </summary>
        private Polyline3d GetOriginalPoly(Transaction tr)
        {
            Polyline3d pl3d = null;
            PromptSelectionResult acSSPrompt = _ed.SelectImplied();
            if (acSSPrompt.Status == PromptStatus.OK)
            {
                if (acSSPrompt.Value.GetObjectIds().Length == 1)
                {
                    pl3d = tr.GetObject(acSSPrompt.Value.GetObjectIds()[0], OpenMode.ForRead) as Polyline3d;
                }
            }
            if (pl3d == null)
            {
                PromptEntityOptions acESPrompt = new PromptEntityOptions("\nSelect a 3d polyline".Translate());
                acESPrompt.SetRejectMessage("\nObject's type is not 3dpolyline".Translate());
                acESPrompt.AddAllowedClass(typeof(Polyline3d), true);
                // AllowNone makes Enter end the command the same way as cancelling.
                acESPrompt.AllowNone = true;

                PromptEntityResult acPoint;
                acPoint = _doc.Editor.GetEntity(acESPrompt);
                if (acPoint.Status == PromptStatus.Cancel || acPoint.Status == PromptStatus.None)
                {
                    return null;
                }
                pl3d = tr.GetObject(acPoint.ObjectId, OpenMode.ForRead) as Polyline3d;
            }

            return pl3d;
        }

        /// <summary>
        /// Repeats the point prompt until it gets a usable interior vertex, a finishing Enter, a
        /// cancel or the Tessellate keyword. The caller tells these apart by status and string. The
        /// Mid-ordinate keyword changes the sampling setting and prompts again.
        /// </summary>
        private PromptPointResult SelectPoint(Polyline3d pl3d, int i, SortedDictionary<int, Point3dCollection> tessellatedPolys, ref int vertexIndex, Transaction tr)
        {
            PromptPointResult acPoint;
            bool run;
            do
            {
                run = false;
                PromptPointOptions acPOpr = new PromptPointOptions("")
                {
                    Message = "\nSelect vertex".Translate()
                };
                // i is the number of fillets accepted so far. Enter-to-finish is allowed only
                // after the first, and Tessellate only before it.
                if (i > 0)
                {
                    acPOpr.AllowNone = true;
                    acPOpr.Message += " " + "or press Enter to finish".Translate();
                }
                else
                {
                    acPOpr.Keywords.Add("Tessellate".Translate());
                }
                acPOpr.Keywords.Add("Mid-ordinate".Translate());

                acPoint = _doc.Editor.GetPoint(acPOpr);
                if (acPoint.Status == PromptStatus.Cancel || acPoint.Status == PromptStatus.None)
                {
                    break;

                }
                else if (acPoint.Status == PromptStatus.Keyword)
                {
                    if (acPoint.StringResult == "Mid-ordinate".Translate())
                    {
                        SetMidOrdinateDistance();
                        run = true;
                        continue;
                    }
                    else if (acPoint.StringResult == "Tessellate".Translate())
                    {
                        break;
                    }
                }
                if (JeElement(acPoint.Value, pl3d, ref vertexIndex) == false)
                {
                    _doc.Editor.WriteMessage("\nThe point is not on selected polyline.".Translate());
                    run = true;
                    continue;
                }
                else if (JeRobniVertex(acPoint.Value, pl3d, tr))
                {
                    _doc.Editor.WriteMessage("\nThe point is on the end of the polyline.".Translate());
                    run = true;
                    continue;
                }
                else if (PodvojenVnos(acPoint.Value, pl3d, tessellatedPolys))
                {
                    Polyline3d tempPolyline;
                    _transientPolys.TryGetValue(vertexIndex, out tempPolyline);

                    TransientManager.CurrentTransientManager.EraseTransient(tempPolyline, _ic);
                    _transientPolys.Remove(vertexIndex);
                    tessellatedPolys.Remove(vertexIndex);
                    i--;
                }
            }
            while (run == true);
            return acPoint;
        }


        //Preveri če se izbrana točka nahaja na polilinji
        private bool JeElement(Point3d pt3d, Polyline3d poly3d, ref int vertexIndex)
        {
            // Integer parameters of a simple 3D polyline fall on its vertices. Parameters 0 up to
            // but not including EndParam are tested, and the first one within _toleranca supplies
            // the vertex index.
            bool isPolyVertex = false;
            for (int i = 0; i < poly3d.EndParam; i++)
            {
                if ((poly3d.GetPointAtParameter(i).GetAsVector() - pt3d.GetAsVector()).Length < _toleranca)
                {
                    isPolyVertex = true;
                    vertexIndex = i;
                    break;
                }
            }
            return isPolyVertex;
        }

        //Vrne true če je vertex prvi ali zadnji
        private bool JeRobniVertex(Point3d pt3d, Polyline3d pl3d, Transaction tr)
        {
            bool jeRobni = false;
            Vector3d tocka = pt3d.GetAsVector();
            // Compares against the first and last vertex records in enumeration order. This check
            // is what lets FindNeighbourVertices read one vertex on each side.
            List<ObjectId> vertexIDs = pl3d.Cast<ObjectId>().ToList();
            Vector3d pocetek = (tr.GetObject(vertexIDs[0], OpenMode.ForRead) as PolylineVertex3d).Position.GetAsVector();
            Vector3d konec = (tr.GetObject(vertexIDs[vertexIDs.Count - 1], OpenMode.ForRead) as PolylineVertex3d).Position.GetAsVector();
            if ((tocka - pocetek).Length < _toleranca || (tocka - konec).Length < _toleranca)
            {
                jeRobni = true;
            }
            return jeRobni;
        }

        /// <summary>
        /// Reports whether the point coincides with the vertex of any pending arc, found by
        /// evaluating the polyline at each stored key. It uses Point3d equality rather than
        /// _toleranca.
        /// </summary>
        private bool PodvojenVnos(Point3d pt3d, Polyline3d poly3d, SortedDictionary<int, Point3dCollection> tessellatedPolys)
        {
            bool podvojen = false;

            foreach (KeyValuePair<int, Point3dCollection> kvp in tessellatedPolys)
            {
                if (poly3d.GetPointAtParameter(kvp.Key) == pt3d)
                {
                    podvojen = true;
                    break;
                }
            }

            return podvojen;
        }

        /// <summary>
        /// Returns the previous, picked and next vertex records. Erased records are dropped first
        /// so list positions follow the live vertices.
        /// </summary>
        private PolylineVertex3d[] FindNeighbourVertices(Point3d tocka, Polyline3d pl3d, Transaction tr)
        {
            PolylineVertex3d[] trojicaTock = new PolylineVertex3d[3];
            List<ObjectId> vertexIDs = pl3d.Cast<ObjectId>().ToList();
            vertexIDs.RemoveAll(item => item.IsErased);
            // Callers must pass an interior vertex, because the loop below reads list positions
            // from index - 1 to index + 1.
            int indexKaterVertexRelevanten = 0;
            for (int i = 0; i < vertexIDs.Count; i++)
            {
                if (((tr.GetObject(vertexIDs[i], OpenMode.ForRead) as PolylineVertex3d).Position.GetAsVector() - tocka.GetAsVector()).Length < _toleranca)
                {
                    indexKaterVertexRelevanten = i;
                    break;
                }
            }

            for (int i = 0; i < 3; i++)
            {
                trojicaTock[i] = tr.GetObject(vertexIDs[indexKaterVertexRelevanten - 1 + i], OpenMode.ForRead) as PolylineVertex3d;
            }
            return trojicaTock;
        }


        //returns radius for Half-shorter option. Lines must not be parallels
        private double HalfShorterRadius(PolylineVertex3d[] neighbourVertices, out Point3d maxCenter)
        {
            // Worked example: A (10,0,0), B at the origin, C (0,4,0). MinLength is 4 / 2 = 2 and
            // BLimit is (0,2,0). The bisector along (1,1,0) meets the plane y = 2 at (2,2,0), so
            // the center is (2,2,0) and the radius is 2.
            Vector3d AB = neighbourVertices[0].Position.GetAsVector() - neighbourVertices[1].Position.GetAsVector();
            Vector3d BC = neighbourVertices[2].Position.GetAsVector() - neighbourVertices[1].Position.GetAsVector();
            // IsParallelTo also holds for opposite directions, so both a straight run and a
            // fold-back return 0 with a default center.
            if (AB.IsParallelTo(BC))
            {
                maxCenter = new Point3d();
                return 0;
            }
            double MinLength;
            if (AB.Length < BC.Length)
            {
                MinLength = AB.Length / 2;
            }
            else
            {
                MinLength = BC.Length / 2;
            }

            // BLimit is the tangent point on BC. The plane through it with BC as normal contains
            // every point whose foot on BC is BLimit.
            Point3d BLimit = neighbourVertices[1].Position + BC / BC.Length * MinLength;
            Plane planeB = new Plane(BLimit, BC);
            // The sum of the two unit vectors points along the corner's bisector, where every
            // circle tangent to both segments has its center. Meeting the plane therefore gives
            // the center, and the distance to BLimit gives the radius.
            Point3d[] intersect = new Line3d(neighbourVertices[1].Position, AB / AB.Length + BC / BC.Length).IntersectWith(planeB);
            maxCenter = intersect[0];
            return BLimit.DistanceTo(intersect[0]);
        }

        /// <summary>
        /// Same construction as HalfShorterRadius, but the tangent length is the full shorter
        /// segment, reduced where a neighbouring vertex already has a pending arc.
        /// </summary>
        private double MaxRadius(PolylineVertex3d[] neighbourVertices, SortedDictionary<int, Point3dCollection> tessellatedPolys, int vertexIndex)
        {
            double lenAB, lenBC, lenMin;
            Vector3d A_B, B_C;
            Point3d centerBorder;

            lenAB = neighbourVertices[0].Position.DistanceTo(neighbourVertices[1].Position);
            lenBC = neighbourVertices[2].Position.DistanceTo(neighbourVertices[1].Position);
            lenMin = lenAB < lenBC ? lenAB : lenBC;

            // An arc pending at the previous vertex takes part of segment AB: the distance from
            // the previous vertex to that arc's first point is subtracted from AB's length.
            if (tessellatedPolys.ContainsKey(vertexIndex - 1))
            {
                Point3dCollection Tocke3dCollecion;
                tessellatedPolys.TryGetValue(vertexIndex - 1, out Tocke3dCollecion);
                Point3d zadnjaT = new Polyline3d(Poly3dType.SimplePoly, Tocke3dCollecion, false).GetPointAtParameter(0);

                double temporaryLenAB = lenAB - zadnjaT.DistanceTo(neighbourVertices[0].Position);
                if (temporaryLenAB < lenMin)
                {
                    lenMin = temporaryLenAB;
                }
            }
            // Likewise for an arc pending at the next vertex: the distance from the next vertex to
            // that arc's last point is subtracted from BC's length.
            if (tessellatedPolys.ContainsKey(vertexIndex + 1))
            {
                Point3dCollection Tocke3dCollecion;
                tessellatedPolys.TryGetValue(vertexIndex + 1, out Tocke3dCollecion);
                Polyline3d tempPoly3d = new Polyline3d(Poly3dType.SimplePoly, Tocke3dCollecion, false);
                Point3d prvaT = tempPoly3d.GetPointAtParameter(tempPoly3d.EndParam);

                double temporaryLenBC = lenBC - prvaT.DistanceTo(neighbourVertices[2].Position);
                if (temporaryLenBC < lenMin)
                {
                    lenMin = temporaryLenBC;
                }
            }


            A_B = neighbourVertices[0].Position.GetAsVector() - neighbourVertices[1].Position.GetAsVector();
            B_C = neighbourVertices[2].Position.GetAsVector() - neighbourVertices[1].Position.GetAsVector();
            // A straight or fold-back corner gives 0, which the caller rejects as below
            // _toleranca.
            if (A_B.IsParallelTo(B_C))
            {
                return 0;
            }

            // Tangent points of a circle tangent to both lines are equally far from the vertex, so
            // limiting along BC alone also bounds AB. With the example points and no neighbours,
            // lenMin is 4, the center is (4,4,0) and the radius is 4.
            centerBorder = neighbourVertices[1].Position + B_C / B_C.Length * lenMin;
            Plane planeB = new Plane(centerBorder, B_C);
            Point3d[] intersect = new Line3d(neighbourVertices[1].Position, A_B / A_B.Length + B_C / B_C.Length).IntersectWith(planeB);

            return centerBorder.DistanceTo(intersect[0]);
        }

        /// <summary>
        /// A center on the bisector lies at a distance from the vertex proportional to its radius,
        /// so scaling the half-shorter center's offset by choosenRadius / radius gives the new
        /// center. radius must be non-zero.
        /// </summary>
        private Point3d GetCenter(double radius, Point3d coresponingCenter, double choosenRadius, Point3d selectedVertex)
        {

            Point3d betterCenter = new Point3d();

            //če je select nov center == select poloma pol-shorter potem se nov center ujema s starim
            if (choosenRadius == radius)
            {
                // An exact match reuses the center and avoids rounding from the scaling.
                betterCenter = coresponingCenter;
            }
            else
            {
                // Example: half-shorter radius 2 with center (2,2,0) at a vertex at the origin;
                // choosing radius 1 gives (1,1,0).
                betterCenter = selectedVertex + (choosenRadius / radius) * (coresponingCenter.GetAsVector() - selectedVertex.GetAsVector());
            }
            return betterCenter;
        }

        /// <summary>
        /// Prompts for a radius no larger than maxRadij while previewing the arc at the default
        /// radius, and returns the raw result. Keywords come back as keyword results for the caller
        /// to turn into a radius.
        /// </summary>
        private PromptDoubleResult IzberiRadij(double maxRadij, double radius_halfShorter, ref double defaultRadius, Point3d center_halfShorter, PolylineVertex3d[] neighbourVertices)
        {
            PromptDoubleResult acDoubRes;
            PromptDoubleOptions acDblOpr = new PromptDoubleOptions("")
            {
                Message = "\nSpecify radius".Translate(),
                AllowNegative = false,
                AllowZero = false
            };
            acDblOpr.Keywords.Add("Max-radius".Translate());

            // A stored default of 0 stands for half-shorter: that value becomes the default and
            // the Half-shorter keyword is not offered. A stored value within the limit is offered
            // with Half-shorter as the alternative. A stored value above the limit is replaced by
            // maxRadij for this prompt.
            if (defaultRadius == 0 && defaultRadius <= maxRadij)
            {
                acDblOpr.DefaultValue = radius_halfShorter;
            }
            else if (defaultRadius <= maxRadij)
            {
                acDblOpr.DefaultValue = defaultRadius;
                acDblOpr.Keywords.Add("Half-shorter".Translate());
            }
            else if (defaultRadius > maxRadij)
            {
                acDblOpr.DefaultValue = maxRadij;
            }

            // The preview is drawn once for the default radius before the prompt and erased after
            // the loop.
            Point3d inputCenter = GetCenter(radius_halfShorter, center_halfShorter, acDblOpr.DefaultValue, neighbourVertices[1].Position);
            Point3dCollection inputPoint3dCollection = GetTessellatedPolyPointCollection(inputCenter, acDblOpr.DefaultValue, neighbourVertices);
            Polyline3d tempPolyline = new Polyline3d(Poly3dType.SimplePoly, inputPoint3dCollection, false);
            _tm.AddTransient(tempPolyline, TransientDrawingMode.Main, 0, _ic);

            bool isValid = false;

            do
            {
                acDoubRes = _doc.Editor.GetDouble(acDblOpr);


                if (acDoubRes.Status == PromptStatus.Cancel)
                {
                    break;
                }
                else if (acDoubRes.Status == PromptStatus.Keyword)
                {
                    if (acDoubRes.StringResult == "Half-shorter".Translate())
                    {
                        // Resetting the stored default to 0 makes half-shorter the default for
                        // later vertices and later runs.
                        defaultRadius = 0;
                        break;
                    }
                    else
                    {
                        break;
                    }
                }
                else if (acDoubRes.Value > maxRadij)
                {
                    // A value above maxRadij is rejected and the prompt repeats, so only cancel, a
                    // keyword or a fitting value leaves the loop.
                    _doc.Editor.WriteMessage("\nRadius too big.".Translate());
                }
                else
                {
                    isValid = true;
                }
            }
            while (!isValid);

            _tm.EraseTransient(tempPolyline, _ic);

            // A radius is remembered only when it differs from maxRadij, so choosing the limit
            // does not become the new default.
            if (acDoubRes.Status == PromptStatus.OK && acDoubRes.Value != maxRadij)
            {
                defaultRadius = acDoubRes.Value;
            }
            return acDoubRes;
        }

        /// <summary>
        /// Unit normal of the plane through the three vertices, taken from the cross product of the
        /// two segment directions. A zero cross product, as on a straight corner, falls back to the
        /// Z axis.
        /// </summary>
        private Vector3d GetNormalVector(PolylineVertex3d[] trojicaTock)
        {
            Vector3d normalVector;

            Vector3d AB = trojicaTock[0].Position.GetAsVector() - trojicaTock[1].Position.GetAsVector();
            Vector3d BC = trojicaTock[2].Position.GetAsVector() - trojicaTock[1].Position.GetAsVector();
            normalVector = AB.CrossProduct(BC);
            if (normalVector.Length == 0)
            {
                return Vector3d.ZAxis;
            }
            return normalVector / normalVector.Length;
        }


        /// <summary>
        /// The fillet's sweep is the angle at the center between the two tangent points. For the
        /// 90-degree example corner it is π/2.
        /// </summary>
        private double CenterAngle(PolylineVertex3d[] trojicaTock, Point3d center)
        {
            Point3d[] edgePoints = GetEdgePoints(trojicaTock, center);
            Vector3d a = edgePoints[0].GetAsVector() - center.GetAsVector();
            Vector3d b = edgePoints[1].GetAsVector() - center.GetAsVector();

            return a.GetAngleTo(b);

        }
        //returns 2 points which are on the 2 lines.These points also lie in plane whose normal is center-basicPoint.
        private Point3d[] GetEdgePoints(PolylineVertex3d[] trojicaTock, Point3d center)
        {
            Point3d[] points = new Point3d[2];

            //AB normal vector
            Vector3d normalVector = GetNormalVector(trojicaTock);


            //segments AB and BC
            for (int j = 0; j < 3; j = j + 2)
            {
                // A plane through the center with the segment direction as its normal cuts the
                // segment's line at the foot of the perpendicular from the center, which is the
                // tangent point. For center (2,2,0) in the example, the points are (2,0,0) on AB
                // and (0,2,0) on BC.
                Vector3d A_B = trojicaTock[j].Position.GetAsVector() - trojicaTock[1].Position.GetAsVector();
                Line3d lineSegment = new Line3d(trojicaTock[1].Position, trojicaTock[j].Position);
                Plane planeABC = new Plane(center, A_B);
                Point3d[] intersect3dPoints = lineSegment.IntersectWith(planeABC);
                if (j == 0)
                {
                    points[0] = intersect3dPoints[0];
                }
                else
                {
                    points[1] = intersect3dPoints[0];
                }
            }
            return points;
        }

        /// <summary>
        /// Builds the fillet as a list of points. It makes an arc around center in the corner's
        /// plane with the center angle as sweep, passes it through Funkcije.Rotate together with
        /// the first tangent point, then samples it from its start to its end.
        /// </summary>
        private Point3dCollection GetTessellatedPolyPointCollection(Point3d center, double radius, PolylineVertex3d[] neighbourVertices, bool max = false)
        {
            Vector3d normalVectorABC = GetNormalVector(neighbourVertices);
            CircularArc3d circularArc = new CircularArc3d(center, normalVectorABC,
                            center.GetAsVector() - GetEdgePoints(neighbourVertices, center)[0].GetAsVector(),
                            radius, 0, CenterAngle(neighbourVertices, center));
            Funkcije.Rotate(circularArc, center, normalVectorABC, GetEdgePoints(neighbourVertices, center)[0]);
            // MidOrdinateDistance is passed as the sampling tolerance, so a smaller setting yields
            // more points along the same arc.
            PointOnCurve3d[] pointsPoc = circularArc.GetSamplePoints(0, circularArc.GetParameterOf(circularArc.EndPoint), _mySettings.Settings.MidOrdinateDistance);
            Point3dCollection tessellatedPolyPointCollection = new Point3dCollection();

            int offset = 0;
            // max drops the first sample. RunBusiness sets it only for a radius equal to the
            // maximum radius.
            if (max)
            {
                offset += 1;
            }

            for (int j = offset; j < pointsPoc.Length; j++)
            {
                tessellatedPolyPointCollection.Add(pointsPoc[j].GetPoint());
            }

            return tessellatedPolyPointCollection;
        }

        /// <summary>
        /// Writes all pending arcs into the polyline: it inserts each arc's points using the
        /// filleted vertex's predecessor as the reference, then erases the filleted vertices.
        /// </summary>
        private void UpdatePolyline(Polyline3d originalPolyline, SortedDictionary<int, Point3dCollection> tessellatedPolys, Transaction tr)
        {
            originalPolyline.UpgradeOpen();

            // Ids are captured before any insertion, so key - 1 and i below still address original
            // vertices while new ones are being added.
            List<ObjectId> originalPolylineVertexId = originalPolyline.Cast<ObjectId>().ToList();

            foreach (KeyValuePair<int, Point3dCollection> kvp in tessellatedPolys)
            {
                for (int j = 0; j < kvp.Value.Count; j++)
                {
                    PolylineVertex3d nova = new PolylineVertex3d(kvp.Value[j]);
                    // Keys start at 1 because end vertices are never filleted, so key - 1 always
                    // names an original vertex.
                    originalPolyline.InsertVertexAt(originalPolylineVertexId[kvp.Key - 1], nova);
                }
            }

            for (int i = 0; i < originalPolylineVertexId.Count; i++)
            {
                // Only vertices that received an arc are erased, since the arc points take their
                // place.
                if (tessellatedPolys.ContainsKey(i))
                {
                    (tr.GetObject(originalPolylineVertexId[i], OpenMode.ForWrite) as PolylineVertex3d).Erase();
                }
            }
            // Flags the graphics as changed before returning the polyline to read mode, so the
            // display follows the new vertices.
            originalPolyline.RecordGraphicsModified(true);
            originalPolyline.DowngradeOpen();
        }

        /// <summary>
        /// A non-OK result leaves the setting unchanged. An accepted value is saved at once,
        /// whatever way the command ends.
        /// </summary>
        private void SetMidOrdinateDistance()
        {

            PromptDoubleOptions acDblOpr = new PromptDoubleOptions("Mid-ordinate distance".Translate())
            {
                AllowNegative = false,
                DefaultValue = _mySettings.Settings.MidOrdinateDistance
            };

            PromptDoubleResult acDoubRes = _doc.Editor.GetDouble(acDblOpr);
            if (acDoubRes.Status != PromptStatus.OK)
            {
                return;
            }
            _mySettings.Settings.MidOrdinateDistance = acDoubRes.Value;
            _mySettings.SaveSettings();
        }

        /// <summary>
        /// Fillets every interior vertex at one radius or, with the Half-shorter keyword, each at
        /// its own half-shorter radius. Straight corners are skipped, and Cancel leaves the map
        /// empty.
        /// </summary>
        private void TessellateAll(Polyline3d originalPoly, SortedDictionary<int, Point3dCollection> tessellatedPolys)
        {

            bool auto = false;
            double radius = 0;
            PromptDoubleOptions acDblOpr = new PromptDoubleOptions("")
            {
                Message = "Specify radius".Translate(),
                AllowNegative = false,
                AllowZero = false,
                AllowNone = false
            };
            acDblOpr.Keywords.Add("Half-shorter".Translate());

            PromptDoubleResult radiusInput = _doc.Editor.GetDouble(acDblOpr);
            if (radiusInput.Status == PromptStatus.Keyword)
            {
                auto = true;
            }
            else if (radiusInput.Status == PromptStatus.Cancel)
            {
                return;
            }
            else
            {
                radius = radiusInput.Value;
            }

            // Parameters 1 to EndParam - 1 are the interior vertices. The three vertex records are
            // built in memory from positions only and never touch the database.
            for (int i = 1; i < originalPoly.EndParam; i++)
            {
                PolylineVertex3d[] neighbourVertices = new PolylineVertex3d[3];
                neighbourVertices[0] = new PolylineVertex3d(originalPoly.GetPointAtParameter(i - 1));
                neighbourVertices[1] = new PolylineVertex3d(originalPoly.GetPointAtParameter(i));
                neighbourVertices[2] = new PolylineVertex3d(originalPoly.GetPointAtParameter(i + 1));

                Vector3d A_B = neighbourVertices[0].Position.GetAsVector() - neighbourVertices[1].Position.GetAsVector();
                Vector3d B_C = neighbourVertices[2].Position.GetAsVector() - neighbourVertices[1].Position.GetAsVector();
                if (A_B.IsParallelTo(B_C))
                {
                    continue;
                }

                Point3d center;
                double radiusHalfShorter = HalfShorterRadius(neighbourVertices, out center);
                Point3dCollection points = new Point3dCollection();
                // A half-shorter arc keeps its tangent points within half of each adjoining
                // segment, so arcs at neighbouring vertices cannot overlap.
                if (auto == true) // half shortest
                {
                    points = GetTessellatedPolyPointCollection(center, radiusHalfShorter, neighbourVertices);
                }
                else
                {
                    // A radius at or below the half-shorter one has a proportionally shorter
                    // tangent length, so it only needs the center scaled. Larger radii fall back
                    // to half-shorter with a message.
                    if (radius <= radiusHalfShorter)
                    {
                        Point3d centerGood = GetCenter(radiusHalfShorter, center, radius, originalPoly.GetPointAtParameter(i));
                        points = GetTessellatedPolyPointCollection(centerGood, radius, neighbourVertices);
                    }
                    else //if the radius is to big, fallback to half shortest
                    {
                        _doc.Editor.WriteMessage("\nAt vertex {0} radius is {1} instead of {2}".Translate(), i, radiusHalfShorter.ToString("#.000"), radius);
                        points = GetTessellatedPolyPointCollection(center, radiusHalfShorter, neighbourVertices);
                    }
                }
                tessellatedPolys.Add(i, points);
            }
        }

        /// <summary>
        /// Erases every tracked preview from the display, disposes it and empties the map,
        /// returning at once when nothing is tracked.
        /// </summary>
        private void ClearTransients(TransientManager tm)
        {
            if (_transientPolys.Count == 0)
            {
                return;
            }
            foreach (KeyValuePair<int, Polyline3d> kvp in _transientPolys)
            {
                tm.EraseTransient(kvp.Value, _ic);
                kvp.Value.Dispose();
            }
            _transientPolys.Clear();
        }

    }
}

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.InteropServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Mitero.Library.Extensions;
using Mitero.Translations;
using BrimeRix.ACADLib;
using BrimeRix.Acad.Tools;
using BrimeRix.Acad.Tools.Tools.GeneralSettings;
using Polyline = Autodesk.AutoCAD.DatabaseServices.Polyline;

namespace BrimeRix.Acad.Tools
{
    public class ElevationEditorEngine
    {
        /// <summary>
        /// Enum which specifies result of calling unmanaged cpp functions
        /// </summary>
        public enum mitero_featureline_result_enum :int
        {
            eOk,
            eNotObjectId,
            eNotPolyline3D,
            ePolyline3dIsEmpty,
            eFailedToOpenObject,
            eInvalidArguments,
            eAlreadyInUse,
            eNotMiteroPolyline,
            eNotFound,
            ePointIsOutsideOfPoly,
            eArraySizeMissmatch,
            eFeaturelineAlreadyMarkedAsFeatureline,
            eInvalidIndex,
            eInvalidStation,
            eFailedToSelect,
            eRemovedFeatureline,
            eErrorOccured,
        }

        public const string _settingsFileName = "BrimeRixElevationEditorSettings";
        private MySettingsElevationEditor _mySettings = new MySettingsElevationEditor(_settingsFileName);

        public BindingList<GridPointModel> _gridPoints = new BindingList<GridPointModel>();
        public List<FeatureLinePointModel> _elevPoints;
        public List<int> _selectedRows;
        public ObjectId _currentObjectId = ObjectId.Null;

        List<Drawable> _drawables = new List<Drawable>();

        Plane XY_PLANE = new Plane(new Point3d(0l, 0l, 0l), new Vector3d(0l, 0l, 1l));

        const double TOLERANCE = 0.0001;

        public ElevationEditorEngine()
        {
            MidOrdDistanceFromXData = string.Empty;
        }

        /// <summary>
        /// DLL Import section for c-extensions of Mitero
        /// </summary>
        #region DLL_IMPORT
        [DllImport("MiteroCLibAcad.arx", CallingConvention = CallingConvention.Cdecl)]
        public static extern mitero_featureline_result_enum mitero_featureline_add_overrule();
        [DllImport("MiteroCLibAcad.arx", CallingConvention = CallingConvention.Cdecl)]
        public static extern mitero_featureline_result_enum mitero_featureline_remove_overrule();
        [DllImport("MiteroCLibAcad.arx", CallingConvention = CallingConvention.Cdecl)]
        public static extern mitero_featureline_result_enum mitero_featureline_get_featurelineid(ref ObjectId objectId);
        [DllImport("MiteroCLibAcad.arx", CallingConvention = CallingConvention.Cdecl)]
        public static extern void mitero_featureline_get_elevpts(ObjectId objectId, [MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 2)] out double[] points, ref int arrayLength, [MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 4)] out int[] pointType, ref int typeLength);
        [DllImport("MiteroCLibAcad.arx", CallingConvention = CallingConvention.Cdecl)]
        public static extern mitero_featureline_result_enum mitero_featureline_set_elevpt(ObjectId objectId, int[] elevPtIndexes, double[] elevations, int length);
        [DllImport("MiteroCLibAcad.arx", CallingConvention = CallingConvention.Cdecl)]
        public static extern mitero_featureline_result_enum mitero_featureline_insert_elevpt(ObjectId objectId, double station, double elevation);
        [DllImport("MiteroCLibAcad.arx", CallingConvention = CallingConvention.Cdecl)]
        public static extern mitero_featureline_result_enum mitero_featureline_select_elevpt(ObjectId objectId, out int elevPtIndex);
        [DllImport("MiteroCLibAcad.arx", CallingConvention = CallingConvention.Cdecl)]
        public static extern mitero_featureline_result_enum mitero_featureline_erase_elevpt(ObjectId objectId, int[] elevPointIndex, int length);
        [DllImport("MiteroCLibAcad.arx", CallingConvention = CallingConvention.Cdecl)]
        public static extern mitero_featureline_result_enum mitero_featureline_convert_to(ObjectId objectId, double midOrdinateDist);
        [DllImport("MiteroCLibAcad.arx", CallingConvention = CallingConvention.Cdecl)]
        public static extern mitero_featureline_result_enum mitero_featureline_set_default_mid_ordinate_dist(double midOrdDistance);
        [DllImport("MiteroCLibAcad.arx", CallingConvention = CallingConvention.Cdecl)]
        public static extern mitero_featureline_result_enum mitero_featureline_get_default_mid_ordinate_dist(double midOrdDistance);
        [DllImport("MiteroCLibAcad.arx", CallingConvention = CallingConvention.Cdecl)]
        public static extern mitero_featureline_result_enum mitero_featureline_set_mid_ordinate_dist(ObjectId objectId, bool regenerate, double midOrdDistance);
        [DllImport("MiteroCLibAcad.arx", CallingConvention = CallingConvention.Cdecl)]
        public static extern mitero_featureline_result_enum mitero_featureline_get_mid_ordinate_dist(ObjectId objectId, ref double midOrdDistance);
        [DllImport("MiteroCLibAcad.arx", CallingConvention = CallingConvention.Cdecl)]
        public static extern mitero_featureline_result_enum mitero_featureline_interpolate(ObjectId objectId, double start_elevation, double end_elevation, int[] indexes, int lenght);
        [DllImport("MiteroCLibAcad.arx", CallingConvention = CallingConvention.Cdecl)]
        public static extern mitero_featureline_result_enum mitero_featureline_get_station_jig(ObjectId objectId, out double station, out double x, out double y, out double z); 
        #endregion

        #region PROPERTIES

        /// <summary>
        /// Gets or sets the bool value which specified if transient grid point was clicked by user
        /// </summary>
        public bool IsUserCellClick { get; set; }

        /// <summary>
        /// Gets or sets mid ordinate distance extracted from 3D polyline X.Data
        /// </summary>
        public string MidOrdDistanceFromXData { get; set; }

        /// <summary>
        /// Gets or sets the current document name on which command was opened
        /// </summary>
        public string SelectedDocumentName { get; set; }

        /// <summary>
        /// Gets or sets the last active document
        /// </summary>
        public string LastActiveDocument { get; set; }

        /// <summary>
        /// gets or sets the hasPointListChanged value, if true one selected row is allowed to be selected in grid, otherwise multiple rows are allowed
        /// </summary>
        public bool HasPointListChanged { get; set; }
        #endregion

        /// <summary>
        /// Checks if polyline object was selected
        /// </summary>
        public bool IsObjectSelected { get { return _currentObjectId != ObjectId.Null; } }

        public Document Doc;
        public Database Db;
        public Editor Ed;

        #region PUBLIC_METHODS
        /// <summary>
        /// Opens ElevationEditorDialog with settings saved in settings file
        /// </summary>
        public void Start()
        {
            SetDocument();
            _mySettings.LoadSettings();
            // Display rounding follows the working database's linear unit precision, replacing any
            // loaded value.
            _mySettings.Settings.Precision = HostApplicationServices.WorkingDatabase.Luprec;
            try
            {
                Application.ShowModelessDialog(new ElevationEditorDialog(this, _mySettings));
            }
            catch (Exception)
            {
                // If the dialog cannot be shown, its open flag is reset so the command can be
                // started again.
                ElevationEditorDialog._isDialogueOpened = false;
            }
        }

        /// <summary>
        ///  Sets the Autocad document
        /// </summary>
        public void SetDocument()
        {
            Doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.CurrentDocument;
            SelectedDocumentName = Doc.Name;
            Db = Doc.Database;
            Ed = Doc.Editor;
        }

        /// <summary>
        /// Converts given polyline2d to 3d by calling unamanged function
        /// </summary>
        /// <param name="polylineId"></param>
        /// <param name="midOrdDist">Mid ordinate distance</param>
        /// <returns></returns>
        bool MarkPolylineAsXPline(ObjectId polylineId, double midOrdDist)
        {
            mitero_featureline_result_enum result = mitero_featureline_convert_to(polylineId, midOrdDist);
            // Conversion also counts as success when the polyline already carries the mark, so
            // reselecting an existing XPline does not fail.
            if (result == mitero_featureline_result_enum.eOk || result == mitero_featureline_result_enum.eFeaturelineAlreadyMarkedAsFeatureline)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Gets BindingList of grid points model to fill the datagridview in elevation editor dialog
        /// </summary>
        /// <returns>True if list was successfuly created, otherwise False</returns>
        public bool? GetGridPoints(bool firstRun = true)
        {
            if (firstRun)
            {
                ObjectId selectedObjectId = ObjectId.Null;
                PromptSelectionResult selectResult = SelectPolyline();
                if (selectResult != null)
                {
                    //Convert selection to ObjectId
                    selectedObjectId = SelectionToObjectId(selectResult);
                }

                if (selectedObjectId != ObjectId.Null)
                {
                    _currentObjectId = selectedObjectId;

                    //Mark polyline as feature line
                    try
                    {
                        if (!MarkPolylineAsXPline(_currentObjectId, _mySettings.Settings.MidOrdDist))
                        {
                            Ed.WriteMessage("\nUnable to mark 3D polyline as XPline.".Translate());
                            return false;
                        }
                        // The mark is written before the extended data is read, so the
                        // mid-ordinate value is available even for a freshly converted polyline. A
                        // missing entry leaves an empty string.
                        MidOrdDistanceFromXData = Eed.EedGet(selectedObjectId, "MITERO_XPLINE_APPN")?.ToString() ?? String.Empty;
                    }
                    catch (Exception)
                    {
                        Ed.WriteMessage("\nUnable to extract mid-ordinate distance from given 3D polyline.".Translate());
                        return false;
                    }

                    //Get elevation points
                    GetElevationPoints(selectedObjectId);
                }
                else
                {
                    if (selectResult != null)
                    {
                        //Exits command with False if Escape was pressed by user
                        if (selectResult.Status.Equals(PromptStatus.Cancel))
                        {
                            Ed.WriteMessage("\nSelection cancelled or document changed.".Translate());
                            return false;
                        }
                    }

                    if (selectResult == null)
                    {
                        Ed.WriteMessage("\nNothing selected.".Translate());
                        return false;
                    }

                    // With no usable object while the document is still active, the conversion is
                    // reported as failed. If the document changed, null is returned so the caller
                    // can tell this case apart from a failure.
                    if (CheckCurrentDocument(false))
                    {
                        Ed.WriteMessage("\nUnable to convert object to 3D polyline with given mid-ordinate distance.".Translate());
                        return false;
                    }
                    else
                        return null;
                }
            }
            else
            {
                //First run is skipped
                GetElevationPoints(_currentObjectId);
            }

            //Check if all polylines are erased after calling PEDIT or if selected polyline3d doesn't have any verticesS
            if (_elevPoints == null || _elevPoints.Count == 0)
            {
                _currentObjectId = ObjectId.Null;
                return false;
            }

            //Convert elevation points to point model (to display data on datagridview)
            var bindingList = new BindingList<GridPointModel>(_gridPoints.ToArray());
            _gridPoints = new BindingList<GridPointModel>();
            if (_elevPoints != null)
            {
                for (int i = 0; i < _elevPoints.Count; i++)
                {
                    GridPointModel pointModel = new GridPointModel();
                    pointModel.VerNum = _elevPoints[i].Index + 1;
                    pointModel.Type = _elevPoints[i].Type.ToString();
                    pointModel.Station = Math.Round(_elevPoints[i].Distance, _mySettings.Settings.Precision).ToString();
                    pointModel.Elevation = Math.Round(_elevPoints[i].Z, _mySettings.Settings.Precision);

                   
                    //Set current grid point grade, slope back
                    if (i != 0)
                    {
                        // Back grade uses previous Z minus current Z, the opposite sign of the
                        // front grade (next Z minus current Z). A rise from 10 to 11 over 20 units
                        // shows -5% behind the upper vertex and +5% ahead of the lower one.
                        double deltaZ = _elevPoints[i - 1].Z - _elevPoints[i].Z;
                        // Equal stations give a zero length, so the division yields ±infinity (or
                        // NaN when Z is also equal); GradeToString and GradeToSlope handle the
                        // infinities.
                        double backGrade = CalculateSlopeGrade3D(_elevPoints[i].Distance - _elevPoints[i - 1].Distance, deltaZ);
                        pointModel.GB = GradeToString(backGrade);
                        pointModel.SB = GradeToSlope(backGrade);
                    }

                    //Set current grid point grade, slope front
                    if (i != _elevPoints.Count - 1)
                    {
                        // Front grade is measured toward the next vertex: Z 10 to 11 over a length
                        // of 20 gives 0.05, shown as "5%" and "1:20".
                        double deltaZ = _elevPoints[i + 1].Z - _elevPoints[i].Z;
                        pointModel.Length = Math.Round(_elevPoints[i + 1].Distance - _elevPoints[i].Distance, _mySettings.Settings.Precision).ToString();
                        double frontGrade = CalculateSlopeGrade3D(_elevPoints[i + 1].Distance - _elevPoints[i].Distance, deltaZ);
                        pointModel.GA = GradeToString(frontGrade);
                        pointModel.SA = GradeToSlope(frontGrade);
                    }

                    _gridPoints.Add(pointModel);
                }

                //Get selection but only if the list is different
                if (!firstRun && !ComparePointList(bindingList, _gridPoints, ref _selectedRows))
                    HasPointListChanged = true;
                else
                    HasPointListChanged = false;
            }

            return true;
        }

        #endregion

        /// <summary>
        /// Converts prompt selection result to ObjectId of desired object
        /// </summary>
        /// <param name="result">Prompt selection result</param>
        /// <returns>ObjectId of selecetd object</returns>
        ObjectId SelectionToObjectId(PromptSelectionResult result)
        {
            using (Transaction tr = Db.TransactionManager.StartTransaction())
            {
                foreach (SelectedObject item in result.Value)
                {
                    DBObject dbObject = tr.GetObject(item.ObjectId, OpenMode.ForRead);
                    Type objectType = dbObject.GetType();

                    //If selected entity is 3D polyline its eligible for Elevation editor work
                    if (objectType == typeof(Polyline3d))
                    {
                        return item.ObjectId;
                    }
                    else if (objectType == typeof(Polyline2d))
                    {
                        //Check for polyline type
                        Polyline2d pl2d = dbObject as Polyline2d;
                        // Only simple 2D polylines can be converted. Fitted and splined types are
                        // refused here.
                        if (pl2d.PolyType != Poly2dType.SimplePoly)
                        {
                            Ed.WriteMessage(string.Format("\nUnable to convert Polyline2d type {0} to Polyline3d".Translate(), pl2d.PolyType.ToString()));
                            return ObjectId.Null;
                        }

                        //Check for holding bulge value
                        HasBulges(pl2d, tr);
                    }

                    // Only a single selection is requested, so the loop handles at most one
                    // object. Unlisted types fall through to ObjectId.Null.
                    if (objectType == typeof(Polyline) || objectType == typeof(Polyline2d) || objectType == typeof(Arc) || objectType == typeof(Circle) || objectType == typeof(Line))
                    {
                        //Convert selected polyline2d, or arc, or circle or line to 3d polyline, if user agrees
                        if (QueryUserIfConvert())
                        {
                            _currentObjectId = ConvertNon3dLineTo3D(dbObject.ObjectId);
                            //In case of error
                            if (_currentObjectId.IsNull)
                                return _currentObjectId;

                            //Delete converted object if user agrees
                            _mySettings.Settings.EraseObject = QueryUserIfDelete();
                            if (_mySettings.Settings.EraseObject)
                            {
                                // The original is opened for read and must be upgraded before it
                                // can be erased. Commit is reached only on the conversion path;
                                // other paths end the transaction without committing.
                                dbObject.UpgradeOpen();
                                dbObject.Erase();
                            }
                            tr.Commit();
                            return _currentObjectId;
                        }
                    }
                }
            }
            return ObjectId.Null;
        }

        /// <summary>
        /// Checks if selected polyline has any bulges in polyline 2d
        /// </summary>
        /// <param name="pl2d">Polyline2d object</param>
        /// <param name="tr">Autocad transaction</param>
        /// <returns>True if Polyline2d has bulge vertex, otherwise False</returns>
        bool HasBulges(Polyline2d pl2d, Transaction tr)
        {
            foreach (ObjectId id in pl2d)
            {
                Vertex2d vert = (Vertex2d)tr.GetObject(id, OpenMode.ForRead);
                if (vert.Bulge != 0)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Converts polyline, circle, line or arc to 3d polyline
        /// </summary>
        /// <param name="objectId">Selected polyline id</param>
        /// <returns>Converted polyline3d id if not null</returns>
        ObjectId ConvertNon3dLineTo3D(ObjectId objectId)
        {
            //If mid ordinate distance is zero override it with default value
            if (_mySettings.Settings.MidOrdDist == 0)
                _mySettings.Settings.MidOrdDist = 0.01;

            var poly3d = MyCommands.mitero_autocadgrading(objectId, 0, 0, 0, 0, -1, _mySettings.Settings.MidOrdDist);
            //Mark polyline as extablished mitero xpline, if it was successfuly converted
            if (poly3d.IsValid)
            {
                // The new polyline is marked with the same distance it was tessellated with. If
                // marking fails, the caller gets ObjectId.Null even though a polyline was created.
                if (!MarkPolylineAsXPline(poly3d, _mySettings.Settings.MidOrdDist))
                {
                    return ObjectId.Null;
                }
            }
            return poly3d;
        }

        /// <summary>
        /// Queries user if he wants to convert table polyline to 3dpoly to edit it via custom ElevationEditor dialog
        /// </summary>
        /// <returns>True if user chooses to edit polyline in ElevationEditor, otherwise False</returns>
        bool QueryUserIfConvert()
        {
            PromptKeywordOptions keys = new PromptKeywordOptions("");
            keys.Message = "\nConvert selected line to 3D Polyline and edit in Elevation editor?".Translate();
            keys.Keywords.Add("Yes", "Yes".Translate());
            keys.Keywords.Add("No", "No".Translate());
            keys.Keywords.Default = "Yes";
            if (Doc.Editor.GetKeywords(keys).StringResult == "Yes")
                return true;
            return false;
        }

        /// <summary>
        /// Queries user if he wants to erase selecetd polyline after being converted, default option is No
        /// </summary>
        /// <returns>True is user chooses to erase converted polyline, otherwise False</returns>
        bool QueryUserIfDelete()
        {
            PromptKeywordOptions keys = new PromptKeywordOptions("");
            keys.Message = "\n" + "Delete original line?";
            keys.Keywords.Add("Yes", "Yes".Translate());
            keys.Keywords.Add("No", "No".Translate());
            keys.Keywords.Default = "No";
            if (Doc.Editor.GetKeywords(keys).StringResult == "Yes")
                return true;
            return false;
        }

        /// <summary>
        /// Asks user to select object to extract 3d polyline id from
        /// </summary>
        /// <returns>Selection result in case of success, otherwise null</returns>
        PromptSelectionResult SelectPolyline()
        {
            try
            {
                PromptSelectionOptions options = new PromptSelectionOptions();
                SelectionFilter filter = new SelectionFilter(new TypedValue[] {
            new TypedValue((int)DxfCode.Operator, "<or"),
            new TypedValue((int)DxfCode.Start, "LWPOLYLINE"),
            new TypedValue((int)DxfCode.Start, "POLYLINE"),
            new TypedValue((int)DxfCode.Start, "LINE"),
            new TypedValue((int)DxfCode.Start, "ARC"),
            new TypedValue((int)DxfCode.Start, "CIRCLE"),
            new TypedValue((int)DxfCode.Operator, "or>")
        });
                string allKeywords = options.Keywords.GetDisplayString(true);
                options.MessageForAdding = "\nSelect objects:".Translate() + allKeywords;
                options.MessageForRemoval = "\nRemove objects:".Translate() + allKeywords;
                // SingleOnly ends the prompt after the first pick. The filter limits the choice to
                // the types SelectionToObjectId can handle.
                options.SingleOnly = true;
                PromptSelectionResult res = Ed.GetSelection(options, filter);
                // Any status other than OK, including Cancel, comes back as null, so callers
                // cannot tell cancel from nothing selected.
                if (res.Status == PromptStatus.OK)
                    return res;
                else
                    return null;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Converts grade in float number to string of percentages
        /// </summary>
        /// <param name="grade">Grade which is to be converted to string</param>
        /// <returns>Converted string</returns>
        string GradeToString(double grade)
        {
            if (double.IsPositiveInfinity(grade))
                return "∞%";
            if (double.IsNegativeInfinity(grade))
                return "-∞%";
            // Grade is a ratio, shown in percent: 0.05 becomes "5%" at the drawing's unit
            // precision.
            return Math.Round(100 * grade, _mySettings.Settings.Precision) + "%";
        }

        /// <summary>
        /// Converts grade in float number to slope in format 1:X
        /// </summary>
        /// <param name="grade">Grade which is to be converted ot slope</param>
        /// <returns>Converted string</returns>
        string GradeToSlope(double grade)
        {
            if (double.IsInfinity(grade))
                return "1:0";
            if (grade == 0)
                return "1:∞";
            // Slope is the reciprocal of the grade: a grade of 0.05 gives "1:20". Infinite grade
            // (vertical) maps to "1:0" and zero grade to "1:∞".
            double value = Math.Round(1 / grade, _mySettings.Settings.Precision);
            return "1:" + value;
        }

        /// <summary>
        /// Converts string of slope to grade in float number
        /// </summary>
        /// <param name="slope">Slope which is to be converted to grade</param>
        /// <returns>Converted slope</returns>
        public double SlopeStringToGrade(string slope)
        {
            // The first two characters ("1:") are stripped. The result is in percent, unlike
            // GradeToSlope's input, which is a plain ratio: "1:20" returns 5, not 0.05.
            double value = slope.Remove(0, 2).ToDouble();
            // "1:0" reads back as an infinite grade, matching what GradeToSlope produces for a
            // vertical segment.
            if (value == 0)
                return double.PositiveInfinity;
            return (1 / value) * 100;
        }

        /// <summary>
        /// Checks if current Feature line with _currentObjectId is erased
        /// </summary>
        /// <returns>True if object is erased, otherwise False</returns>
        public bool ObjectErased()
        {
            try
            {
                bool erased = true;
                using (Transaction tr = Db.TransactionManager.StartTransaction())
                {
                    // A failed open, such as an invalid or null id, is treated as erased.
                    erased = tr.GetObject(_currentObjectId, OpenMode.ForRead).IsErased;
                    tr.Commit();
                }
                return erased;
            }
            catch { return true; }
        }

        #region PRIVATE_METHODS

        /// <summary>
        /// Gets elevation points from currently selected feature line object
        /// </summary>
        void GetElevationPoints(ObjectId objectId)
        {
            double[] pointCoord = null;
            int pointsLen = 0;
            int[] types = null;
            int typesLen = 0;
            mitero_featureline_get_elevpts(objectId, out pointCoord, ref pointsLen, out types, ref typesLen);
            ConvertToPointData(pointCoord, pointsLen, types, typesLen);
        }

        /// <summary>
        /// Converts returned values from cpp unmanaged function to point data
        /// </summary>
        /// <param name="data">Coordinates</param>
        /// <param name="arrayLength">Array length</param>
        /// <param name="types">Types of points</param>
        /// <param name="typeLength">Array length if types</param>
        void ConvertToPointData(double[] data, int arrayLength, int[] types, int typeLength)
        {
            int i = 0;
            _elevPoints = new List<FeatureLinePointModel>();
            // The native call returns a flat array of four doubles per vertex (X, Y, Z, station),
            // so arrayLength is the count of doubles, not of vertices. The types array holds one
            // entry per vertex, read at j / 4.
            for (int j = 0; j < arrayLength; j += 4)
            {
                FeatureLinePointModel model = new FeatureLinePointModel
                {
                    X = data[j], //x coord of vertex
                    Y = data[j + 1], //y coord of vertex
                    Z = data[j + 2], //z coord (elevation) of vertex
                    Distance = data[j + 3], //distance from start of fetaure line to that vertex
                    Index = i,
                    Type = types is null ? 0 : (FeatureLinePointType)types[j / 4],
                };
                _elevPoints.Add(model);
                i += 1;
            }

        }

        /// <summary>
        /// Calculate slope grade of feature line given the station length and elevation delta
        /// </summary>
        double CalculateSlopeGrade3D(double length, double delta)
        {
            return delta / length;
        }

        /// <summary>
        /// Calculates previous point elevation from next point, given the grade %
        /// </summary>
        /// <param name="pointIndex">Index of given point</param>
        /// <param name="grade">Grade %</param>
        /// <returns>Elevation as double</returns>
        public double CalculatePreviousElevationFromGrade(int pointIndex, double grade)
        {
            //Check distance
            double pointDistance = _elevPoints[pointIndex].Distance - _elevPoints[pointIndex - 1].Distance;
            // % * [Station length] /100 = Delta of Zs
            double deltaZ = grade * pointDistance / 100;
            //Get first point elevation (we calculatin previous from next one)
            return _elevPoints[pointIndex].Z - deltaZ;
        }

        /// <summary>
        /// Calculates next point elevation from previous point, given the grade %
        /// </summary>
        /// <param name="pointIndex">Index of given point</param>
        /// <param name="grade">Grade %</param>
        /// <returns>Elevation as double</returns>
        public double CalculateNextElevationFromGrade(int pointIndex, double grade)
        {
            // pointIndex must be below the last index. With Z 100, a gap of 20 and 5%, the next
            // elevation is 101.
            double stationLength = _elevPoints[pointIndex + 1].Distance - _elevPoints[pointIndex].Distance;
            // % * [Station length] /100 = Delta of Zs
            double deltaZ = grade * stationLength / 100;
            //Get next point elevation (we calculate next from previous one)
            return _elevPoints[pointIndex].Z + deltaZ;
        }

        /// <summary>
        /// Adds transient marker on selected point in normal grip color
        /// </summary>
        /// <param name="lastSelectedRows">Selected indexes</param>
        internal void AddTransientMarker(List<int> lastSelectedRows)
        {
            // Row indexes index _elevPoints directly, so they must be valid against the current
            // point list.
            List<Point3d> pointsToSelect = ConvertIndexesToPointsAndZoom(lastSelectedRows, _mySettings.Settings.ZoomToSelectedVertex);

            // Old markers are cleared first so each selection change shows only the current rows.
            ClearTransGraphics();
            ViewTableRecord currentView = Ed.GetCurrentView();
            Vector3d viewVector = currentView.ViewDirection.GetNormal();
            // Marker radius is 1/200 of the current view width, so circles keep the same size on
            // screen at any zoom.
            double factor = currentView.Width / 200;
            AddTransientCircle(pointsToSelect, viewVector, factor);
            DrawTransientGraphics();
        }

        /// <summary>
        /// Converts list of int to list of points and zooms to them if enabled in settings
        /// </summary>
        /// <param name="lastSelectedRows">Index of selected row</param>
        /// <param name="zoomToPoints">Zoom to selected point</param>
        /// <returns>List of points</returns>
        List<Point3d> ConvertIndexesToPointsAndZoom(List<int> lastSelectedRows, bool zoomToPoints)
        {
            List<Point3d> pointsToSelect = new List<Point3d>();
            foreach (var item in lastSelectedRows)
            {
                pointsToSelect.Add(new Point3d(_elevPoints[item].X, _elevPoints[item].Y, _elevPoints[item].Z));
            }

            //In case when user clicks cell, not changes the start/end station in value box
            if (lastSelectedRows.Count > 0 && IsUserCellClick && zoomToPoints)
            {
                // The minimum zoom extent is 1/50 of the first-to-last vertex distance, so zooming
                // to one vertex does not zoom in without limit.
                ViewManipulation.MinWidthHeight = GetMinWidthHeightValue();
                ViewManipulation.ZoomToCenter(pointsToSelect);
                IsUserCellClick = false;
            }
            return pointsToSelect;
        }

        /// <summary>
        /// Adds transient circle given the list of points
        /// </summary>
        /// <param name="pointsToSelect">Points which needs to be marked with circle</param>
        /// <param name="viewVector">View normal vector</param>
        /// <param name="factor">Circle size</param>
        /// <param name="colorIndex">Color index</param>
        internal void AddTransientCircle(List<Point3d> pointsToSelect, Vector3d viewVector, double factor, int colorIndex = 1)
        {
            foreach (var item in pointsToSelect)
            {
                var circ = new Circle(item, viewVector, factor);
                circ.Layer = "0";
                circ.ColorIndex = colorIndex;
                _drawables.Add(circ);
            }
        }

        /// <summary>
        /// Adds transient circle given the index of point
        /// </summary>
        /// <param name="i">Index of vertex in the selected list of points</param>
        /// <param name="viewVector">View normal vector</param>
        /// <param name="factor">Circle size</param>
        /// <param name="colorIndex">Color index</param>
        internal void AddTransientCircle(int i, Vector3d viewVector, double factor, int colorIndex = 1)
        {
            var circ = new Circle(new Point3d(_elevPoints[i].X, _elevPoints[i].Y, _elevPoints[i].Z), viewVector, factor);
            circ.Layer = "0";
            circ.ColorIndex = colorIndex;
            _drawables.Add(circ);
        }

        /// <summary>
        /// Draw transient graphics on the screen
        /// </summary>
        internal void DrawTransientGraphics()
        {
            using (TransientManager tm = TransientManager.CurrentTransientManager)
            {
                using (Doc.LockDocument())
                {
                    using (Doc.TransactionManager.StartTransaction())
                    {
                        foreach (Drawable item in _drawables)
                        {
                            // Every drawable is re-added on each call. GetPolylineVertexes relies
                            // on ClearTransGraphics erasing by mode and by item to remove any
                            // duplicates.
                            tm.AddTransient(item, TransientDrawingMode.Highlight, 128, new IntegerCollection());
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Clears transient graphics on screen
        /// </summary>
        public void ClearTransGraphics()
        {
            using (Doc.LockDocument())
            {
                using (Transaction tr = Doc.TransactionManager.StartTransaction())
                {
                    // All highlight transients at depth 128 are erased, not only the ones in
                    // _drawables.
                    TransientManager.CurrentTransientManager.EraseTransients(TransientDrawingMode.Highlight, 128, new IntegerCollection());
                    IntegerCollection numIntColl = new IntegerCollection();
                    foreach (Drawable item in _drawables)
                    {
                        TransientManager.CurrentTransientManager.EraseTransient(item, numIntColl);
                        // The circles are disposed once erased and the list is emptied, so each
                        // drawable is shown and disposed only once.
                        item.Dispose();
                    }
                    _drawables.Clear();
                    tr.Commit();
                }
            }
        }

        /// <summary>
        /// Add a new elevation point
        /// </summary>
        internal double AddElevationPoint()
        {
            double station = 0;
            double x, y, z;
            // The jig returns the picked station and the point on the polyline. Its Z is offered
            // as the default elevation.
            if (mitero_featureline_get_station_jig(_currentObjectId, out station, out x, out y, out z) == mitero_featureline_result_enum.eOk)
            {
                double elevation = 0;
                //Ask user for new elevation value with default value of current polyline3d elevation on given station
                if (QueryUserForElevation(z, out elevation))
                {
                    mitero_featureline_insert_elevpt(_currentObjectId, station, elevation);
                }
            }
            // The station is returned even when the jig or the prompt fails, and then it is 0.
            return station;
        }

        /// <summary>
        /// Bulk sets new elevations for elevation points (vertices)
        /// </summary>
        /// <param name="id">Object id</param>
        /// <param name="indexes">Indexes to set new elevations to</param>
        /// <param name="elevations">Elevations to set</param>
        public void SetElevationPoint(ObjectId id, int[] indexes, double[] elevations)
        {
            using (var trans = Db.TransactionManager.StartTransaction())
            {
                // The native call writes the elevations. RecordGraphicsModified then makes the
                // change redraw, and the transaction commits only on eOk.
                if (mitero_featureline_set_elevpt(id, indexes, elevations, indexes.Length) == mitero_featureline_result_enum.eOk)
                {
                    Polyline3d poly3d = trans.GetObject(id, OpenMode.ForWrite) as Polyline3d;
                    if (poly3d != null)
                        poly3d.RecordGraphicsModified(true);
                    trans.Commit();
                }
            }
        }

        /// <summary>
        /// Deletes elevation points (vertices) with given indexes
        /// </summary>
        /// <param name="indexes">Indexes of points to delete</param>
        public void DeleteElevationPoint(int[] indexes)
        {
            mitero_featureline_erase_elevpt(_currentObjectId, indexes, indexes.Length);
        }

        /// <summary>
        /// Sets the value of mid ordinate distance
        /// </summary>
        /// <returns></returns>
        internal bool UpdateMidOrdinateDistance()
        {
            // A zero result is eOk. Passing false for regenerate updates the stored distance
            // without regenerating the polyline.
            if (mitero_featureline_set_mid_ordinate_dist(_currentObjectId, false, _mySettings.Settings.MidOrdDist) == 0)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Interpolates elevation from first to last points
        /// </summary>
        /// <param name="list">Progression of selected points</param>
        internal void InterpolatePointsFromFirstToLast(List<int> list)
        {
            List<Point3d> pointsToSelect = new List<Point3d>();
            foreach (var item in list)
            {
                var vert = _elevPoints[item];
                pointsToSelect.Add(new Point3d(vert.X, vert.Y, vert.Z));
            }
            // Only the elevations of the first and last listed indexes are passed, and the
            // vertices in between are set from them. The list must not be empty, because First()
            // would throw.
            mitero_featureline_interpolate(_currentObjectId, pointsToSelect.First().Z, pointsToSelect.Last().Z, list.ToArray(), list.Count);
        }

        /// <summary>
        /// Updates autocad screen
        /// </summary>
        internal void UpdateScreen()
        {
            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.CurrentDocument.Editor.UpdateScreen();
        }

        /// <summary>
        /// Selects vertex in polyline directly in Autocad drawing
        /// </summary>
        /// <returns>Index of verted if selected one is from the polyline, otherwise -1</returns>
        public int GetPolylineVertex()
        {
            PromptPointResult ptRes;
            // Object snap is forced to endpoint (1) so picks land exactly on vertices, and the
            // user's setting is restored on every exit.
            short currentOSnap = (short)Application.GetSystemVariable("OSMODE");
            Application.SetSystemVariable("OSMODE", 1);
            int index = 0;
            //Make sure that user select only the polyline

            do
            {
                PromptPointOptions ptOpts = new PromptPointOptions("");
                ptOpts.Message = "\nSelect vertex".Translate();
                ptRes = Ed.GetPoint(ptOpts);
                if (ptRes.Status == PromptStatus.OK)
                {
                    if (IsPointVertex(ptRes.Value, ref index))
                    {
                        Application.SetSystemVariable("OSMODE", currentOSnap);
                        return index;
                    }
                }
            } while (ptRes.Status != PromptStatus.Cancel);
            Application.SetSystemVariable("OSMODE", currentOSnap);
            return -1;
        }

        /// <summary>
        /// Gets vertexes from Autocad drawing
        /// </summary>
        /// <param name="preselected">Preselected vertexes from application</param>
        /// <returns></returns>
        public List<int> GetPolylineVertexes(List<int> preselected)
        {
            ViewTableRecord currentView = Ed.GetCurrentView();
            Vector3d viewVector = currentView.ViewDirection.GetNormal();
            double factor = currentView.Width / 200;
            int index = 0;
            // Picking repeats until the native selection returns something other than eOk. Indexes
            // already chosen are skipped, and new ones are appended to the caller's list and
            // marked in color 4.
            while (mitero_featureline_select_elevpt(_currentObjectId, out index) == mitero_featureline_result_enum.eOk)
            {
                if (!preselected.Contains(index))
                {
                    preselected.Add(index);
                    AddTransientCircle(index, viewVector, factor, 4);
                    DrawTransientGraphics();
                    Ed.WriteMessage(string.Format("\nAdded vertex {0}".Translate(), index));
                }
            }
            return preselected;
        }

        /// <summary>
        /// Checks if selected point is the exact location as one of the vertexes in polyline
        /// </summary>
        /// <param name="pickedPoint">Point which was selected by user</param>
        /// <param name="vertexIndex">Point index on polyline</param>
        /// <returns>True if given point is on top of polyline vertex, otherwise False</returns>
        bool IsPointVertex(Point3d pickedPoint, ref int vertexIndex)
        {
            bool pointMatched = false;
            foreach (var item in _elevPoints)
            {
                Point3d vert = new Point3d(item.X, item.Y, item.Z);
                // A vertex matches only within 0.0001 in 3D, so the snapped pick must also match
                // the elevation. The first match wins.
                if (pickedPoint.DistanceTo(vert) < TOLERANCE)
                {
                    pointMatched = true;
                    vertexIndex = item.Index;
                    break;
                }
            }
            return pointMatched;
        }

        /// <summary>
        /// Checks if old and new lists are the same by comparing the station value
        /// </summary>
        /// <param name="oldList">Old list</param>
        /// <param name="newList">New list</param>
        /// <param name="selectedRows">Selected rows indexes</param>
        /// <returns></returns>
        bool ComparePointList(BindingList<GridPointModel> oldList, BindingList<GridPointModel> newList, ref List<int> selectedRows)
        {
            // With no selection there is nothing to remap, and the list counts as unchanged.
            if (selectedRows == null)
                return true;

            List<int> newIndexes = new List<int>() { };
            bool sameList = true;
            foreach (var item in selectedRows)
            {
                // Rows are matched by their rounded station string, so two vertices at the same
                // rounded station map to the first one.
                var found = newList.FirstOrDefault(x => x.Station == oldList[item].Station);
                if (found != null)
                {
                    newIndexes.Add(found.VerNum - 1);
                }
                else
                {
                    sameList = false;
                }
            }
            selectedRows = newIndexes;
            return sameList;
        }

        /// <summary>
        /// Removes polyline transient graphics from document - used when user switches to another document when command is active
        /// </summary>
        public void ClearTransientOnDocument()
        {
            if (_drawables != null && _drawables.Count > 0)
            {
                // Transients belong to the document where they were drawn, so that document is
                // activated before clearing.
                if (!Doc.IsActive)
                    ActivateDocument(SelectedDocumentName);
                ClearTransGraphics();
            }
        }

        /// <summary>
        /// Checks if current autocad doc is active
        /// </summary>
        /// <param name="setDoc">Set new value of Document</param>
        /// <returns></returns>
        public bool CheckCurrentDocument(bool setDoc = true)
        {
            if (!Doc.IsActive)
            {
                // When the active document changed, the engine rebinds to the new one unless
                // setDoc is false.
                if (setDoc)
                    SetDocument();
                return false;
            }
            return true;
        }

        /// <summary>
        /// Activates document with provided docName
        /// </summary>
        /// <param name="docName">Name of document</param>
        public void ActivateDocument(string docName)
        {
            foreach (Document doc in Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager)
            {
                if (doc.Name == docName)
                {
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument = doc;
                    break;
                }
            }
        }

        /// <summary>
        /// Gets Z value of polyline3d for given station
        /// Station of 0 represents Z value of first point of polyline3d
        /// </summary>
        /// <param name="station">Stationing</param>
        /// <returns>Elevation located on stationing value</returns>
        double GetCurrent3dPolyElevation(double station)
        {
            double result = 0;
            using (Transaction tr = Db.TransactionManager.StartTransaction())
            {
                Polyline3d poly3d = tr.GetObject(_currentObjectId, OpenMode.ForRead) as Polyline3d;
                if (poly3d != null)
                {
                    result = poly3d.GetPointAtDist(station).Z;
                }
            }
            return result;
        }

        /// <summary>
        /// Queries user to provide elevation value for new point
        /// </summary>
        /// <param name="elevation"></param>
        /// <returns></returns>
        bool QueryUserForElevation(double defaultValue, out double elevation)
        {
            //Set the default value to current polyline3d elevation from given station - provide user a suggestion on what to set as new value
            elevation = 0;
            PromptDoubleOptions options = new PromptDoubleOptions("\nEnter elevation:".Translate());
            options.DefaultValue = defaultValue;
            options.AllowNone = false;
            PromptDoubleResult res = Ed.GetDouble(options);
            if (res.Status == PromptStatus.OK)
            {
                elevation = res.Value;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Save MidOrdDist value to GeneralSettings.
        /// </summary>
        public void SaveDefaultMidOrdDistance()
        {
            GeneralSettings.XPlineMidOrdinateDistance = _mySettings.Settings.MidOrdDist;
            GeneralSettings.SaveSettings();
            // The default is stored both in general settings and in the native library, so later
            // conversions use it.
            mitero_featureline_set_default_mid_ordinate_dist(_mySettings.Settings.MidOrdDist);
        }

        /// <summary>
        /// Gets the minimum width and height value
        /// </summary>
        /// <returns>widthValue / 50</returns>
        double GetMinWidthHeightValue()
        {
            if (_elevPoints.Count > 1)
            {
                Point3d firstPoint = new Point3d(_elevPoints.First().X, _elevPoints.First().Y, _elevPoints.First().Z);
                Point3d lastPoint = new Point3d(_elevPoints.Last().X, _elevPoints.Last().Y, _elevPoints.Last().Z);
                double widthValue = firstPoint.DistanceTo(lastPoint);
                return widthValue / 50;
            }
            // With fewer than two vertices the minimum zoom size falls back to 1 drawing unit.
            return 1;
        }
        #endregion
    }
}

/*
 * Builds a paper-space viewport on a chosen layout, together with a matching frame block in model
 * space that the user places and rotates with two jigs. Start first gets the viewport size and its
 * paper-space centre from the layout's paper minus the configured margins. GetCenterPtAndRotation
 * then drags a rectangle at the drawing scale, first for position and then for rotation.
 * SetViewport creates the viewport, optionally on a cloned layout and with a north arrow. The
 * frame block is inserted from a resource drawing, sized through dynamic properties, and tagged
 * with EED that links it to the viewport, the north arrow, its size and its scale. UpdateVP later
 * reads that EED back from a frame block to re-aim the viewport and turn the north arrow.
 */
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DatabaseServices.Filters;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using BrimeRix.ACADLib;
using MiteroTestEngine;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Mitero.Translations;
using Autodesk.AutoCAD.ApplicationServices;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;
using OpenFileDialog = Autodesk.AutoCAD.Windows.OpenFileDialog;

namespace BrimeRix.Acad.Tools.Tools.LayoutFromPolyline
{
    public class LayoutFromPolyline
    {
        /// <summary>
        /// These three fields are read from the active document when the object is constructed, so
        /// an instance keeps working against that document even if another one becomes active
        /// later.
        /// </summary>
        Database _db = Application.DocumentManager.MdiActiveDocument.Database;
        Document _doc = Application.DocumentManager.MdiActiveDocument;
        Editor _ed = Application.DocumentManager.MdiActiveDocument.Editor;

        List<ObjectId> selectedObjects = new List<ObjectId>();
        /// <summary>
        /// Settings saved under this name supply the margins, layout name, scale, copy, lock and
        /// north-arrow options that Start and SetViewport read.
        /// </summary>
        public MySettings _laySettings = new MySettings("MiteroSetViewport");

        /// <summary>
        /// Builds a new dictionary of annotation scale name to scale factor on every get. Any
        /// exception, including a duplicate name reaching Add, is swallowed, and whatever was
        /// collected up to that point is returned, possibly nothing.
        /// </summary>
        public Dictionary<string, double> _layScales
        {
            get
            {
                Dictionary<string, double> ret = new Dictionary<string, double>();
                try
                {
                    var dList = _db.ObjectContextManager.GetContextCollection("ACDB_ANNOTATIONSCALES");
                    foreach (AnnotationScale sc in dList)
                    {
                        ret.Add(sc.Name, sc.Scale);
                    }
                }
                catch { }
                return ret;
            }
        }
        #region Main

        /// <summary>
        /// RUn function
        /// </summary>
        /// <returns></returns>
        public bool Start(bool testmode = false)
        {
            // After GetViportSizeAndPosition these two hold the viewport centre X and Y in paper
            // units, not margins, because they are passed to its centerX and centerY parameters.
            double topM = 0, bottomM = 0;

            double viewPortH = 0;
            double viewPortW = 0;
            //Rotation Jig
            double rotation;
            PromptResult pResult = null;
            Point3d bottomLeftVpPoint = new Point3d();
            Point3d centerPoint = new Point3d();

            //Calculate viewpor size and position on chosen layout, and store it for the following steps...
            if (!GetViportSizeAndPosition(_laySettings.Settings.top, _laySettings.Settings.bottom, _laySettings.Settings.left, _laySettings.Settings.right, _laySettings.Settings.layoutName, ref viewPortH, ref viewPortW, ref topM, ref bottomM))
            {
                System.Windows.MessageBox.Show("Margins are to big for selected paper.".Translate());
                return false;
            }

            // Each pass places one frame and viewport. The loop repeats only outside test mode,
            // while the last prompt was OK and copyMultiple is set, so every extra pass lands on a
            // newly cloned layout.
            do
            {
                // Test mode skips both jigs and uses fixed values. pResult stays null here, which
                // is why every condition below tests testmode before reading pResult.Status.
                if (testmode)
                {
                    viewPortW = 6.99999975970411;
                    viewPortH = 6.499999759704109;
                    _laySettings.Settings.scale = 0.01;
                    bottomLeftVpPoint = new Point3d(20214.8378864865, 20301.9245621622, 96.0);
                    centerPoint = new Point3d(20564.8378744717, 20626.9245501474, 0);
                    rotation = 1.0471975511965976;
                }
                else
                {
                    // pResult ends up holding the last drag that ran: the position drag if that
                    // one was not OK, otherwise the rotation drag.
                    GetCenterPtAndRotation(viewPortW, viewPortH, _laySettings.Settings.scale, ref bottomLeftVpPoint, ref centerPoint, out rotation, ref pResult, testmode);
                }
                // A cancelled or failed rotation drag creates nothing on this pass and also ends
                // the loop.
                if (testmode || pResult.Status == PromptStatus.OK)
                {
                    ObjectId northArrowId = ObjectId.Null;

                    // topM and bottomM go in as SetViewport's centerX and centerY. northArrowId
                    // stays Null unless a north arrow is drawn.
                    ObjectId vp = SetViewport(_laySettings.Settings.copyMultiple, topM, bottomM, viewPortH, viewPortW, _laySettings.Settings.scale, bottomLeftVpPoint,
                        rotation, _laySettings.Settings.layoutName, _laySettings.Settings.lockViewport, ref northArrowId);

                    // Insert frame block
                    ObjectId frameBlockId = InsertBlock(MiteroSetupUtils.ResourcesFolder + "\\Mitero_layout_frame.dwg");
                    // Stopping here leaves behind the viewport, and any north arrow, that
                    // SetViewport has already committed.
                    if (frameBlockId == ObjectId.Null)
                    {
                        return false;
                    }

                    using (var trans = _db.TransactionManager.StartTransaction())
                    {
                        // Paper sizes are divided by the scale to get model units. For example, a
                        // viewport 6.5 high at scale 0.01 gives a frame 650 high.
                        double dynScale = _laySettings.Settings.scale;
                        var btDef = trans.GetObject(_db.BlockTableId, OpenMode.ForRead) as BlockTable;
                        var modelSpace = trans.GetObject(btDef[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;
                        var block = trans.GetObject(frameBlockId, OpenMode.ForRead) as BlockTableRecord;

                        // The frame is inserted at the jig's bottom-left point with no Rotation of
                        // its own. Its turn is carried by the Angle dynamic property, set to π/2
                        // plus the jig rotation, and UpdateVP subtracts that π/2 again.
                        using (var frameBlockRef = new BlockReference(bottomLeftVpPoint, block.ObjectId))
                        {
                            modelSpace.AppendEntity(frameBlockRef);
                            trans.AddNewlyCreatedDBObject(frameBlockRef, true);

                            double frameRotation = Math.PI / 2 + rotation;
                            SetDynamicProperty(frameBlockRef, "Height", viewPortH / dynScale);
                            SetDynamicProperty(frameBlockRef, "Width", viewPortW / dynScale);
                            SetDynamicProperty(frameBlockRef, "Angle", frameRotation);
                            // These EED keys are what UpdateVP reads back. The viewport link is
                            // stored as the handle's hex string.
                            Eed.EedSet(trans, frameBlockRef.ObjectId, "Mitero_Frame_Layout", vp.Handle.ToString());
                            //Store frame dimension in Eed
                            Eed.EedSet(trans, frameBlockRef.ObjectId, "Mitero_Frame_H", viewPortH);
                            Eed.EedSet(trans, frameBlockRef.ObjectId, "Mitero_Frame_W", viewPortW);
                            Eed.EedSet(trans, frameBlockRef.ObjectId, "Mitero_Frame_Scale", dynScale);
                            // When no north arrow was drawn, this stores the handle of
                            // ObjectId.Null.
                            Eed.EedSet(trans, frameBlockRef.ObjectId, "Mitero_North_Arrow", northArrowId.Handle.ToString());
                        }
                        trans.Commit();
                    }
                }
            } while (!testmode && pResult.Status == PromptStatus.OK && _laySettings.Settings.copyMultiple);

            //Because canceled with pressing 'esc' don't save settings
            if (!testmode && pResult.Status == PromptStatus.Cancel)
            {
                // Only a cancel returns false. An OK result that ends the loop because
                // copyMultiple is off, and any other status, fall through to true.
                return false;
            }
            return true;
        }
        #endregion
        /// <summary>
        /// Turns margins and a layout's paper into a viewport size and centre. Inch margins are
        /// first brought to millimetres so they match PlotPaperSize. The paper is then divided by
        /// the custom print scale, and X and Y swap for 90° and 270° plot rotation. For example,
        /// 297 × 210 paper at 1:1 with 10 on every side gives w 277 and h 190. The centre is
        /// measured from the printable-area minimum and the plot origin: with those at zero,
        /// centerX = 10 + 138.5 = 148.5. Results are converted back to inches at the end when the
        /// layout uses inches.
        /// </summary>
        private bool GetViportSizeAndPosition(double topM, double bottomM, double leftM, double rightM, string layoutName, ref double h, ref double w, ref double centerX, ref double centerY)
        {
            using (Transaction trans = _db.TransactionManager.StartTransaction())
            {
                Layout layout = (Layout)trans.GetObject(LayoutManager.Current.GetLayoutId(layoutName), OpenMode.ForRead);

                if (layout.PlotPaperUnits == PlotPaperUnit.Inches)
                {
                    topM = topM * 25.4;
                    bottomM = bottomM * 25.4;
                    leftM = leftM * 25.4;
                    rightM = rightM * 25.4;
                }

                if (layout.PlotRotation == PlotRotation.Degrees000 || layout.PlotRotation == PlotRotation.Degrees180)
                {
                    w = layout.PlotPaperSize.X * layout.CustomPrintScale.Denominator / layout.CustomPrintScale.Numerator - leftM - rightM;
                    h = layout.PlotPaperSize.Y * layout.CustomPrintScale.Denominator / layout.CustomPrintScale.Numerator - topM - bottomM;
                }
                else
                {
                    h = layout.PlotPaperSize.X * layout.CustomPrintScale.Denominator / layout.CustomPrintScale.Numerator - topM - bottomM;
                    w = layout.PlotPaperSize.Y * layout.CustomPrintScale.Denominator / layout.CustomPrintScale.Numerator - leftM - rightM;
                }

                // Margins that use up the whole paper, or more, give no usable viewport, so the
                // method reports false. ref values already written stay as they are.
                if (w <= 0 || h <= 0)
                {
                    trans.Commit();
                    return false;
                }

                if (layout.PlotRotation == PlotRotation.Degrees000 || layout.PlotRotation == PlotRotation.Degrees180)
                {
                    centerX = leftM + w / 2 - layout.PlotPaperMargins.MinPoint.X - layout.PlotOrigin.X;
                    centerY = bottomM + h / 2 - layout.PlotPaperMargins.MinPoint.Y - layout.PlotOrigin.Y;
                }
                else
                {
                    centerX = leftM + w / 2 - layout.PlotPaperMargins.MinPoint.Y - layout.PlotOrigin.Y;
                    centerY = bottomM + h / 2 - layout.PlotPaperMargins.MinPoint.X - layout.PlotOrigin.X;
                }

                if (layout.PlotPaperUnits == PlotPaperUnit.Inches)
                {
                    centerX = centerX / 25.4;
                    centerY = centerY / 25.4;
                    h = h / 25.4;
                    w = w / 25.4;
                }

                trans.Commit();
            }
            return true;
        }

        /// <summary>
        /// Prompts for an entity and opens the picked object for read in a short transaction.
        /// Nothing is returned.
        /// </summary>
        public void GetVP()
        {
            PromptEntityResult per = _ed.GetEntity("\nSelect VP".Translate());
            ObjectId frameBlockRefId = per.ObjectId;

            using (Transaction trans = _db.TransactionManager.StartTransaction())
            {
                trans.GetObject(frameBlockRefId, OpenMode.ForRead);
                trans.Commit();
            }
        }

        /// <summary>
        /// The rectangle spans w/scale by h/scale model units from the origin. For example, w 7 at
        /// scale 0.01 is 700 units wide. In test mode the method only sets bottomLeftPt to the
        /// origin and returns with rotation 0, without prompting. When the position drag is not OK
        /// it returns with rotation 0 and the points unchanged.
        /// </summary>
        public void GetCenterPtAndRotation(double w, double h, double scale, ref Point3d bottomLeftPt, ref Point3d centerPt, out double rotation, ref PromptResult promptResult, bool testmode = false)
        {
            #region Moving of the rectangle

            Polyline src = new Polyline(4);
            src.AddVertexAt(0, new Autodesk.AutoCAD.Geometry.Point2d(0, 0), 0, 0, 0);
            src.AddVertexAt(1, new Autodesk.AutoCAD.Geometry.Point2d(0 + w / scale, 0), 0, 0, 0);
            src.AddVertexAt(2, new Autodesk.AutoCAD.Geometry.Point2d(0 + w / scale, 0 + h / scale), 0, 0, 0);
            src.AddVertexAt(3, new Autodesk.AutoCAD.Geometry.Point2d(0, 0 + h / scale), 0, 0, 0);
            src.Closed = true;

            // The clone is taken before the position jig moves src, so it is still at the origin
            // until it is displaced to the chosen point for the rotation jig.
            Polyline copy = src.Clone() as Polyline;
            double angle = 0;
            rotation = 0;
            JigPolyPosition jigPos = new JigPolyPosition(src, Point3d.Origin);
            jigPos.h = h;
            jigPos.w = w;
            jigPos.mRotation = angle;
            jigPos.scale = scale;
            jigPos.rotateMode = false;
            #region TestMode
            if (testmode)
            {
                bottomLeftPt = new Point3d(0, 0, 0);
                return;
            }
            #endregion

            //Drag position jig
            PromptResult pr = _ed.Drag(jigPos);
            promptResult = pr;
            if (pr.Status != PromptStatus.OK)
                return;

            bottomLeftPt = jigPos._BottomLeftPt;
            centerPt = jigPos._CenterPoint;

            //Move copy to the adequate position
            Matrix3d trDisp = Matrix3d.Displacement(bottomLeftPt - Point3d.Origin);
            copy.TransformBy(trDisp);

            // Drag rotation jig
            JigPolyRotation jigRot = new JigPolyRotation(copy);
            jigRot.w = w;
            jigRot.h = h;
            jigRot.scale = scale;
            jigRot._BottomLeftPt = jigPos._BottomLeftPt;

            // The rotation is read from the jig whatever the drag status is. Callers decide
            // through promptResult whether to use it.
            PromptResult prRot = _ed.Drag(jigRot);
            promptResult = prRot;
            rotation = jigRot.mRotation;
            #endregion

        }

        /// <summary>
        /// Reads a drawing into a side database and inserts it into the current one as an anonymous
        /// block definition named "*U", returning that block record's id. Any failure in reading or
        /// inserting is reported on the command line and returns ObjectId.Null.
        /// </summary>
        ObjectId InsertBlock(string fileNameAndPath)
        {
            ObjectId ret = ObjectId.Null;
            try
            {
                using (Database frameDb = new Database(false, true))
                {
                    frameDb.ReadDwgFile(fileNameAndPath, FileOpenMode.OpenForReadAndAllShare, true, string.Empty);
                    ret = _db.Insert("*U", frameDb, true);
                }
            }
            catch
            {
                _ed.WriteMessage("Error reading file:".Translate() + fileNameAndPath);
            }
            return ret;
        }

        /// <summary>
        /// Adds a viewport to the named layout, or to a new clone of it when createCopy is set.
        /// centerX and centerY are the paper-space centre from GetViportSizeAndPosition. Returns
        /// the viewport id and reports any north arrow through northArrowId.
        /// </summary>
        private ObjectId SetViewport(bool createCopy, double centerX, double centerY,
            double h, double w, double scale,
            Point3d blPt, double rotation, string layoutName, bool lockVP, ref ObjectId northArrowId)
        {
            ObjectId viport = ObjectId.Null;

            // Add viewport
            using (Transaction trans = _db.TransactionManager.StartTransaction())
            {
                BlockTable btDef = trans.GetObject(_db.BlockTableId,
                         OpenMode.ForRead) as BlockTable;
                DBDictionary layoutsDef = trans.GetObject(_db.LayoutDictionaryId, OpenMode.ForRead) as DBDictionary;

                string curLayoutName = layoutName;
                if (createCopy)
                {
                    // Looks for the first free name newLayoutName followed by a count, starting at
                    // 1. For example, if "Sheet1" exists the clone becomes "Sheet2". CloneLayout's
                    // last argument, the dictionary count, puts the new tab at the end.
                    int cnt = 1;
                    do
                    {
                        curLayoutName = _laySettings.Settings.newLayoutName + cnt.ToString();
                        cnt++;
                    } while (layoutsDef.Contains(curLayoutName));
                    LayoutManager.Current.CloneLayout(layoutName, curLayoutName, layoutsDef.Count);
                }

                Layout layout = layoutsDef.GetAt(curLayoutName).GetObject(OpenMode.ForRead) as Layout;
                BlockTableRecord layoutForWrite = trans.GetObject(layout.BlockTableRecordId, OpenMode.ForWrite) as BlockTableRecord;

                BlockTableRecord modelSpace = trans.GetObject(btDef[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;
                using (Viewport acVport = new Viewport())
                {
                    ApplyViewPortProps(acVport, w, h, scale, rotation, blPt, centerX, centerY, lockVP);

                    layoutForWrite.AppendEntity(acVport);
                    trans.AddNewlyCreatedDBObject(acVport, true);

                    // For the original layout, the viewport is switched on while that layout is
                    // current, and then the previously current layout is restored. A cloned layout
                    // skips this step.
                    if (!createCopy)
                    {
                        var curLayout = LayoutManager.Current.CurrentLayout;
                        LayoutManager.Current.SetCurrentLayoutId(layout.ObjectId);
                        acVport.On = true;
                        LayoutManager.Current.CurrentLayout = curLayout;
                    }

                    viport = acVport.ObjectId;
                }


                // A north-arrow definition is looked up by the file name without its extension. If
                // none is found, the drawing is inserted through InsertBlock.
                if (_laySettings.Settings.drawNorthArrow)
                {
                    string blockName = System.IO.Path.GetFileNameWithoutExtension(_laySettings.Settings.northArrowFileName);
                    ObjectId blockId = ObjectId.Null;

                    if (!btDef.Has(blockName))
                    {
                        blockId = InsertBlock(_laySettings.Settings.northArrowFileName);
                    }
                    else
                    {
                        blockId = btDef[blockName];
                    }

                    Point3d northArrowInsertionPoint;
                    double offsetX = _laySettings.Settings.northOffsetX;
                    double offsetY = _laySettings.Settings.northOffsetY;

                    // The arrow sits at a corner of the viewport rectangle, moved inward by the
                    // offsets. For example, with centre (150,100), w 277, h 190 and offsets 10,
                    // TopRight gives (278.5, 185) and BottomLeft gives (21.5, 15).
                    switch (_laySettings.Settings.northInsertionPoint)
                    {
                        case NorthInsertionPoint.TopRight:
                            // Top-right corner: (xCenter + width/2 - offsetX, yCenter + height/2 - offsetY)
                            northArrowInsertionPoint = new Point3d(centerX + w / 2 - offsetX, centerY + h / 2 - offsetY, 0);
                            break;
                        case NorthInsertionPoint.BottomRight:
                            // Bottom-right corner: (xCenter + width/2 - offsetX, yCenter - height/2 + offsetY)
                            northArrowInsertionPoint = new Point3d(centerX + w / 2 - offsetX, centerY - h / 2 + offsetY, 0);
                            break;
                        case NorthInsertionPoint.BottomLeft:
                            // Bottom-left corner: (xCenter - width/2 + offsetX, yCenter - height/2 + offsetY)
                            northArrowInsertionPoint = new Point3d(centerX - w / 2 + offsetX, centerY - h / 2 + offsetY, 0);
                            break;
                        case NorthInsertionPoint.TopLeft:
                            // Top-left corner: (xCenter - width/2 + offsetX, yCenter + height/2 - offsetY)
                            northArrowInsertionPoint = new Point3d(centerX - w / 2 + offsetX, centerY + h / 2 - offsetY, 0);
                            break;
                        default:
                            // Default to top-right corner if the selection is invalid
                            northArrowInsertionPoint = new Point3d(centerX + w / 2 - offsetX, centerY + h / 2 + offsetY, 0);
                            break;
                    }

                    using (BlockReference blRef = new BlockReference(northArrowInsertionPoint, blockId))
                    {
                        // Using -rotation matches the TwistAngle that ApplyViewPortProps gives the
                        // viewport, so the arrow turns with the twisted view.
                        blRef.Rotation = -rotation;
                        blRef.ScaleFactors = new Autodesk.AutoCAD.Geometry.Scale3d(_laySettings.Settings.northArrowScale);

                        northArrowId = layoutForWrite.AppendEntity(blRef);
                        trans.AddNewlyCreatedDBObject(blRef, true);
                    }
                }
                trans.Commit();

            }
            return viport;
        }

        /// <summary>
        /// Updates the linked viewport and north arrow from the position and rotation of the given frame block.
        /// </summary>
        /// <param name="acTrans"></param>
        /// <param name="frameBlockRef"></param>
        public static void UpdateVP(Transaction acTrans, BlockReference frameBlockRef)
        {
            var _db = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database;
            var _doc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument;
            var _ed = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor;

            //Extract ObjectId data form frameBlockRef Eed extension. Stored like handle in hex.
            string vpIdStrHex = Eed.EedGet(frameBlockRef, "Mitero_Frame_Layout") as string;
            string northHandle = Eed.EedGet(frameBlockRef, "Mitero_North_Arrow") as string;
            double frameH = (double) Eed.EedGet(frameBlockRef, "Mitero_Frame_H");
            double frameW =  (double) Eed.EedGet(frameBlockRef, "Mitero_Frame_W");
            double frameScale = (double)Eed.EedGet(frameBlockRef, "Mitero_Frame_Scale");
            double angle = (double) GetDynamicProperty(frameBlockRef, "Angle");
            if (!string.IsNullOrEmpty(vpIdStrHex))
            {
                try
                {
                    // Validate hex by converting and checking if the handle maps to an object
                    long num = Convert.ToInt64(vpIdStrHex, 16);
                    var handle = new Handle(num);
                    // The false argument only resolves an existing handle and does not create one.
                    ObjectId vpId = _db.GetObjectId(false, handle, 0);

                    // A frame made without a north arrow stores the null handle; it leaves
                    // northId null, so only the north-arrow update is skipped.
                    long northNum = Convert.ToInt64(northHandle, 16);
                    var northHandleObj = new Handle(northNum);
                    // If the handle is not found, northId stays null and the later north-arrow
                    // check skips it.
                    _db.TryGetObjectId(northHandleObj, out ObjectId northId);

                    if (!vpId.IsNull)
                    {
                        Viewport acVPort = acTrans.GetObject(vpId, OpenMode.ForWrite) as Viewport;
                        Layout layout = GetLayoutFromViewport(acVPort, acTrans);
                        // The layout being refreshed comes from the viewport's owner block record,
                        // which GetLayoutFromViewport opens for write.
                        Autodesk.AutoCAD.DatabaseServices.PlotSettingsValidator.Current.RefreshLists(layout);
                        if (acVPort != null)
                        {
                            var curLayout = Autodesk.AutoCAD.DatabaseServices.LayoutManager.Current.CurrentLayout;
                            Autodesk.AutoCAD.DatabaseServices.LayoutManager.Current.SetCurrentLayoutId(layout.ObjectId);
                            // The lock state is kept so the viewport can be unlocked for the
                            // changes below and restored afterwards.
                            bool tempLocked = acVPort.Locked;

                            // This recovers the placing rotation. Start leaves Rotation at 0 and
                            // sets Angle to π/2 + r, so the result is r. For example, Angle π/2 +
                            // π/3 gives π/3. Any later turn of the block's Rotation adds to it.
                            double rotation = frameBlockRef.Rotation + angle - Math.PI / 2;
                            // Get Frame rotation around Geometric center
                            Point3d blPoint = frameBlockRef.Position;
                            // The frame centre before rotation comes from the stored paper size
                            // and scale. For example, 7 / 0.01 / 2 = 350 model units to the right
                            // of the insertion point.
                            Point3d centerPoint = new Point3d(blPoint.X + frameW / frameScale / 2, blPoint.Y + frameH / frameScale / 2, 0);
                            var vector = blPoint.GetVectorTo(centerPoint);
                            var rotatedVector = vector.RotateBy(rotation, Vector3d.ZAxis);
                            Point3d rotatedPoint = blPoint + rotatedVector;

                            acVPort.Locked = false;
                            Point2d cent2d = new Point2d(rotatedPoint.X, rotatedPoint.Y);
                            // The model-space centre is rotated by -rotation about the origin to
                            // match the TwistAngle of -rotation, the same step ApplyViewPortProps
                            // uses when the viewport is created.
                            var newCent = cent2d.RotateBy(-rotation, Point2d.Origin);

                            // Update the viewport with the new center and rotation
                            acVPort.TwistAngle = -rotation;
                            acVPort.ViewCenter = newCent;

                            //Sets the viewport display on
                            acVPort.On = true;
                            //Updates viewport display status
                            acVPort.UpdateDisplay();

                            acVPort.Locked = tempLocked;
                            Autodesk.AutoCAD.DatabaseServices.LayoutManager.Current.CurrentLayout = curLayout;
                        }
                        else
                        {
                            _ed.WriteMessage("\nReferenced object is not a viewport or could not be opened.".Translate());
                        }
                    }
                    else
                    {
                        _ed.WriteMessage("\nFailed to resolve ObjectId from handle.".Translate());
                    }

                    // The arrow is turned whether or not the viewport step above succeeded, as
                    // long as its handle still resolves to a live object.
                    if ( !northId.IsNull && !northId.IsErased && northId.IsValid)
                    {
                        BlockReference bref = acTrans.GetObject(northId, OpenMode.ForWrite) as BlockReference;
                        bref.Rotation = -(frameBlockRef.Rotation + angle - Math.PI / 2);
                    }
                }
                catch (System.Exception ex)
                {
                    // Catches both bad hex text and failures while opening or changing the
                    // viewport or arrow. Work done before the failure stays in the caller's
                    // transaction.
                    _ed.WriteMessage("\nError converting handle to ObjectId:".Translate() + ex.Message);
                }
            }
        }

        // Find viewport owner layout.
        public static Layout GetLayoutFromViewport(Viewport vp, Transaction tr)
        {
            BlockTableRecord ownerBtr = tr.GetObject(vp.OwnerId, OpenMode.ForRead) as BlockTableRecord;
            if (ownerBtr != null && ownerBtr.IsLayout)
            {
                return tr.GetObject(ownerBtr.LayoutId, OpenMode.ForWrite) as Layout;
            }
            return null;
        }

        /// <summary>
        /// Sets the paper-space position and size first, then aims the view. The model-space centre
        /// is found by taking half the rectangle in model units (w/scale/2, h/scale/2) from the
        /// bottom-left point and rotating that vector by rotation about the bottom-left point. The
        /// view is unlocked while TwistAngle and ViewCenter are set, and lockVP is applied at the
        /// end.
        /// </summary>
        void ApplyViewPortProps(Viewport acVport, double w, double h, double scale, double rotation, Point3d bottomLeftPt, double centerX, double centerY, bool lockVP)
        {
            //Place initial centerpoint.
            acVport.CenterPoint = new Point3d(centerX, centerY, 0);
            acVport.Width = w;
            acVport.Height = h;
            acVport.CustomScale = scale;

            //Get Viewport geometric center
            Point3d w1 = bottomLeftPt;
            Point3d w2 = new Point3d(w1.X + w / scale / 2, w1.Y + h / scale / 2, 0);
            Vector3d vec = w1.GetVectorTo(w2);
            Vector3d vecR = vec.RotateBy(rotation, Vector3d.ZAxis);
            Point3d midw = w1 + vecR;

            //Set the view center for the viewport from the rotated geometric center.
            acVport.Locked = false;
            Point2d cent2d = new Point2d(midw.X, midw.Y);
            var newCent = cent2d.RotateBy(-rotation, Point2d.Origin);

            acVport.TwistAngle = -rotation;
            acVport.ViewCenter = newCent;
            //Update locked status
            acVport.Locked = lockVP;
        }

        /// <summary>
        /// Set a dynamic block property value. Returns False if property read only.
        /// </summary>
        /// <param name="br"></param>
        /// <param name="propertyName"></param>
        /// <param name="newValue"></param>
        /// <returns></returns>
        private bool SetDynamicProperty(BlockReference br, string propertyName, double newValue)
        {
            foreach (DynamicBlockReferenceProperty prop in br.DynamicBlockReferencePropertyCollection)
            {
                if (string.Equals(prop.PropertyName, propertyName, StringComparison.OrdinalIgnoreCase))
                {
                    if (prop.ReadOnly) {
                        return false;
                    }
                    var allowed = prop.GetAllowedValues();
                    if (allowed != null && allowed.Length > 0)
                    {
                        bool match = false;
                        foreach (var a in allowed)
                        {
                            if (Equals(a, newValue))
                            {
                                match = true;
                                break;
                            }
                        }
                        if (!match) {
                            return false;
                        }
                    }

                    prop.Value = newValue;
                    return true;
                }
            }
            return false; // Property not found
        }

        /// <summary>
        /// Returns null for a null reference, for a missing property, or when reading the value
        /// throws.
        /// </summary>
        private static object GetDynamicProperty(BlockReference br, string propertyName)
        {
            if (br == null) {
                return null;
            }
            foreach (DynamicBlockReferenceProperty prop in br.DynamicBlockReferencePropertyCollection)
            {
                if (string.Equals(prop.PropertyName, propertyName, StringComparison.OrdinalIgnoreCase))
                {
                    try { 
                    return prop.Value; 
                    }
                    catch { return null; }
                }
            }
            return null; // Property not found
        }

        /// <summary>
        /// Returns layout names in dictionary order, leaving out "Model". The command line prints
        /// only the heading, not the names. The transaction is aborted because it only reads.
        /// </summary>
        public List<string> ListLayouts()
        {
            var layouts = new List<string>();
            using (Transaction trans = _db.TransactionManager.StartTransaction())
            {
                // Get the layout dictionary of the current database
                DBDictionary layoutDict = (DBDictionary)trans.GetObject(_db.LayoutDictionaryId, OpenMode.ForRead);
                _doc.Editor.WriteMessage("\nLayouts:".Translate());
                foreach (DBDictionaryEntry entry in layoutDict)
                {
                    if (entry.Key != "Model")
                        layouts.Add(entry.Key);
                }
                trans.Abort();
            }
            return layouts;
        }
    }
}

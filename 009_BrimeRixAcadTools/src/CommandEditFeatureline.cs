using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace BrimeRix.Acad.Tools
{
    /// <summary>
    /// Says whether a featureline point is a real polyline vertex or a separate elevation point.
    /// Move and remove operations only apply to elevation points, which is why
    /// eFeaturelineNotElveationPoint exists.
    /// </summary>
    public enum FeatureLinePointType
    {
        /// <summary>
        /// These points fix the polyline geometry, so changing one changes the 3D polyline itself.
        /// </summary>
        Vertex,     // A 3d polyline vertex, XY pierce point of the featureline
        /// <summary>
        /// Only elevation points are valid targets for the remove-then-insert move. Other points
        /// return eFeaturelineNotElveationPoint.
        /// </summary>
        Elevation   // A elevation point, normally written by our dynamic block
    }

    /// <summary>
    /// Possible results of modifying the 3dPolyline Featurline Points
    /// </summary>
    public enum mitero_featureline_result_enum
    {
        //  0 - Success

        /// <summary>
        /// Successfully added or removed a FL Point
        /// </summary>
        eFeaturelineOk = 0,

        ///-1 - Error moving featureline point
        /// <summary>
        /// Part of the process of modifying the FL Points is 
        /// removing a point first, then inserting.
        /// This error means we've failed removing the point first
        /// </summary>
        eFeaturelineMoveFailed = -1,

        ///-2 - Error moving featureline point
        /// <summary>
        /// Failed removing the FeaturePoint
        /// </summary>
        eFeaturelineFailedRemovingFeaturePoint = -2,

        ///-3 - Error moving featureline point
        /// <summary>
        /// Not an elevation point
        /// </summary>
        eFeaturelineNotElveationPoint = -3,

        ///-4 - Error moving featureline point
        /// <summary>
        /// Failed inserting a new FeaturePoint
        /// </summary>
        eFeaturelineInsertFeaturePointFailed = -4,

        ///-10 - Error completing operation
        /// <summary>
        /// Selected entity is null
        /// </summary>
        eFeaturelineSelectedEntityIsNull = -10,

        ///-11 - Error completing operation
        /// <summary>
        /// Featureline is unknown
        /// </summary>
        eFeaturelineIsNull = -11,

        ///-12 - Operation Failed
        /// <summary>
        /// The featureline has zero featurepoints
        /// </summary>
        eFeaturelineHasZeroFeaturePoints = -12,

        ///-13 - Error completing operation
        /// <summary>
        /// Featureline is not a valid 3d polyline
        /// </summary>
        eFeaturelineErrorOpening3dPoly = -13,

        ///-14 - Nothing to do
        /// <summary>
        /// Object is already marked as featureline
        /// </summary>
        eFeaturelineAlreadyMarkedAsFeatureline = -14,

        ///-15 - Error completing operation
        /// <summary>
        /// The selected Entity is not a simple 3d polyline.simple means exactly
        ///The Polyline Layer is CIVIL3DSURFACEACTIVE
        ///The Pline’s PolylineType isSimple3dPolyline
        /// </summary>
        eFeaturelineSelectedEntityIsNotSimple3dPoly = -15,

        ///-16 - Error completing operation
        /// <summary>
        /// The coordinates given are not within the limits of the featureline
        /// </summary>
        eFeaturelineOutOfBounds = -16,

        ///-17 - Command has been aborted
        /// <summary>
        /// Error User has cancelled creating the featureline
        /// </summary>
        eFeaturelineUserCanceled = -17,

        ///-18 - Command has been aborted
        /// <summary>
        /// User finished creating the featureline with null input
        /// </summary>
        eFeaturelineUserFinishedWithNullInput = -18,

        ///-100 - User error
        /// <summary>
        /// Unknown error
        /// </summary>
        eFeaturelineError = -100,

        ///-200 - Operation Failed
        /// <summary>
        /// Bad parameter passed to the method
        /// </summary>
        eFeaturelineInvalidInput = -200,

        ///-1000 - User error
        /// <summary>
        /// Returned an acad EeStatus error code
        /// </summary>
        eFeaturelineAcadErrorStatus = -1000,

        ///-100000 - User error
        /// <summary>
        /// Unknown error
        /// </summary>
        eFeaturelineUnknownError = -100000,
    }
}

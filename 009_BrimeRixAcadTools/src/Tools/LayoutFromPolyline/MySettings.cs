/*
 * Holds the default values for viewport and layout creation, covering the margins, scale, north
 * arrow placement and file, layout names, and the lock and copy flags. MySettings binds these
 * defaults to DefaultSettings, given either a file name alone or a file name plus a key.
 */
using BrimeRix.ACADLib;
using Autodesk.AutoCAD.Geometry;
using Mitero.Translations;

namespace BrimeRix.Acad.Tools.Tools.LayoutFromPolyline
{
    /// <summary>
    /// Custom class to hold all settings
    /// </summary>
    public class VPSettingsDefaults
    {
        public double top;
        public double bottom;
        public double left;
        public double right;
        public double scale;
        public double northOffsetX;
        public double northOffsetY;
        public double northArrowScale;
        public string layoutName;
        public string northArrowFileName;
        public string newLayoutName;
        public bool lockViewport;
        public bool drawNorthArrow;
        public bool copyMultiple;
        public NorthInsertionPoint northInsertionPoint;
        /// <summary>
        /// Margins start at zero and scale at 1. The north arrow is drawn by default at the
        /// top-left, offset 0.5 on X and Y.
        /// </summary>
        public VPSettingsDefaults()
        {
            bottom = 0;
            top = 0;
            left = 0;
            right = 0;
            scale = 1;
            layoutName = "Layout1";
            lockViewport = true;
            drawNorthArrow = true;
            // The arrow block path is built from the resources folder, so it follows wherever that
            // folder is set.
            northArrowFileName = MiteroSetupUtils.ResourcesFolder + "\\Mitero_North_Arrow_1" + ".dwg";
            northInsertionPoint = NorthInsertionPoint.TopLeft;
            northOffsetX = 0.5;
            northOffsetY = 0.5;
            newLayoutName = "Layout".Translate();
            copyMultiple = false;
            northArrowScale = 1;
        }
    }
    /// <summary>
    /// Stores all mySettings in a strongly typed manner
    /// </summary>
    /// <remarks>Stores its mySettings in an external file.Includes methods to automatically 
    /// save and load the file</remarks>
    public class MySettings : DefaultSettings<VPSettingsDefaults>
    {
        public MySettings(string FileName) : base(FileName) { }
        /// <summary>
        /// This overload passes a key and true through to the base constructor.
        /// </summary>
        public MySettings(string FileName, string DctKey) : base(FileName, DctKey, true) { }
    }
}

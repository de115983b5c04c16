/*
 * Names the four corners where a north indicator can be placed, so a caller can choose one by a
 * named value instead of a raw number.
 */
using System.Runtime.CompilerServices;
using System.Windows.Forms;

#region Autodesk Namespaces 

using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Interop;
using Autodesk.Windows;

#endregion

#region COMObjects Namespaces

using SSM = ACSMCOMPONENTS26Lib;
using Acad = Autodesk.AutoCAD.Interop;
using AcCoreMgd = Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Windows;
using SAO = Autodesk.AutoCAD.Interop.Common;

#endregion

using BrimeRix.Acad.Tools;

namespace BrimeRix.Acad.Tools.Tools.LayoutFromPolyline
{
    public enum NorthInsertionPoint
    {
        /// <summary>
        /// The corners run clockwise from top right, taking the default values 0 to 3 in that
        /// order.
        /// </summary>
        TopRight,
        BottomRight,
        BottomLeft,
        TopLeft
    }
}

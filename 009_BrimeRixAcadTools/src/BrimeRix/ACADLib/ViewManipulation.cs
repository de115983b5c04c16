using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Geometry;

namespace BrimeRix.ACADLib
{
    /// <summary>Zooms the active drawing's view.</summary>
    public static class ViewManipulation
    {
        /// <summary>The smallest width and height a zoom leaves, so zooming to one point does not zoom in without limit.</summary>
        public static double MinWidthHeight { get; set; } = 1;

        /// <summary>Centres the view on the points' extents, with a tenth of margin around them.</summary>
        public static void ZoomToCenter(List<Point3d> points)
        {
            if (points == null || points.Count == 0) return;
            var ed = Application.DocumentManager.MdiActiveDocument.Editor;
            double minX = points.Min(p => p.X), maxX = points.Max(p => p.X), minY = points.Min(p => p.Y), maxY = points.Max(p => p.Y);
            var view = ed.GetCurrentView();
            view.CenterPoint = new Point2d((minX + maxX) / 2, (minY + maxY) / 2);
            view.Width = Math.Max(MinWidthHeight, (maxX - minX) * 1.1);
            view.Height = Math.Max(MinWidthHeight, (maxY - minY) * 1.1);
            ed.SetCurrentView(view);
        }
    }
}

// Stand-in for Autodesk.AutoCAD.GraphicsInterface and Autodesk.AutoCAD.Colors (AutoCAD .NET API).
// There is no screen here: transient graphics are only kept in a list, so a run can see what would be drawn.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.GraphicsInterface
{
    public abstract class Drawable : RXObject
    {
    }

    public abstract class WorldDraw
    {
        public abstract WorldGeometry Geometry { get; }
    }

    public abstract class WorldGeometry
    {
        public abstract bool Draw(Drawable value);
        public abstract bool Polyline(Point3dCollection points, Vector3d normal, IntPtr subEntityMarker);
    }

    public enum TransientDrawingMode { DirectShortTerm = 0, DirectTopmost = 1, Highlight = 2, Main = 3, Sprite = 4, Contrast = 5, Subtract = 6 }

    /// <summary>Transient graphics: drawables shown over the drawing until erased.</summary>
    public class TransientManager : IDisposable
    {
        public static TransientManager CurrentTransientManager { get; } = new TransientManager();
        /// <summary>What is shown now.</summary>
        public List<Drawable> Transients { get; } = new List<Drawable>();
        public bool AddTransient(Drawable drawable, TransientDrawingMode mode, int subDrawingMode, IntegerCollection viewportNumbers)
        {
            if (Transients.Contains(drawable)) return false;
            Transients.Add(drawable); return true;
        }
        public bool EraseTransient(Drawable drawable, IntegerCollection viewportNumbers) => Transients.Remove(drawable);
        /// <summary>
        /// Every transient is cleared whatever the mode, sub-mode and viewports given, whereas
        /// AutoCAD erases only the transients drawn with that mode in those viewports.
        /// </summary>
        public bool EraseTransients(TransientDrawingMode mode, int subDrawingMode, IntegerCollection viewportNumbers) { Transients.Clear(); return true; }
        /// <summary>
        /// Does nothing in this stub, whereas AutoCAD redraws the given transient after it has
        /// changed.
        /// </summary>
        public void UpdateTransient(Drawable drawable, IntegerCollection viewportNumbers) { }
        public void Dispose() { }
    }
}

namespace Autodesk.AutoCAD.Colors
{
    public enum ColorMethod { ByBlock = 193, ByLayer = 192, ByColor = 194, ByAci = 195, ByPen = 196, Foreground = 197, LayerOff = 198, LayerFrozen = 199, None = 200 }

    /// <summary>An AutoCAD colour: by layer, by block, an index (ACI) or a true colour.</summary>
    public class Color
    {
        public Color() { ColorMethod = ColorMethod.ByLayer; ColorIndex = 256; }
        private Color(ColorMethod method, short index, byte r, byte g, byte b) { ColorMethod = method; ColorIndex = index; Red = r; Green = g; Blue = b; }
        public ColorMethod ColorMethod { get; }
        public short ColorIndex { get; }
        public byte Red { get; }
        public byte Green { get; }
        public byte Blue { get; }
        public bool IsByLayer => ColorMethod == ColorMethod.ByLayer;
        public bool IsByBlock => ColorMethod == ColorMethod.ByBlock;
        public bool IsByAci => ColorMethod == ColorMethod.ByAci;
        public string ColorNameForDisplay => IsByLayer ? "BYLAYER" : IsByBlock ? "BYBLOCK" : IsByAci ? ColorIndex.ToString() : Red + "," + Green + "," + Blue;
        public System.Drawing.Color ColorValue => IsByAci ? AciToRgb(ColorIndex) : System.Drawing.Color.FromArgb(Red, Green, Blue);

        public static Color FromColorIndex(ColorMethod method, short index)
        {
            if (method == ColorMethod.ByLayer) index = 256; else if (method == ColorMethod.ByBlock) index = 0;
            var c = AciToRgb(index);
            return new Color(method, index, c.R, c.G, c.B);
        }
        public static Color FromRgb(byte red, byte green, byte blue) => new Color(ColorMethod.ByColor, -1, red, green, blue);
        public static Color FromColor(System.Drawing.Color color) => FromRgb(color.R, color.G, color.B);

        /// <summary>The first standard colours of the AutoCAD colour index; others come out grey.</summary>
        private static System.Drawing.Color AciToRgb(int i)
        {
            // Only indexes 1 to 7 get their own colour in this stub; every other index, including
            // 0 and 256, comes out as the same grey, whereas AutoCAD gives each colour index its
            // own colour.
            switch (i)
            {
                case 1: return System.Drawing.Color.FromArgb(255, 0, 0);
                case 2: return System.Drawing.Color.FromArgb(255, 255, 0);
                case 3: return System.Drawing.Color.FromArgb(0, 255, 0);
                case 4: return System.Drawing.Color.FromArgb(0, 255, 255);
                case 5: return System.Drawing.Color.FromArgb(0, 0, 255);
                case 6: return System.Drawing.Color.FromArgb(255, 0, 255);
                case 7: return System.Drawing.Color.FromArgb(255, 255, 255);
                default: return System.Drawing.Color.FromArgb(128, 128, 128);
            }
        }
        public override bool Equals(object obj) => obj is Color c && c.ColorMethod == ColorMethod && c.ColorIndex == ColorIndex && c.Red == Red && c.Green == Green && c.Blue == Blue;
        public override int GetHashCode() => ColorIndex ^ (Red << 16) ^ (Green << 8) ^ Blue;
        public override string ToString() => ColorNameForDisplay;
    }

    public class EntityColor
    {
        public EntityColor(ColorMethod method, short index) { ColorMethod = method; ColorIndex = index; }
        public ColorMethod ColorMethod { get; }
        public short ColorIndex { get; }
    }
}

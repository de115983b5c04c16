/*
 * Holds the JSON-backed settings for the point legend table: the table style, the four column and
 * title captions, three numeric sizing factors, and one BlockDescription per legend entry. Each
 * entry stores its colour as separate red, green, blue and alpha bytes rather than a Color.
 * MySettings binds PointLegendSettings to the generic DefaultSettings loader, either by file name
 * alone or by file name plus a dictionary key.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using BrimeRix.ACADLib;
using Newtonsoft.Json.Mitero;
using System.Collections.Generic;
using System.Drawing;

namespace BrimeRix.CivilTools.CorridorTools.Tools.PointLegend
{
    public class PointLegendSettings
    {
        //Table parameters
        public string TableStyle;
        public string TableTitle;
        public string BlockColumnTitle;
        public string DescriptionColumnTitle;
        public string CountColumnTitle;

        public double CellTextHeightFactor; // (2)

        public double CellToBlockMarginRatio; // (0.15)

        public double TextCellWidthFactor; // (1.2)

        // each block description
        public List<BlockDescription> Descriptions;
        /// <summary>
        /// Fills every caption and factor with a default and starts with an empty description list,
        /// so a new settings object yields a usable table before any entries are added.
        /// </summary>
        public PointLegendSettings()
        {
            TableStyle = "Standard";
            CellTextHeightFactor = 2;
            CellToBlockMarginRatio = 0.15;
            TextCellWidthFactor = 1.2;
            TableTitle = "Legend";
            BlockColumnTitle = "Symbol";
            DescriptionColumnTitle = "Description";
            CountColumnTitle = "Count";
            Descriptions = [];
        }


    }

    public class BlockDescription
    {
        public string Name;
        public string Description;
        public byte Red;
        public byte Green;
        public byte Blue;
        public byte A;
        public double Angle;
        public double Scale;

        /// <summary>
        /// Sets only the name and text; the colour bytes, Scale and Angle keep their zero defaults.
        /// </summary>
        public BlockDescription(string name, string description)
        {

            Name = name;
            Description = description;

        }

        /// <summary>
        /// The constructor the JSON serializer uses to build an entry. It splits the Color into its
        /// four channel bytes.
        /// </summary>
        [JsonConstructor]
        public BlockDescription(string name, string description, Color color, double scale, double angle)
        {

            Name = name;
            Description = description;
            Red = color.R;
            Green = color.G;
            Blue = color.B;
            A = color.A;
            Scale = scale;
            Angle = angle;
        }

        /// <summary>
        /// Same as the serializer constructor with the angle fixed at zero.
        /// </summary>
        public BlockDescription(string name, string description, Color color, double scale)
        {

            Name = name;
            Description = description;
            Red = color.R;
            Green = color.G;
            Blue = color.B;
            A = color.A;
            Scale = scale;
            Angle = 0;
        }
    }

    /// <summary>
    /// Every constructor forwards to DefaultSettings&lt;PointLegendSettings&gt;. The keyed overload
    /// also passes a fixed true third argument.
    /// </summary>
    public class MySettings : DefaultSettings<PointLegendSettings>
    {
        public MySettings(string FileName): base(FileName)
        {
        }

        public MySettings(string FileName, string DctKey): base(FileName, DctKey, true)
        {
        }
    }
}

/*
 * Holds Elevation Editor preferences as plain settable properties. The constructor gives each
 * property a starting value except EraseObject, which keeps the bool default of false.
 */
using System.Windows.Forms;

using Mitero.Library.XMLLib;

namespace BrimeRix.Acad.Tools
{
	///<summary>General Elevation Editor settings.</summary>
	public class ElevationEditorSettings
	{
		public ElevationEditorSettings()
		{
			// The starting raise/lower step is 0.1. Nothing here limits it, so any double can be
			// assigned later.
			RaiseLowerValue = 0.1;
			Precision = 2;

			DialogHeight = 500;
			DialogWidth = 700;

			SlopeGrade = "Slope";
			MidOrdDist = 0.01;

			ZoomToSelectedVertex = false;
		}
		public double RaiseLowerValue { get; set; }
		public int Precision { get; set; }
		public int DialogHeight { get; set; }
		public int DialogWidth { get; set; }
		public string SlopeGrade { get; set; }
		public double MidOrdDist { get; set; }
		public bool EraseObject { get; set; }
		public bool ZoomToSelectedVertex { get; set; }
	}
}

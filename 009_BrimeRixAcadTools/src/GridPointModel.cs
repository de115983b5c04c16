/*
 * Describes one row of vertex data, mostly as preformatted strings, and its DisplayName attributes
 * supply the column captions that TypeDescriptor-based binding shows.
 */
using System.ComponentModel;

using BrimeRix.ACADLib;

namespace BrimeRix.Acad.Tools
{
	public class GridPointModel
	{
		[DisplayName("Vertex #")]
		public int VerNum { get; set; }
		[DisplayName("Distance")]
		public string Station { get; set; }
		/// <summary>
		/// Elevation and Type carry no DisplayName, so binding shows their property names as the
		/// captions.
		/// </summary>
		public double Elevation { get; set; }
		[DisplayName("Segment Length")]
		public string Length { get; set; }
		[DisplayName("Grade Back")]
		public string GB { get; set; }
		[DisplayName("Grade Ahead")]
		public string GA { get; set; }
		[DisplayName("Slope back")]
		public string SB { get; set; }
		[DisplayName("Slope ahead")]
		public string SA { get; set; }
		public string Type { get; set; }
	}
}

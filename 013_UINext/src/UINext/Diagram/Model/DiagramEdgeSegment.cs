/*
 * Holds one piece of an edge's path that ends at End, either a straight line or a cubic curve, and
 * is built only through the two factory methods.
 */
using System.Windows;

namespace UINext.Diagram.Model {

	public sealed class DiagramEdgeSegment {

		private DiagramEdgeSegment( Point? control1, Point? control2, Point end ) {
			Control1 = control1;
			Control2 = control2;
			End = end;
		}

		public Point? Control1 { get; }

		public Point? Control2 { get; }

		public Point End { get; }

		/// <summary>
		/// Checking Control1 alone is enough, since the factories set both control points or
		/// neither.
		/// </summary>
		public bool IsCubic => Control1.HasValue;

		public static DiagramEdgeSegment Straight( Point end )
			=> new DiagramEdgeSegment( null, null, end );

		public static DiagramEdgeSegment Cubic( Point control1, Point control2, Point end )
			=> new DiagramEdgeSegment( control1, control2, end );

		public override string ToString()
			=> IsCubic ? $"C {Control1} {Control2} {End}" : $"L {End}";
	}

}

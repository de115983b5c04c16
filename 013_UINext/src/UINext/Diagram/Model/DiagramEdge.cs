using System.Collections.Generic;
using System.Windows;

namespace UINext.Diagram.Model {

	/// <summary>
	/// A directed link between two nodes of one graph. Only DiagramGraph.AddEdge creates it.
	/// </summary>
	public sealed class DiagramEdge {

		internal DiagramEdge( DiagramNode source, DiagramNode target ) {
			Source = source;
			Target = target;
		}

		public DiagramNode Source { get; }

		public DiagramNode Target { get; }

		public IReadOnlyList<DiagramEdgeSegment> Segments { get; set; } = NoSegments;
		//	first segment starts at the Start point and all
		//	the others start at the end of the previous one

		public bool IsVisible => Source.IsVisible && Target.IsVisible;

		public Point Start { get; set; }

		/// <summary>
		/// With no segments the edge is a point, so End equals Start.
		/// </summary>
		public Point End
			=> Segments.Count == 0 ? Start : Segments[ Segments.Count - 1 ].End;

		public override string ToString() => $"{Source.Tag} -> {Target.Tag}";

		private static readonly IReadOnlyList<DiagramEdgeSegment> NoSegments
			= System.Array.Empty<DiagramEdgeSegment>();

	}

}

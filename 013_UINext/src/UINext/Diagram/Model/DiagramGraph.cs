/*
 * Keeps a diagram's nodes and edges in insertion order, with lookups that map each tag to one node
 * and each ordered pair of nodes to one edge. Nodes are added first, and edges can then join two
 * nodes that already belong to this graph. The visible views filter lazily on each node's flag,
 * and an edge counts as visible only when both of its ends are.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace UINext.Diagram.Model {

	public sealed class DiagramGraph {

		public IReadOnlyList<DiagramNode> Nodes => _nodes;

		public IReadOnlyList<DiagramEdge> Edges => _edges;

		public IEnumerable<DiagramNode> VisibleNodes => _nodes.Where( n => n.IsVisible );

		public IEnumerable<DiagramEdge> VisibleEdges => _edges.Where( e => e.IsVisible );

		public DiagramNode AddNode( object tag, double width, double height ) {
			if( tag == null ) {
				throw new ArgumentNullException( nameof( tag ) );
			}
			if( _nodesByTag.ContainsKey( tag ) ) {
				throw new ArgumentException( "The graph already has a node for this tag.", nameof( tag ) );
			}
			var node = new DiagramNode( tag, width, height );
			_nodes.Add( node );
			_nodesByTag.Add( tag, node );
			return node;
		}

		public DiagramEdge AddEdge( DiagramNode source, DiagramNode target ) {
			if( source == null ) {
				throw new ArgumentNullException( nameof( source ) );
			}
			if( target == null ) {
				throw new ArgumentNullException( nameof( target ) );
			}
			// Membership is checked by tag and by reference, so a node from another graph with an
			// equal tag is rejected.
			if( !Contains( source ) || !Contains( target ) ) {
				throw new ArgumentException( "Both ends of an edge must belong to this graph." );
			}
			// Direction matters because (a, b) and (b, a) are different keys, so both directions
			// can exist, and a repeated pair returns the first edge.
			if( _edgesByEnds.TryGetValue( (source, target), out var existing ) ) {
				return existing;	//	do not add the same edge twice...
			}
			var edge = new DiagramEdge( source, target );
			_edges.Add( edge );
			_edgesByEnds.Add( (source, target), edge );
			return edge;
		}

		/// <summary>
		/// Unlike AddNode, a null tag here gives false instead of throwing.
		/// </summary>
		public bool TryGetNode( object tag, out DiagramNode node ) {
			if( tag == null ) {
				node = null;
				return false;
			}
			return _nodesByTag.TryGetValue( tag, out node );
		}

		public void Clear() {
			_nodes.Clear();
			_edges.Clear();
			_nodesByTag.Clear();
			_edgesByEnds.Clear();
		}

		private bool Contains( DiagramNode node )
			=> _nodesByTag.TryGetValue( node.Tag, out var n ) && ReferenceEquals( n, node );

		private readonly List<DiagramNode> _nodes = new List<DiagramNode>();
		private readonly List<DiagramEdge> _edges = new List<DiagramEdge>();

		private readonly Dictionary<object, DiagramNode> _nodesByTag = new Dictionary<object, DiagramNode>();
		private readonly Dictionary<(DiagramNode Source, DiagramNode Target), DiagramEdge> _edgesByEnds = new Dictionary<(DiagramNode Source, DiagramNode Target), DiagramEdge>();

	}

}

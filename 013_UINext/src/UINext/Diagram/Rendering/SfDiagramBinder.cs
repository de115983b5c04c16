/*
 * Mirrors a DiagramGraph onto an SfDiagram by keeping one NodeViewModel per visible node and one
 * ConnectorViewModel per visible edge, in collections the diagram is bound to in the constructor.
 * Bind rebuilds everything from scratch. Update drops view models whose model items are no longer
 * visible, adds missing nodes, syncs all geometry, and then adds connectors. Sync only copies
 * sizes, positions and segments into the existing view models. The dictionaries and the bound
 * collections are always changed together.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using System.Windows.Shapes;

using Syncfusion.UI.Xaml.Diagram;
using Syncfusion.UI.Xaml.Diagram.Controls;

using UINext.Diagram.Model;

namespace UINext.Diagram.Rendering {

	public sealed class SfDiagramBinder {

		/// <summary>
		/// Diagram-wide settings and styles are fixed once here; node shapes are fully transparent,
		/// so only the NodeTemplate content shows.
		/// </summary>
		public SfDiagramBinder( SfDiagram diagram ) {
			_diagram = diagram;
			_diagram.Constraints = DefaultDiagramConstraints;
			_diagram.Tool = DiagramTool;
			_diagram.BridgeDirection = DefaultBridgeDirection;
			_diagram.DefaultConnectorType = DiagramConnectorType;
			_diagram.PageSettings = new PageSettings { PageBackground = Brushes.Transparent, PageBorderBrush = Brushes.Transparent };
			_diagram.Nodes = _nodes;	//	(1) data binding
			_diagram.Connectors = _connectors;
			_nodeShapeStyle = new Style( typeof( Path ) );
			_nodeShapeStyle.Setters.Add( new Setter( Shape.FillProperty, Brushes.Transparent ) );
			_nodeShapeStyle.Setters.Add( new Setter( Shape.StrokeProperty, Brushes.Transparent ) );
			_connectorStyle = new Style( typeof( Path ) );
			_connectorStyle.Setters.Add( new Setter( Shape.StrokeProperty, Brushes.DimGray ) );
			_connectorStyle.Setters.Add( new Setter( Shape.StrokeThicknessProperty, 1.0 ) );
			_arrowStyle = new Style( typeof( Path ) );
			_arrowStyle.Setters.Add( new Setter( Shape.FillProperty, Brushes.DimGray ) );
			_arrowStyle.Setters.Add( new Setter( Shape.StrokeProperty, Brushes.DimGray ) );
		}

		public DataTemplate NodeTemplate { get; set; }

		/// <summary>
		/// Toggles only the Bridging flag and leaves the other constraint bits set in the
		/// constructor as they are.
		/// </summary>
		public bool Bridging {
			get => ( _diagram.Constraints & GraphConstraints.Bridging ) != 0;
			set => _diagram.Constraints = value
				? _diagram.Constraints | GraphConstraints.Bridging
				: _diagram.Constraints & ~GraphConstraints.Bridging;
		}

		public BridgeDirection BridgeDirection {
			get => _diagram.BridgeDirection;
			set => _diagram.BridgeDirection = value;
		}

		public IScrollInfo ScrollInfo
			=> _diagram.ScrollSettings?.ScrollInfo;

		/// <summary>
		/// Returns null for a node without a view model, such as a hidden node.
		/// </summary>
		public NodeViewModel NodeViewModelFor( DiagramNode node )
			=> _nodeViewModels.TryGetValue( node, out var vm ) ? vm : null;

		public void Bind( DiagramGraph graph ) {
			Clear();
			Update( graph );
		}

		public void Clear() {
			_connectors.Clear();
			_nodes.Clear();
			_nodeViewModels.Clear();
			_connectorViewModels.Clear();
		}

		/// <summary>
		/// Stale connectors are removed before stale nodes. New view models are made only for
		/// visible, unmapped nodes, and each is synced before it joins the bound collection.
		/// </summary>
		public void UpdateNodes( DiagramGraph graph ) {
			//	We are using the visible part of the diagram
			//	sometimes that quart needs to be replaced for any reason
			//	so removing from the binding before replacement
			//	and adding again when the replacemet is done ...

			var visibleEdges = new HashSet<DiagramEdge>( graph.VisibleEdges );
			foreach( var item in _connectorViewModels.Where( p => !visibleEdges.Contains( p.Key ) ).ToList() ) {
				_connectors.Remove( item.Value );
				_connectorViewModels.Remove( item.Key );
			}

			var visibleNodes = new HashSet<DiagramNode>( graph.VisibleNodes );
			foreach( var item in _nodeViewModels.Where( p => !visibleNodes.Contains( p.Key ) ).ToList() ) {
				_nodes.Remove( item.Value );
				_nodeViewModels.Remove( item.Key );
			}

			foreach( var node in graph.VisibleNodes.Where( n => !_nodeViewModels.ContainsKey( n ) ) ) {
				var vm = new NodeViewModel {
					Content = node.Tag,
					ContentTemplate = NodeTemplate,
					Constraints = ReadOnlyNode,
					ShapeStyle = _nodeShapeStyle
				};
				_nodeViewModels.Add( node, vm );
				SyncNode( node, vm );
				_nodes.Add( vm );
			}

		}

		public void Update( DiagramGraph graph ) {

			// Sync here refreshes items that already existed, because UpdateNodes syncs only the
			// nodes it creates.
			UpdateNodes( graph );
			Sync();

			//	connectors must be created after the nodes
			foreach( var edge in graph.VisibleEdges.Where( e => !_connectorViewModels.ContainsKey( e ) ) ) {
				var vm = new ConnectorViewModel {
					Constraints = ReadOnlyConnector,
					ConnectorGeometryStyle = _connectorStyle,
					TargetDecoratorStyle = _arrowStyle,
					SourceDecorator = null
				};
				// These indexers cannot miss, because a visible edge needs both ends visible and
				// UpdateNodes has just mapped every visible node.
				if( AttachEnds ) {
					vm.SourceNode = _nodeViewModels[ edge.Source ];
					vm.TargetNode = _nodeViewModels[ edge.Target ];
				}
				_connectorViewModels.Add( edge, vm );
				SyncSegments( edge, vm );
				_connectors.Add( vm );
			}

		}

		public void Sync() {
			//	Sync the model to the binding objects.
			foreach( var item in _nodeViewModels ) {
				SyncNode( item.Key, item.Value );
			}
			foreach( var item in _connectorViewModels ) {
				SyncSegments( item.Key, item.Value );
			}
		}

		/// <summary>
		/// OffsetX and OffsetY get the middle of the node's box: X 10 with Width 40 gives OffsetX
		/// 30.
		/// </summary>
		private static void SyncNode( DiagramNode node, NodeViewModel vm ) {
			vm.UnitWidth = node.Width;
			vm.UnitHeight = node.Height;
			vm.OffsetX = node.X + node.Width / 2;
			vm.OffsetY = node.Y + node.Height / 2;
		}

		/// <summary>
		/// Builds a fresh geometry collection on each call instead of editing the old one.
		/// </summary>
		private static void SyncSegments( DiagramEdge edge, ConnectorViewModel vm ) {
			var geometry = new ObservableCollection<object>();
			var n = edge.Segments.Count;

			for( var i = 0; i < n; i++ ) {
				var segment = edge.Segments[ i ];

				var lastone = i == n - 1;

				// A final cubic segment is drawn only to a point pulled back from its end, while
				// TargetPoint below still receives the true end.
				if( segment.IsCubic ) {
					var en = segment.End;
					if( lastone ) {	//	pull back end
						en = PullBack( segment.Control2.Value, segment.End, i == 0 ? edge.Start : edge.Segments[ i - 1 ].End );
					}
					geometry.Add( new CubicCurveSegment { Point1 = segment.Control1.Value, Point2 = segment.Control2.Value, Point3 = en } );
					continue;
				}
				//	segment
				if( lastone ) { //	the last one is the start of an arrow head
					continue;
				}
				geometry.Add( new StraightSegment { Point = segment.End } );
			}
			geometry.Add( new StraightSegment() );
			//	required to add one segment at end, otherwise the last one is never drawn

			vm.SourcePoint = edge.Start;
			vm.TargetPoint = edge.End;
			vm.Segments = geometry;
		}

		/// <summary>
		/// Moves end back along the direction from control to end, or from start to end when
		/// control and end coincide. The step is at most 2 and at most half that vector's length,
		/// so a length of 10 gives 2 and a length of 3 gives 1.5. If both vectors are zero, end is
		/// returned unchanged.
		/// </summary>
		private static Point PullBack( Point control, Point end, Point start ) {
			var v = end - control;
			if( v.Length < 1E-6 ) {
				v = end - start;
			}
			if( v.Length < 1E-6 ) {
				return end;
			}
			var pullback = Math.Min( 2.0, v.Length / 2 );
			v.Normalize();
			return end - v * pullback;
		}

		/// <summary>
		/// Gives one text line per connector, listing its end points and each geometry segment;
		/// unknown segment types appear by type name.
		/// </summary>
		public IEnumerable<string> ConnectorDescriptions() {
			foreach( var item in _connectorViewModels ) {
				var vm = item.Value;
				var geometry = vm.Segments as IEnumerable<object> ?? Enumerable.Empty<object>();
				var details = geometry.Select( s => s is CubicCurveSegment cs
					? $"C {cs.Point1} {cs.Point2} {cs.Point3}"
					: s is StraightSegment ls
					? $"L {ls.Point}"
					: s.GetType().Name
				);
				yield return $"connector {item.Key}: source {vm.SourcePoint} target {vm.TargetPoint} " + string.Join( " ", details );
			}
		}

		public int NodeCount => _nodes.Count;

		public int ConnectorCount => _connectors.Count;

		public IEnumerable<(DiagramNode DiagramNode, NodeViewModel Node)> Nodes
			=> _nodeViewModels.Select( p => (p.Key, p.Value) );

		//// (1) data binding ////

		private const GraphConstraints DefaultDiagramConstraints = (GraphConstraints)2975;

		private const Tool DiagramTool = (Tool)4;

		private const BridgeDirection DefaultBridgeDirection = (BridgeDirection)3;

		private const ConnectorType DiagramConnectorType = (ConnectorType)4;

		private const NodeConstraints ReadOnlyNode = (NodeConstraints)1917308640256UL;

		private const ConnectorConstraints ReadOnlyConnector = (ConnectorConstraints)3095591936u;

		private readonly SfDiagram _diagram;
		private readonly Style _nodeShapeStyle;
		private readonly Style _connectorStyle;
		private readonly Style _arrowStyle;

		private readonly NodeCollection _nodes = new NodeCollection();
		private readonly ConnectorCollection _connectors = new ConnectorCollection();

		private readonly Dictionary<DiagramNode, NodeViewModel> _nodeViewModels = new Dictionary<DiagramNode, NodeViewModel>();
		private readonly Dictionary<DiagramEdge, ConnectorViewModel> _connectorViewModels = new Dictionary<DiagramEdge, ConnectorViewModel>();

		/// <summary>
		/// Read only while Update creates connectors, so changing it later leaves existing
		/// connectors as they were.
		/// </summary>
		public bool AttachEnds { get; set; }
	}

}

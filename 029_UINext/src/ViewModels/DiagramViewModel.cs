#nullable disable
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Media;
using GalaSoft.MvvmLight;
using UINext.Helpers;
using UINext.Properties;
using yWorks.Geometry;
using yWorks.Graph;
using yWorks.Graph.Styles;
using yWorks.Layout;

#nullable disable
namespace UINext.ViewModels
{
    /// <summary>
    /// The view model for the UINext diagram.
    /// </summary>
    public sealed class DiagramViewModel : ViewModelBase, IDisposable
    {
        /// <summary>
        /// Key for the mapper from diagram node view models to graph nodes in the master graph's
        /// mapper registry. BuildDefaultGraph creates it, every BuildGraph call replaces it and
        /// Dispose removes it. nameof makes the value equal to the constant's own name.
        /// </summary>
        public const string DiagramEquationNodeViewModelToGraphNodeMapperTag =
            nameof(DiagramEquationNodeViewModelToGraphNodeMapperTag);

        /// <summary>
        /// Resource key handed to NodeControlNodeStyle when the single style shared by every
        /// equation graph node is built.
        /// </summary>
        private const string EquationNodeControlStyleResourceKey =
            "EquationNodeControlStyle";

        /// <summary>
        /// Jump limit for a refresh with neither a node list nor a selection. Root expansion in
        /// AddNearbyEquationNodes starts at jump 1, and the test 1 &lt;= 0 fails, so each root is
        /// shown alone. Its precedent and dependent lists are still filled so a later user
        /// expansion can add them.
        /// </summary>
        private const int JumpsOnFullRefreshOfWholeModel = 0;

        /// <summary>
        /// Jump limit when refreshing around the first selected node. Root expansion runs at jump
        /// 1, and 1 &lt;= 1 holds, so the direct precedents and dependents are added. Their own
        /// neighbours are visited at jump 2, where 2 &lt;= 1 fails, so they are only recorded in
        /// reference lists.
        /// </summary>
        private const int JumpsOnFullRefreshOfPartialModel = 1;

        /// <summary>
        /// Jump limit for each node of a refresh with an explicit list. As with the whole-model
        /// value of 0, each listed node appears without neighbours but with its reference lists
        /// filled.
        /// </summary>
        private const int JumpsOnFullRefreshOfCustomModel = 0;

        /// <summary>
        /// Jump limit when the user expands a node. ReferencedNodesExpanded starts at jump 0, so 0
        /// &lt;= 0 adds the direct neighbours. Their recursion runs at jump 1, where 1 &lt;= 0
        /// fails, so nothing further is added.
        /// </summary>
        private const int JumpsOnReferencedNodesExpanded = 0;

        /// <summary>
        /// Size given to every graph node that CreateGraphNode makes. The LayoutOrientation setter
        /// keeps each node's current size instead of resetting it to this value.
        /// </summary>
        private readonly SizeD DefaultInitialGraphNodeSize =
            new SizeD(Math.PI, Math.PI);

        /// <summary>
        /// Style object shared by every graph node, built once in the constructor from
        /// EquationNodeControlStyleResourceKey.
        /// </summary>
        private readonly NodeControlNodeStyle EquationNodeStyle;

        /// <summary>
        /// Polyline style shared by every edge, with no source arrow and the default target arrow.
        /// Edges run from precedent to dependent, so the arrow head marks the dependent end.
        /// </summary>
        private readonly IEdgeStyle EdgeStyle;

        /// <summary>
        /// Frozen black pen of thickness 1, used by EdgeStyle.
        /// </summary>
        private readonly Pen EdgeStylePen;

        /// <summary>
        /// Filtered view over the master graph. NodePredicateChanged is called on it after
        /// IsFilteredOut flags change, so that GraphNodeFilter is applied again. Dispose disposes
        /// it.
        /// </summary>
        private readonly FilteredGraphWrapper _filteredGraphWrapper;

        /// <summary>
        /// Unfiltered graph. All graph nodes and edges are created in it and cleared from it, never
        /// through the wrapper.
        /// </summary>
        private readonly IGraph _masterGraph;

        /// <summary>
        /// The same object as _filteredGraphWrapper, exposed through the Graph property.
        /// </summary>
        private readonly IGraph _graphForConsumers;

        /// <summary>
        /// Diagram node view models currently in the diagram. The set ignores a node that several
        /// roots or antecedents reach, and its members are copied into the consumer collection
        /// after a refresh.
        /// </summary>
        private readonly HashSet<DiagramEquationNodeViewModel>
            _underlyingNodesHashSet;

        /// <summary>
        /// Mutable list behind Nodes. It holds the same view models as the hash set, and its
        /// members are the ones subscribed to folding events.
        /// </summary>
        private readonly
            ObservableCollection<
                DiagramEquationNodeViewModel>
            _nodesObservableCollectionForConsumers;

        /// <summary>
        /// Read-only wrapper returned by Nodes. It is also passed to RefreshGraph, so the graph is
        /// built from exactly what consumers see.
        /// </summary>
        private readonly
            ReadOnlyObservableCollection<
                DiagramEquationNodeViewModel>
            _nodesReadOnlyCollectionWrapperForConsumers;

        /// <summary>
        /// Graph node created in the master graph for each diagram node view model. A full refresh
        /// clears it, while an expansion keeps the existing entries and only adds new ones.
        /// </summary>
        private readonly IDictionary<DiagramEquationNodeViewModel, INode>
            _nodeToGraphNodeMap;

        /// <summary>
        /// Diagram view model for each equation node met during the current build. It also holds
        /// view models created only to fill another node's precedent or dependent list, which are
        /// not in the hash set until an expansion adds them.
        /// </summary>
        private readonly IDictionary<
            FenbeRo.IEquationNode,
            DiagramEquationNodeViewModel>
            _dataModelToDiagramEquationNodeViewModelMap;

        /// <summary>
        /// Kanban equation node view model for each equation node, filled on demand from
        /// KanBanViewModel.TryFindViewModel and reused by later lookups in the same build.
        /// </summary>
        private readonly IDictionary<
            FenbeRo.IEquationNode, EquationNodeViewModel>
            _dataModelToEquationNodeViewModelMap;

        /// <summary>
        /// Nodes whose precedents were added to the diagram by an earlier expansion.
        /// ReferencedNodesExpanded adds precedents only for nodes missing from this set; for the
        /// rest it only shows the hidden subtree again.
        /// </summary>
        private readonly HashSet<DiagramEquationNodeViewModel>
            _previouslyExpandedForPrecedents;

        /// <summary>
        /// Counterpart of _previouslyExpandedForPrecedents for the dependent direction.
        /// </summary>
        private readonly HashSet<DiagramEquationNodeViewModel>
            _previouslyExpandedForDependents;

        /// <summary>
        /// Project data model. When no node list is given, its SelectedEquationNodes choose the
        /// root for a refresh.
        /// </summary>
        private readonly FenbeRo.IProject _projectDataModel;

        /// <summary>
        /// Source of CachedKanBanViewModel, read on every refresh and every expansion.
        /// </summary>
        private readonly MainWindowViewModel _mainWindowViewModel;

        private LayoutOrientation _layoutOrientation;

        /// <summary>
        /// Backing field for AnimationDuration. Every change through the setter is also written to
        /// ModelMakerOptions.
        /// </summary>
        private TimeSpan _animationDuration;

        /// <summary>
        /// Guard that makes the cleanup in Dispose run at most once.
        /// </summary>
        private bool _disposed;

        /// <summary>
        /// Pushes the icon visibility to the kanban view model behind each node currently in Nodes.
        /// Nodes added later by an expansion or refresh are not updated by this call.
        /// </summary>
        internal void OnToggleEquationNodeIcons(bool equationNodeIconsVisible)
        {
            // Iterates the consumer collection rather than the hash set; both hold the same
            // members after every refresh or expansion.
            foreach (DiagramEquationNodeViewModel node in Nodes)
            {
                node.UnderlyingEquationNodeViewModel
                    .OnToggleEquationIconsVisible(equationNodeIconsVisible);
            }
        }

        /// <summary>
        /// Initializes a new instance of the diagram view model.
        /// </summary>
        /// <param name="dataModel"></param>
        /// <param name="mainWindowViewModel"></param>
        public DiagramViewModel(
            FenbeRo.IProject dataModel,
            MainWindowViewModel mainWindowViewModel)
        {
            // Both arguments are stored and read again on every refresh and expansion, so a null
            // is rejected up front.
            Validator.Validate(dataModel, "dataModel");
            Validator.Validate(mainWindowViewModel, "mainWindowViewModel");

            _disposed = false;
            _projectDataModel = dataModel;
            _mainWindowViewModel = mainWindowViewModel;

            // The styles and pen are built before any graph node or edge can exist, because
            // CreateGraphNode and CreateGraphEdgesForEquationNode read them.
            EquationNodeStyle =
                BuildNodeStyle(EquationNodeControlStyleResourceKey);
            EdgeStylePen = CreateGraphPen(DashStyles.Solid);
            // Source arrow none and target arrow default: with edges created
            // precedent-to-dependent, the arrow points at the dependent.
            EdgeStyle = BuildEdgeStyle(
                EdgeStylePen,
                Arrows.None,
                Arrows.Default);

            // All maps and sets start empty. The constructor does not refresh, so Nodes and Graph
            // stay empty until Refresh is called.
            _nodeToGraphNodeMap =
                new Dictionary<DiagramEquationNodeViewModel, INode>();
            _dataModelToDiagramEquationNodeViewModelMap =
                new Dictionary<
                    FenbeRo.IEquationNode,
                    DiagramEquationNodeViewModel>();
            _dataModelToEquationNodeViewModelMap =
                new Dictionary<
                    FenbeRo.IEquationNode,
                    EquationNodeViewModel>();
            _underlyingNodesHashSet =
                new HashSet<DiagramEquationNodeViewModel>();
            // The read-only wrapper must be built over this same instance; replacing the
            // collection later would disconnect consumers holding the wrapper from Nodes.
            _nodesObservableCollectionForConsumers =
                new ObservableCollection<DiagramEquationNodeViewModel>();
            _nodesReadOnlyCollectionWrapperForConsumers =
                new ReadOnlyObservableCollection<DiagramEquationNodeViewModel>(
                    _nodesObservableCollectionForConsumers);
            _previouslyExpandedForPrecedents =
                new HashSet<DiagramEquationNodeViewModel>();
            _previouslyExpandedForDependents =
                new HashSet<DiagramEquationNodeViewModel>();

            (FilteredGraphWrapper filteredGraphWrapper, DefaultGraph masterGraph) =
                BuildDefaultGraph();

            // The master graph is kept as IGraph for creating items. The wrapper is kept both as
            // its concrete type, for NodePredicateChanged and Dispose, and as the public Graph.
            _masterGraph = masterGraph;
            _graphForConsumers = _filteredGraphWrapper = filteredGraphWrapper;

            // Assigns through the setter. If the stored option equals TimeSpan.Zero, the field's
            // default, the setter returns early and raises nothing.
            AnimationDuration =
                FenbeRo.ModelMakerOptions.AnimationDuration;
            // Assigns through the setter, which raises the preview and change events only if
            // LeftToRight differs from the field's default. The node map is still empty here, so
            // no graph node is moved.
            LayoutOrientation = LayoutOrientation.LeftToRight;
        }

        /// <summary>
        /// Finalizer path: Dispose(false) only marks the instance as disposed and touches no other
        /// object.
        /// </summary>
        ~DiagramViewModel()
        {
            Dispose(false);
        }

        /// <summary>
        /// Occurs when dependent nodes are collapsed.
        /// </summary>
        public event EventHandler<DiagramEquationNodeFoldingEventArgs>
            DependentNodesCollapsed;

        /// <summary>
        /// Occurs when dependent nodes are expanded.
        /// </summary>
        public event EventHandler<DiagramEquationNodeFoldingEventArgs>
            DependentNodesExpanded;

        /// <summary>
        /// Occurs when the graph is refreshed.
        /// </summary>
        public event EventHandler GraphRefreshed;

        /// <summary>
        /// Occurs when the layout orientation is changed.
        /// </summary>
        public event EventHandler LayoutOrientationChanged;

        /// <summary>
        /// Occurs when a node changes whether or not it is filtered out.
        /// </summary>
        public event EventHandler<DiagramEquationNodeViewModel>
            NodeIsFilteredOutChanged;

        /// <summary>
        /// Occurs when precedent nodes are collapsed.
        /// </summary>
        public event EventHandler<DiagramEquationNodeFoldingEventArgs>
            PrecedentNodesCollapsed;

        /// <summary>
        /// Occurs when precedent nodes are expanded.
        /// </summary>
        public event EventHandler<DiagramEquationNodeFoldingEventArgs>
            PrecedentNodesExpanded;

        /// <summary>
        /// Occurs before dependent nodes are expanded.
        /// </summary>
        public event EventHandler<DiagramEquationNodeFoldingEventArgs>
            PreviewDependentNodesExpanded;

        /// <summary>
        /// Occurs before the layout orientation is changed.
        /// </summary>
        public event EventHandler PreviewLayoutOrientationChanged;

        /// <summary>
        /// Occurs before precedent nodes are expanded.
        /// </summary>
        public event EventHandler<DiagramEquationNodeFoldingEventArgs>
            PreviewPrecedentNodesExpanded;

        /// <summary>
        /// Gets or sets the animation duration.
        /// </summary>
        public TimeSpan AnimationDuration
        {
            get { return _animationDuration; }
            set
            {
                // Returning on an equal value avoids a PropertyChanged notification and a needless
                // write to the shared option.
                if (AnimationDuration == value)
                    return;

                // MvvmLight's Set stores the value and raises PropertyChanged before the option is
                // written.
                Set(ref _animationDuration, value);
                // Persists the value into ModelMakerOptions, which is where the constructor reads
                // the starting value from.
                FenbeRo.ModelMakerOptions.AnimationDuration = value;
            }
        }

        /// <summary>
        /// Gets a graph for user interface consumers.
        /// </summary>
        public IGraph Graph { get { return _graphForConsumers; } }

        /// <summary>
        /// Position of each new graph node, and the point every node is moved to just before the
        /// layout orientation changes.
        /// </summary>
        public PointD GraphControlViewPoint { get; set; }

        /// <summary>
        /// Gets or sets the layout orientation.
        /// </summary>
        public LayoutOrientation LayoutOrientation
        {
            get { return _layoutOrientation; }
            set
            {
                // An unchanged orientation moves no node and raises no event.
                if (LayoutOrientation == value)
                    return;

                // Before the change, each graph node in the master graph is moved to
                // GraphControlViewPoint with its size kept, so all nodes sit at one point when the
                // events below fire.
                foreach (INode node in _nodeToGraphNodeMap.Values)
                {
                    _masterGraph.SetNodeLayout(
                        node,
                        new RectD(GraphControlViewPoint,
                            node.Layout.ToSizeD()));
                }

                // The order matters: the preview event sees the old value, then the new value is
                // stored and PropertyChanged is raised, and finally LayoutOrientationChanged fires
                // with the new value readable.
                OnPreviewLayoutOrientationChanged();
                Set(ref _layoutOrientation, value);
                OnLayoutOrientationChanged();
            }
        }

        /// <summary>
        /// Same view models as the hash set, in the order they were appended: set order after a
        /// refresh, then expansion additions at the end.
        /// </summary>
        public ReadOnlyObservableCollection<DiagramEquationNodeViewModel> Nodes =>
            _nodesReadOnlyCollectionWrapperForConsumers;

        /// <summary>
        /// Adds all the equation nodes to a node collection.
        /// </summary>
        /// <param name="nodes"></param>
        /// <param name="dataModelToDiagramEquationNodeViewModelMap"></param>
        /// <param name="dataModelToEquationNodeViewModelMap"></param>
        /// <param name="previouslyExpandedForPrecedents"></param>
        /// <param name="previouslyExpandedForDependents"></param>
        /// <param name="kanBanViewModel"></param>
        /// <param name="maximumAllowedJumpCount"></param>
        private static void AddAllEquationNodes(
            HashSet<DiagramEquationNodeViewModel> nodes,
            IDictionary<
                FenbeRo.IEquationNode, DiagramEquationNodeViewModel>
                dataModelToDiagramEquationNodeViewModelMap,
            IDictionary<FenbeRo.IEquationNode, EquationNodeViewModel>
                dataModelToEquationNodeViewModelMap,
            HashSet<DiagramEquationNodeViewModel> previouslyExpandedForPrecedents,
            HashSet<DiagramEquationNodeViewModel> previouslyExpandedForDependents,
            KanBanViewModel kanBanViewModel,
            int maximumAllowedJumpCount)
        {
            Validator.Validate(nodes, "nodes");
            Validator.Validate(
                dataModelToDiagramEquationNodeViewModelMap,
                "dataModelToDiagramEquationNodeViewModelMap");
            Validator.Validate(
                dataModelToEquationNodeViewModelMap,
                "dataModelToEquationNodeViewModelMap");
            Validator.Validate(
                previouslyExpandedForPrecedents,
                "previouslyExpandedForPrecedents");
            Validator.Validate(
                previouslyExpandedForDependents,
                "previouslyExpandedForDependents");
            Validator.Validate(kanBanViewModel, "kanBanViewModel");
            // The jump limit must not be negative. A limit of 0 shows roots only, as traced at
            // JumpsOnFullRefreshOfWholeModel.
            Validator.Validate(
                maximumAllowedJumpCount,
                0,
                int.MaxValue,
                "maximumAllowedJumpCount");

            // Candidates come from two sources: kanban top-level equation nodes, and every
            // equation node inside top-level groups including subgroups. Built-in time nodes are
            // removed from both.
            IList<FenbeRo.IEquationNode> initialRootNodes =
                new List<FenbeRo.IEquationNode>();

            // Only EquationNodeViewModel items are taken here; group items are handled by the next
            // loop.
            foreach (EquationNodeViewModel
                equationNodeViewModel in
                kanBanViewModel.TopLevelNodes
                .OfType<EquationNodeViewModel>()
                .Where(BuiltInTimeNodeFilter))
            {
                initialRootNodes.Add(equationNodeViewModel.Model);
            }

            foreach (GroupNodeViewModel
                groupNode in
                kanBanViewModel.TopLevelNodes.OfType<GroupNodeViewModel>())
            {
                // ChildrenEqnNodesIncludingSubGroups reaches nested groups, so an equation node
                // deep inside a group still becomes a candidate.
                foreach (FenbeRo.IEquationNode
                    equationNode in
                    groupNode.Model.ChildrenEqnNodesIncludingSubGroups()
                    .Where(BuiltInTimeNodeFilter))
                {
                    initialRootNodes.Add(equationNode);
                }
            }

            // Reduces the candidates to nodes without dependents, preferring report line items. If
            // no candidate lacks dependents, all candidates are kept; see GetRootNodes.
            initialRootNodes = GetRootNodes(initialRootNodes);
            DiagramEquationNodeViewModel nodeViewModel;

            // Roots are processed in descending order of their total precedents plus dependents.
            // For example, a root with 3 precedents and 2 dependents (5) comes before one with 4
            // in total.
            Func<FenbeRo.IEquationNode, int> orderSelector =
                (FenbeRo.IEquationNode e) => 
                e.Precedents.Count + e.Dependents.Count;

            foreach (FenbeRo.IEquationNode
                equationNode in
                initialRootNodes.OrderByDescending(orderSelector))
            {
                // Skips a root whose diagram view model is already in the set, such as a candidate
                // listed twice or one already added as an earlier root's neighbour. When
                // TryGetValue fails, the || short-circuits, so Contains never sees the null out
                // value.
                if (!(dataModelToDiagramEquationNodeViewModelMap.
                    TryGetValue(equationNode, out nodeViewModel)) ||
                    !nodes.Contains(nodeViewModel))
                {
                    nodeViewModel = AddEquationNode(
                        nodes,
                        dataModelToDiagramEquationNodeViewModelMap,
                        dataModelToEquationNodeViewModelMap,
                        equationNode,
                        kanBanViewModel);

                    // Null means the kanban view model could not supply a view model for this
                    // node, so it is left out and the next root is tried.
                    if (nodeViewModel == null)
                    {
                        continue;
                    }

                    // Adds the root's precedents and dependents up to the jump limit and records
                    // them in the root's reference lists.
                    AddNearbyEquationNodes(
                        nodes,
                        nodeViewModel,
                        dataModelToDiagramEquationNodeViewModelMap,
                        dataModelToEquationNodeViewModelMap,
                        previouslyExpandedForPrecedents,
                        previouslyExpandedForDependents,
                        kanBanViewModel,
                        maximumAllowedJumpCount);
                }
            }
        }

        /// <summary>
        /// Adds an equation node to a node collection.
        /// </summary>
        /// <param name="nodes"></param>
        /// <param name="dataModelToDiagramEquationNodeViewModelMap"></param>
        /// <param name="dataModelToEquationNodeViewModelMap"></param>
        /// <param name="diagramEquationNodeViewModel"></param>
        /// <param name="equationNode"></param>
        private static void AddEquationNode(
            HashSet<DiagramEquationNodeViewModel> nodes,
            IDictionary<
                FenbeRo.IEquationNode, DiagramEquationNodeViewModel> 
                    dataModelToDiagramEquationNodeViewModelMap,
            IDictionary<FenbeRo.IEquationNode, EquationNodeViewModel> 
                    dataModelToEquationNodeViewModelMap,
            DiagramEquationNodeViewModel diagramEquationNodeViewModel,
            FenbeRo.IEquationNode equationNode)
        {
            Validator.Validate(nodes, "nodes");
            Validator.Validate(
                dataModelToDiagramEquationNodeViewModelMap,
                "dataModelToDiagramEquationNodeViewModelMap");
            Validator.Validate(
                dataModelToEquationNodeViewModelMap,
                false,
                "dataModelToEquationNodeViewModelMap");
            Validator.Validate(
                diagramEquationNodeViewModel,
                "diagramEquationNodeViewModel");
            Validator.Validate(equationNode, "equationNode");

            // This overload only places an already mapped node into the set. Both maps must
            // already hold the equation node; otherwise ArgumentException is thrown and the set is
            // unchanged.
            if (!(dataModelToEquationNodeViewModelMap.
                    ContainsKey(equationNode)))
            {
                throw new ArgumentException();
            }

            if (!(dataModelToDiagramEquationNodeViewModelMap.
                    ContainsKey(equationNode)))
            {
                throw new ArgumentException();
            }

            // HashSet.Add ignores a view model that is already present, so calling this twice is
            // harmless.
            nodes.Add(diagramEquationNodeViewModel);
        }

        /// <summary>
        /// Adds an equation node to a node collection.
        /// </summary>
        /// <param name="nodes"></param>
        /// <param name="dataModelToDiagramEquationNodeViewModelMap"></param>
        /// <param name="dataModelToEquationNodeViewModelMap"></param>
        /// <param name="equationNode"></param>
        /// <param name="kanBanViewModel"></param>
        /// <returns></returns>
        private static DiagramEquationNodeViewModel AddEquationNode(
            HashSet<DiagramEquationNodeViewModel> nodes,
            IDictionary<
                FenbeRo.IEquationNode, DiagramEquationNodeViewModel> 
                    dataModelToDiagramEquationNodeViewModelMap,
            IDictionary<
                FenbeRo.IEquationNode, EquationNodeViewModel>
                    dataModelToEquationNodeViewModelMap,
            FenbeRo.IEquationNode equationNode,
            KanBanViewModel kanBanViewModel)
        {
            Validator.Validate(nodes, "nodes");
            Validator.Validate(
                dataModelToDiagramEquationNodeViewModelMap,
                "dataModelToDiagramEquationNodeViewModelMap");
            Validator.Validate(
                dataModelToEquationNodeViewModelMap,
                "dataModelToEquationNodeViewModelMap");
            Validator.Validate(equationNode, "equationNode");
            Validator.Validate(kanBanViewModel, "kanBanViewModel");

            EquationNodeViewModel equationNodeViewModel;

            // Reuses the kanban view model from an earlier lookup. Only a missing entry queries
            // the kanban view model and records the result through UpdateMap.
            if (!(dataModelToEquationNodeViewModelMap.
                    TryGetValue(equationNode, out equationNodeViewModel)))
            {
                equationNodeViewModel = UpdateMap(
                                            dataModelToEquationNodeViewModelMap,
                                            equationNode,
                                            kanBanViewModel);
            }

            // Null when the kanban lookup found nothing. Callers treat a null return as "leave
            // this node out".
            if (equationNodeViewModel == null)
            {
                return null;
            }

            DiagramEquationNodeViewModel
                diagramEquationNodeViewModel;

            // Reuses a diagram view model created earlier, for example while filling another
            // node's reference list. Within one build an equation node therefore keeps a single
            // diagram view model, and its reference lists and antecedent stay attached.
            if (!(dataModelToDiagramEquationNodeViewModelMap.
                    TryGetValue(equationNode, out diagramEquationNodeViewModel)))
            {
                diagramEquationNodeViewModel = UpdateMap(
                                                    dataModelToDiagramEquationNodeViewModelMap,
                                                    equationNode,
                                                    equationNodeViewModel);
            }

            // Both maps now hold the node, so the checking overload's preconditions are met and it
            // only adds the node to the set.
            AddEquationNode(
                nodes,
                dataModelToDiagramEquationNodeViewModelMap,
                dataModelToEquationNodeViewModelMap,
                diagramEquationNodeViewModel,
                equationNode);

            return diagramEquationNodeViewModel;
        }

        /// <summary>
        /// Adds all the nearby equation nodes of a root equation node to a node collection.
        /// </summary>
        /// <param name="nodes"></param>
        /// <param name="potentialAntecedentNode"></param>
        /// <param name="dataModelToDiagramEquationNodeViewModelMap"></param>
        /// <param name="dataModelToEquationNodeViewModelMap"></param>
        /// <param name="previouslyExpandedForPrecedents"></param>
        /// <param name="previouslyExpandedForDependents"></param>
        /// <param name="equationNodes"></param>
        /// <param name="referenceType"></param>
        /// <param name="kanBanViewModel"></param>
        /// <param name="currentJumpCount"></param>
        /// <param name="maximumAllowedJumpCount"></param>
        /// <returns></returns>
        private static IList<DiagramEquationNodeViewModel>
            AddNearbyEquationNodes(
                HashSet<DiagramEquationNodeViewModel> nodes,
                DiagramEquationNodeViewModel potentialAntecedentNode,
                IDictionary<
                    FenbeRo.IEquationNode, 
                    DiagramEquationNodeViewModel> 
                        dataModelToDiagramEquationNodeViewModelMap,
                IDictionary<FenbeRo.IEquationNode, EquationNodeViewModel>
                    dataModelToEquationNodeViewModelMap,
                HashSet<DiagramEquationNodeViewModel>
                    previouslyExpandedForPrecedents,
                HashSet<DiagramEquationNodeViewModel>
                    previouslyExpandedForDependents,
                IEnumerable<DiagramEquationNodeViewModel> equationNodes,
                ReferenceType referenceType,
                KanBanViewModel kanBanViewModel,
                int currentJumpCount,
                int maximumAllowedJumpCount)
        {
            Validator.Validate(
                nodes,
                false,
                "nodes");
            Validator.Validate(
                potentialAntecedentNode,
                "potentialAntecedentNode");
            Validator.Validate(
                dataModelToDiagramEquationNodeViewModelMap,
                false,
                "dataModelToDiagramEquationNodeViewModelMap");
            Validator.Validate(
                dataModelToEquationNodeViewModelMap,
                false,
                "dataModelToEquationNodeViewModelMap");
            Validator.Validate(
                previouslyExpandedForPrecedents,
                "previouslyExpandedForPrecedents");
            Validator.Validate(
                previouslyExpandedForDependents,
                "previouslyExpandedForDependents");
            Validator.Validate(equationNodes, "equationNodes");
            
            // Only the precedent and dependent directions are handled; any other ReferenceType
            // value throws ArgumentException.
            if (referenceType != ReferenceType.Precedent && 
                referenceType != ReferenceType.Dependent)
            {
                throw new ArgumentException();
            }

            Validator.Validate(kanBanViewModel, "kanBanViewModel");
            Validator.Validate(
                maximumAllowedJumpCount,
                0,
                int.MaxValue,
                "maximumAllowedJumpCount");

                Validator.Validate(
                    currentJumpCount, 
                    0, 
                    maximumAllowedJumpCount + 1, 
                    "currentJumpCount");

            // Converts the diagram view models to their equation nodes and delegates to the
            // overload that works on equation nodes. ReferencedNodesExpanded passes a node's own
            // PrecedentNodes or DependentNodes list here.
            return AddNearbyEquationNodes(
                    nodes,
                    potentialAntecedentNode,
                    dataModelToDiagramEquationNodeViewModelMap,
                    dataModelToEquationNodeViewModelMap,
                    previouslyExpandedForPrecedents,
                    previouslyExpandedForDependents,
                    equationNodes.Select(e => 
                        e.UnderlyingEquationNodeViewModel.Model),
                        referenceType,
                        kanBanViewModel,
                        currentJumpCount,
                        maximumAllowedJumpCount);
        }

        /// <summary>
        /// Adds all the nearby equation nodes of a root equation node to a node collection.
        /// </summary>
        /// <param name="nodes"></param>
        /// <param name="potentialAntecedentNode"></param>
        /// <param name="dataModelToDiagramEquationNodeViewModelMap"></param>
        /// <param name="dataModelToEquationNodeViewModelMap"></param>
        /// <param name="previouslyExpandedForPrecedents"></param>
        /// <param name="previouslyExpandedForDependents"></param>
        /// <param name="equationNodes"></param>
        /// <param name="referenceType"></param>
        /// <param name="kanBanViewModel"></param>
        /// <param name="currentJumpCount"></param>
        /// <param name="maximumAllowedJumpCount"></param>
        /// <returns></returns>
        private static IList<DiagramEquationNodeViewModel>
            AddNearbyEquationNodes(
                HashSet<DiagramEquationNodeViewModel> nodes,
                DiagramEquationNodeViewModel potentialAntecedentNode,
                IDictionary<
                    FenbeRo.IEquationNode,
                    DiagramEquationNodeViewModel>
                        dataModelToDiagramEquationNodeViewModelMap,
                IDictionary<FenbeRo.IEquationNode, EquationNodeViewModel>
                    dataModelToEquationNodeViewModelMap,
                HashSet<DiagramEquationNodeViewModel>
                    previouslyExpandedForPrecedents,
                HashSet<DiagramEquationNodeViewModel>
                    previouslyExpandedForDependents,
                IEnumerable<FenbeRo.IEquationNode> equationNodes,
                ReferenceType referenceType,
                KanBanViewModel kanBanViewModel,
                int currentJumpCount,
                int maximumAllowedJumpCount)
        {
            Validator.Validate(
                nodes,
                false,
                "nodes");
            Validator.Validate(
                potentialAntecedentNode,
                "potentialAntecedentNode");
            Validator.Validate(
                dataModelToDiagramEquationNodeViewModelMap,
                false,
                "dataModelToDiagramEquationNodeViewModelMap");
            Validator.Validate(
                dataModelToEquationNodeViewModelMap,
                false,
                "dataModelToEquationNodeViewModelMap");
            Validator.Validate(
                previouslyExpandedForPrecedents,
                "previouslyExpandedForPrecedents");
            Validator.Validate(
                previouslyExpandedForDependents,
                "previouslyExpandedForDependents");
            Validator.Validate(equationNodes, "equationNodes");
            if (referenceType != ReferenceType.Precedent &&
                referenceType != ReferenceType.Dependent)
            {
                throw new System.ArgumentException();
            }
            Validator.Validate(kanBanViewModel, "kanBanViewModel");
            Validator.Validate(
                maximumAllowedJumpCount,
                0,
                int.MaxValue,
                "maximumAllowedJumpCount");
            Validator.Validate(
                    currentJumpCount, 
                    0, 
                    maximumAllowedJumpCount + 1, 
                    "currentJumpCount");

            // Collects every node that this call and its recursion added to the set, so the caller
            // can subscribe and publish them.
            List<DiagramEquationNodeViewModel> addedNodes =
                 new List<DiagramEquationNodeViewModel>();

            // The antecedent's reference list is filled whatever the jump count. A node shown
            // without neighbours therefore already knows them when it is expanded later.
            AddReferencedEquationNodesToPotentialAntecedent(
                potentialAntecedentNode,
                dataModelToDiagramEquationNodeViewModelMap,
                dataModelToEquationNodeViewModelMap,
                equationNodes,
                referenceType,
                kanBanViewModel);

            // The jump limit only stops new nodes from being added. With limit 1 and current jump
            // 2, the references above are still recorded but the loop is skipped.
            if (currentJumpCount <= maximumAllowedJumpCount)
            {
                bool nodeExists;
                // Each recursion level moves one jump further from the root.
                int nextJumpCount = (currentJumpCount + 1);
                DiagramEquationNodeViewModel newNodeViewModel;
                IList<DiagramEquationNodeViewModel>
                    followingNodes;

                // Iterates a lazy query over the data model. Built-in time nodes have already been
                // dropped by Precedents, Dependents or the kanban-based reference lists.
                foreach (FenbeRo.IEquationNode
                    equationNode in
                    equationNodes)
                {
                    nodeExists = false;
                    DiagramEquationNodeViewModel nodeViewModel;
                    if (dataModelToDiagramEquationNodeViewModelMap.
                        TryGetValue(equationNode, out nodeViewModel))
                    {
                        // An equation node counts as present only if its diagram view model is in
                        // the set. A view model that exists only in a reference list is added
                        // below.
                        nodeExists = nodes.Contains(nodeViewModel);
                    }
                    // A node already present is neither re-added nor given a new antecedent. This
                    // also ends the recursion on cycles in the reference graph, because a node met
                    // again is present.
                    if (!nodeExists)
                    {
                        newNodeViewModel = AddEquationNode(
                            nodes,
                            dataModelToDiagramEquationNodeViewModelMap,
                            dataModelToEquationNodeViewModelMap,
                            equationNode,
                            kanBanViewModel);

                        // Null means the kanban view model could not supply this node, so it is
                        // skipped and its neighbours are not visited through it.
                        if (newNodeViewModel == null)
                        {
                            continue;
                        }

                        // The antecedent is the node through which this one was first added.
                        // Filtering later hides or shows the node together with that antecedent.
                        newNodeViewModel.AntecedentNode =
                            potentialAntecedentNode;
                        addedNodes.Add(newNodeViewModel);

                        // Adding one node marks the antecedent as expanded in this direction and
                        // records it as previously expanded, so later expansions of it only
                        // refilter. An antecedent whose neighbours were all present already stays
                        // unrecorded.
                        if (referenceType == ReferenceType.Precedent)
                        {
                            newNodeViewModel.AntecedentNode.ArePrecedentsExpanded =
                                true;
                            previouslyExpandedForPrecedents.Add(
                                newNodeViewModel.AntecedentNode);

                        }
                        else
                        {
                            newNodeViewModel.AntecedentNode.AreDependentsExpanded =
                                true;
                            previouslyExpandedForDependents.Add(
                                newNodeViewModel.AntecedentNode);
                        }

                        // Each new node is then expanded in both directions one jump further. Its
                        // neighbours come from the data model with built-in time nodes removed.
                        followingNodes = 
                            AddNearbyEquationNodes(
                                nodes,
                                newNodeViewModel,
                                dataModelToDiagramEquationNodeViewModelMap,
                                dataModelToEquationNodeViewModelMap,
                                previouslyExpandedForPrecedents,
                                previouslyExpandedForDependents,
                                Precedents(equationNode),
                                ReferenceType.Precedent,
                                kanBanViewModel,
                                nextJumpCount,
                                maximumAllowedJumpCount);

                        addedNodes.AddRange(followingNodes);
                            
                        // The dependent direction follows; both results are merged so the caller
                        // receives every node added at any depth.
                        followingNodes = 
                            AddNearbyEquationNodes(
                                nodes,
                                newNodeViewModel,
                                dataModelToDiagramEquationNodeViewModelMap,
                                dataModelToEquationNodeViewModelMap,
                                previouslyExpandedForPrecedents,
                                previouslyExpandedForDependents,
                                Dependents(equationNode),
                                ReferenceType.Dependent,
                                kanBanViewModel,
                                nextJumpCount,
                                maximumAllowedJumpCount);

                        addedNodes.AddRange(followingNodes);
                        
                    }
                }
            }

            return addedNodes;
        }

        /// <summary>
        /// Adds all the nearby equation nodes of a root equation node to a node collection.
        /// </summary>
        /// <param name="nodes"></param>
        /// <param name="rootEquationNode"></param>
        /// <param name="dataModelToDiagramEquationNodeViewModelMap"></param>
        /// <param name="dataModelToEquationNodeViewModelMap"></param>
        /// <param name="previouslyExpandedForPrecedents"></param>
        /// <param name="previouslyExpandedForDependents"></param>
        /// <param name="kanBanViewModel"></param>
        /// <param name="maximumAllowedJumpCount"></param>
        /// <returns></returns>
        private static IList<DiagramEquationNodeViewModel>
            AddNearbyEquationNodes(
                HashSet<DiagramEquationNodeViewModel> nodes,
                DiagramEquationNodeViewModel rootEquationNode,
                IDictionary<
                    FenbeRo.IEquationNode, DiagramEquationNodeViewModel>
                    dataModelToDiagramEquationNodeViewModelMap,
                IDictionary<
                    FenbeRo.IEquationNode, EquationNodeViewModel>
                    dataModelToEquationNodeViewModelMap,
                HashSet<DiagramEquationNodeViewModel>
                    previouslyExpandedForPrecedents,
                HashSet<DiagramEquationNodeViewModel>
                    previouslyExpandedForDependents,
                KanBanViewModel kanBanViewModel,
                int maximumAllowedJumpCount)
        {
            Validator.Validate(nodes, false, "nodes");
            Validator.Validate(rootEquationNode, "rootEquationNode");
            Validator.Validate(
                dataModelToDiagramEquationNodeViewModelMap,
                false,
                "dataModelToDiagramEquationNodeViewModelMap");
            Validator.Validate(
                dataModelToEquationNodeViewModelMap,
                false,
                "dataModelToEquationNodeViewModelMap");
            Validator.Validate(
                previouslyExpandedForPrecedents,
                "previouslyExpandedForPrecedents");
            Validator.Validate(
                previouslyExpandedForDependents,
                "previouslyExpandedForDependents");
            Validator.Validate(kanBanViewModel, "kanBanViewModel");
            Validator.Validate(
                maximumAllowedJumpCount,
                0,
                int.MaxValue,
                "maximumAllowedJumpCount");

            // Root-level expansion handles precedents and then dependents, both starting at jump
            // 1. A limit of 0 therefore adds no neighbour but still fills both of the root's
            // reference lists.
            List<DiagramEquationNodeViewModel> allAddedNodes =
                new List<DiagramEquationNodeViewModel>();

            // Add precedents and/or dependents:

            IList<DiagramEquationNodeViewModel> addedNodes =
                AddNearbyEquationNodes(
                            nodes,
                            rootEquationNode,
                            dataModelToDiagramEquationNodeViewModelMap,
                            dataModelToEquationNodeViewModelMap,
                            previouslyExpandedForPrecedents,
                            previouslyExpandedForDependents,
                            Precedents(rootEquationNode),
                            ReferenceType.Precedent,
                            kanBanViewModel,
                            1,
                            maximumAllowedJumpCount);

            allAddedNodes.AddRange(addedNodes);

            // The root is marked as expanded only when something was actually added. With no new
            // precedents it stays out of the set, so the first user expansion still tries to add
            // them.
            if (addedNodes.Any())
            {
                rootEquationNode.ArePrecedentsExpanded = true;
                previouslyExpandedForPrecedents.Add(rootEquationNode);
            }

            addedNodes =
                AddNearbyEquationNodes(
                            nodes,
                            rootEquationNode,
                            dataModelToDiagramEquationNodeViewModelMap,
                            dataModelToEquationNodeViewModelMap,
                            previouslyExpandedForPrecedents,
                            previouslyExpandedForDependents,
                            Dependents(rootEquationNode),
                            ReferenceType.Dependent,
                            kanBanViewModel,
                            1,
                            maximumAllowedJumpCount);

            allAddedNodes.AddRange(addedNodes);

            // Same rule for dependents: a root with no newly added dependents is not recorded as
            // expanded in that direction.
            if (addedNodes.Any())
            {
                rootEquationNode.AreDependentsExpanded = true;
                previouslyExpandedForDependents.Add(rootEquationNode);
            }

            return allAddedNodes;
        }

        /// <summary>
        /// Adds referenced equation node view models to a potential antecedent
        /// node view model based on a reference type.
        /// </summary>
        /// <param name="potentialAntecedentNode"></param>
        /// <param name="dataModelToDiagramEquationNodeViewModelMap"></param>
        /// <param name="dataModelToEquationNodeViewModelMap"></param>
        /// <param name="equationNodes"></param>
        /// <param name="referenceType"></param>
        /// <param name="kanBanViewModel"></param>
        private static void AddReferencedEquationNodesToPotentialAntecedent(
            DiagramEquationNodeViewModel potentialAntecedentNode,
            IDictionary<
                FenbeRo.IEquationNode,
                DiagramEquationNodeViewModel>
                    dataModelToDiagramEquationNodeViewModelMap,
            IDictionary<FenbeRo.IEquationNode, EquationNodeViewModel>
                dataModelToEquationNodeViewModelMap,
            IEnumerable<FenbeRo.IEquationNode> equationNodes,
            ReferenceType referenceType,
            KanBanViewModel kanBanViewModel)
        {
            Validator.Validate(
                potentialAntecedentNode,
                "potentialAntecedentNode");
            Validator.Validate(
                dataModelToDiagramEquationNodeViewModelMap,
                false,
                "dataModelToDiagramEquationNodeViewModelMap");
            Validator.Validate(
                dataModelToEquationNodeViewModelMap,
                false,
                "dataModelToEquationNodeViewModelMap");
            Validator.Validate(equationNodes, "equationNodes");
            Validator.Validate(kanBanViewModel, "kanBanViewModel");

            // Each listed equation node becomes a diagram view model in the antecedent's precedent
            // or dependent list, even when it is not placed in the diagram.
            foreach (FenbeRo.IEquationNode
                equationNode in
                equationNodes)
            {
                AddReferencedEquationNodeToPotentialAntecedent(
                    potentialAntecedentNode,
                    dataModelToDiagramEquationNodeViewModelMap,
                    dataModelToEquationNodeViewModelMap,
                    equationNode,
                    referenceType,
                    kanBanViewModel);
            }
        }

        /// <summary>
        /// Adds an equation node view model based on a reference type
        /// to a potential antecedent node view model.
        /// </summary>
        /// <param name="potentialAntecedentNode"></param>
        /// <param name="dataModelToDiagramEquationNodeViewModelMap"></param>
        /// <param name="dataModelToEquationNodeViewModelMap"></param>
        /// <param name="equationNode"></param>
        /// <param name="referenceType"></param>
        /// <param name="kanBanViewModel"></param>
        private static void AddReferencedEquationNodeToPotentialAntecedent(
            DiagramEquationNodeViewModel potentialAntecedentNode,
            IDictionary<
                FenbeRo.IEquationNode,
                DiagramEquationNodeViewModel>
                    dataModelToDiagramEquationNodeViewModelMap,
            IDictionary<FenbeRo.IEquationNode,
                EquationNodeViewModel>
                    dataModelToEquationNodeViewModelMap,
            FenbeRo.IEquationNode equationNode,
            ReferenceType referenceType,
            KanBanViewModel kanBanViewModel)
        {
            Validator.Validate(
                potentialAntecedentNode,
                "potentialAntecedentNode");
            Validator.Validate(
                dataModelToDiagramEquationNodeViewModelMap,
                false,
                "dataModelToDiagramEquationNodeViewModelMap");
            Validator.Validate(
                dataModelToEquationNodeViewModelMap,
                false,
                "dataModelToEquationNodeViewModelMap");
            Validator.Validate(equationNode, "equationNode");
            
            if (referenceType != ReferenceType.Precedent && 
                referenceType != ReferenceType.Dependent)
            {
                throw new ArgumentException();
            }

            Validator.Validate(kanBanViewModel, "kanBanViewModel");

            IList<DiagramEquationNodeViewModel> referencedNodes;

            EquationNodeViewModel equationNodeViewModel;
            // Looks up or creates both view models the same way the AddEquationNode overload does,
            // but never puts the node in the set.
            if (!(dataModelToEquationNodeViewModelMap.
                TryGetValue(equationNode, out equationNodeViewModel)))
            {
                equationNodeViewModel = UpdateMap(
                                            dataModelToEquationNodeViewModelMap,
                                            equationNode,
                                            kanBanViewModel);
            }

            // An equation node that the kanban view model cannot supply is left out of the
            // reference list.
            if (equationNodeViewModel == null)
            {
                return;
            }

            DiagramEquationNodeViewModel
                    diagramEquationNodeViewModel;

            // The mapped diagram view model is reused, so the list entry is the same object that
            // an expansion later adds to the set.
            if (!(dataModelToDiagramEquationNodeViewModelMap.
                    TryGetValue(equationNode, out diagramEquationNodeViewModel)))
            {
                diagramEquationNodeViewModel = UpdateMap(
                                                    dataModelToDiagramEquationNodeViewModelMap,
                                                    equationNode,
                                                    equationNodeViewModel);
            }

            // The direction decides which of the antecedent's lists receives the node.
            if (referenceType == ReferenceType.Precedent)
            {
                referencedNodes =
                    potentialAntecedentNode.PrecedentNodes;
            } 
            else
            {
                referencedNodes =
                    potentialAntecedentNode.DependentNodes;
            }

            // The Contains check keeps the list free of duplicates when the same references are
            // recorded again. That happens when an expansion passes the node's existing list back
            // in.
            if (!(referencedNodes.Contains(
                diagramEquationNodeViewModel)))
            {
                referencedNodes.Add(
                    diagramEquationNodeViewModel);
            }
        }

        /// <summary>
        /// Builds a default graph with a mapper and a filter.
        /// </summary>
        /// <returns></returns>
        private (FilteredGraphWrapper, DefaultGraph) BuildDefaultGraph()
        {
            // The mapper is created empty here; BuildGraph removes it, creates a new one and fills
            // it.
            DefaultGraph graph = new DefaultGraph();
            graph.MapperRegistry.CreateMapper<DiagramEquationNodeViewModel, INode>(
                DiagramEquationNodeViewModelToGraphNodeMapperTag);

            // GraphNodeFilter is the wrapper's node predicate and the edge predicate is null. The
            // master graph is returned alongside the wrapper because all nodes and edges are
            // created on it.
            return (new FilteredGraphWrapper(graph, GraphNodeFilter, null), graph);
        }

        /// <summary>
        /// Builds an edge style.
        /// </summary>
        /// <param name="pen"></param>
        /// <param name="sourceArrow"></param>
        /// <param name="targetArrow"></param>
        /// <returns></returns>
        private static IEdgeStyle BuildEdgeStyle(
            Pen pen,
            IArrow sourceArrow,
            IArrow targetArrow)
        {
            Validator.Validate(pen, "pen");
            Validator.Validate(sourceArrow, "sourceArrow");
            Validator.Validate(targetArrow, "targetArrow");

            return new PolylineEdgeStyle
            {
                Pen = pen,
                SourceArrow = sourceArrow,
                TargetArrow = targetArrow
            };
        }

        /// <summary>
        /// Builds a graph.
        /// </summary>
        /// <param name="graph"></param>
        /// <param name="nodesToAdd"></param>
        /// <param name="nodeToGraphNodeMap"></param>
        /// <param name="dataModelToDiagramEquationNodeViewModelMap"></param>
        private void BuildGraph(
            IGraph graph,
            ReadOnlyObservableCollection<
                DiagramEquationNodeViewModel> nodesToAdd,
            IDictionary<DiagramEquationNodeViewModel, INode>
                nodeToGraphNodeMap,
            IDictionary<
                FenbeRo.IEquationNode,
                DiagramEquationNodeViewModel>
                    dataModelToDiagramEquationNodeViewModelMap)
        {
            Validator.Validate(graph, "graph");
            Validator.Validate(nodesToAdd, "nodesToAdd");
            Validator.Validate(nodeToGraphNodeMap, "nodeToGraphNodeMap");
            Validator.Validate(
                dataModelToDiagramEquationNodeViewModelMap,
                "dataModelToDiagramEquationNodeViewModelMap");

            // Removing and recreating the mapper leaves it holding only the nodes in nodesToAdd,
            // even when an earlier build registered others.
            graph.MapperRegistry.RemoveMapper(
                DiagramEquationNodeViewModelToGraphNodeMapperTag);

            IMapper<DiagramEquationNodeViewModel, INode> mapper =
                graph.MapperRegistry.CreateMapper<DiagramEquationNodeViewModel, INode>(
                    DiagramEquationNodeViewModelToGraphNodeMapperTag);

            // First pass. A graph node is created only for view models that have none, so an
            // expansion keeps the existing graph nodes and their layouts.
            foreach (DiagramEquationNodeViewModel nodeViewModel in nodesToAdd)
            {
                if (!nodeToGraphNodeMap.ContainsKey(nodeViewModel))
                {
                    INode node = CreateGraphNode(graph, nodeViewModel);
                    nodeToGraphNodeMap.Add(nodeViewModel, node);
                }

                // Every view model, old or new, is entered in the fresh mapper.
                mapper[nodeViewModel] = nodeToGraphNodeMap[nodeViewModel];
            }

            // Second pass, run after every graph node exists, because an edge is drawn only when
            // both of its ends already have graph nodes in nodeToGraphNodeMap.
            foreach (DiagramEquationNodeViewModel nodeViewModel in nodesToAdd)
            {
                CreateGraphEdges(
                    graph,
                    nodeViewModel,
                    nodeToGraphNodeMap,
                    dataModelToDiagramEquationNodeViewModelMap);
            }
        }

        /// <summary>
        /// Registers all the equation nodes to display 
        /// in a node collection.
        /// </summary>
        /// <param name="nodes"></param>
        /// <param name="initialNodesToDiagram"></param>
        /// <param name="dataModelToDiagramEquationNodeViewModelMap"></param>
        /// <param name="dataModelToEquationNodeViewModelMap"></param>
        /// <param name="previouslyExpandedForPrecedents"></param>
        /// <param name="previouslyExpandedForDependents"></param>
        /// <param name="dataModel"></param>
        /// <param name="mainWindowViewModel"></param>
        private static void BuildNodesCollection(
            HashSet<DiagramEquationNodeViewModel> nodes,
            IEnumerable<FenbeRo.IEquationNode> initialNodesToDiagram,
            IDictionary<
                FenbeRo.IEquationNode,
                DiagramEquationNodeViewModel>
                    dataModelToDiagramEquationNodeViewModelMap,
            IDictionary<FenbeRo.IEquationNode, EquationNodeViewModel>
                dataModelToEquationNodeViewModelMap,
            HashSet<DiagramEquationNodeViewModel>
                previouslyExpandedForPrecedents,
            HashSet<DiagramEquationNodeViewModel>
                previouslyExpandedForDependents,
            FenbeRo.IProject dataModel,
            MainWindowViewModel mainWindowViewModel)
        {
            Validator.Validate(nodes, "nodes");

            // A null list selects the selection or whole-model path; only a non-null list is
            // validated.
            if (initialNodesToDiagram != null)
            {
                Validator.Validate(
                    initialNodesToDiagram,
                    false,
                    false,
                    "initialNodesToDiagram");
            }

            Validator.Validate(
                dataModelToDiagramEquationNodeViewModelMap,
                "dataModelToDiagramEquationNodeViewModelMap");
            Validator.Validate(
                dataModelToEquationNodeViewModelMap,
                "dataModelToEquationNodeViewModelMap");
            Validator.Validate(
                previouslyExpandedForPrecedents,
                "previouslyExpandedForPrecedents");
            Validator.Validate(
                previouslyExpandedForDependents,
                "previouslyExpandedForDependents");
            Validator.Validate(dataModel, "dataModel");
            Validator.Validate(mainWindowViewModel, "mainWindowViewModel");

            FenbeRo.IEquationNode equationNode;
            DiagramEquationNodeViewModel rootEquationNode;
            // The cached kanban view model supplies the equation node view models for every lookup
            // in this build.
            KanBanViewModel kanBanViewModel =
                mainWindowViewModel.CachedKanBanViewModel;
            int maximumAllowedJumpCount;

            // Explicit list: each listed node becomes a root with jump limit 0, so it is shown
            // without neighbours but with its reference lists filled.
            if (initialNodesToDiagram != null)
            {
                foreach (FenbeRo.IEquationNode
                    initialNode in
                    initialNodesToDiagram)
                {
                    rootEquationNode = AddEquationNode(
                                        nodes,
                                        dataModelToDiagramEquationNodeViewModelMap,
                                        dataModelToEquationNodeViewModelMap,
                                        initialNode,
                                        kanBanViewModel);

                    // A listed node that the kanban view model cannot supply is skipped, and the
                    // remaining listed nodes are still processed.
                    if (rootEquationNode == null)
                    {
                        continue;
                    }

                    maximumAllowedJumpCount = JumpsOnFullRefreshOfCustomModel;

                    AddNearbyEquationNodes(
                        nodes,
                        rootEquationNode,
                        dataModelToDiagramEquationNodeViewModelMap,
                        dataModelToEquationNodeViewModelMap,
                        previouslyExpandedForPrecedents,
                        previouslyExpandedForDependents,
                        kanBanViewModel,
                        maximumAllowedJumpCount);
                }
            }
            else
            {
                // Selection: only the first selected node becomes the root, with jump limit 1, so
                // its direct precedents and dependents are shown as well.
                if (dataModel.SelectedEquationNodes.Any())
                {
                    equationNode = dataModel.SelectedEquationNodes.First();

                    rootEquationNode =
                        AddEquationNode(
                            nodes,
                            dataModelToDiagramEquationNodeViewModelMap,
                            dataModelToEquationNodeViewModelMap,
                            equationNode,
                            kanBanViewModel);

                    // If that node cannot be supplied, the build ends with an empty set; the
                    // whole-model path is not tried instead.
                    if (rootEquationNode == null)
                    {
                        return;
                    }

                    maximumAllowedJumpCount = JumpsOnFullRefreshOfPartialModel;

                    AddNearbyEquationNodes(
                        nodes,
                        rootEquationNode,
                        dataModelToDiagramEquationNodeViewModelMap,
                        dataModelToEquationNodeViewModelMap,
                        previouslyExpandedForPrecedents,
                        previouslyExpandedForDependents,
                        kanBanViewModel,
                        maximumAllowedJumpCount);

                    // Returning here keeps the whole-model path below from running as well.
                    return;
                }

                // No list and no selection: every root of the whole model is shown with jump limit
                // 0, each without neighbours.
                maximumAllowedJumpCount = JumpsOnFullRefreshOfWholeModel;

                AddAllEquationNodes(
                    nodes,
                    dataModelToDiagramEquationNodeViewModelMap,
                    dataModelToEquationNodeViewModelMap,
                    previouslyExpandedForPrecedents,
                    previouslyExpandedForDependents,
                    kanBanViewModel,
                    maximumAllowedJumpCount);
            }
        }

        /// <summary>
        /// Builds a node style.
        /// </summary>
        /// <param name="styleResourceKey"></param>
        /// <returns></returns>
        private static NodeControlNodeStyle
            BuildNodeStyle(
                string styleResourceKey)
        {
            Validator.Validate(styleResourceKey, "styleResourceKey");

            return
                new NodeControlNodeStyle(
                    styleResourceKey);
        }

        /// <summary>
        /// Determines whether an equation node is not a built-in time node.
        /// </summary>
        /// <param name="equationNodeViewModel"></param>
        /// <returns></returns>
        private static bool BuiltInTimeNodeFilter(
            EquationNodeViewModel equationNodeViewModel)
        {
            Validator.Validate(
                equationNodeViewModel, 
                "equationNodeViewModel");

            return BuiltInTimeNodeFilter(equationNodeViewModel.Model);
        }

        /// <summary>
        /// Determines whether an equation node is not a built-in time node.
        /// </summary>
        /// <param name="equationNode"></param>
        /// <returns></returns>
        private static bool BuiltInTimeNodeFilter(
            FenbeRo.IEquationNode equationNode)
        {
            Validator.Validate(equationNode, "equationNode");

            // True keeps the node. Precedents, Dependents and the whole-model candidate scan all
            // use this filter, so built-in time nodes are not reached through references or the
            // whole-model scan. A selected or listed node is not checked here.
            return !(equationNode.IsBuiltInTimeNode);
        }

        /// <summary>
        /// Creates a diagram equation node view model.
        /// </summary>
        /// <param name="underlyingEquationNodeViewModel"></param>
        /// <returns></returns>
        private static DiagramEquationNodeViewModel
            CreateDiagramEquationNodeViewModel(
                EquationNodeViewModel underlyingEquationNodeViewModel)
        {
            Validator.Validate(
                underlyingEquationNodeViewModel, 
                "underlyingEquationNodeViewModel");

            return
                new DiagramEquationNodeViewModel(
                    underlyingEquationNodeViewModel);
        }

        /// <summary>
        /// Creates a collection of graph edges.
        /// </summary>
        /// <param name="graph"></param>
        /// <param name="graphNode"></param>
        /// <param name="edgeStyle"></param>
        /// <param name="inputGraphNodeIsSourceNodeForEdge"></param>
        /// <param name="equationNodes"></param>
        /// <param name="nodeToGraphNodeMap"></param>
        /// <param name="dataModelToDiagramEquationNodeViewModelMap"></param>
        private static void CreateGraphEdges(
            IGraph graph,
            INode graphNode,
            IEdgeStyle edgeStyle,
            bool inputGraphNodeIsSourceNodeForEdge,
            IEnumerable<FenbeRo.IEquationNode> equationNodes,
            IDictionary<DiagramEquationNodeViewModel, INode>
                nodeToGraphNodeMap,
            IDictionary<
                FenbeRo.IEquationNode, 
                DiagramEquationNodeViewModel>
                    dataModelToDiagramEquationNodeViewModelMap)
        {
            Validator.Validate(graph, "graph");
            Validator.Validate(graphNode, "graphNode");
            Validator.Validate(edgeStyle, "edgeStyle");
            Validator.Validate(equationNodes, "equationNodes");
            Validator.Validate(
                nodeToGraphNodeMap,
                false,
                "nodeToGraphNodeMap");
            Validator.Validate(
                dataModelToDiagramEquationNodeViewModelMap,
                false,
                "dataModelToDiagramEquationNodeViewModelMap");

            // Only equation nodes that already have a diagram view model are considered, and a
            // reference with no mapping gets no edge. The indexer below is safe because of this
            // filter.
            foreach (FenbeRo.IEquationNode
                equationNode in
                equationNodes.Where(
                    dataModelToDiagramEquationNodeViewModelMap.ContainsKey))
            {
                // Delegates each mapped neighbour to the overload that checks for a graph node and
                // an existing edge.
                CreateGraphEdges(
                    graph,
                    graphNode,
                    edgeStyle,
                    inputGraphNodeIsSourceNodeForEdge,
                    dataModelToDiagramEquationNodeViewModelMap[equationNode],
                    nodeToGraphNodeMap);
            }
        }

        /// <summary>
        /// Creates a collection of graph edges.
        /// </summary>
        /// <param name="graph"></param>
        /// <param name="graphNode"></param>
        /// <param name="edgeStyle"></param>
        /// <param name="inputGraphNodeIsSourceNodeForEdge"></param>
        /// <param name="nodeViewModel"></param>
        /// <param name="nodeToGraphNodeMap"></param>
        private static void CreateGraphEdges(
            IGraph graph,
            INode graphNode,
            IEdgeStyle edgeStyle,
            bool inputGraphNodeIsSourceNodeForEdge,
            DiagramEquationNodeViewModel nodeViewModel,
            IDictionary<DiagramEquationNodeViewModel, INode>
                nodeToGraphNodeMap)
        {
            Validator.Validate(graph, "graph");
            Validator.Validate(graphNode, "graphNode");
            Validator.Validate(edgeStyle, "edgeStyle");
            Validator.Validate(nodeViewModel, "nodeViewModel");
            Validator.Validate(
                nodeToGraphNodeMap,
                false,
                "nodeToGraphNodeMap");

            INode node;

            // The other end needs a graph node. A view model that exists only in a reference list
            // has none, so no edge is drawn to it.
            if (nodeToGraphNodeMap.TryGetValue(nodeViewModel, out node))
            {
                // The flag fixes the direction: true draws graphNode to node, false draws node to
                // graphNode.
                if (inputGraphNodeIsSourceNodeForEdge)
                {
                    // GetEdge stops the two endpoints from drawing the same edge twice. If A is a
                    // precedent of B, building B creates A to B, and A's pass over its dependents
                    // finds that edge and skips it.
                    if (graph.GetEdge(graphNode, node) == null)
                    {
                        graph.CreateEdge(graphNode, node, edgeStyle);
                    }
                }
                else
                {
                    if (graph.GetEdge(node, graphNode) == null)
                    {
                        graph.CreateEdge(node, graphNode, edgeStyle);
                    }
                }
            }
        }

        /// <summary>
        /// Creates a collection of graph edges.
        /// </summary>
        /// <param name="graph"></param>
        /// <param name="node"></param>
        /// <param name="nodeToGraphNodeMap"></param>
        /// <param name="dataModelToDiagramEquationNodeViewModelMap"></param>
        private void CreateGraphEdges(
            IGraph graph,
            DiagramEquationNodeViewModel node,
            IDictionary<DiagramEquationNodeViewModel, INode>
                nodeToGraphNodeMap,
            IDictionary<
                        FenbeRo.IEquationNode,
                        DiagramEquationNodeViewModel>
                        dataModelToDiagramEquationNodeViewModelMap)
        {
            Validator.Validate(graph, "graph");
            Validator.Validate(node, "node");
            Validator.Validate(
                nodeToGraphNodeMap,
                false,
                "nodeToGraphNodeMap");
            Validator.Validate(
                dataModelToDiagramEquationNodeViewModelMap,
                false,
                "dataModelToDiagramEquationNodeViewModelMap");

            DiagramEquationNodeViewModel
                equationNodeViewModel = node as DiagramEquationNodeViewModel;

            // Every non-null argument passes this cast, so edges are always built from the
            // equation node's data-model references.
            if (equationNodeViewModel != null)
            {
                CreateGraphEdgesForEquationNode(
                    graph,
                    equationNodeViewModel,
                        nodeToGraphNodeMap,
                        dataModelToDiagramEquationNodeViewModelMap);
            }
            else
            {
                throw new NotSupportedException(
                    String.Format(
                        Resources.GraphNodeTypeNotSupported,
                        node.GetType().FullName));
            }
        }

        /// <summary>
        /// Creates a collection of graph edges for an equation node.
        /// </summary>
        /// <param name="graph"></param>
        /// <param name="node"></param>
        /// <param name="nodeToGraphNodeMap"></param>
        /// <param name="dataModelToDiagramEquationNodeViewModelMap"></param>
        private void CreateGraphEdgesForEquationNode(
            IGraph graph,
            DiagramEquationNodeViewModel node,
            IDictionary<DiagramEquationNodeViewModel, INode>
                nodeToGraphNodeMap,
            IDictionary<FenbeRo.IEquationNode, DiagramEquationNodeViewModel>
                dataModelToDiagramEquationNodeViewModelMap)
        {
            Validator.Validate(graph, "graph");
            Validator.Validate(node, "node");
            Validator.Validate(nodeToGraphNodeMap, false, "nodeToGraphNodeMap");
            Validator.Validate(
                dataModelToDiagramEquationNodeViewModelMap,
                false,
                "dataModelToDiagramEquationNodeViewModelMap");

            // Throws KeyNotFoundException if the node has no graph node; BuildGraph's first pass
            // gives every node in the collection one before edges are built.
            INode graphNode = nodeToGraphNodeMap[node];

            // Precedents become edge sources pointing into this node (false), so the edge runs
            // precedent to this node.
            CreateGraphEdges(
                graph,
                graphNode,
                this.EdgeStyle,
                false,
                Precedents(node),
                nodeToGraphNodeMap,
                dataModelToDiagramEquationNodeViewModelMap);

            // Dependents become edge targets (true), so the edge runs this node to dependent,
            // matching the precedent direction above.
            CreateGraphEdges(
                graph,
                graphNode,
                this.EdgeStyle,
                true,
                Dependents(node),
                nodeToGraphNodeMap,
                dataModelToDiagramEquationNodeViewModelMap);
        }

        /// <summary>
        /// Creates a graph node.
        /// </summary>
        /// <param name="graph"></param>
        /// <param name="node"></param>
        /// <returns></returns>
        private INode 
            CreateGraphNode(
                IGraph graph,
                DiagramEquationNodeViewModel node)
        {
            Validator.Validate(graph, "graph");
            Validator.Validate(node, "node");

            INode graphNode;
            // New graph nodes are placed at GraphControlViewPoint with the default size.
            RectD rect =
                new RectD(
                    this.GraphControlViewPoint,
                    DefaultInitialGraphNodeSize);

            DiagramEquationNodeViewModel equationNodeViewModel =
                node as DiagramEquationNodeViewModel;

            if (equationNodeViewModel != null)
            {
                // The view model is passed as the node's tag; GraphNodeFilter reads the tag to
                // decide visibility.
                graphNode =
                    graph.CreateNode(
                        rect,
                        EquationNodeStyle,
                        equationNodeViewModel);
            }
            else
            {
                throw new NotSupportedException(
                    String.Format(
                        Resources.GraphNodeTypeNotSupported,
                        node.GetType().FullName));
            }

            return
                graphNode;
        }

        /// <summary>
        /// Creates a graph pen.
        /// </summary>
        /// <param name="dashStyle"></param>
        /// <returns></returns>
        private static Pen CreateGraphPen(DashStyle dashStyle)
        {
            Validator.Validate(dashStyle, "dashStyle");

            Brush brush = Brushes.Black;
            double thickness = 1;

            Pen pen =
                new Pen(brush, thickness)
                {
                    DashStyle = dashStyle
                };

            // Freezing makes the pen unmodifiable, which lets one instance be shared by every edge
            // through the edge style.
            pen.Freeze();

            return pen;
        }

        /// <summary>
        /// Gets the dependent equation nodes that are connected 
        /// to a diagram equation node view model.
        /// </summary>
        /// <param name="diagramEquationNodeViewModel"></param>
        /// <returns></returns>
        private static IEnumerable<FenbeRo.IEquationNode>
            Dependents(DiagramEquationNodeViewModel 
                diagramEquationNodeViewModel)
        {
            Validator.Validate(
                diagramEquationNodeViewModel,
                "diagramEquationNodeViewModel");

            return 
                Dependents(diagramEquationNodeViewModel
                    .UnderlyingEquationNodeViewModel.Model);
        }

        /// <summary>
        /// Gets the dependent equation nodes that are connected 
        /// to an equation node.
        /// </summary>
        /// <param name="equationNode"></param>
        /// <returns></returns>
        private static IEnumerable<FenbeRo.IEquationNode>
            Dependents(FenbeRo.IEquationNode equationNode)
        {
            Validator.Validate(equationNode, "equationNode");

            // Lazy query, evaluated each time it is enumerated against the data model's current
            // dependents.
            return
                equationNode.Dependents
                    .Where(BuiltInTimeNodeFilter);
        }

        /// <summary>
        /// The folding handlers below cast the sender, so they expect events raised by a
        /// DiagramEquationNodeViewModel; any other sender type throws InvalidCastException.
        /// </summary>
        private void 
            DiagramEquationNodeViewModel_DependentsCollapsed(
                object sender, EventArgs e)
        {
            Validator.Validate(sender, "sender");
            Validator.Validate(e, "e");

            // Maps the node's own event to the shared collapse logic with the direction fixed.
            ReferencedNodesCollapsed(
                (DiagramEquationNodeViewModel)sender, 
                ReferenceType.Dependent);
        }

        private void
            DiagramEquationNodeViewModel_DependentsExpanded(
                object sender, EventArgs e)
        {
            Validator.Validate(sender, "sender");
            Validator.Validate(e, "e");

            ReferencedNodesExpanded(
                (DiagramEquationNodeViewModel)sender,
                ReferenceType.Dependent);
        }

        /// <summary>
        /// Raised by a node when its IsFilteredOut changes from outside. FilterAffiliatedNode
        /// detaches this handler while it sets flags, so those changes do not arrive here.
        /// </summary>
        private void DiagramEquationNodeViewModel_IsFilteredOutChanged(
            object sender, EventArgs e)
        {
            Validator.Validate(sender, "sender");
            Validator.Validate(e, "e");

            // Refilter the underlying graph.
            _filteredGraphWrapper.NodePredicateChanged();

            // Notify consumers of this view model that 
            // the graph has been refiltered.
            OnNodeIsFilteredOutChanged(
                (DiagramEquationNodeViewModel)sender);
        }

        private void
            DiagramEquationNodeViewModel_PrecedentsCollapsed(
                object sender, EventArgs e)
        {
            Validator.Validate(sender, "sender");
            Validator.Validate(e, "e");

            ReferencedNodesCollapsed(
                (DiagramEquationNodeViewModel)sender,
                ReferenceType.Precedent);
        }

        private void
            DiagramEquationNodeViewModel_PrecedentsExpanded(
                object sender, EventArgs e)
        {
            Validator.Validate(sender, "sender");
            Validator.Validate(e, "e");

            ReferencedNodesExpanded(
                (DiagramEquationNodeViewModel)sender,
                ReferenceType.Precedent);
        }

        /// <summary>
        /// Releases all the resources used by this view model.
        /// </summary>
        public void Dispose()
        {
            // Runs the managed cleanup. The next line skips the finalizer because there is nothing
            // left for it to do.
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Releases the unmanaged resources used by this view model and 
        /// optionally releases the managed resources.
        /// </summary>
        private void Dispose(bool disposing)
        {
            // Second and later calls do nothing.
            if (!_disposed)
            {
                // Other objects are touched only on an explicit Dispose; on the finalizer path
                // they may already have been finalized.
                if (disposing)
                {
                    // Detaches the handlers from every node in the consumer collection, so those
                    // view models no longer hold delegates pointing at this instance.
                    UnsubscribeFromFoldingEvents(
                        _nodesObservableCollectionForConsumers);

                    _previouslyExpandedForPrecedents.Clear();
                    _previouslyExpandedForDependents.Clear();
                    _dataModelToEquationNodeViewModelMap.Clear();
                    _dataModelToDiagramEquationNodeViewModelMap.Clear();
                    _masterGraph.MapperRegistry.RemoveMapper(
                        DiagramEquationNodeViewModelToGraphNodeMapperTag);
                    _nodeToGraphNodeMap.Clear();
                    // Disposing the wrapper ends its tie to the master graph. The master graph
                    // itself is cleared of its mapper but not otherwise released.
                    _filteredGraphWrapper.Dispose();
                }

                _disposed = true;
            }
        }

        /// <summary>
        /// Filters an affiliated node based on whether or not
        /// antecedents references are expanded.
        /// </summary>
        /// <param name="node"></param>
        /// <param name="areAntecedentsReferencesExpanded"></param>
        /// <returns></returns>
        private bool FilterAffiliatedNode(
            DiagramEquationNodeViewModel node,
            bool areAntecedentsReferencesExpanded)
        {
            Validator.Validate(node, "node");

            bool filterNode;
            bool hasChanged = false;

            // A hidden antecedent always hides the node, so collapsing a node hides its whole
            // subtree.
            if (node.AntecedentNode.IsFilteredOut)
            {
                filterNode = true;
            }
            else
            {
                // Otherwise the node is shown exactly when the antecedent's references in this
                // direction are expanded.
                filterNode = !areAntecedentsReferencesExpanded;
            }

            // Flags that already hold the wanted value are left alone and not reported as changed.
            if (node.IsFilteredOut != filterNode)
            {
                // The handler is detached while the flag changes, so the change does not refilter
                // the graph and raise NodeIsFilteredOutChanged once per node. The caller refilters
                // once afterwards.
                node.IsFilteredOutChanged -=
                    DiagramEquationNodeViewModel_IsFilteredOutChanged;

                node.IsFilteredOut = filterNode;

                hasChanged = true;

                // The handler is attached again after the change, so later outside changes still
                // reach it.
                node.IsFilteredOutChanged +=
                    DiagramEquationNodeViewModel_IsFilteredOutChanged;
            }

            // True only when the flag actually changed.
            return hasChanged;
        }

        /// <summary>
        /// Filters an antecedent node's affiliated nodes based on 
        /// a reference type.
        /// </summary>
        /// <param name="node"></param>
        /// <param name="referenceType"></param>
        /// <returns></returns>
        private IList<DiagramEquationNodeViewModel>
            FilterAffiliatedNodes(
                DiagramEquationNodeViewModel node, 
                ReferenceType referenceType)
        {
            Validator.Validate(node, "node");

            if (referenceType != ReferenceType.Precedent &&
                referenceType != ReferenceType.Dependent)
            {
                throw new ArgumentException();
            }

            bool areAntecedentsReferencesExpanded;
            IEnumerable<DiagramEquationNodeViewModel> nodesToFilter;
            IList<DiagramEquationNodeViewModel> affiliatedNodesToFilter;

            // The direction picks both the expansion flag and the list of affiliated nodes.
            if (referenceType == ReferenceType.Precedent)
            {
                areAntecedentsReferencesExpanded =
                    node.ArePrecedentsExpanded;

                affiliatedNodesToFilter = node.PrecedentNodes;
            }
            else
            {
                areAntecedentsReferencesExpanded =
                    node.AreDependentsExpanded;

                affiliatedNodesToFilter = node.DependentNodes;
            }

            // Only nodes this node introduced, its children in the expansion tree, are filtered. A
            // node in the list that was added through another antecedent keeps its visibility.
            nodesToFilter =
                affiliatedNodesToFilter
                    .Where(e => e.AntecedentNode == node);

            // Passes the node's own expansion flag, read at the moment of this call, to every
            // child.
            return
                FilterAffiliatedNodes(
                    nodesToFilter,
                    areAntecedentsReferencesExpanded);
        }

        /// <summary>
        /// Filters a collection of affiliated nodes based on
        /// whether or not antecedents references are expanded.
        /// </summary>
        /// <param name="nodes"></param>
        /// <param name="areAntecedentsReferencesExpanded"></param>
        /// <returns></returns>
        private IList<DiagramEquationNodeViewModel>
            FilterAffiliatedNodes(
                IEnumerable<DiagramEquationNodeViewModel> nodes,
                bool areAntecedentsReferencesExpanded)
        {
            Validator.Validate(nodes, "nodes");

            bool hasChanged;

            IList<DiagramEquationNodeViewModel>
                nodeCollectionForRecursion;

            List<DiagramEquationNodeViewModel>
                nodesThatHaveChanged =
                    new List<DiagramEquationNodeViewModel>();

            // Walks the expansion tree depth first: each child is filtered by its parent's state,
            // then its own children by its own flags. Example: collapsing A's precedents hides
            // child B, and B's child C follows because B is now hidden. Expanding A again shows B,
            // and C reappears if B's precedents are still marked expanded.
            foreach (DiagramEquationNodeViewModel
                node in
                nodes)
            {
                // The child's visibility is settled before its children are visited, because their
                // rule reads the child's IsFilteredOut.
                hasChanged =
                    FilterAffiliatedNode(
                        node,
                        areAntecedentsReferencesExpanded);

                if (hasChanged)
                {
                    nodesThatHaveChanged.Add(node);
                }

                // Each node has one antecedent, set when it was added after that antecedent, so
                // these recursive calls follow a tree and end at nodes with no children.
                nodeCollectionForRecursion =
                    FilterAffiliatedNodes(
                        node.PrecedentNodes
                            .Where(e => e.AntecedentNode == node),
                        node.ArePrecedentsExpanded);

                nodesThatHaveChanged.AddRange(
                    nodeCollectionForRecursion);

                // Dependent children of the same node are handled with the node's own dependent
                // flag.
                nodeCollectionForRecursion =
                    FilterAffiliatedNodes(
                        node.DependentNodes
                            .Where(e => e.AntecedentNode == node),
                        node.AreDependentsExpanded);

                nodesThatHaveChanged.AddRange(
                    nodeCollectionForRecursion);
            }

            // Lists every node whose flag changed, at any depth; the collapse and expand events
            // carry this list.
            return
                nodesThatHaveChanged;
        }

        /// <summary>
        /// Gets all the root nodes from a default diagram.
        /// </summary>
        /// <param name="nodes"></param>
        /// <returns></returns>
        private static IList<FenbeRo.IEquationNode>
            GetRootNodes(IList<FenbeRo.IEquationNode> nodes)
        {
            Validator.Validate(nodes, "nodes");

            List<FenbeRo.IEquationNode>
                firstSourceRootNodes =
                    new List<FenbeRo.IEquationNode>();

            List<FenbeRo.IEquationNode>
                secondSourceRootNodes =
                    new List<FenbeRo.IEquationNode>();

            // A node with no dependents is a root. Report line items and other nodes are collected
            // in separate lists.
            foreach (FenbeRo.IEquationNode
                node in
                nodes)
            {
                if (node.IsReportLineItem)
                {
                    if (!(node.HasDependents))
                    {
                        firstSourceRootNodes.Add(node);
                    }
                }
                else
                {
                    if (!(node.HasDependents))
                    {
                        secondSourceRootNodes.Add(node);
                    }
                }
            }

            // Report line item roots win if there are any; otherwise the other roots are used.
            // Example: report line item A and ordinary node B, both without dependents, give [A];
            // without A, the result is [B].
            if (firstSourceRootNodes.Any())
            {
                return firstSourceRootNodes;
            }
            else if (secondSourceRootNodes.Any())
            {
                return secondSourceRootNodes;
            }

            // If no candidate lacks dependents, the unchanged input list is returned, so every
            // candidate becomes a root.
            return nodes;
        }

        /// <summary>
        /// Graph Node Filter
        /// </summary>
        /// <param name="graphNode"></param>
        /// <returns></returns>
        private static bool GraphNodeFilter(INode graphNode)
        {
            Validator.Validate(graphNode, "graphNode");

            DiagramEquationNodeViewModel nodeViewModel =
                graphNode.Tag as DiagramEquationNodeViewModel;

            // Graph nodes whose tag is not a diagram node view model stay visible; the others are
            // hidden only while IsFilteredOut is set.
            return nodeViewModel == null
                || !nodeViewModel.IsFilteredOut;
        }

        /// <summary>
        /// Each On... method raises its event only when there are subscribers, and the folding
        /// events wrap the node and its affiliated list in DiagramEquationNodeFoldingEventArgs.
        /// </summary>
        private void OnDependentNodesCollapsed(
            DiagramEquationNodeViewModel node,
            IList<DiagramEquationNodeViewModel> affiliatedNodes)
        {
            Validator.Validate(node, "node");
            Validator.Validate(affiliatedNodes, "affiliatedNodes");

            DependentNodesCollapsed?.Invoke(
                this,
                new DiagramEquationNodeFoldingEventArgs(
                    node,
                    affiliatedNodes));
        }

        private void OnDependentNodesExpanded(
            DiagramEquationNodeViewModel node,
            IList<DiagramEquationNodeViewModel> affiliatedNodes)
        {
            Validator.Validate(node, "node");
            Validator.Validate(affiliatedNodes, "affiliatedNodes");

            DependentNodesExpanded?.Invoke(
                this,
                new DiagramEquationNodeFoldingEventArgs(
                    node,
                    affiliatedNodes));
        }

        private void OnGraphRefreshed()
        {
            GraphRefreshed?.Invoke(
                this, 
                EventArgs.Empty);
        }

        private void OnLayoutOrientationChanged()
        {
            LayoutOrientationChanged?.Invoke(
                this, 
                EventArgs.Empty);
        }

        private void OnNodeIsFilteredOutChanged(
            DiagramEquationNodeViewModel node)
        {
            Validator.Validate(node, "node");

            NodeIsFilteredOutChanged?.Invoke(
                this, 
                node);
        }

        private void OnPrecedentNodesCollapsed(
            DiagramEquationNodeViewModel node,
            IList<DiagramEquationNodeViewModel> affiliatedNodes)
        {
            Validator.Validate(node, "node");
            Validator.Validate(affiliatedNodes, "affiliatedNodes");

            PrecedentNodesCollapsed?.Invoke(
                this,
                new DiagramEquationNodeFoldingEventArgs(
                    node,
                    affiliatedNodes));
        }

        private void OnPrecedentNodesExpanded(
            DiagramEquationNodeViewModel node,
            IList<DiagramEquationNodeViewModel> affiliatedNodes)
        {
            Validator.Validate(node, "node");
            Validator.Validate(affiliatedNodes, "affiliatedNodes");

            PrecedentNodesExpanded?.Invoke(
                this,
                new DiagramEquationNodeFoldingEventArgs(
                    node,
                    affiliatedNodes));
        }

        private void OnPreviewDependentNodesExpanded(
            DiagramEquationNodeViewModel node,
            IList<DiagramEquationNodeViewModel> affiliatedNodes)
        {
            Validator.Validate(node, "node");
            Validator.Validate(affiliatedNodes, "affiliatedNodes");

            PreviewDependentNodesExpanded?.Invoke(
                this,
                new DiagramEquationNodeFoldingEventArgs(
                    node,
                    affiliatedNodes));
        }

        /// <summary>
        /// Raised by the LayoutOrientation setter after the nodes are moved and before the new
        /// value is stored.
        /// </summary>
        private void OnPreviewLayoutOrientationChanged()
        {
            PreviewLayoutOrientationChanged?.Invoke(
                this, 
                EventArgs.Empty);
        }

        private void OnPreviewPrecedentNodesExpanded(
            DiagramEquationNodeViewModel node,
            IList<DiagramEquationNodeViewModel> affiliatedNodes)
        {
            Validator.Validate(node, "node");
            Validator.Validate(affiliatedNodes, "affiliatedNodes");

            PreviewPrecedentNodesExpanded?.Invoke(
                this,
                new DiagramEquationNodeFoldingEventArgs(
                    node,
                    affiliatedNodes));
        }

        /// <summary>
        /// Gets the precedent equation nodes that are connected 
        /// to a diagram equation node view model.
        /// </summary>
        /// <param name="diagramEquationNodeViewModel"></param>
        /// <returns></returns>
        private static IEnumerable<FenbeRo.IEquationNode>
            Precedents(DiagramEquationNodeViewModel 
                diagramEquationNodeViewModel)
        {
            Validator.Validate(
                diagramEquationNodeViewModel,
                "diagramEquationNodeViewModel");

            return 
                Precedents(diagramEquationNodeViewModel
                    .UnderlyingEquationNodeViewModel.Model);
        }

        /// <summary>
        /// Gets the precedent equation nodes that are connected 
        /// to an equation node.
        /// </summary>
        /// <param name="equationNode"></param>
        /// <returns></returns>
        private static IEnumerable<FenbeRo.IEquationNode>
            Precedents(FenbeRo.IEquationNode equationNode)
        {
            Validator.Validate(equationNode, "equationNode");

            return
                equationNode.Precedents
                    .Where(BuiltInTimeNodeFilter);                     
        }

        /// <summary>
        /// Handles collapsing referenced nodes.
        /// </summary>
        /// <param name="node"></param>
        /// <param name="referenceType"></param>
        private void ReferencedNodesCollapsed(
            DiagramEquationNodeViewModel node,
            ReferenceType referenceType)
        {
            Validator.Validate(node, "node");

            if (referenceType != ReferenceType.Precedent && 
                referenceType != ReferenceType.Dependent)
            {
                throw new ArgumentException();
            }

            // Hides the subtree this node introduced in the given direction. The wrapper is then
            // refiltered once for all the changed flags.
            IList<DiagramEquationNodeViewModel> affiliatedNodes =
                FilterAffiliatedNodes(node, referenceType);

            // Refilter the graph.
            _filteredGraphWrapper.NodePredicateChanged();

            if (referenceType == ReferenceType.Precedent)
            {
                // Inform consumers that the graph has been refiltered.
                OnPrecedentNodesCollapsed(node, affiliatedNodes);
            }
            else
            {
                // Inform consumers that the graph has been refiltered.
                OnDependentNodesCollapsed(node, affiliatedNodes);
            }
        }

        /// <summary>
        /// Handles expanding referenced nodes.
        /// </summary>
        /// <param name="node"></param>
        /// <param name="referenceType"></param>
        private void ReferencedNodesExpanded(
            DiagramEquationNodeViewModel node,
            ReferenceType referenceType)
        {
            // Stays null unless the node has never added neighbours in this direction; null
            // selects the refilter-only branch below.
            IList<DiagramEquationNodeViewModel>
                referencedNodes = null;

            IList<DiagramEquationNodeViewModel>
                addedNodes =
                    new List<DiagramEquationNodeViewModel>();

            // The preview events always receive this new, empty list.
            IList<DiagramEquationNodeViewModel>
                previewReferencedNodes =
                    new List<DiagramEquationNodeViewModel>();

            Validator.Validate(node, "node");

            if (referenceType != ReferenceType.Precedent && 
                referenceType != ReferenceType.Dependent)
            {
                throw new System.ArgumentException();
            }

            // A node in the previously-expanded set added its neighbours before; they are still in
            // the diagram, only hidden.
            if (referenceType == ReferenceType.Precedent &&
                !(_previouslyExpandedForPrecedents.Contains(node)))
            {
                referencedNodes = node.PrecedentNodes;
            }
            else if (referenceType == ReferenceType.Dependent && 
                !(_previouslyExpandedForDependents.Contains(node)))
            {
                referencedNodes = node.DependentNodes;
            }

            // The preview event fires before any node is added or shown.
            if (referenceType == ReferenceType.Precedent)
            {
                OnPreviewPrecedentNodesExpanded(
                    node, 
                    previewReferencedNodes);
            }
            else
            {
                OnPreviewDependentNodesExpanded(
                    node, 
                    previewReferencedNodes);
            }

            // Branch for a node that has not yet added neighbours in this direction.
            if (referencedNodes != null)
            {
                // Starts at jump 0 with limit 0, so only the direct neighbours in the node's
                // reference list are added to the shared set. Each new neighbour also gets the
                // reference lists of its own neighbours filled for a later expansion.
                addedNodes = 
                    AddNearbyEquationNodes(
                        _underlyingNodesHashSet,
                        node,
                        _dataModelToDiagramEquationNodeViewModelMap,
                        _dataModelToEquationNodeViewModelMap,
                        _previouslyExpandedForPrecedents,
                        _previouslyExpandedForDependents,
                        referencedNodes,
                        referenceType,
                        _mainWindowViewModel.CachedKanBanViewModel,
                        0,
                        JumpsOnReferencedNodesExpanded);

                // Synchronize the underlying graph to the UI.

                foreach (DiagramEquationNodeViewModel
                    nodeViewModel in
                    addedNodes)
                {
                    // New nodes get the folding handlers and are appended to the consumer
                    // collection before the graph is rebuilt from that collection.
                    SubscribeToFoldingEvents(nodeViewModel);
                    _nodesObservableCollectionForConsumers.Add(nodeViewModel);
                }

                // No clearing: existing graph nodes are kept, graph nodes are created only for the
                // new view models, and any missing edges between present nodes are drawn.
                RefreshGraph(
                    _masterGraph,
                    _nodesReadOnlyCollectionWrapperForConsumers,
                    _nodeToGraphNodeMap,
                    _dataModelToDiagramEquationNodeViewModelMap,
                    false);
            }
            else
            {
                // Re-expansion: shows the subtree again and refilters once, while addedNodes stays
                // empty.
                FilterAffiliatedNodes(node, referenceType);
                _filteredGraphWrapper.NodePredicateChanged();
            }

            // The expanded events carry the added nodes; the list is empty when the expansion only
            // refiltered.
            if (referenceType == ReferenceType.Precedent)
            {
                OnPrecedentNodesExpanded(node, addedNodes);
            }
            else
            {
                OnDependentNodesExpanded(node, addedNodes);
            }
        }

        /// <summary>
        /// Handles the refresh operation of this view model.
        /// </summary>
        public void Refresh()
        {
            // A null list selects the selection or whole-model path in BuildNodesCollection.
            RefreshCore(null);
        }

        /// <summary>
        /// Handles the refresh operation of this view model 
        /// using an initial node view model collection.
        /// </summary>
        /// <param name="initialNodesToDiagram"></param>
        public void
            Refresh(
                IEnumerable<FenbeRo.IEquationNode>
                    initialNodesToDiagram)
        {
            // Validation here throws to the caller, whereas RefreshCore's own check reports to
            // telemetry instead.
            Validator.Validate(
                initialNodesToDiagram,
                false,
                false,
                "initialNodesToDiagram");

            RefreshCore(initialNodesToDiagram);
        }

        /// <summary>
        /// Handles the refresh operation of this view model 
        /// using an initial node view model collection.
        /// </summary>
        /// <param name="initialNodesToDiagram"></param>
        private void
            RefreshCore(
                IEnumerable<FenbeRo.IEquationNode>
                    initialNodesToDiagram)
        {
            // An invalid list is reported to telemetry and the refresh is abandoned, so the
            // current diagram stays as it was.
            if (initialNodesToDiagram != null)
            {
                try
                {
                    Validator.Validate(
                        initialNodesToDiagram,
                        false,
                        false,
                        "initialNodesToDiagram");
                }
                catch (ArgumentException validatorException)
                {
                    // Reports a fixed issue text followed by the validation exception itself.
                    FenbeRo.Telemetry.SubmitIssue(
                            "Could not draw the diagram");
                    FenbeRo.Telemetry.SubmitException(
                            validatorException);

                    return;
                }
            }
               
            // Nodes are rebuilt before the graph, because RefreshGraph reads the consumer
            // collection that RefreshNodes fills.
            RefreshNodes(
                _underlyingNodesHashSet,
                _nodesObservableCollectionForConsumers,
                initialNodesToDiagram,
                _dataModelToDiagramEquationNodeViewModelMap,
                _dataModelToEquationNodeViewModelMap,
                _previouslyExpandedForPrecedents,
                _previouslyExpandedForDependents,
                _projectDataModel,
                _mainWindowViewModel);

            // A full refresh clears the master graph and the graph-node map, so every graph node
            // and edge is created anew.
            RefreshGraph(
                _masterGraph,
                _nodesReadOnlyCollectionWrapperForConsumers,
                _nodeToGraphNodeMap,
                _dataModelToDiagramEquationNodeViewModelMap,
                true);

            // Consumers are notified only after both the nodes and the graph are rebuilt.
            OnGraphRefreshed();
        }

        /// <summary>
        /// Rebuilds a graph.
        /// </summary>
        /// <param name="graph"></param>
        /// <param name="nodes"></param>
        /// <param name="nodeToGraphNodeMap"></param>
        /// <param name="dataModelToDiagramEquationNodeViewModelMap"></param>
        /// <param name="clearAllExistingGraphItems"></param>
        private void RefreshGraph(
            IGraph graph,
            ReadOnlyObservableCollection<DiagramEquationNodeViewModel>
                nodes,
            IDictionary<DiagramEquationNodeViewModel, INode>
                nodeToGraphNodeMap,
            IDictionary<
                FenbeRo.IEquationNode,
                DiagramEquationNodeViewModel>
                    dataModelToDiagramEquationNodeViewModelMap,
            bool clearAllExistingGraphItems)
        {
            Validator.Validate(graph, "graph");
            Validator.Validate(nodes, "nodes");
            Validator.Validate(nodeToGraphNodeMap, "nodeToGraphNodeMap");
            Validator.Validate(
                dataModelToDiagramEquationNodeViewModelMap,
                "dataModelToDiagramEquationNodeViewModelMap");

            // Both are cleared together. A map entry left pointing at a removed graph node would
            // stop BuildGraph from creating a new one.
            if (clearAllExistingGraphItems)
            {
                nodeToGraphNodeMap.Clear();
                graph.Clear();
            }

            // Node creation and edges follow the same two passes whether or not the graph was
            // cleared.
            BuildGraph(
                graph,
                nodes,
                nodeToGraphNodeMap,
                dataModelToDiagramEquationNodeViewModelMap);
        }

        /// <summary>
        /// Registers all the equation nodes to display in a node collection.
        /// </summary>
        /// <param name="nodes"></param>
        /// <param name="nodesObservableCollectionForConsumers"></param>
        /// <param name="initialNodesToDiagram"></param>
        /// <param name="dataModelToDiagramEquationNodeViewModelMap"></param>
        /// <param name="dataModelToEquationNodeViewModelMap"></param>
        /// <param name="previouslyExpandedForPrecedents"></param>
        /// <param name="previouslyExpandedForDependents"></param>
        /// <param name="dataModel"></param>
        /// <param name="mainWindowViewModel"></param>
        private void
            RefreshNodes(
                HashSet<DiagramEquationNodeViewModel> nodes,
                ObservableCollection<DiagramEquationNodeViewModel>
                    nodesObservableCollectionForConsumers,
                IEnumerable<FenbeRo.IEquationNode>
                    initialNodesToDiagram,
                IDictionary<
                    FenbeRo.IEquationNode,
                    DiagramEquationNodeViewModel>
                        dataModelToDiagramEquationNodeViewModelMap,
                IDictionary<FenbeRo.IEquationNode, EquationNodeViewModel>
                    dataModelToEquationNodeViewModelMap,
                HashSet<DiagramEquationNodeViewModel>
                    previouslyExpandedForPrecedents,
                HashSet<DiagramEquationNodeViewModel>
                    previouslyExpandedForDependents,
                FenbeRo.IProject dataModel,
                MainWindowViewModel mainWindowViewModel)
        {
            Validator.Validate(nodes, "nodes");
            Validator.Validate(
                nodesObservableCollectionForConsumers,
                "nodesObservableCollectionForConsumers");

            if (initialNodesToDiagram != null)
            {
                Validator.Validate(
                    initialNodesToDiagram,
                    false,
                    false,
                    "initialNodesToDiagram");
            }

            Validator.Validate(
                dataModelToDiagramEquationNodeViewModelMap,
                "dataModelToDiagramEquationNodeViewModelMap");
            Validator.Validate(
                dataModelToEquationNodeViewModelMap, 
                "dataModelToEquationNodeViewModelMap");
            Validator.Validate(
                previouslyExpandedForPrecedents,
                "previouslyExpandedForPrecedents");
            Validator.Validate(
                previouslyExpandedForDependents,
                "previouslyExpandedForDependents");
            Validator.Validate(dataModel, "dataModel");
            Validator.Validate(mainWindowViewModel, "mainWindowViewModel");

            // Handlers are detached from the old view models before the collection is cleared;
            // after clearing they could no longer be reached to detach.
            UnsubscribeFromFoldingEvents(nodesObservableCollectionForConsumers);

            // The expansion history is reset, so every node of the new build counts as never
            // expanded until AddNearbyEquationNodes records it again.
            previouslyExpandedForPrecedents.Clear();
            previouslyExpandedForDependents.Clear();
            // Clearing both maps forces fresh kanban lookups and new diagram view models, so
            // antecedents, expansion flags and reference lists are not carried over from the
            // previous build.
            dataModelToEquationNodeViewModelMap.Clear();
            dataModelToDiagramEquationNodeViewModelMap.Clear();
            // The consumer collection is emptied before the set is rebuilt; consumers see a reset
            // and then the new members.
            nodesObservableCollectionForConsumers.Clear();
            nodes.Clear();

            // Fills the set and both maps in the mode chosen by initialNodesToDiagram and the
            // project's selection.
            BuildNodesCollection(
                nodes,
                initialNodesToDiagram,
                dataModelToDiagramEquationNodeViewModelMap,
                dataModelToEquationNodeViewModelMap,
                previouslyExpandedForPrecedents,
                previouslyExpandedForDependents,
                dataModel,
                mainWindowViewModel);

            // The consumer collection receives the set's members in the set's enumeration order.
            foreach (DiagramEquationNodeViewModel node in nodes)
            {
                nodesObservableCollectionForConsumers.Add(node);
            }

            // Subscribes only after all nodes are added. The new nodes' folding events then lead
            // to ReferencedNodesExpanded and ReferencedNodesCollapsed.
            SubscribeToFoldingEvents(nodesObservableCollectionForConsumers);
        }

        /// <summary>
        /// Attaches the five node events to this instance. UnsubscribeFromFoldingEvents detaches
        /// the same five, and the two have to stay matched.
        /// </summary>
        private void
            SubscribeToFoldingEvents(DiagramEquationNodeViewModel node)
        {
            Validator.Validate(node, "node");

            node.DependentsCollapsed +=
                DiagramEquationNodeViewModel_DependentsCollapsed;

            node.DependentsExpanded +=
                DiagramEquationNodeViewModel_DependentsExpanded;

            node.IsFilteredOutChanged +=
                DiagramEquationNodeViewModel_IsFilteredOutChanged;

            node.PrecedentsCollapsed +=
                DiagramEquationNodeViewModel_PrecedentsCollapsed;

            node.PrecedentsExpanded +=
                DiagramEquationNodeViewModel_PrecedentsExpanded;
        }

        /// <summary>
        /// Used after a refresh to subscribe every member of the consumer collection at once.
        /// </summary>
        private void
            SubscribeToFoldingEvents(
                ObservableCollection<
                    DiagramEquationNodeViewModel> nodes)
        {
            Validator.Validate(nodes, "nodes");

            foreach (DiagramEquationNodeViewModel node in nodes)
            {
                SubscribeToFoldingEvents(node);
            }
        }

        /// <summary>
        /// Updates a map of equation node models to 
        /// diagram equation node view models.
        /// </summary>
        /// <param name="dataModelToDiagramEquationNodeViewModelMap"></param>
        /// <param name="equationNode"></param>
        /// <param name="underlyingEquationNodeViewModel"></param>
        /// <returns></returns>
        private static DiagramEquationNodeViewModel UpdateMap(
            IDictionary<
                FenbeRo.IEquationNode, 
                DiagramEquationNodeViewModel>
                    dataModelToDiagramEquationNodeViewModelMap,
            FenbeRo.IEquationNode equationNode,
            EquationNodeViewModel underlyingEquationNodeViewModel)
        {
            Validator.Validate(
                dataModelToDiagramEquationNodeViewModelMap,
                "dataModelToDiagramEquationNodeViewModelMap");
            Validator.Validate(equationNode, "equationNode");
            Validator.Validate(
                underlyingEquationNodeViewModel, 
                "underlyingEquationNodeViewModel");

            // Always creates a new diagram view model. Callers reach this only after TryGetValue
            // failed, so the map's Add does not meet an existing key.
            DiagramEquationNodeViewModel nodeViewModel =
                CreateDiagramEquationNodeViewModel(
                    underlyingEquationNodeViewModel);

            // Records the new view model before returning it, so later lookups for this equation
            // node reuse it.
            UpdateMapCore(
                dataModelToDiagramEquationNodeViewModelMap,
                equationNode,
                nodeViewModel);

            return nodeViewModel;
        }

        /// <summary>
        /// Updates a map of equation node models to 
        /// equation node view models.
        /// </summary>
        /// <param name="dataModelToEquationNodeViewModelMap"></param>
        /// <param name="equationNode"></param>
        /// <param name="kanBanViewModel"></param>
        /// <returns></returns>
        private static EquationNodeViewModel UpdateMap(
            IDictionary<
                FenbeRo.IEquationNode, EquationNodeViewModel>
                    dataModelToEquationNodeViewModelMap,
            FenbeRo.IEquationNode equationNode,
            KanBanViewModel kanBanViewModel)
        {
            Validator.Validate(
                dataModelToEquationNodeViewModelMap,
                "dataModelToEquationNodeViewModelMap");
            Validator.Validate(equationNode, "equationNode");
            Validator.Validate(kanBanViewModel, "kanBanViewModel");

            // The kanban result is cast and passed on even when it is null. UpdateMapCore decides
            // whether it is stored, and the same value is returned either way.
            EquationNodeViewModel nodeViewModel = 
                (EquationNodeViewModel) 
                kanBanViewModel.TryFindViewModel(equationNode);

            UpdateMapCore(
                dataModelToEquationNodeViewModelMap,
                equationNode,
                nodeViewModel);

            return nodeViewModel;
        }

        /// <summary>
        /// Updates a map of equation node models to 
        /// model objects.
        /// </summary>
        /// <typeparam name="TValue"></typeparam>
        /// <param name="map"></param>
        /// <param name="equationNode"></param>
        /// <param name="value"></param>
        private static void UpdateMapCore<TValue>(
            IDictionary<FenbeRo.IEquationNode, TValue> map,
            FenbeRo.IEquationNode equationNode,
            TValue value)
        {
            // If validation throws ArgumentNullException, the problem is reported to telemetry
            // with the equation node's name, read null-safely, and the map is left unchanged.
            // Other exceptions propagate.
            try
            {
                Validator.Validate(map, "map");
                Validator.Validate(equationNode, "equationNode");
                Validator.Validate(value, "value");
            }
            catch (System.ArgumentNullException validatorException)
            {
                // The ?. keeps the report from throwing when the equation node itself was the null
                // argument.
                FenbeRo.Telemetry.SubmitIssue(
                        validatorException.Message,
                        equationNode?.Name);

                return;
            }

            // Dictionary Add throws on an existing key, so callers check with TryGetValue first.
            map.Add(equationNode, value);
        }

        private void 
            UnsubscribeFromFoldingEvents(DiagramEquationNodeViewModel node)
        {
            Validator.Validate(node, "node");

            node.DependentsCollapsed -=
                DiagramEquationNodeViewModel_DependentsCollapsed;

            node.DependentsExpanded -=
                DiagramEquationNodeViewModel_DependentsExpanded;

            node.IsFilteredOutChanged -=
                DiagramEquationNodeViewModel_IsFilteredOutChanged;

            node.PrecedentsCollapsed -=
                DiagramEquationNodeViewModel_PrecedentsCollapsed;

            node.PrecedentsExpanded -=
                DiagramEquationNodeViewModel_PrecedentsExpanded;
        }

        /// <summary>
        /// Called before the consumer collection is cleared on refresh, and from Dispose.
        /// </summary>
        private void
            UnsubscribeFromFoldingEvents(
                ObservableCollection<DiagramEquationNodeViewModel>
                    nodes)
        {
            Validator.Validate(nodes, "nodes");

            foreach (DiagramEquationNodeViewModel
                node in
                nodes)
            {
                UnsubscribeFromFoldingEvents(node);
            }
        }
    }
}

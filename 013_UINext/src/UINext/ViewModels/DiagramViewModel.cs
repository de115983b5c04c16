/*
 * Builds node view models and a DiagramGraph from a project's equation nodes, seeded by given
 * nodes, the first selected node or root nodes taken from the KanBan view model, and widened along
 * references up to a jump limit. Building fills a hash set and two maps keyed by model node; map
 * entries also cover nodes only linked as references. Refresh must run first: it clears this
 * state, rebuilds the set, copies it into the collection behind Nodes, subscribes to folding
 * events and rebuilds the graph. Node expand events then add or unhide a branch, and collapse
 * events hide it.
 */
namespace UINext.ViewModels;

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using UINext.Diagram.Model;
using UINext.Helpers;
using FenbeRo;
using DiagramGraph = Diagram.Model.DiagramGraph;

public sealed class DiagramViewModel : GalaSoft.MvvmLight.ViewModelBase, IDisposable
{
    /// <summary>
    /// Jump limit for a refresh with no selection and no given nodes. The root-level walk starts at
    /// jump 1, which already exceeds 0, so each root's references are linked into its
    /// PrecedentNodes and DependentNodes lists but no neighbour is added and only the roots are
    /// shown.
    /// </summary>
    private const int JumpsOnFullRefreshOfWholeModel = 0;
    /// <summary>
    /// Jump limit when the project has a selection. The walk starts at jump 1, and 1 &lt;= 1 adds
    /// the selected node's direct precedents and dependents; their own references are walked at
    /// jump 2 and only linked, not shown.
    /// </summary>
    private const int JumpsOnFullRefreshOfPartialModel = 1;
    /// <summary>
    /// Jump limit for each node passed to Refresh(IEnumerable). As with the whole-model refresh,
    /// only the given nodes themselves are added and their references are only linked.
    /// </summary>
    private const int JumpsOnFullRefreshOfCustomModel = 0;
    /// <summary>
    /// Jump limit for an expand event. That walk starts at jump 0, so 0 &lt;= 0 adds the expanded
    /// node's linked references, while their own references are walked at jump 1 and only linked
    /// for a later expansion.
    /// </summary>
    private const int JumpsOnReferencedNodesExpanded = 0;
    /// <summary>
    /// Size given to each node BuildGraph adds to the graph; nodes already in the graph are skipped
    /// and not resized.
    /// </summary>
    private const double InitialGraphNodeWidth = 292;
    private const double InitialGraphNodeHeight = 120;

    /// <summary>
    /// Graph of the shown nodes, with edges pointing from precedent to dependent as
    /// CreateGraphEdges adds them.
    /// </summary>
    private readonly Diagram.Model.DiagramGraph                                           _graph;
    /// <summary>
    /// Membership set used while building and expanding. RefreshNodes copies it into the observable
    /// collection after a full build, and ReferencedNodesExpanded appends its new members by hand,
    /// which keeps the two in step.
    /// </summary>
    private readonly HashSet<DiagramEquationNodeViewModel>                                _underlyingNodesHashSet;
    /// <summary>
    /// Changed only by this class; consumers see it through the read-only wrapper returned by
    /// Nodes.
    /// </summary>
    private readonly ObservableCollection<DiagramEquationNodeViewModel>                   _nodesObservableCollectionForConsumers;
    private readonly ReadOnlyObservableCollection<DiagramEquationNodeViewModel>           _nodesReadOnlyCollectionWrapperForConsumers;
    /// <summary>
    /// Entries are created for every model node looked at, including ones only linked as references
    /// and never added to the set, so a hit here does not mean the node is shown.
    /// </summary>
    private readonly IDictionary<IEquationNode, DiagramEquationNodeViewModel> _dataModelToDiagramEquationNodeViewModelMap;
    /// <summary>
    /// Equation view models obtained from the KanBan view model; a lookup that yields null leaves
    /// the node out of the diagram.
    /// </summary>
    private readonly IDictionary<IEquationNode, EquationNodeViewModel>        _dataModelToEquationNodeViewModelMap;
    /// <summary>
    /// Nodes that have had at least one node added for them on the precedent side;
    /// ReferencedNodesExpanded uses membership to choose between adding nodes and only unhiding
    /// existing ones.
    /// </summary>
    private readonly HashSet<DiagramEquationNodeViewModel>                                _previouslyExpandedForPrecedents;
    /// <summary>
    /// Same role as the precedent set, for the dependent side.
    /// </summary>
    private readonly HashSet<DiagramEquationNodeViewModel>                                _previouslyExpandedForDependents;
    private readonly IProject                                                 _projectDataModel;
    private readonly MainWindowViewModel                                                  _mainWindowViewModel;
    private          DiagramOrientation                              _layoutOrientation;
    /// <summary>
    /// Set by Dispose(bool) so its cleanup runs at most once.
    /// </summary>
    private          bool                                                                 _disposed;

    /// <summary>
    /// Passes the flag to the equation view model under each node currently in Nodes; nodes added
    /// by a later refresh or expansion are not touched by this call.
    /// </summary>
    internal void OnToggleEquationNodeIcons (bool equationNodeIconsVisible)
    {
        foreach (DiagramEquationNodeViewModel diagramEquationNodeViewModel in Nodes)
        {
            diagramEquationNodeViewModel.UnderlyingEquationNodeViewModel.OnToggleEquationIconsVisible(equationNodeIconsVisible);
        }
    }

    /// <summary>
    /// Creates empty state only: Nodes and Graph stay empty until Refresh is called.
    /// </summary>
    public DiagramViewModel (IProject dataModel, MainWindowViewModel mainWindowViewModel)
    {
        Validator.Validate(dataModel, nameof(dataModel));
        Validator.Validate(mainWindowViewModel, nameof(mainWindowViewModel));
        _disposed                              = false;
        _projectDataModel                      = dataModel;
        _mainWindowViewModel                   = mainWindowViewModel;
        _dataModelToDiagramEquationNodeViewModelMap = new Dictionary<IEquationNode, DiagramEquationNodeViewModel>();
        _dataModelToEquationNodeViewModelMap        = new Dictionary<IEquationNode, EquationNodeViewModel>();
        _underlyingNodesHashSet                     = new HashSet<DiagramEquationNodeViewModel>();
        _nodesObservableCollectionForConsumers      = new ObservableCollection<DiagramEquationNodeViewModel>();
        _nodesReadOnlyCollectionWrapperForConsumers = new ReadOnlyObservableCollection<DiagramEquationNodeViewModel>(_nodesObservableCollectionForConsumers);
        _previouslyExpandedForPrecedents            = new HashSet<DiagramEquationNodeViewModel>();
        _previouslyExpandedForDependents            = new HashSet<DiagramEquationNodeViewModel>();
        _graph                                      = new DiagramGraph();
        // Goes through the setter, so preview and changed events fire only if LeftToRight differs
        // from the field's default value; no handler can be attached yet at this point.
        LayoutOrientation = DiagramOrientation.LeftToRight;
    }

    /// <summary>
    /// The finalizer path only marks the instance disposed; detaching handlers and clearing state
    /// happen only through Dispose().
    /// </summary>
    ~DiagramViewModel() { Dispose(false); }

    /// <summary>
    /// Folding events carry the node and a list: collapse events list the nodes whose IsFilteredOut
    /// changed, expand events list newly added nodes, which is empty when a repeat expansion only
    /// unhides, and the two preview events are always raised with an empty list before any change.
    /// </summary>
    public event EventHandler<DiagramEquationNodeFoldingEventArgs> DependentNodesCollapsed;
    public event EventHandler<DiagramEquationNodeFoldingEventArgs> DependentNodesExpanded;
    public event EventHandler GraphRefreshed;
    public event EventHandler LayoutOrientationChanged;
    public event EventHandler<DiagramEquationNodeViewModel> NodeIsFilteredOutChanged;
    public event EventHandler<DiagramEquationNodeFoldingEventArgs> PrecedentNodesCollapsed;
    public event EventHandler<DiagramEquationNodeFoldingEventArgs> PrecedentNodesExpanded;
    public event EventHandler<DiagramEquationNodeFoldingEventArgs> PreviewDependentNodesExpanded;
    public event EventHandler PreviewLayoutOrientationChanged;
    public event EventHandler<DiagramEquationNodeFoldingEventArgs> PreviewPrecedentNodesExpanded;

    public DiagramGraph Graph => _graph;

    /// <summary>
    /// Assigning the current value returns early with no events. Otherwise the order is the preview
    /// event, the field update through MvvmLight's Set, which raises PropertyChanged without a
    /// messenger broadcast, and then LayoutOrientationChanged.
    /// </summary>
    public DiagramOrientation LayoutOrientation
    {
        get => _layoutOrientation;
        set
        {
            if (LayoutOrientation == value)
            {
                return;
            }

            OnPreviewLayoutOrientationChanged();
            base.Set(ref _layoutOrientation, value, false);
            OnLayoutOrientationChanged();
        }
    }

    public ReadOnlyObservableCollection<DiagramEquationNodeViewModel> Nodes => _nodesReadOnlyCollectionWrapperForConsumers;

    /// <summary>
    /// Seeds the set from the whole model. Candidates are the top-level equation nodes of the
    /// KanBan view model plus every equation node in its top-level groups and their subgroups, all
    /// without built-in time nodes. GetRootNodes narrows them; each root not yet in the set is
    /// added and then widened by AddNearbyEquationNodes up to maximumAllowedJumpCount. A candidate
    /// listed twice is handled once, because the second visit finds it in the set.
    /// </summary>
    private static void AddAllEquationNodes (
        HashSet<DiagramEquationNodeViewModel>                nodes,
        IDictionary<IEquationNode, DiagramEquationNodeViewModel> dataModelToDiagramEquationNodeViewModelMap,
        IDictionary<IEquationNode, EquationNodeViewModel>        dataModelToEquationNodeViewModelMap,
        HashSet<DiagramEquationNodeViewModel>                previouslyExpandedForPrecedents,
        HashSet<DiagramEquationNodeViewModel>                previouslyExpandedForDependents,
        KanBanViewModel                                      kanBanViewModel,
        int                                                  maximumAllowedJumpCount)
    {
        Validator.Validate(nodes,                                       nameof(nodes));
        Validator.Validate(dataModelToDiagramEquationNodeViewModelMap, nameof(dataModelToDiagramEquationNodeViewModelMap));
        Validator.Validate(dataModelToEquationNodeViewModelMap,        nameof(dataModelToEquationNodeViewModelMap));
        Validator.Validate(previouslyExpandedForPrecedents,            nameof(previouslyExpandedForPrecedents));
        Validator.Validate(previouslyExpandedForDependents,            nameof(previouslyExpandedForDependents));
        Validator.Validate(kanBanViewModel,                            nameof(kanBanViewModel));
        Validator.Validate(maximumAllowedJumpCount,                    0, int.MaxValue, nameof(maximumAllowedJumpCount));
        IList<IEquationNode> allNodesToFetch = new List<IEquationNode>();
        foreach (EquationNodeViewModel equationNodeViewModel in kanBanViewModel.TopLevelNodes.OfType<EquationNodeViewModel>().Where(BuiltInTimeNodeFilter))
        {
            allNodesToFetch.Add(equationNodeViewModel.Model);
        }

        foreach (GroupNodeViewModel groupNodeViewModel in kanBanViewModel.TopLevelNodes.OfType<GroupNodeViewModel>())
        {
            foreach (IEquationNode equationNode in groupNodeViewModel.Model.ChildrenEqnNodesIncludingSubGroups().Where(BuiltInTimeNodeFilter))
            {
                allNodesToFetch.Add(equationNode);
            }
        }

        // When no candidate qualifies as a root, GetRootNodes hands back the same list, so every
        // candidate becomes a starting point.
        allNodesToFetch = GetRootNodes(allNodesToFetch);
        // Most-connected roots come first. Example: root A with 3 precedents and 1 dependent (4)
        // is handled before root B with 1 precedent (1); had A's walk already added B, B would be
        // skipped here.
        foreach (IEquationNode equationNode in allNodesToFetch.OrderByDescending(e => e.Precedents.Count + e.Dependents.Count))
        {
            if (!dataModelToDiagramEquationNodeViewModelMap.TryGetValue(equationNode, out DiagramEquationNodeViewModel diagramEquationNodeViewModel) ||
                !nodes.Contains(diagramEquationNodeViewModel))
            {
                var potentialAntecedentNode = AddEquationNode(
                    nodes,
                    dataModelToDiagramEquationNodeViewModelMap,
                    dataModelToEquationNodeViewModelMap,
                    equationNode,
                    kanBanViewModel);
                // AddEquationNode returns null when no equation view model exists for the node,
                // and such a root is left out.
                if (potentialAntecedentNode == null)
                {
                    continue;
                }

                _ = AddNearbyEquationNodes(
                    nodes,
                    potentialAntecedentNode,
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
    /// Final step of adding a node: both maps must already hold an entry for equationNode,
    /// otherwise ArgumentException is thrown, so callers create the map entries first. Adding a
    /// view model already in the set leaves the set unchanged.
    /// </summary>
    private static void AddEquationNode (
        HashSet<DiagramEquationNodeViewModel>                nodes,
        IDictionary<IEquationNode, DiagramEquationNodeViewModel> dataModelToDiagramEquationNodeViewModelMap,
        IDictionary<IEquationNode, EquationNodeViewModel>        dataModelToEquationNodeViewModelMap,
        DiagramEquationNodeViewModel                         diagramEquationNodeViewModel,
        IEquationNode                                        equationNode)
    {
        Validator.Validate(nodes, nameof(nodes));
        Validator.Validate(dataModelToDiagramEquationNodeViewModelMap,                                          nameof(dataModelToDiagramEquationNodeViewModelMap));
        Validator.Validate(dataModelToEquationNodeViewModelMap, false,                                          nameof(dataModelToEquationNodeViewModelMap));
        Validator.Validate(diagramEquationNodeViewModel,                                                        nameof(diagramEquationNodeViewModel));
        Validator.Validate(equationNode,                                                                        nameof(equationNode));

        if (!dataModelToEquationNodeViewModelMap.ContainsKey(equationNode))
        {
            throw new ArgumentException();
        }

        if (!dataModelToDiagramEquationNodeViewModelMap.ContainsKey(equationNode))
        {
            throw new ArgumentException();
        }

        nodes.Add(diagramEquationNodeViewModel);
    }

    /// <summary>
    /// Finds or creates both view models for equationNode and adds the diagram one to the set. The
    /// equation view model comes from the map or, failing that, from the KanBan view model through
    /// UpdateMap; when none is found the method returns null and adds nothing. An existing diagram
    /// view model is reused, so each model node has one diagram view model until RefreshNodes
    /// clears the maps.
    /// </summary>
    private static DiagramEquationNodeViewModel AddEquationNode (
        HashSet<DiagramEquationNodeViewModel>                nodes,
        IDictionary<IEquationNode, DiagramEquationNodeViewModel> dataModelToDiagramEquationNodeViewModelMap,
        IDictionary<IEquationNode, EquationNodeViewModel>        dataModelToEquationNodeViewModelMap,
        IEquationNode                                        equationNode,
        KanBanViewModel                                      kanBanViewModel)
    {
        Validator.Validate(nodes,                                     nameof(nodes));
        Validator.Validate(dataModelToDiagramEquationNodeViewModelMap, nameof(dataModelToDiagramEquationNodeViewModelMap));
        Validator.Validate(dataModelToEquationNodeViewModelMap,        nameof(dataModelToEquationNodeViewModelMap));
        Validator.Validate(equationNode,                             nameof(equationNode));
        Validator.Validate(kanBanViewModel,                            nameof(kanBanViewModel));

        if (!dataModelToEquationNodeViewModelMap.TryGetValue(equationNode, out EquationNodeViewModel underlyingEquationNodeViewModel))
        {
            underlyingEquationNodeViewModel = UpdateMap(dataModelToEquationNodeViewModelMap, equationNode, kanBanViewModel);
        }

        if (underlyingEquationNodeViewModel == null)
        {
            return null;
        }

        if (!dataModelToDiagramEquationNodeViewModelMap.TryGetValue(equationNode, out DiagramEquationNodeViewModel diagramEquationNodeViewModel))
        {
            diagramEquationNodeViewModel = UpdateMap(dataModelToDiagramEquationNodeViewModelMap, equationNode, underlyingEquationNodeViewModel);
        }

        AddEquationNode(nodes, dataModelToDiagramEquationNodeViewModelMap, dataModelToEquationNodeViewModelMap, diagramEquationNodeViewModel, equationNode);
        return diagramEquationNodeViewModel;
    }

    /// <summary>
    /// Adapter for callers holding diagram view models: turns them into their model nodes with a
    /// deferred Select and runs the model-based walk. The projection is evaluated each time that
    /// walk enumerates it, which it does twice.
    /// </summary>
    private static IList<DiagramEquationNodeViewModel> AddNearbyEquationNodes (
        HashSet<DiagramEquationNodeViewModel>                    nodes,
        DiagramEquationNodeViewModel                             potentialAntecedentNode,
        IDictionary<IEquationNode, DiagramEquationNodeViewModel> dataModelToDiagramEquationNodeViewModelMap,
        IDictionary<IEquationNode, EquationNodeViewModel>        dataModelToEquationNodeViewModelMap,
        HashSet<DiagramEquationNodeViewModel>                    previouslyExpandedForPrecedents,
        HashSet<DiagramEquationNodeViewModel>                    previouslyExpandedForDependents,
        IEnumerable<DiagramEquationNodeViewModel>                equationNodes,
        ReferenceType                                            referenceType,
        KanBanViewModel                                          kanBanViewModel,
        int                                                      currentJumpCount,
        int                                                      maximumAllowedJumpCount)
    {
        Validator.Validate(nodes,                                       false, nameof(nodes));
        Validator.Validate(potentialAntecedentNode,                     nameof(potentialAntecedentNode));
        Validator.Validate(dataModelToDiagramEquationNodeViewModelMap, false, nameof(dataModelToDiagramEquationNodeViewModelMap));
        Validator.Validate(dataModelToEquationNodeViewModelMap,        false, nameof(dataModelToEquationNodeViewModelMap));
        Validator.Validate(previouslyExpandedForPrecedents,            nameof(previouslyExpandedForPrecedents));
        Validator.Validate(previouslyExpandedForDependents,            nameof(previouslyExpandedForDependents));
        Validator.Validate(equationNodes,                               nameof(equationNodes));

        // Only Precedent and Dependent are accepted; any other ReferenceType value throws
        // ArgumentException, here and in every other method of this class that takes one.
        if ((referenceType != ReferenceType.Precedent) &&
            (referenceType != ReferenceType.Dependent))
        {
            throw new ArgumentException();
        }

        Validator.Validate(kanBanViewModel,         nameof(kanBanViewModel));
        Validator.Validate(maximumAllowedJumpCount, 0, int.MaxValue, nameof(maximumAllowedJumpCount));
        Validator.Validate(currentJumpCount,        0, maximumAllowedJumpCount + 1, nameof(currentJumpCount));
        return AddNearbyEquationNodes(
            nodes,
            potentialAntecedentNode,
            dataModelToDiagramEquationNodeViewModelMap,
            dataModelToEquationNodeViewModelMap,
            previouslyExpandedForPrecedents,
            previouslyExpandedForDependents,
            equationNodes.Select(e => e.UnderlyingEquationNodeViewModel.Model),
            referenceType,
            kanBanViewModel,
            currentJumpCount,
            maximumAllowedJumpCount);
    }

    /// <summary>
    /// Core of the walk. First every node in equationNodes is linked into potentialAntecedentNode's
    /// PrecedentNodes or DependentNodes list, whatever the jump count. Only when currentJumpCount
    /// is within the limit are the nodes not yet in the set added, given potentialAntecedentNode as
    /// AntecedentNode, and walked again for their precedents and dependents at the next jump. The
    /// returned list holds every node added by this call and its recursion, each node before the
    /// ones added beneath it.
    /// </summary>
    private static IList<DiagramEquationNodeViewModel> AddNearbyEquationNodes (
        HashSet<DiagramEquationNodeViewModel>                    nodes,
        DiagramEquationNodeViewModel                             potentialAntecedentNode,
        IDictionary<IEquationNode, DiagramEquationNodeViewModel> dataModelToDiagramEquationNodeViewModelMap,
        IDictionary<IEquationNode, EquationNodeViewModel>        dataModelToEquationNodeViewModelMap,
        HashSet<DiagramEquationNodeViewModel>                    previouslyExpandedForPrecedents,
        HashSet<DiagramEquationNodeViewModel>                    previouslyExpandedForDependents,
        IEnumerable<IEquationNode>                               equationNodes,
        ReferenceType                                            referenceType,
        KanBanViewModel                                          kanBanViewModel,
        int                                                      currentJumpCount,
        int                                                      maximumAllowedJumpCount)
    {
        Validator.Validate(nodes,                                       false, nameof(nodes));
        Validator.Validate(potentialAntecedentNode,                     nameof(potentialAntecedentNode));
        Validator.Validate(dataModelToDiagramEquationNodeViewModelMap, false, nameof(dataModelToDiagramEquationNodeViewModelMap));
        Validator.Validate(dataModelToEquationNodeViewModelMap,        false, nameof(dataModelToEquationNodeViewModelMap));
        Validator.Validate(previouslyExpandedForPrecedents,            nameof(previouslyExpandedForPrecedents));
        Validator.Validate(previouslyExpandedForDependents,            nameof(previouslyExpandedForDependents));
        Validator.Validate(equationNodes,                               nameof(equationNodes));

        if ((referenceType != ReferenceType.Precedent) &&
            (referenceType != ReferenceType.Dependent))
        {
            throw new ArgumentException();
        }

        Validator.Validate(kanBanViewModel,         nameof(kanBanViewModel));
        Validator.Validate(maximumAllowedJumpCount, 0, int.MaxValue, nameof(maximumAllowedJumpCount));
        // The upper bound is the limit plus one because recursion only starts from a jump count
        // within the limit, so the deepest call sees limit + 1 and only links references.
        Validator.Validate(currentJumpCount,        0, maximumAllowedJumpCount + 1, nameof(currentJumpCount));
        var result = new List<DiagramEquationNodeViewModel>();
        AddReferencedEquationNodesToPotentialAntecedent(
            potentialAntecedentNode,
            dataModelToDiagramEquationNodeViewModelMap,
            dataModelToEquationNodeViewModelMap,
            equationNodes,
            referenceType,
            kanBanViewModel);
        // Past the limit the call has only linked references and returns an empty list.
        if (currentJumpCount <= maximumAllowedJumpCount)
        {
            int nextJumpCount = currentJumpCount + 1;
            foreach (IEquationNode equationNode in equationNodes)
            {
                // Checked against the set, not the map: the map also holds nodes that were only
                // linked as references, and those still need adding here.
                bool alreadyAdded = false;
                if (dataModelToDiagramEquationNodeViewModelMap.TryGetValue(equationNode, out DiagramEquationNodeViewModel existingViewModel))
                {
                    alreadyAdded = nodes.Contains(existingViewModel);
                }
                if (!alreadyAdded)
                {
                    var newViewModel = AddEquationNode(
                        nodes,
                        dataModelToDiagramEquationNodeViewModelMap,
                        dataModelToEquationNodeViewModelMap,
                        equationNode,
                        kanBanViewModel);
                    if (newViewModel == null)
                    {
                        continue;
                    }

                    // Only a node added by this call gets an antecedent; a node already shown
                    // keeps the one from its first addition. FilterAffiliatedNodes follows this
                    // link when hiding or unhiding a branch.
                    newViewModel.AntecedentNode = potentialAntecedentNode;
                    result.Add(newViewModel);
                    // Marking the antecedent expanded and recording it tells
                    // ReferencedNodesExpanded that this side already has nodes, so a later expand
                    // event only unhides them instead of adding again.
                    if (referenceType == ReferenceType.Precedent)
                    {
                        newViewModel.AntecedentNode.ArePrecedentsExpanded = true;
                        previouslyExpandedForPrecedents.Add(newViewModel.AntecedentNode);
                    }
                    else
                    {
                        newViewModel.AntecedentNode.AreDependentsExpanded = true;
                        previouslyExpandedForDependents.Add(newViewModel.AntecedentNode);
                    }

                    // Example with limit 1 and this call at jump 1: precedent P of the root is
                    // added, then P's precedents and dependents are walked at jump 2, where they
                    // are linked into P's lists but 2 > 1 stops any addition.
                    IList<DiagramEquationNodeViewModel> referencedNodes = AddNearbyEquationNodes(
                        nodes,
                        newViewModel,
                        dataModelToDiagramEquationNodeViewModelMap,
                        dataModelToEquationNodeViewModelMap,
                        previouslyExpandedForPrecedents,
                        previouslyExpandedForDependents,
                        Precedents(equationNode),
                        ReferenceType.Precedent,
                        kanBanViewModel,
                        nextJumpCount,
                        maximumAllowedJumpCount);
                    result.AddRange(referencedNodes);
                    referencedNodes = AddNearbyEquationNodes(
                        nodes,
                        newViewModel,
                        dataModelToDiagramEquationNodeViewModelMap,
                        dataModelToEquationNodeViewModelMap,
                        previouslyExpandedForPrecedents,
                        previouslyExpandedForDependents,
                        Dependents(equationNode),
                        ReferenceType.Dependent,
                        kanBanViewModel,
                        nextJumpCount,
                        maximumAllowedJumpCount);
                    result.AddRange(referencedNodes);
                }
            }
        }

        return result;
    }

    /// <summary>
    /// Entry point for a node just added: walks its precedents, then its dependents, both starting
    /// at jump 1. The root is marked expanded and recorded for a side only when that side's walk
    /// added at least one node; with a limit of 0 neither walk adds anything, so the root's
    /// references are linked but the root stays unexpanded.
    /// </summary>
    private static IList<DiagramEquationNodeViewModel> AddNearbyEquationNodes (
        HashSet<DiagramEquationNodeViewModel>                    nodes,
        DiagramEquationNodeViewModel                             rootEquationNode,
        IDictionary<IEquationNode, DiagramEquationNodeViewModel> dataModelToDiagramEquationNodeViewModelMap,
        IDictionary<IEquationNode, EquationNodeViewModel>        dataModelToEquationNodeViewModelMap,
        HashSet<DiagramEquationNodeViewModel>                    previouslyExpandedForPrecedents,
        HashSet<DiagramEquationNodeViewModel>                    previouslyExpandedForDependents,
        KanBanViewModel                                          kanBanViewModel,
        int                                                      maximumAllowedJumpCount)
    {
        Validator.Validate(nodes,                                       false, nameof(nodes));
        Validator.Validate(rootEquationNode,                            nameof(rootEquationNode));
        Validator.Validate(dataModelToDiagramEquationNodeViewModelMap, false, nameof(dataModelToDiagramEquationNodeViewModelMap));
        Validator.Validate(dataModelToEquationNodeViewModelMap,        false, nameof(dataModelToEquationNodeViewModelMap));
        Validator.Validate(previouslyExpandedForPrecedents,            nameof(previouslyExpandedForPrecedents));
        Validator.Validate(previouslyExpandedForDependents,            nameof(previouslyExpandedForDependents));
        Validator.Validate(kanBanViewModel,                             nameof(kanBanViewModel));
        Validator.Validate(maximumAllowedJumpCount,                     0, int.MaxValue, nameof(maximumAllowedJumpCount));
        var result = new List<DiagramEquationNodeViewModel>();
        IList<DiagramEquationNodeViewModel> tempResult = AddNearbyEquationNodes(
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
        result.AddRange(tempResult);
        if (tempResult.Any())
        {
            rootEquationNode.ArePrecedentsExpanded = true;
            previouslyExpandedForPrecedents.Add(rootEquationNode);
        }

        tempResult = AddNearbyEquationNodes(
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
        result.AddRange(tempResult);
        if (tempResult.Any())
        {
            rootEquationNode.AreDependentsExpanded = true;
            previouslyExpandedForDependents.Add(rootEquationNode);
        }

        return result;
    }

    /// <summary>
    /// Links each node of equationNodes into the antecedent's list for referenceType, one at a
    /// time, without adding any of them to the set.
    /// </summary>
    private static void AddReferencedEquationNodesToPotentialAntecedent (
        DiagramEquationNodeViewModel                             potentialAntecedentNode,
        IDictionary<IEquationNode, DiagramEquationNodeViewModel> dataModelToDiagramEquationNodeViewModelMap,
        IDictionary<IEquationNode, EquationNodeViewModel>        dataModelToEquationNodeViewModelMap,
        IEnumerable<IEquationNode>                               equationNodes,
        ReferenceType                                            referenceType,
        KanBanViewModel                                          kanBanViewModel)
    {
        Validator.Validate(potentialAntecedentNode,                     nameof(potentialAntecedentNode));
        Validator.Validate(dataModelToDiagramEquationNodeViewModelMap, false, nameof(dataModelToDiagramEquationNodeViewModelMap));
        Validator.Validate(dataModelToEquationNodeViewModelMap,        false, nameof(dataModelToEquationNodeViewModelMap));
        Validator.Validate(equationNodes,                               nameof(equationNodes));
        Validator.Validate(kanBanViewModel,                             nameof(kanBanViewModel));

        foreach (IEquationNode equationNode in equationNodes)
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
    /// Looks up or creates both view models for equationNode as AddEquationNode does, but never
    /// adds to the set: the node only becomes a reference of potentialAntecedentNode that a later
    /// expand event can show. A node with no equation view model is skipped without error.
    /// </summary>
    private static void AddReferencedEquationNodeToPotentialAntecedent (
        DiagramEquationNodeViewModel                             potentialAntecedentNode,
        IDictionary<IEquationNode, DiagramEquationNodeViewModel> dataModelToDiagramEquationNodeViewModelMap,
        IDictionary<IEquationNode, EquationNodeViewModel>        dataModelToEquationNodeViewModelMap,
        IEquationNode                                            equationNode,
        ReferenceType                                            referenceType,
        KanBanViewModel                                          kanBanViewModel)
    {
        Validator.Validate(potentialAntecedentNode,                     nameof(potentialAntecedentNode));
        Validator.Validate(dataModelToDiagramEquationNodeViewModelMap, false, nameof(dataModelToDiagramEquationNodeViewModelMap));
        Validator.Validate(dataModelToEquationNodeViewModelMap,        false, nameof(dataModelToEquationNodeViewModelMap));
        Validator.Validate(equationNode,                               nameof(equationNode));

        if ((referenceType != ReferenceType.Precedent) &&
            (referenceType != ReferenceType.Dependent))
        {
            throw new ArgumentException();
        }

        Validator.Validate(kanBanViewModel, nameof(kanBanViewModel));
        IList<DiagramEquationNodeViewModel> referencedNodes;
        if (!dataModelToEquationNodeViewModelMap.TryGetValue(equationNode, out EquationNodeViewModel underlyingEquationNodeViewModel))
        {
            underlyingEquationNodeViewModel = UpdateMap(dataModelToEquationNodeViewModelMap, equationNode, kanBanViewModel);
        }

        if (underlyingEquationNodeViewModel == null)
        {
            return;
        }

        if (!dataModelToDiagramEquationNodeViewModelMap.TryGetValue(equationNode, out DiagramEquationNodeViewModel diagramEquationNodeViewModel))
        {
            diagramEquationNodeViewModel = UpdateMap(dataModelToDiagramEquationNodeViewModelMap, equationNode, underlyingEquationNodeViewModel);
        }

        if (referenceType == ReferenceType.Precedent)
        {
            referencedNodes = potentialAntecedentNode.PrecedentNodes;
        }
        else
        {
            referencedNodes = potentialAntecedentNode.DependentNodes;
        }

        // The view model comes from the map, so the same model node yields the same instance and
        // is linked into the list at most once.
        if (!referencedNodes.Contains(diagramEquationNodeViewModel))
        {
            referencedNodes.Add(diagramEquationNodeViewModel);
        }
    }

    /// <summary>
    /// Two passes: every node is added to the graph first, and edges are made only afterwards,
    /// because CreateGraphEdges skips any reference whose node is not yet in the graph. Nodes
    /// already present are skipped, which lets an expansion reuse this method without clearing the
    /// graph.
    /// </summary>
    private static void BuildGraph (
        Diagram.Model.DiagramGraph                graph,
        ReadOnlyObservableCollection<DiagramEquationNodeViewModel> nodesToAdd,
        IDictionary<IEquationNode, DiagramEquationNodeViewModel> dataModelToDiagramEquationNodeViewModelMap)
    {
        Validator.Validate(graph, nameof(graph));
        Validator.Validate(nodesToAdd, nameof(nodesToAdd));
        Validator.Validate(dataModelToDiagramEquationNodeViewModelMap, nameof(dataModelToDiagramEquationNodeViewModelMap));
        foreach (DiagramEquationNodeViewModel diagramEquationNodeViewModel in nodesToAdd)
        {
            if (!graph.TryGetNode(diagramEquationNodeViewModel, out DiagramNode diagramNode))
            {
                graph.AddNode(diagramEquationNodeViewModel, InitialGraphNodeWidth, InitialGraphNodeHeight);
            }
        }

        foreach (DiagramEquationNodeViewModel diagramEquationNodeViewModel in nodesToAdd)
        {
            CreateGraphEdges(graph, diagramEquationNodeViewModel, dataModelToDiagramEquationNodeViewModelMap);
        }
    }

    /// <summary>
    /// Chooses how to seed the set. With given nodes, each is added with jump limit 0; otherwise,
    /// if the project has a selection, only its first node is added with limit 1; otherwise the
    /// whole model's roots are added with limit 0. Nodes with no equation view model are skipped,
    /// and an unmatched selected node leaves the set empty.
    /// </summary>
    private static void BuildNodesCollection (
        HashSet<DiagramEquationNodeViewModel>                    nodes,
        IEnumerable<IEquationNode>                               initialNodesToDiagram,
        IDictionary<IEquationNode, DiagramEquationNodeViewModel> dataModelToDiagramEquationNodeViewModelMap,
        IDictionary<IEquationNode, EquationNodeViewModel>        dataModelToEquationNodeViewModelMap,
        HashSet<DiagramEquationNodeViewModel>                    previouslyExpandedForPrecedents,
        HashSet<DiagramEquationNodeViewModel>                    previouslyExpandedForDependents,
        IProject                                                 dataModel,
        MainWindowViewModel                                      mainWindowViewModel)
    {
        Validator.Validate(nodes,                                       nameof(nodes));
        if (initialNodesToDiagram != null)
        {
            Validator.Validate(initialNodesToDiagram,                     false, false, nameof(initialNodesToDiagram));
        }

        Validator.Validate(dataModelToDiagramEquationNodeViewModelMap, nameof(dataModelToDiagramEquationNodeViewModelMap));
        Validator.Validate(dataModelToEquationNodeViewModelMap,        nameof(dataModelToEquationNodeViewModelMap));
        Validator.Validate(previouslyExpandedForPrecedents,            nameof(previouslyExpandedForPrecedents));
        Validator.Validate(previouslyExpandedForDependents,            nameof(previouslyExpandedForDependents));
        Validator.Validate(dataModel,                                  nameof(dataModel));
        Validator.Validate(mainWindowViewModel,                        nameof(mainWindowViewModel));
        // The cached KanBan view model is the single source of equation view models for this whole
        // build.
        KanBanViewModel kanBanViewModel = mainWindowViewModel.CachedKanBanViewModel;
        if (initialNodesToDiagram != null)
        {
            foreach (IEquationNode equationNode in initialNodesToDiagram)
            {
                DiagramEquationNodeViewModel diagramEquationNodeViewModel = AddEquationNode(
                    nodes,
                    dataModelToDiagramEquationNodeViewModelMap,
                    dataModelToEquationNodeViewModelMap,
                    equationNode,
                    kanBanViewModel);
                if (diagramEquationNodeViewModel == null)
                {
                    continue;
                }

                int jumpsInRefreshOperation = JumpsOnFullRefreshOfCustomModel;
                AddNearbyEquationNodes(
                    nodes,
                    diagramEquationNodeViewModel,
                    dataModelToDiagramEquationNodeViewModelMap,
                    dataModelToEquationNodeViewModelMap,
                    previouslyExpandedForPrecedents,
                    previouslyExpandedForDependents,
                    kanBanViewModel,
                    jumpsInRefreshOperation);
            }
        }
        else if (dataModel.SelectedEquationNodes.Any())
        {
            // Only the first selected node seeds the diagram; other selected nodes appear only if
            // the walk reaches them.
            var equationNode = dataModel.SelectedEquationNodes.First();
            var potentialAntecedentNode = AddEquationNode(
                nodes,
                dataModelToDiagramEquationNodeViewModelMap,
                dataModelToEquationNodeViewModelMap,
                equationNode,
                kanBanViewModel);
            if (potentialAntecedentNode == null)
            {
                return;
            }

            int jumpsInRefreshOperation = JumpsOnFullRefreshOfPartialModel;
            AddNearbyEquationNodes(
                nodes,
                potentialAntecedentNode,
                dataModelToDiagramEquationNodeViewModelMap,
                dataModelToEquationNodeViewModelMap,
                previouslyExpandedForPrecedents,
                previouslyExpandedForDependents,
                kanBanViewModel,
                jumpsInRefreshOperation);
        }
        else
        {
            int jumpsInRefreshOperation = JumpsOnFullRefreshOfWholeModel;
            AddAllEquationNodes(
                nodes,
                dataModelToDiagramEquationNodeViewModelMap,
                dataModelToEquationNodeViewModelMap,
                previouslyExpandedForPrecedents,
                previouslyExpandedForDependents,
                kanBanViewModel,
                jumpsInRefreshOperation);
        }
    }

    /// <summary>
    /// Returns true for nodes to keep, so used in Where it drops built-in time nodes.
    /// </summary>
    private static bool BuiltInTimeNodeFilter (EquationNodeViewModel equationNodeViewModel)
    {
        Validator.Validate(equationNodeViewModel, nameof(equationNodeViewModel));
        return BuiltInTimeNodeFilter(equationNodeViewModel.Model);
    }

    private static bool BuiltInTimeNodeFilter (IEquationNode equationNode)
    {
        Validator.Validate(equationNode, nameof(equationNode));
        return !equationNode.IsBuiltInTimeNode;
    }

    private static DiagramEquationNodeViewModel CreateDiagramEquationNodeViewModel (EquationNodeViewModel underlyingEquationNodeViewModel)
    {
        Validator.Validate(underlyingEquationNodeViewModel, nameof(underlyingEquationNodeViewModel));
        return new DiagramEquationNodeViewModel(underlyingEquationNodeViewModel);
    }

    /// <summary>
    /// Adds an edge from each precedent to node and from node to each dependent, so every edge
    /// points from precedent to dependent. References with no map entry, or whose view model has no
    /// node in the graph, such as references that are only linked, get no edge; a node missing from
    /// the graph gets none at all.
    /// </summary>
    private static void CreateGraphEdges (
        Diagram.Model.DiagramGraph                graph,
        DiagramEquationNodeViewModel                      node,
        IDictionary<IEquationNode, DiagramEquationNodeViewModel> dataModelToDiagramEquationNodeViewModelMap)
    {
        Validator.Validate(graph, nameof(graph));
        Validator.Validate(node,  nameof(node));
        Validator.Validate(dataModelToDiagramEquationNodeViewModelMap, false, nameof(dataModelToDiagramEquationNodeViewModelMap));
        if (!graph.TryGetNode(node, out DiagramNode graphSourceNode))
        {
            return;
        }

        IList<IEquationNode> precedentEquationNodes = Precedents(node).Where(dataModelToDiagramEquationNodeViewModelMap.ContainsKey).ToList();
        foreach (var precedent in precedentEquationNodes)
        {
            if (graph.TryGetNode(dataModelToDiagramEquationNodeViewModelMap[precedent], out DiagramNode graphTargetNode))
            {
                graph.AddEdge(graphTargetNode, graphSourceNode);
            }
        }

        IList<IEquationNode> dependentEquationNodes = Dependents(node).Where(dataModelToDiagramEquationNodeViewModelMap.ContainsKey).ToList();
        foreach (var dependent in dependentEquationNodes)
        {
            if (graph.TryGetNode(dataModelToDiagramEquationNodeViewModelMap[dependent], out DiagramNode graphTargetNode))
            {
                graph.AddEdge(graphSourceNode, graphTargetNode);
            }
        }
    }

    /// <summary>
    /// Built-in time nodes are filtered out here and in Precedents, so they never reach the set,
    /// the reference lists or the graph edges.
    /// </summary>
    private static IEnumerable<IEquationNode> Dependents (DiagramEquationNodeViewModel diagramEquationNodeViewModel)
    {
        Validator.Validate(diagramEquationNodeViewModel, nameof(diagramEquationNodeViewModel));
        return Dependents(diagramEquationNodeViewModel.UnderlyingEquationNodeViewModel.Model);
    }

    private static IEnumerable<IEquationNode> Dependents (IEquationNode equationNode)
    {
        Validator.Validate(equationNode, nameof(equationNode));
        return equationNode.Dependents.Where(BuiltInTimeNodeFilter);
    }

    /// <summary>
    /// Each folding handler casts sender to DiagramEquationNodeViewModel, so it only suits events
    /// raised by the nodes subscribed in SubscribeToFoldingEvents.
    /// </summary>
    private void DiagramEquationNodeViewModel_DependentsCollapsed (object sender, EventArgs e)
    {
        Validator.Validate(sender, nameof(sender));
        Validator.Validate(e,      nameof(e));
        ReferencedNodesCollapsed((DiagramEquationNodeViewModel)sender, ReferenceType.Dependent);
    }

    private void DiagramEquationNodeViewModel_DependentsExpanded (object sender, EventArgs e)
    {
        Validator.Validate(sender, nameof(sender));
        Validator.Validate(e,      nameof(e));
        ReferencedNodesExpanded((DiagramEquationNodeViewModel)sender, ReferenceType.Dependent);
    }

    /// <summary>
    /// Handles a flag changed outside FilterAffiliatedNode: visibility is recomputed for every
    /// graph node, then the change is forwarded through NodeIsFilteredOutChanged.
    /// </summary>
    private void DiagramEquationNodeViewModel_IsFilteredOutChanged (object sender, EventArgs e)
    {
        Validator.Validate(sender, nameof(sender));
        Validator.Validate(e,      nameof(e));
        UpdateGraphNodeVisibility();
        OnNodeIsFilteredOutChanged((DiagramEquationNodeViewModel)sender);
    }

    private void DiagramEquationNodeViewModel_PrecedentsCollapsed (object sender, EventArgs e)
    {
        Validator.Validate(sender, nameof(sender));
        Validator.Validate(e,      nameof(e));
        ReferencedNodesCollapsed((DiagramEquationNodeViewModel)sender, ReferenceType.Precedent);
    }

    private void DiagramEquationNodeViewModel_PrecedentsExpanded (object sender, EventArgs e)
    {
        Validator.Validate(sender, nameof(sender));
        Validator.Validate(e, nameof(e));
        ReferencedNodesExpanded((DiagramEquationNodeViewModel)sender, ReferenceType.Precedent);
    }

    #region IDisposable Members

    /// <summary>
    /// Runs the managed cleanup once and stops the finalizer from running afterwards.
    /// </summary>
    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }

    #endregion

    #region IDisposable Member Methods

    /// <summary>
    /// Only the disposing path touches managed state: it detaches this instance's handlers from
    /// every node in the collection and clears the expansion sets, both maps and the graph. The
    /// node set and the observable collection keep their items. Later calls do nothing because
    /// _disposed is already true.
    /// </summary>
    private void Dispose(bool disposing)
    {
        if (!_disposed)
        {
            if (disposing)
            {
                UnsubscribeFromFoldingEvents(_nodesObservableCollectionForConsumers);
                _previouslyExpandedForPrecedents.Clear();
                _previouslyExpandedForDependents.Clear();
                _dataModelToEquationNodeViewModelMap.Clear();
                _dataModelToDiagramEquationNodeViewModelMap.Clear();
                _graph.Clear();
            }

            _disposed = true;
        }
    }

    #endregion

    /// <summary>
    /// Derives a node's IsFilteredOut from its antecedent: hidden if the antecedent is hidden,
    /// otherwise hidden exactly when the antecedent's references on this side are collapsed.
    /// node.AntecedentNode must be set; callers only pass nodes whose AntecedentNode is the node
    /// being folded. Returns true only when the flag actually changed.
    /// </summary>
    private bool FilterAffiliatedNode (DiagramEquationNodeViewModel node, bool areAntecedentsReferencesExpanded)
    {
        Validator.Validate(node, nameof(node));
        bool newIsFilteredOutValue;
        var result = false;
        if (node.AntecedentNode.IsFilteredOut)
        {
            newIsFilteredOutValue = true;
        }
        else
        {
            newIsFilteredOutValue = !areAntecedentsReferencesExpanded;
        }

        if (node.IsFilteredOut != newIsFilteredOutValue)
        {
            // The handler is detached around the assignment so this change does not run
            // DiagramEquationNodeViewModel_IsFilteredOutChanged once per node; the caller updates
            // graph visibility once and reports the changed nodes itself.
            node.IsFilteredOutChanged -= DiagramEquationNodeViewModel_IsFilteredOutChanged;
            node.IsFilteredOut        =  newIsFilteredOutValue;
            result                    =  true;
            node.IsFilteredOutChanged += DiagramEquationNodeViewModel_IsFilteredOutChanged;
        }

        return result;
    }

    /// <summary>
    /// Starts the branch update at node: takes the references on the given side whose
    /// AntecedentNode is node, that is, the nodes added for it, and applies node's current expanded
    /// flag for that side. References added for some other node are left alone.
    /// </summary>
    private IList<DiagramEquationNodeViewModel> FilterAffiliatedNodes(DiagramEquationNodeViewModel node, ReferenceType referenceType)
    {
        Validator.Validate(node, nameof(node));
        if ((referenceType != ReferenceType.Precedent) &&
            (referenceType != ReferenceType.Dependent))
        {
            throw new ArgumentException();
        }

        bool                                areAntecedentsReferencesExpanded;
        IList<DiagramEquationNodeViewModel> antecedentReferences;
        if (referenceType == ReferenceType.Precedent)
        {
            areAntecedentsReferencesExpanded = node.ArePrecedentsExpanded;
            antecedentReferences             = node.PrecedentNodes;
        }
        else
        {
            areAntecedentsReferencesExpanded = node.AreDependentsExpanded;
            antecedentReferences             = node.DependentNodes;
        }

        IEnumerable<DiagramEquationNodeViewModel> affiliatedNodes = antecedentReferences.Where(e => e.AntecedentNode == node);
        return FilterAffiliatedNodes(affiliatedNodes, areAntecedentsReferencesExpanded);
    }

    /// <summary>
    /// Recursive branch update: each node is updated before its own children, so they read its new
    /// IsFilteredOut. Example: collapsing A's precedents hides child B; B's child C then has a
    /// hidden antecedent and is hidden too, although B's own flag still says expanded. Expanding A
    /// again unhides B, and C follows B's flag. The result lists every node whose flag changed, in
    /// that order.
    /// </summary>
    private IList<DiagramEquationNodeViewModel> FilterAffiliatedNodes (IEnumerable<DiagramEquationNodeViewModel> nodes, bool areAntecedentsReferencesExpanded)
    {
        Validator.Validate(nodes, nameof(nodes));
        var result = new List<DiagramEquationNodeViewModel>();
        foreach (DiagramEquationNodeViewModel node in nodes)
        {
            if (FilterAffiliatedNode(node, areAntecedentsReferencesExpanded))
            {
                result.Add(node);
            }

            IList<DiagramEquationNodeViewModel> filteredAffiliates = FilterAffiliatedNodes(node.PrecedentNodes.Where(e => e.AntecedentNode == node), node.ArePrecedentsExpanded);
            result.AddRange(filteredAffiliates);
            filteredAffiliates = FilterAffiliatedNodes(node.DependentNodes.Where(e => e.AntecedentNode == node), node.AreDependentsExpanded);
            result.AddRange(filteredAffiliates);
        }

        return result;
    }

    /// <summary>
    /// Picks the nodes with no dependents, preferring report line items. Example: for A (report
    /// line item, no dependents), B (no dependents) and C (has dependents) the result is [A];
    /// without A it is [B]; if every node has dependents the input list itself is returned.
    /// </summary>
    private static IList<IEquationNode> GetRootNodes (IList<IEquationNode> nodes)
    {
        Validator.Validate(nodes, nameof(nodes));
        var reportRootNodes = new List<IEquationNode>();
        var calculationRootNodes = new List<IEquationNode>();
        foreach (var node in nodes)
        {
            if (node.IsReportLineItem && !node.HasDependents)
            {
                reportRootNodes.Add(node);
            }
            else if (!node.HasDependents)
            {
                calculationRootNodes.Add(node);
            }
        }

        if (reportRootNodes.Any())
        {
            return reportRootNodes;
        }

        if (calculationRootNodes.Any())
        {
            return calculationRootNodes;
        }

        return nodes;
    }

    private void OnDependentNodesCollapsed (DiagramEquationNodeViewModel node, IList<DiagramEquationNodeViewModel> affiliatedNodes)
    {
        Validator.Validate(node,           nameof(node));
        Validator.Validate(affiliatedNodes, nameof(affiliatedNodes));
        DependentNodesCollapsed?.Invoke(this, new DiagramEquationNodeFoldingEventArgs(node, affiliatedNodes));
    }

    private void OnDependentNodesExpanded (DiagramEquationNodeViewModel node, IList<DiagramEquationNodeViewModel> affiliatedNodes)
    {
        Validator.Validate(node,           nameof(node));
        Validator.Validate(affiliatedNodes, nameof(affiliatedNodes));
        DependentNodesExpanded?.Invoke(this, new DiagramEquationNodeFoldingEventArgs(node, affiliatedNodes));
    }

    private void OnGraphRefreshed() { GraphRefreshed?.Invoke(this, EventArgs.Empty); }
    private void OnLayoutOrientationChanged() { LayoutOrientationChanged?.Invoke(this, EventArgs.Empty); }

    private void OnNodeIsFilteredOutChanged (DiagramEquationNodeViewModel node)
    {
        Validator.Validate(node, nameof(node));
        NodeIsFilteredOutChanged?.Invoke(this, node);
    }

    private void OnPrecedentNodesCollapsed (DiagramEquationNodeViewModel node, IList<DiagramEquationNodeViewModel> affiliatedNodes)
    {
        Validator.Validate(node,           nameof(node));
        Validator.Validate(affiliatedNodes, nameof(affiliatedNodes));
        PrecedentNodesCollapsed?.Invoke(this, new DiagramEquationNodeFoldingEventArgs(node, affiliatedNodes));
    }

    private void OnPrecedentNodesExpanded (DiagramEquationNodeViewModel node, IList<DiagramEquationNodeViewModel> affiliatedNodes)
    {
        Validator.Validate(node,           nameof(node));
        Validator.Validate(affiliatedNodes, nameof(affiliatedNodes));
        PrecedentNodesExpanded?.Invoke(this, new DiagramEquationNodeFoldingEventArgs(node, affiliatedNodes));
    }

    /// <summary>
    /// Preview events are raised by ReferencedNodesExpanded before any node is added or unhidden,
    /// always with an empty list.
    /// </summary>
    private void OnPreviewDependentNodesExpanded (DiagramEquationNodeViewModel node, IList<DiagramEquationNodeViewModel> affiliatedNodes)
    {
        Validator.Validate(node,           nameof(node));
        Validator.Validate(affiliatedNodes, nameof(affiliatedNodes));
        PreviewDependentNodesExpanded?.Invoke(this, new DiagramEquationNodeFoldingEventArgs(node, affiliatedNodes));
    }

    private void OnPreviewLayoutOrientationChanged() { PreviewLayoutOrientationChanged?.Invoke(this, EventArgs.Empty); }

    private void OnPreviewPrecedentNodesExpanded (DiagramEquationNodeViewModel node, IList<DiagramEquationNodeViewModel> affiliatedNodes)
    {
        Validator.Validate(node,           nameof(node));
        Validator.Validate(affiliatedNodes, nameof(affiliatedNodes));
        PreviewPrecedentNodesExpanded?.Invoke(this, new DiagramEquationNodeFoldingEventArgs(node, affiliatedNodes));
    }

    private static IEnumerable<IEquationNode> Precedents (DiagramEquationNodeViewModel diagramEquationNodeViewModel)
    {
        Validator.Validate(diagramEquationNodeViewModel, nameof(diagramEquationNodeViewModel));
        return Precedents(diagramEquationNodeViewModel.UnderlyingEquationNodeViewModel.Model);
    }

    private static IEnumerable<IEquationNode> Precedents (IEquationNode equationNode)
    {
        Validator.Validate(equationNode, nameof(equationNode));
        return equationNode.Precedents.Where(BuiltInTimeNodeFilter);
    }

    /// <summary>
    /// Hides the branch below node on that side using node's expanded flag as it stands when the
    /// event arrives, updates graph visibility once for the whole change, then raises the collapsed
    /// event with the nodes whose flag changed.
    /// </summary>
    private void ReferencedNodesCollapsed (DiagramEquationNodeViewModel node, ReferenceType referenceType)
    {
        Validator.Validate(node, nameof(node));
        if ((referenceType != ReferenceType.Precedent) &&
            (referenceType != ReferenceType.Dependent))
        {
            throw new ArgumentException();
        }

        IList<DiagramEquationNodeViewModel> filteredNodes = FilterAffiliatedNodes(node, referenceType);
        UpdateGraphNodeVisibility();
        if (referenceType == ReferenceType.Precedent)
        {
            OnPrecedentNodesCollapsed(node, filteredNodes);
        }
        else
        {
            OnDependentNodesCollapsed(node, filteredNodes);
        }
    }

    /// <summary>
    /// The first expansion of a side adds the not-yet-shown references linked into node's list,
    /// subscribes to and appends each new node, and extends the graph without clearing it. A later
    /// expansion of that side only unhides the existing branch. node is recorded as expanded only
    /// when nodes were added for it, so an expansion that adds nothing takes the first path again
    /// next time.
    /// </summary>
    private void ReferencedNodesExpanded (DiagramEquationNodeViewModel node, ReferenceType referenceType)
    {
        IList<DiagramEquationNodeViewModel> referencedNodes = null;
        IList<DiagramEquationNodeViewModel> newRootNodes    = new List<DiagramEquationNodeViewModel>();
        IList<DiagramEquationNodeViewModel> emptyList       = new List<DiagramEquationNodeViewModel>();
        Validator.Validate(node, nameof(node));
        if ((referenceType is not ReferenceType.Precedent) && (referenceType is not ReferenceType.Dependent))
        {
            throw new ArgumentException();
        }

        // referencedNodes stays null for a repeat expansion, which sends the method down the
        // unhide path below.
        if (referenceType == ReferenceType.Precedent && !_previouslyExpandedForPrecedents.Contains(node))
        {
            referencedNodes = node.PrecedentNodes;
        }
        else if (referenceType == ReferenceType.Dependent && !_previouslyExpandedForDependents.Contains(node))
        {
            referencedNodes = node.DependentNodes;
        }

        if (referenceType == ReferenceType.Precedent)
        {
            OnPreviewPrecedentNodesExpanded(node, emptyList);
        }
        else
        {
            OnPreviewDependentNodesExpanded(node, emptyList);
        }

        if (referencedNodes != null)
        {
            // The linked reference list is the set to add, with jump 0 and limit 0, so only node's
            // direct references become visible; their own references are linked for a later
            // expansion.
            newRootNodes = AddNearbyEquationNodes(_underlyingNodesHashSet, node, _dataModelToDiagramEquationNodeViewModelMap, _dataModelToEquationNodeViewModelMap, _previouslyExpandedForPrecedents, _previouslyExpandedForDependents, referencedNodes, referenceType, _mainWindowViewModel.CachedKanBanViewModel, 0, JumpsOnReferencedNodesExpanded);
            foreach (DiagramEquationNodeViewModel diagramEquationNodeViewModel in newRootNodes)
            {
                // The new nodes are already in _underlyingNodesHashSet through AddEquationNode;
                // appending them here keeps consumers in step, and subscribing lets them raise
                // their own folding events.
                SubscribeToFoldingEvents(diagramEquationNodeViewModel);
                _nodesObservableCollectionForConsumers.Add(diagramEquationNodeViewModel);
            }

            // Incremental: existing graph nodes stay, new ones get the initial size,
            // CreateGraphEdges runs again for every node in the collection, and visibility is
            // recomputed.
            RefreshGraph(_graph, _nodesReadOnlyCollectionWrapperForConsumers, _dataModelToDiagramEquationNodeViewModelMap, false);
        }
        else
        {
            // Repeat expansion: the branch is unhidden from node's current flag, and graph
            // visibility is refreshed once.
            FilterAffiliatedNodes(node, referenceType);
            UpdateGraphNodeVisibility();
        }

        // Reports the newly added nodes, an empty list when this was a repeat expansion.
        if (referenceType == ReferenceType.Precedent)
        {
            OnPrecedentNodesExpanded(node, newRootNodes);
        }
        else
        {
            OnDependentNodesExpanded(node, newRootNodes);
        }
    }

    /// <summary>
    /// With no seed, BuildNodesCollection uses the project's selection if any, else the whole
    /// model.
    /// </summary>
    public void Refresh()
    {
        RefreshCore(null);
    }

    public void Refresh (IEnumerable<IEquationNode> initialNodesToDiagram)
    {
        Validator.Validate(initialNodesToDiagram, false, false, nameof(initialNodesToDiagram));
        RefreshCore(initialNodesToDiagram);
    }

    /// <summary>
    /// Order matters: the nodes are rebuilt first, then the graph is cleared and rebuilt from the
    /// new collection, and only then is GraphRefreshed raised, so handlers see the finished graph.
    /// </summary>
    private void RefreshCore (IEnumerable<IEquationNode> initialNodesToDiagram)
    {
        if (initialNodesToDiagram != null)
        {
            try
            {
                Validator.Validate(initialNodesToDiagram, false, false, nameof(initialNodesToDiagram));
            }
            catch (ArgumentException ex)
            {
                // The failure is reported and the method returns before any state is cleared,
                // leaving the previous diagram as it was.
                Telemetry.SubmitIssue("Could not draw the diagram");
                Telemetry.SubmitException(ex);
                return;
            }
        }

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
        RefreshGraph(_graph, _nodesReadOnlyCollectionWrapperForConsumers, _dataModelToDiagramEquationNodeViewModelMap, true);
        OnGraphRefreshed();
    }

    /// <summary>
    /// A full refresh clears the graph first; an expansion keeps it and BuildGraph only adds what
    /// is missing. Visibility is recomputed afterwards either way, so new graph nodes take their
    /// IsFilteredOut flag.
    /// </summary>
    private void RefreshGraph (
        Diagram.Model.DiagramGraph                graph,
        ReadOnlyObservableCollection<DiagramEquationNodeViewModel> nodes,
        IDictionary<IEquationNode, DiagramEquationNodeViewModel> dataModelToDiagramEquationNodeViewModelMap,
        bool                                                clearAllExistingGraphItems)
    {
        Validator.Validate(graph,                       nameof(graph));
        Validator.Validate(nodes,                       nameof(nodes));
        Validator.Validate(dataModelToDiagramEquationNodeViewModelMap, nameof(dataModelToDiagramEquationNodeViewModelMap));
        if (clearAllExistingGraphItems)
        {
            graph.Clear();
        }

        BuildGraph(graph, nodes, dataModelToDiagramEquationNodeViewModelMap);
        UpdateGraphNodeVisibility();
    }

    /// <summary>
    /// Rebuilds all node state from scratch. Handlers are detached from the old nodes before the
    /// collection holding them is cleared. Clearing both maps means every node gets a new diagram
    /// view model, and equation view models are looked up again from the KanBan view model. After
    /// the build the set is copied into the collection in the set's enumeration order, and handlers
    /// are attached last, so flags set during the build reach no handler of this class.
    /// </summary>
    private void RefreshNodes (
        HashSet<DiagramEquationNodeViewModel>                    nodes,
        ObservableCollection<DiagramEquationNodeViewModel>       nodesObservableCollectionForConsumers,
        IEnumerable<IEquationNode>                               initialNodesToDiagram,
        IDictionary<IEquationNode, DiagramEquationNodeViewModel> dataModelToDiagramEquationNodeViewModelMap,
        IDictionary<IEquationNode, EquationNodeViewModel>        dataModelToEquationNodeViewModelMap,
        HashSet<DiagramEquationNodeViewModel>                    previouslyExpandedForPrecedents,
        HashSet<DiagramEquationNodeViewModel>                    previouslyExpandedForDependents,
        IProject                                                 dataModel,
        MainWindowViewModel                                      mainWindowViewModel)
    {
        Validator.Validate(nodes,                                       nameof(nodes));
        Validator.Validate(nodesObservableCollectionForConsumers,       nameof(nodesObservableCollectionForConsumers));
        if (initialNodesToDiagram != null)
        {
            Validator.Validate(initialNodesToDiagram, false, false, nameof(initialNodesToDiagram));
        }

        Validator.Validate(dataModelToDiagramEquationNodeViewModelMap, nameof(dataModelToDiagramEquationNodeViewModelMap));
        Validator.Validate(dataModelToEquationNodeViewModelMap,        nameof(dataModelToEquationNodeViewModelMap));
        Validator.Validate(previouslyExpandedForPrecedents,            nameof(previouslyExpandedForPrecedents));
        Validator.Validate(previouslyExpandedForDependents,            nameof(previouslyExpandedForDependents));
        Validator.Validate(dataModel,                                  nameof(dataModel));
        Validator.Validate(mainWindowViewModel,                        nameof(mainWindowViewModel));
        UnsubscribeFromFoldingEvents(nodesObservableCollectionForConsumers);
        previouslyExpandedForPrecedents.Clear();
        previouslyExpandedForDependents.Clear();
        dataModelToEquationNodeViewModelMap.Clear();
        dataModelToDiagramEquationNodeViewModelMap.Clear();
        nodesObservableCollectionForConsumers.Clear();
        nodes.Clear();
        BuildNodesCollection(nodes, initialNodesToDiagram, dataModelToDiagramEquationNodeViewModelMap, dataModelToEquationNodeViewModelMap, previouslyExpandedForPrecedents, previouslyExpandedForDependents, dataModel, mainWindowViewModel);
        foreach (DiagramEquationNodeViewModel diagramEquationNodeViewModel in nodes)
        {
            nodesObservableCollectionForConsumers.Add(diagramEquationNodeViewModel);
        }

        SubscribeToFoldingEvents(nodesObservableCollectionForConsumers);
    }

    /// <summary>
    /// Attaches the five handlers; RefreshNodes and Dispose pair this with
    /// UnsubscribeFromFoldingEvents before a node is dropped.
    /// </summary>
    private void SubscribeToFoldingEvents (DiagramEquationNodeViewModel node)
    {
        Validator.Validate(node, nameof(node));
        node.DependentsCollapsed  += DiagramEquationNodeViewModel_DependentsCollapsed;
        node.DependentsExpanded   += DiagramEquationNodeViewModel_DependentsExpanded;
        node.IsFilteredOutChanged += DiagramEquationNodeViewModel_IsFilteredOutChanged;
        node.PrecedentsCollapsed  += DiagramEquationNodeViewModel_PrecedentsCollapsed;
        node.PrecedentsExpanded   += DiagramEquationNodeViewModel_PrecedentsExpanded;
    }

    private void SubscribeToFoldingEvents (ObservableCollection<DiagramEquationNodeViewModel> nodes)
    {
        Validator.Validate(nodes, nameof(nodes));
        foreach (DiagramEquationNodeViewModel node in nodes)
        {
            SubscribeToFoldingEvents(node);
        }
    }

    /// <summary>
    /// Makes each graph node visible exactly when its view model is not filtered out; the Tag of
    /// every graph node is cast to DiagramEquationNodeViewModel, matching the objects BuildGraph
    /// passes to AddNode.
    /// </summary>
    private void UpdateGraphNodeVisibility()
    {
        foreach (DiagramNode graphNode in _graph.Nodes)
        {
            graphNode.IsVisible = !((DiagramEquationNodeViewModel)graphNode.Tag).IsFilteredOut;
        }
    }

    /// <summary>
    /// Always creates a new diagram view model and records it; callers call this only after a
    /// failed lookup, so the map never meets an existing key here.
    /// </summary>
    private static DiagramEquationNodeViewModel UpdateMap (IDictionary<IEquationNode, DiagramEquationNodeViewModel> dataModelToDiagramEquationNodeViewModelMap, IEquationNode equationNode, EquationNodeViewModel underlyingEquationNodeViewModel)
    {
        Validator.Validate(dataModelToDiagramEquationNodeViewModelMap, nameof(dataModelToDiagramEquationNodeViewModelMap));
        Validator.Validate(equationNode,                               nameof(equationNode));
        Validator.Validate(underlyingEquationNodeViewModel,            nameof(underlyingEquationNodeViewModel));
        var result = CreateDiagramEquationNodeViewModel(underlyingEquationNodeViewModel);
        UpdateMapCore(dataModelToDiagramEquationNodeViewModelMap, equationNode, result);
        return result;
    }

    /// <summary>
    /// Asks the KanBan view model for the node's view model and records it. The result is cast to
    /// EquationNodeViewModel, so a view model of another type throws InvalidCastException; a null
    /// result is returned as is, and callers treat null as a node to skip.
    /// </summary>
    private static EquationNodeViewModel UpdateMap (IDictionary<IEquationNode, EquationNodeViewModel> dataModelToEquationNodeViewModelMap, IEquationNode equationNode, KanBanViewModel kanBanViewModel)
    {
        Validator.Validate(dataModelToEquationNodeViewModelMap, nameof(dataModelToEquationNodeViewModelMap));
        Validator.Validate(equationNode,                        nameof(equationNode));
        Validator.Validate(kanBanViewModel,                     nameof(kanBanViewModel));
        var result = (EquationNodeViewModel)kanBanViewModel.TryFindViewModel(equationNode);
        UpdateMapCore(dataModelToEquationNodeViewModelMap, equationNode, result);
        return result;
    }

    /// <summary>
    /// Adds an entry only when map, key and value all pass the checks; when a check throws
    /// ArgumentNullException it is reported to telemetry with the node's name and nothing is added.
    /// A key already in the map still makes Add throw.
    /// </summary>
    private static void UpdateMapCore<TValue> (IDictionary<IEquationNode, TValue> map, IEquationNode equationNode, TValue value)
    {
        try
        {
            Validator.Validate(map,          nameof(map));
            Validator.Validate(equationNode, nameof(equationNode));
            Validator.Validate(value,        nameof(value));
        }
        catch (ArgumentNullException ex)
        {
            Telemetry.SubmitIssue(ex.Message, equationNode?.Name);
            return;
        }

        map.Add(equationNode, value);
    }

    /// <summary>
    /// Detaches the five handlers added by SubscribeToFoldingEvents, so a dropped node can no
    /// longer call back into this instance.
    /// </summary>
    private void UnsubscribeFromFoldingEvents (DiagramEquationNodeViewModel node)
    {
        Validator.Validate(node, nameof(node));
        node.DependentsCollapsed  -= DiagramEquationNodeViewModel_DependentsCollapsed;
        node.DependentsExpanded   -= DiagramEquationNodeViewModel_DependentsExpanded;
        node.IsFilteredOutChanged -= DiagramEquationNodeViewModel_IsFilteredOutChanged;
        node.PrecedentsCollapsed  -= DiagramEquationNodeViewModel_PrecedentsCollapsed;
        node.PrecedentsExpanded   -= DiagramEquationNodeViewModel_PrecedentsExpanded;
    }

    private void UnsubscribeFromFoldingEvents (ObservableCollection<DiagramEquationNodeViewModel> nodes)
    {
        Validator.Validate(nodes, nameof(nodes));
        foreach (DiagramEquationNodeViewModel node in nodes)
        {
            UnsubscribeFromFoldingEvents(node);
        }
    }
}

/*
 * Builds the Focus mode display around one focused equation node. Setting FocusedNode clears and
 * refills three columns (precedents, the focused node, dependents), the captions and the links
 * between them, then sizes the canvas and places every node and caption. The three
 * ObservableCollections are shared by reference with a FocusGridAccessor, which the arrow-key
 * commands use to move the project selection between neighbouring cells. Project events for
 * formula updates and node removal rebuild the view or pick a replacement focus, and fall back to
 * Kanban mode when nothing is left. Positions are only computed when a host UIElement is set.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Dynamic;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;
using ModelMaker;
using FenbeRo;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.CommandWpf;
using UINext.Services.VmServiceProvider;
using ModelMaker.ViewServiceProvider;
using UINext.Compatibility;

namespace UINext.ViewModels;

/// <summary>
/// The ViewModel for Focus mode: shows the focused node together with its precedents and dependents.
/// </summary>
public class FocusViewViewModel
    : ViewModelBase, IViewModelFinder, IFocusVmServiceProvider
{
    #region Events

    /// <summary>
    /// Event raised when Focus mode is shown.
    /// </summary>
    public event EventHandler SwitchedTo;

    #endregion

    #region bindings

    /// <summary>
    /// ranIntroAnimations is passed by ref to the storyboard setup in FocusNodeCore, so that call
    /// can record across rebuilds whether the intro animations have already run.
    /// </summary>
    private IProject project;
    private EquationNodeViewModel focusedNode;
    private double canvasWidth = 800;
    private double canvasHeight = 600;
    private bool ranIntroAnimations;

    #endregion

    #region parent viewmodels

    public MainWindowViewModel MainWindowViewModel { get; private set; }

    #endregion

    #region public API

    public IProject Project
    {
        get => project;
        set => Set(nameof(Project), ref project, value);
    }

    public double CanvasWidth
    {
        get => canvasWidth;
        set => Set(nameof(CanvasWidth), ref canvasWidth, value);
    }

    /// <summary>
    /// The key handlers go through the Navigate* commands rather than the private Move methods, so
    /// the same RelayCommand instances serve both key presses and bindings.
    /// </summary>
    public void OnLeftKeyPressed()
    {
        NavigateLeftCommand.Execute(null);
    }

    public void OnDownKeyPressed()
    {
        NavigateDownCommand.Execute(null);
    }

    public void OnRightKeyPressed()
    {
        NavigateRightCommand.Execute(null);
    }

    public void OnUpKeyPressed()
    {
        NavigateUpCommand.Execute(null);
    }

    /// <summary>
    /// Focuses on the last selected equation node, if there is one.
    /// </summary>
    public void FocusOnSelectedNode()
    {
        // SelectLastEquationNode may shrink a multi-selection to its last item first; nothing is
        // focused when what remains is not an equation node.
        if (SelectLastEquationNode() is IEquationNode selectedEqnNode)
        {
            FocusIEquationNode(selectedEqnNode);
        }
    }

    public double CanvasHeight
    {
        get => canvasHeight;
        set => Set(nameof(CanvasHeight), ref canvasHeight, value);
    }

    /// <summary>
    /// The uniform rendering scale of our entire canvas. Currently not used.
    /// </summary>
    public virtual double Scale
    {
        get => scale;
        set => Set(nameof(Scale), ref scale, value);
    }

    /// <summary>
    /// Gets or sets the focused node.
    /// </summary>
    public EquationNodeViewModel FocusedNode
    {
        get => focusedNode;
        // Only a different reference triggers a rebuild, so a caller that wants to refresh the
        // same model must create a new EquationNodeViewModel, as FocusIEquationNode and the
        // node-removal handler do. FocusNodeCore runs before the change notification, so listeners
        // see the columns already rebuilt.
        set
        {
            if (focusedNode != value)
            {
                focusedNode = value;
                this.FocusNodeCore(this.showUltimatePrecedents);
                this.RaisePropertyChanged(() => this.FocusedNode);
            }
        }
    }

    /// <summary>
    /// This is a hack to get our ApplyTemplate call to initialize fonts prior to measuring the RenderedWidth and RenderedHeight properties
    /// of our nodes.
    /// </summary>
    public UIElement HACK_HostContainer { get; set; }

    /// <summary>
    /// A collection holding the single focused EquationNodeViewModel.
    /// </summary>
    public ObservableCollection<EquationNodeViewModel> Focused { get; set; }

    /// <summary>
    /// Holds one link per displayed precedent or dependent and is rebuilt by FocusNodeCore;
    /// precedent links run from the precedent to the focused node, dependent links from the focused
    /// node to the dependent.
    /// </summary>
    public ObservableCollection<LinkViewModel> Links { get; private set; } = new ObservableCollection<LinkViewModel>();

    /// <summary>
    /// A backed collection representing all of an equation node's UltimatePrecedents.
    /// </summary>
    public ObservableCollection<EquationNodeViewModel> Precedents { get; set; }

    /// <summary>
    /// A backed collection representing all of an equations node's Dependents.
    /// </summary>
    public ObservableCollection<EquationNodeViewModel> Dependents { get; set; }

    /// <summary>
    /// Holds three CollectionContainers in Precedents, Focused, Dependents order, re-added after
    /// every Clear in FocusNodeCore; HACK_InitializeBounds walks it to size every node.
    /// </summary>
    public CompositeCollection Nodes { get; set; }

    /// <summary>
    /// The captions drawn next to the nodes, like Focus, Precedents, and Dependents.
    /// </summary>
    public ObservableCollection<CaptionViewModel> Captions { get; set; }

    /// <summary>
    /// A map from EquationNodeViewModels to their captions, so we can compute positions.
    /// It is a dictionary from object so that captions may be arbitrary things that are not model objects.
    ///
    /// Example usage: CaptionMap[someEquationNodeViewModel] => a Caption you want to post rendering offset info about.
    /// </summary>
    public Dictionary<object, CaptionViewModel> CaptionMap { get; set; }

    /// <summary>
    /// Commands are created once in the constructor; FocusNodeCommand ignores a node whose model is
    /// already focused.
    /// </summary>
    public RelayCommand<IEquationNode> FocusNodeCommand { get; set; }

    /// <summary>
    /// Column headings (Precedents, Focus, Dependents) use HeadingForeground, while the per-group
    /// captions use CaptionForeground.
    /// </summary>
    [ThreadStatic]
    public static readonly SolidColorBrush HeadingForeground = new SolidColorBrush(Colors.White);

    [ThreadStatic]
    public static readonly SolidColorBrush CaptionForeground =
        new SolidColorBrush(Color.FromArgb(255, 220, 220, 220));

    /// <summary>
    /// OB style raw navigation, switching focus from one node to another.
    /// </summary>
    public RelayCommand NavigateToFocusedNodeCommand { get; set; }

    /// <summary>
    /// Each navigation command calls Navigate with a one-step delta; the accessor clamps the target
    /// cell, so moving left from a precedent stays in that column and moving down from the last row
    /// stays on it.
    /// </summary>
    public RelayCommand NavigateLeftCommand { get; set; }
    public RelayCommand NavigateRightCommand { get; set; }
    public RelayCommand NavigateUpCommand { get; set; }
    public RelayCommand NavigateDownCommand { get; set; }
    public RelayCommand DeleteFocusedNodeCommand { get; set; }

    #endregion

    #region appearance settings

    /// <summary>
    /// Layout values read by Arrange and GetColumnHeight. With the defaults the content spans 3 ×
    /// 250 + 2 × 125 = 1000 units across.
    /// </summary>
    public double ColumnWidth = 250;
    public double ColumnHorizontalMargin = 125;
    public double ItemVerticalMargin = 30;

    private double scale = 1;
    /// <summary>
    /// gridAccessor refers to the same Precedents, Focused and Dependents instances created in the
    /// constructor, so it sees every refill; assigning a new collection to one of those properties
    /// would leave the accessor on the old instance.
    /// </summary>
    private FocusGridAccessor gridAccessor;
    private readonly bool showUltimatePrecedents;

    #endregion

    public FocusViewViewModel(MainWindowViewModel mainWindowViewModel, IProject project, bool showUltimatePrecedents)
    {
        // The looked-up service is discarded here; DeleteNode fetches it again when it needs it.
        _ = ModelMaker.ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>();

        MainWindowViewModel = mainWindowViewModel;
        Project = project;
        this.showUltimatePrecedents = showUltimatePrecedents;

        // WeakEventManager holds these handlers weakly, so subscribing does not keep this view
        // model alive through the project. project.Nodes is cast to INotifyCollectionChanged, so a
        // Nodes collection without that interface throws InvalidCastException here.
        WeakEventManager<IProject, System.EventArgs>.AddHandler(project, "SelectedEquationNodeFormulaUpdated", Project_SelectedEquationNodeFormulaUpdated);
        WeakEventManager<INotifyCollectionChanged, NotifyCollectionChangedEventArgs>.AddHandler((INotifyCollectionChanged)project.Nodes, "CollectionChanged", Project_Nodes_CollectionChanged);

        Focused = new ObservableCollection<EquationNodeViewModel>();
        Precedents = new ObservableCollection<EquationNodeViewModel>();
        Dependents = new ObservableCollection<EquationNodeViewModel>();
        Nodes = new CompositeCollection();

        Captions = new ObservableCollection<CaptionViewModel>();
        CaptionMap = new Dictionary<object, CaptionViewModel>();

        // The argument order fixes the grid indices used by Navigate: column 0 is precedents, 1
        // the focused node, 2 dependents.
        gridAccessor = new FocusGridAccessor(this.Precedents, this.Focused,
            this.Dependents);

        FocusNodeCommand = new GalaSoft.MvvmLight.CommandWpf.RelayCommand<IEquationNode>(FocusNode);
        NavigateToFocusedNodeCommand = new RelayCommand(NavigateToFocusedNode);
        NavigateLeftCommand = new RelayCommand(MoveLeft);
        NavigateRightCommand = new RelayCommand(MoveRight);
        NavigateUpCommand = new RelayCommand(MoveUp);
        NavigateDownCommand = new RelayCommand(MoveDown);
        DeleteFocusedNodeCommand = new RelayCommand(DeleteNode);
    }

    private void NavigateToFocusedNode()
    {
        var selectedEqnNode = SelectLastEquationNode();

        if (selectedEqnNode is not null)
        {
            FocusIEquationNode(selectedEqnNode);
        }
    }

    private void MoveLeft()
    {
        NavigateLeft();
    }

    private void MoveRight()
    {
        NavigateRight();
    }

    private void MoveUp()
    {
        NavigateUp();
    }

    private void MoveDown()
    {
        NavigateDown();
    }

    private void DeleteNode()
    {
        // selection stays No unless the user confirms deleting the focused node; that Yes is
        // checked again after the delete to decide whether to leave Focus mode.
        MessageBoxResult selection = MessageBoxResult.No;

        var node = SelectLastEquationNode();

        if (node is not null)
        {
            // The selected node counts as the focused one when its Name equals the focused view
            // model's Name.
            if (node.Name == FocusedNode.Name)
            {
                selection = MessageBox.Show(
                    "If you delete the node that you are focused on, Openbox will leave focus mode. " +
                    "Are you sure?", "Warning", MessageBoxButton.YesNo);

                if (selection == MessageBoxResult.No)
                {
                    return;
                }
            }

            IModelMakerBridgeService modelMakerService
                = ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>();
            modelMakerService.CreateCommand("DeleteCommand").Execute(node);

            if (selection == MessageBoxResult.Yes)
            {
                // Switching to Kanban only follows a confirmed delete of the focused node;
                // deleting a neighbour leaves the view mode alone.
                this.MainWindowViewModel.CurrentViewMode = ViewMode.Kanban;
            }
        }
    }

    internal void TellEveryoneSwitchingToFocusMode()
    {
        // Subscribers are added and removed through Context_SwitchedTo.
        this.SwitchedTo?.Invoke(this, new EventArgs());
    }

    /// <summary>
    /// Only replace focused node, if we actually were using a different node.
    /// </summary>
    /// <param name="node"></param>
    private void FocusNode(IEquationNode node)
    {
        // Comparing models avoids rebuilding every column when the focused node is chosen again;
        // FocusedNode must be non-null here, or reading Model throws.
        if (FocusedNode.Model == node)
        {
            return;
        }

        FocusedNode = new EquationNodeViewModel(node, this);
    }

    /// <summary>
    /// This event is raised when an EquationNode's formula is changed.
    /// </summary>
    private void Project_SelectedEquationNodeFormulaUpdated(object sender, System.EventArgs args)
    {
        // A formula change can alter precedents and dependents, so the focused model is refocused
        // through a fresh view model, which forces FocusNodeCore to rebuild.
        if (this.FocusedNode is not null)
        {
            var _ = this.FocusedNode.Model;

            if (_ is not null)
            {
                this.FocusIEquationNode(_);
            }
        }
    }

    /// <summary>
    /// This event is raised when an EquationNode is deleted.
    /// </summary>
    private void Project_Nodes_CollectionChanged(object sender, NotifyCollectionChangedEventArgs args)
    {
        // Only Remove is handled; adds, replaces, moves and resets leave the view unchanged.
        switch (args.Action)
        {
            case NotifyCollectionChangedAction.Remove:
                if (this.FocusedNode is null)
                {
                    return;
                }

                //Get model.
                var model = this.FocusedNode.Model;

                //See if any of the IEquationNodes were deleted here.
                if (this.Project.Nodes.Contains(model) is false)
                {
                    // The focused node itself was removed. Focus moves to the first displayed
                    // precedent, else the first displayed dependent, both taken from the columns
                    // built before the removal; with neither, focus clears and the window returns
                    // to Kanban.
                    var replacement = this.TryGetFirstPrecedentOrDependent();

                    if (replacement is not null)
                    {
                        this.FocusedNode = new EquationNodeViewModel(replacement, this);
                        return;
                    }

                    this.FocusedNode = null;
                    this.MainWindowViewModel.CurrentViewMode = ViewMode.Kanban;
                }
                else
                {
                    // Another node was removed; a new view model for the same model passes the
                    // reference check in FocusedNode, so the columns are rebuilt without the
                    // removed neighbour.
                    var node = new EquationNodeViewModel(model, this);
                    this.FocusedNode = node; //Cause a refresh
                }

                break;
        }
    }

    private IEquationNode TryGetFirstPrecedentOrDependent()
    {
        // Precedents are tried before Dependents; these hold the visible neighbours added by
        // AddPrecedents and AddDependents, and null comes back when both are empty.
        var result = this.Precedents.FirstOrDefault()?.Model;

        if (result is null)
        {
            result = this.Dependents.FirstOrDefault()?.Model;
        }

        return result;
    }

    private void NavigateLeft()
    {
        Navigate(-1, 0);
    }

    private void NavigateRight()
    {
        Navigate(1, 0);
    }

    private void NavigateUp()
    {
        Navigate(0, -1);
    }

    private void NavigateDown()
    {
        Navigate(0, 1);
    }

    private void Navigate(int columnDelta, int rowDelta)
    {
        // Navigation acts on the selection, not on FocusedNode: it finds the selected node's cell,
        // reads the neighbouring cell and moves the Selected flag there. If the selected node is
        // in no column, nothing changes. Example: the second precedent at (0, 1) with Right
        // targets (1, 1), which clamps to row 0, the focused node.
        IEquationNode lastSel = this.SelectLastEquationNode();

        if (this.gridAccessor.FindEquationNode(lastSel, out int iCOld, out int iROld))
        {
            EquationNodeViewModel newVm = this.gridAccessor[iCOld + columnDelta,
                iROld + rowDelta];

            if (newVm is not null && newVm != lastSel)
            {
                lastSel.Selected = false;
                newVm.Selected = true;
            }
        }
    }

    private IEquationNode SelectLastEquationNode()
    {
        // With more than one item selected, only the last is kept, so the later steps work from a
        // single node; the result is null when the selection is empty or its item is not an
        // IEquationNode.
        if (this.Project?.Selection.Count > 1)
        {
            INode lastSel = Project.Selection.Last();

            this.Project.Selection.DeselectAllItems();

            this.Project.Selection.Add(lastSel);
        }

        var _ = this.Project.Selection.FirstOrDefault() as IEquationNode;

        return _;
    }

    #region Node Focusing

    /// <summary>
    /// Changes the focused node to another entirely different script node.
    /// </summary>
    /// <param name="equationNode"></param>
    public void FocusIEquationNode(IEquationNode equationNode)
    {
        // A new view model is created even for the current model, so this call always rebuilds the
        // columns.
        var node = new EquationNodeViewModel(equationNode, this);
        this.FocusedNode = node;
    }

    private void FocusNodeCore(bool showUltimatePrecs)
    {
        // Everything derived from the previous focus is cleared first; CaptionMap must be empty
        // because AddHeading and AddGroupCaptions use Dictionary.Add, which throws on a repeated
        // key.
        this.Focused.Clear();
        this.Precedents.Clear();
        this.Dependents.Clear();
        this.Nodes.Clear();
        this.Captions.Clear();
        this.CaptionMap.Clear();
        this.Links.Clear();

        // This runs before the null check because TryFormatNodeViewModel handles null itself; with
        // a null focus the columns stay empty and only the empty containers are added.
        this.TryFormatNodeViewModel(this.FocusedNode);

        if (this.FocusedNode is not null)
        {
            this.Focused.Add(this.FocusedNode);

            this.AddPrecedents(showUltimatePrecs);
            this.AddDependents();
        }

        // The order matters: captions need the filled columns, and HACK_InitializeBounds calls
        // Arrange, which looks captions up in CaptionMap.
        this.Nodes.Add(new CollectionContainer() { Collection = this.Precedents });
        this.Nodes.Add(new CollectionContainer() { Collection = this.Focused });
        this.Nodes.Add(new CollectionContainer() { Collection = this.Dependents });
        this.AddCaptions();

        //For hack initialization
        this.HACK_InitializeBounds(this.HACK_HostContainer);

        //Conditionally run node entrance intro animations, once.
        var viewSVP = new FocusViewServiceProvider();
        viewSVP.TrySetupGridChildrenStoryboards(this.HACK_HostContainer, ref this.ranIntroAnimations);
    }

    private void AddCaptions()
    {
        if (this.FocusedNode is null)
        {
            return;
        }

        // Each non-empty column gets a heading keyed by the collection itself, which ArrangeColumn
        // looks up, followed by one caption per root group.
        if (Precedents.Count > 0)
        {
            AddHeading("Precedents", Precedents);

            AddGroupCaptions(Precedents);
        }

        if (Focused.Count > 0)
        {
            AddHeading("Focus", Focused);

            AddGroupCaptions(Focused);
        }

        if (Dependents.Count > 0)
        {
            AddHeading("Dependents", Dependents);

            AddGroupCaptions(Dependents);
        }
    }

    private void AddGroupCaptions(IEnumerable<EquationNodeViewModel> nodeViewModels)
    {
        // groups records which RootGroupName values already have a caption, so only the first node
        // of each group is keyed in CaptionMap, and GetColumnHeight and ArrangeColumn reserve
        // space above that node. Example: nodes in groups A, A, B give captions on the first and
        // third nodes.
        var groups = new HashSet<string>();
        foreach (var vm in nodeViewModels)
        {
            if (!groups.Contains(vm.RootGroupName))
            {
                var x = new CaptionViewModel()
                {
                    Text = vm.RootGroupName,
                    Foreground = CaptionForeground
                };
                CaptionMap.Add(vm, x);
                Captions.Add(x);
                groups.Add(vm.RootGroupName);
            }
        }
    }

    private void AddHeading(string text, object captionMapKey)
    {
        // Headings are larger than the default size of 12 and are keyed by an arbitrary object,
        // here a column collection.
        var caption = new CaptionViewModel()
        {
            Text = text,
            Foreground = HeadingForeground,
            FontSize = 15,
            FontWeight = FontWeights.Regular
        };
        Captions.Add(caption);
        CaptionMap.Add(captionMapKey, caption);
    }

    #endregion

    #region layout and bounds

    /// <summary>
    /// Extra steps are needed here to pick-up bounds since Focus ViewModels are not actually shown in a UI.
    /// </summary>
    /// <param name="element"></param>
    public void HACK_InitializeBounds(UIElement element)
    {
        foreach (var _ in this.Nodes)
        {
            if (_ is CollectionContainer xCC)
            {
                // Every node in all three columns gets the column width before layout, so layout
                // runs with the width that Arrange assumes for each column.
                foreach (var child in (IEnumerable<EquationNodeViewModel>)xCC.Collection)
                {
                    child.Width = this.ColumnWidth;
                }
            }
        }

        //Proceed to do the layout.
        if (element == null)
        {
            // Without a host element no layout or positioning happens, although the widths above
            // are still set.
            return;
        }

        try
        {
            // UpdateLayout forces a synchronous layout pass before Arrange reads the rendered
            // sizes; any exception is reported to telemetry and swallowed, which leaves positions
            // as they were.
            element.UpdateLayout();

            Arrange(element);
        }
        catch (Exception ex)
        {
            Telemetry.SubmitException(ex);
        }
    }

    private void TryFormatNodeViewModel(EquationNodeViewModel nodeViewModel)
    {
        if (nodeViewModel == null)
        {
            return;
        }

        nodeViewModel.Width = ColumnWidth;
    }

    private IEnumerable<IGrouping<string, IEquationNode>> GetNodesByRootGroup(IList<IEquationNode> nodes)
    {
        return nodes.GroupBy(n => UltParentOrDefault(n));
    }

    private static string UltParentOrDefault(IEquationNode pNode)
    {
        // Nodes without an ultimate parent group are grouped under "Unallocated".
        return pNode.UltimateParentGroup == null ? "Unallocated" : pNode.UltimateParentGroup.Name;
    }

    private void AddPrecedents(bool addUltimatePrecedents)
    {
        List<IEquationNode> pNodes;

        // The constructor flag chooses between the full UltimatePrecedents set, copied into a
        // list, and the direct Precedents list.
        if (addUltimatePrecedents)
        {
            pNodes = focusedNode.Model.UltimatePrecedents().ToList();
        }
        else
        {
            pNodes = focusedNode.Model.Precedents;
        }

        // Grouping by root group keeps the nodes of one group next to each other, so
        // AddGroupCaptions can caption a group once at its first node; hidden nodes are dropped
        // after grouping.
        var y = GetNodesByRootGroup(pNodes);

        foreach (var x in y)
        {
            foreach (var pNode in x.Where(p => p.Visible))
            {
                var node = new EquationNodeViewModel(pNode, this);
                // Neighbour nodes are read-only and centred on their own model, and each gets a
                // link ending at the focused node.
                node.IsReadOnly = true;
                node.CenteredModel = node.Model;
                TryFormatNodeViewModel(node);
                Precedents.Add(node);

                var link = new LinkViewModel();
                link.Start = node;
                link.End = FocusedNode;

                Links.Add(link);
            }
        }
    }

    private void AddDependents()
    {
        // Dependents go through the same steps as AddPrecedents, using the direct Dependents list,
        // with links running from the focused node outward.
        var depsGrouped = GetNodesByRootGroup(focusedNode.Model.Dependents);

        foreach (var grp in depsGrouped)
        {
            foreach (var dpn in grp.Where(d => d.Visible))
            {
                var node = new EquationNodeViewModel(dpn, this);
                node.IsReadOnly = true;
                node.CenteredModel = node.Model;
                TryFormatNodeViewModel(node);
                Dependents.Add(node);

                var link = new LinkViewModel();
                link.Start = FocusedNode;
                link.End = node;

                Links.Add(link);
            }
        }
    }

    /// <summary>
    /// Arrange in columns of single elements with reasonable gaps between, as a simple
    /// first-pass starting point.
    /// </summary>
    /// <param name="element"></param>
    public void Arrange(UIElement element)
    {
        // Determine canvas size size
        var precedentsHeight = GetColumnHeight(Precedents);
        var dependentsHeight = GetColumnHeight(Dependents);
        var focusedHeight = GetColumnHeight(Focused);

        // The canvas is the tallest column plus 50 high and the content width plus 50 wide.
        // Example with the defaults: the width is 1000 + 50 = 1050, so centerX is 525 and
        // distanceBetweenColumns is 125 + 125 + 125 = 375, which centres precedents at 150 and
        // dependents at 900.
        CanvasHeight = Math.Max(Math.Max(focusedHeight, precedentsHeight), dependentsHeight) + 50;

        var canvasContentsWidth = 3.0 * ColumnWidth + 2.0 * ColumnHorizontalMargin;

        CanvasWidth = canvasContentsWidth + 50;

        // Arrange nodes
        var centerX = CanvasWidth / 2f;
        var centerY = CanvasHeight / 2f;

        var halfColumnWidth = ColumnWidth / 2f;
        var distanceBetweenColumns = halfColumnWidth + ColumnHorizontalMargin + halfColumnWidth;

        ArrangeColumn(centerX, centerY, focusedHeight, Focused);
        ArrangeColumn(centerX - distanceBetweenColumns, centerY, precedentsHeight, Precedents);
        ArrangeColumn(centerX + distanceBetweenColumns, centerY, dependentsHeight, Dependents);
    }

    /// <summary>
    /// A node with a group caption adds its rendered height plus the full margin, and any other
    /// node adds its height plus half the margin; the column heading is not counted. Example with
    /// margin 30: heights 40 (captioned) and 50 give 70 + 65 = 135.
    /// </summary>
    private double GetColumnHeight(IEnumerable<EquationNodeViewModel> nodes)
    {
        double result = 0;

        foreach (var node in nodes)
        {
            if (CaptionMap.ContainsKey(node))
            {
                result += node.RenderedHeight + ItemVerticalMargin;
            }
            else
            {
                result += node.RenderedHeight + (ItemVerticalMargin * 0.5);
            }
        }

        return result;
    }

    private void ArrangeColumn(double centerX, double centerY, double columnHeight,
        IEnumerable<EquationNodeViewModel> nodes)
    {
        // An empty column has no heading and no nodes to place.
        if (nodes.Count() == 0)
        {
            return;
        }

        double ypos = 0;

        // Let's do captions!
        CaptionMap.TryGetValue(nodes, out var captionVM);

        // We should always have a caption for a column
        if (captionVM == null)
        {
            // The column heading is keyed by the collection object itself (see AddHeading);
            // without it the column is left unpositioned.
            return;
        }

        if (nodes.FirstOrDefault() == null)
        {
            captionVM.Visibility = Visibility.Hidden;

            return;
        }

        captionVM.Visibility = Visibility.Visible;
        // The column block is centred vertically: it starts at half the unused canvas height, and
        // the heading sits above that start by its own height plus one margin. Example:
        // CanvasHeight 185 and columnHeight 135 give ypos 25.
        ypos = (CanvasHeight - columnHeight) / 2;
        captionVM.X = centerX - captionVM.RenderedWidth * 0.5;
        captionVM.Y = ypos - (captionVM.RenderedHeight + ItemVerticalMargin * 1);

        foreach (var node in nodes)
        {
            // A group caption takes the current row and pushes its node down by one margin. Each
            // node then advances ypos by its height plus half a margin, and every item is centred
            // horizontally on centerX.
            if (CaptionMap.TryGetValue(node, out CaptionViewModel nodeCaptionVM))
            {
                nodeCaptionVM.X = centerX - nodeCaptionVM.RenderedWidth * 0.5;
                nodeCaptionVM.Y = ypos;
                ypos += ItemVerticalMargin;
            }

            //Focus mode computes its OWN position values for drawing itself, rather than those in the script model.
            node.X = centerX - node.RenderedWidth * 0.5;
            node.Y = ypos;
            ypos += node.RenderedHeight + ItemVerticalMargin * 0.5;
        }
    }

    #endregion

    #region IViewModelFinder

    /// <summary>
    /// Required because we are substituting a different view for EquationNodeViews; normally, the EquationNodeView supports this method directly.
    /// </summary>
    /// <param name="model"></param>
    /// <returns></returns>
    public ViewModelBase TryFindViewModel(object model)
    {
        // The columns are searched in Focused, Precedents, Dependents order and the first match
        // wins; null means the model is not shown.
        EquationNodeViewModel result = Focused.FirstOrDefault(vm => vm.Node == model);

        if (result != null)
        {
            return result;
        }

        result = Precedents.FirstOrDefault(vm => vm.Node == model);

        if (result != null)
        {
            return result;
        }

        result = Dependents.FirstOrDefault(vm => vm.Node == model);

        if (result != null)
        {
            return result;
        }

        return null;
    }

    #endregion

    #region IFocusVmServiceProvider

    public void Context_SwitchedTo(EventHandler handler, EventAction action)
    {
        // Any other EventAction value throws ArgumentOutOfRangeException.
        switch (action)
        {
            case EventAction.Subscribe:
                SwitchedTo += handler;
                break;

            case EventAction.Unsubscribe:
                SwitchedTo -= handler;
                break;

            default:
                throw new ArgumentOutOfRangeException(nameof(action), action, null);
        }
    }

    #endregion

    #region Embedded equation icons

    internal void OnToggleEquationNodeIcons(bool newVisibility)
    {
        // The toggle is forwarded to every node in the three columns; a null collection is
        // skipped.
        flipIconVisibility(this.Focused, newVisibility);
        flipIconVisibility(this.Precedents, newVisibility);
        flipIconVisibility(this.Dependents, newVisibility);
    }

    private void flipIconVisibility(ObservableCollection<EquationNodeViewModel> eqnNodes, bool newVisibility)
    {
        if (eqnNodes == null)
        {
            return;
        }

        foreach (var _ in eqnNodes)
        {
            _.OnToggleEquationIconsVisible(newVisibility);
        }
    }

    #endregion
}

/// <summary>
/// Carries a single integer target position, which can only be set through the constructor.
/// </summary>
public class CaretMoveEventArgs : EventArgs
{
    public int WhereToMoveTo { get; private set; }

    public CaretMoveEventArgs(int whereToMoveTo)
    {
        this.WhereToMoveTo = whereToMoveTo;
    }
}

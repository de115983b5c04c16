/*
 * Shows a DiagramViewModel's graph on a Syncfusion diagram surface, computes its layout on a
 * background thread and keeps a bindable Zoom value in step with the surface. Loading, a
 * DataContext change, Ctrl+0 or a newer EquationFormulaChangedMessage run UpdateDiagramAsync,
 * which refreshes the view model. View-model events such as GraphRefreshed, folding and filtering
 * then run UpdateGraphLayoutAsync. That method measures the loaded node content, lays out a copy
 * of the visible graph, writes the positions back, updates the binder and then adjusts the
 * viewport. _layoutInProgress, _nodeContent and _relayoutScheduled are shared by the layout,
 * node-content and size-change handlers. Zoom flows both ways between the dependency property and
 * the surface, with _showingDiagramZoom stopping the echo.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using GalaSoft.MvvmLight.Messaging;
using FenbeRo;
using Syncfusion.UI.Xaml.Diagram;
using Syncfusion.UI.Xaml.Diagram.Controls;
using UINext.Diagram.Layout;
using UINext.Diagram.Model;
using UINext.Helpers;
using UINext.Messages;
using UINext.ViewModels;

namespace UINext.Views
{
  sealed partial class DiagramControl : UserControl
  {
    #region Constructors
    public DiagramControl()
    {
      this.InitializeComponent();
      this._updateInProgress = false;
      // MaxValue makes every EquationFormulaChangedMessage older than the last update, so such
      // messages are ignored until the first UpdateDiagramAsync completes and stores a real
      // timestamp.
      this._lastUpdateTimestamp = DateTimeOffset.MaxValue;
      this._zoomComboBoxSelectionChanged = false;
      this._nodeContent = new Dictionary<DiagramEquationNodeViewModel, FrameworkElement>();
      this._layoutEngine = new MsaglLayoutEngine();
      // FindResource throws if EquationNodeTemplate is not found in the control's resources, so
      // this template must exist before the binder can be built.
      this._binder = new UINext.Diagram.Rendering.SfDiagramBinder(this.DiagramSurface)
      {
        BridgeDirection = BridgeDirection.Top,
        NodeTemplate = (DataTemplate) this.FindResource("EquationNodeTemplate")
      };
      // The static _layoutEngineWarmedUp flag limits the warm-up to the first control constructed
      // in the process.
      WarmUpLayoutEngine(layoutEngine: this._layoutEngine);
    }
    #endregion

    #region Fields
    private const double FoldButtonSize = 16.0;
    /// <summary>
    /// Passed to the layout engine as LayoutOptions.LayerSeparation on every layout pass.
    /// </summary>
    private const double LayerSeparation = 58.0;
    /// <summary>
    /// Connector bridges are turned on only when the visible edge count is at most this value; at
    /// 301 edges they are off.
    /// </summary>
    private const int MaximumConnectorsWithBridges = 300;
    /// <summary>
    /// Upper bound on measure-and-layout rounds in UpdateGraphLayoutAsync, which may stop earlier
    /// once node sizes settle.
    /// </summary>
    private const int MaximumLayoutPasses = 3;
    /// <summary>
    /// Added on every side of the visible nodes' bounding box in Fit, in diagram units before zoom.
    /// </summary>
    private const double FitMargin = 20.0;
    /// <summary>
    /// Each wheel notch multiplies or divides the zoom by this value: 1.0 becomes 1.2, then 1.44;
    /// the other direction gives about 0.833.
    /// </summary>
    private const double WheelZoomStep = 1.2;
    private static bool _layoutEngineWarmedUp;
    private readonly UINext.Diagram.Rendering.SfDiagramBinder _binder;
    private readonly IDiagramLayoutEngine _layoutEngine;
    /// <summary>
    /// Filled by NodeContent_OnLoaded and emptied by NodeContent_OnUnloaded; MeasureNodes reads it
    /// to size graph nodes from their rendered content.
    /// </summary>
    private readonly Dictionary<DiagramEquationNodeViewModel, FrameworkElement> _nodeContent;
    /// <summary>
    /// Non-null only while a layout runs; NodeContent_OnSizeChanged checks it to avoid starting a
    /// relayout during a layout.
    /// </summary>
    private CancellationTokenSource _layoutInProgress;
    /// <summary>
    /// Coalesces many SizeChanged events into one queued relayout.
    /// </summary>
    private bool _relayoutScheduled;
    private bool _updateInProgress;
    /// <summary>
    /// Set when UpdateDiagramAsync is called while it is already running, so the running call loops
    /// once more rather than running twice at the same time.
    /// </summary>
    private bool _updateRequestedDuringUpdate;
    private DateTimeOffset _lastUpdateTimestamp;
    private bool _zoomComboBoxSelectionChanged;
    /// <summary>
    /// True only while ShowDiagramZoom writes Zoom, so Zoom_OnChanged does not push the same value
    /// back to the surface.
    /// </summary>
    private bool _showingDiagramZoom;
    /// <summary>
    /// Stays null until the surface exposes IGraphInfo, which lets AttachToDiagramSurface retry on
    /// a later Loaded.
    /// </summary>
    private IGraphInfo _graphInfo;
    #endregion

    #region Public Properties
    /// <summary>
    /// Defaults to 1.0; a change made from outside is applied to the surface by Zoom_OnChanged.
    /// </summary>
    public static readonly DependencyProperty ZoomProperty = DependencyProperty.Register("Zoom", typeof (double), typeof (DiagramControl), new FrameworkPropertyMetadata(1.0, new PropertyChangedCallback(DiagramControl.Zoom_OnChanged)));

    public double Zoom
    {
      get
      {
        return (double) this.GetValue(DiagramControl.ZoomProperty);
      }
      set
      {
        this.SetValue(DiagramControl.ZoomProperty, value);
      }
    }
    #endregion

    #region Private Methods
    /// <summary>
    /// Runs only one update at a time; a call made during an update only sets the repeat flag, and
    /// the running loop then repeats with the current DataContext, ignoring the argument of the
    /// later call. A null view model cancels any running layout and clears the surface. When the
    /// update ends, focus moves to the surface and the time is recorded for filtering
    /// formula-changed messages.
    /// </summary>
    private async System.Threading.Tasks.Task UpdateDiagramAsync(DiagramViewModel diagramViewModel)
    {
      if (this._updateInProgress)
      {
        this._updateRequestedDuringUpdate = true;
      }
      else
      {
        this._updateInProgress = true;
        try
        {
          do
          {
            this._updateRequestedDuringUpdate = false;
            if (diagramViewModel != null)
            {
              diagramViewModel.Refresh();
              // Awaiting here gives control back to the dispatcher, so queued work runs first;
              // this is also where a second call can arrive and set the repeat flag.
              await Dispatcher.Yield(DispatcherPriority.ContextIdle);
            }
            else
            {
              this._layoutInProgress?.Cancel();
              this._binder.Clear();
            }
            // Read again so a repeat pass uses whatever view model is bound now.
            diagramViewModel = this.DataContext as DiagramViewModel;
          }
          while (this._updateRequestedDuringUpdate);
          this.DiagramSurface.Focus();
          this._lastUpdateTimestamp = DateTimeOffset.Now;
        }
        finally
        {
          // Reset in finally so an exception cannot leave the guard set and block all later
          // updates.
          this._updateInProgress = false;
        }
      }
    }

    /// <summary>
    /// Builds a separate graph of only the visible nodes and edges, so the engine works on its own
    /// copy away from the UI thread. The computed node X/Y and edge Start/Segments are copied back
    /// afterwards. Every visible edge must join two visible nodes, or the dictionary lookup throws.
    /// With no visible nodes it returns without changing anything.
    /// </summary>
    private async System.Threading.Tasks.Task LayOutGraphAsync(DiagramGraph graph, DiagramOrientation orientation, CancellationToken token)
    {
      DiagramGraph copy = new DiagramGraph();
      Dictionary<DiagramNode, DiagramNode> nodeCopies = new Dictionary<DiagramNode, DiagramNode>();
      foreach (DiagramNode node in graph.VisibleNodes)
        nodeCopies.Add(node, copy.AddNode(node, node.Width, node.Height));
      if (nodeCopies.Count == 0)
        return;
      Dictionary<DiagramEdge, DiagramEdge> edgeCopies = new Dictionary<DiagramEdge, DiagramEdge>();
      foreach (DiagramEdge edge in graph.VisibleEdges)
        edgeCopies.Add(edge, copy.AddEdge(nodeCopies[edge.Source], nodeCopies[edge.Target]));
      LayoutOptions options = new LayoutOptions()
      {
        LayerSeparation = DiagramControl.LayerSeparation,
        Orientation = orientation
      };
      // The token goes both to Task.Run, so a cancelled token can stop the task before it starts,
      // and to the engine, so it can stop mid-layout.
      await System.Threading.Tasks.Task.Run(() => this._layoutEngine.Layout(copy, options, token), token);
      // Checked after the await so a layout superseded meanwhile never writes its positions into
      // the live graph, even if the engine finished.
      token.ThrowIfCancellationRequested();
      foreach (KeyValuePair<DiagramNode, DiagramNode> keyValuePair in nodeCopies)
      {
        keyValuePair.Key.X = keyValuePair.Value.X;
        keyValuePair.Key.Y = keyValuePair.Value.Y;
      }
      foreach (KeyValuePair<DiagramEdge, DiagramEdge> keyValuePair in edgeCopies)
      {
        keyValuePair.Key.Start = keyValuePair.Value.Start;
        keyValuePair.Key.Segments = keyValuePair.Value.Segments;
      }
    }

    /// <summary>
    /// Hooks viewport change events once and sets the zoom range to 0.01–10, the same limits used
    /// by the mouse-wheel clamp. If the surface has no IGraphInfo yet, nothing is stored.
    /// </summary>
    private void AttachToDiagramSurface()
    {
      if (this._graphInfo != null)
        return;
      this._graphInfo = this.DiagramSurface.Info as IGraphInfo;
      if (this._graphInfo == null)
        return;
      this._graphInfo.ViewPortChangedEvent += new ViewPortChangedEventHandler(this.GraphInfo_OnViewPortChanged);
      IScrollInfo scrollInfo = this._binder.ScrollInfo;
      if (scrollInfo == null)
        return;
      scrollInfo.MinZoom = 0.01;
      scrollInfo.MaxZoom = 10.0;
    }

    /// <summary>
    /// Finds the PART_Background rectangle anywhere in the surface's visual tree and makes it
    /// transparent; does nothing if no such part exists.
    /// </summary>
    private void ClearThemeBackground()
    {
      System.Windows.Shapes.Rectangle controlTemplatePart = DiagramControl.GetControlTemplatePart<System.Windows.Shapes.Rectangle>(this.DiagramSurface, "PART_Background");
      if (controlTemplatePart == null)
        return;
      controlTemplatePart.Fill = Brushes.Transparent;
    }

    /// <summary>
    /// Measures each visible node's loaded content with unlimited space to get its natural size,
    /// rounded up. The node is resized only if both sizes are positive and one of them differs by
    /// at least 1. For example, a desired width of 120.3 becomes 121, and a node already 121.4 wide
    /// is left unchanged. Nodes without loaded content are skipped. Returns the number of nodes
    /// resized.
    /// </summary>
    private int MeasureNodes(DiagramGraph graph)
    {
      int changedNodes = 0;
      foreach (DiagramNode node in graph.VisibleNodes)
      {
        FrameworkElement content;
        if (this._nodeContent.TryGetValue((DiagramEquationNodeViewModel) node.Tag, out content))
        {
          content.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));
          double width = Math.Ceiling(content.DesiredSize.Width);
          double height = Math.Ceiling(content.DesiredSize.Height);
          if (width > 0.0 && height > 0.0 && (Math.Abs(width - node.Width) >= 1.0 || Math.Abs(height - node.Height) >= 1.0))
          {
            node.Width = width;
            node.Height = height;
            ++changedNodes;
          }
        }
      }
      return changedNodes;
    }

    /// <summary>
    /// Cancels any earlier layout and installs its own token source, so only the newest layout can
    /// finish. For KeepNodeInPlace it notes the focal node's position before layout. It then runs
    /// up to three rounds of yield, measure, layout, binder update and reveal, because drawing new
    /// positions can change content sizes. Finally it moves the viewport as requested.
    /// </summary>
    private async System.Threading.Tasks.Task UpdateGraphLayoutAsync(DiagramControl.ViewportAfterLayout viewport, DiagramEquationNodeViewModel focalNode)
    {
      DiagramViewModel diagramViewModel = this.DataContext as DiagramViewModel;
      if (diagramViewModel == null)
        return;
      this._layoutInProgress?.Cancel();
      CancellationTokenSource cancellation = new CancellationTokenSource();
      this._layoutInProgress = cancellation;
      CancellationToken token = cancellation.Token;
      DiagramGraph graph = diagramViewModel.Graph;
      try
      {
        DiagramNode focalGraphNode = null;
        Point focalNodeWas = new Point();
        if (focalNode != null && graph.TryGetNode(focalNode, out focalGraphNode))
          focalNodeWas = new Point(focalGraphNode.X, focalGraphNode.Y);
        foreach (DiagramNode diagramNode in graph.Nodes.Where<DiagramNode>(n => !n.IsVisible))
          ((DiagramEquationNodeViewModel) diagramNode.Tag).AwaitingFirstLayout = true;
        this._binder.Bridging = graph.VisibleEdges.Count<DiagramEdge>() <= DiagramControl.MaximumConnectorsWithBridges;
        this._binder.UpdateNodes(graph);
        for (int pass = 0; pass < DiagramControl.MaximumLayoutPasses; ++pass)
        {
          // Yields at ContextIdle so the node templates from UpdateNodes or the previous pass can
          // load and render before they are measured.
          await Dispatcher.Yield(DispatcherPriority.ContextIdle);
          token.ThrowIfCancellationRequested();
          // The first pass always lays out. Later passes stop once no size changed: for example,
          // if five nodes are resized in pass 0 and none in pass 1, the loop ends after one
          // layout.
          if (this.MeasureNodes(graph: graph) == 0 && pass > 0)
            break;
          await this.LayOutGraphAsync(graph: graph, orientation: diagramViewModel.LayoutOrientation, token: token);
          this._binder.Update(graph);
          DiagramControl.RevealNodes(graph: graph);
        }
        this.ClearThemeBackground();
        this.UpdateViewport(viewport: viewport, graph: graph, focalNode: focalGraphNode, focalNodeWas: focalNodeWas);
      }
      catch (OperationCanceledException)
      {
      }
      catch (Exception ex)
      {
        // Cancellation is silent, but any other failure is reported and the visible nodes are
        // still revealed so they do not stay marked as awaiting layout.
        Telemetry.SubmitIssue("Could not lay out the diagram");
        Telemetry.SubmitException(ex);
        DiagramControl.RevealNodes(graph: graph);
      }
      finally
      {
        // Cleared only if no newer layout has replaced this token source meanwhile.
        if (this._layoutInProgress == cancellation)
          this._layoutInProgress = null;
      }
    }

    /// <summary>
    /// Zooms to fit all visible nodes plus the margin and centres them, never zooming in beyond
    /// 1.0. For example, an 800×600 surface with a 1600×900 box gives min(1, 0.5, 0.667) = 0.5.
    /// Does nothing if there are no visible nodes or the surface has no size yet.
    /// </summary>
    private void Fit(DiagramGraph graph)
    {
      IScrollInfo scrollInfo = this._binder.ScrollInfo;
      List<DiagramNode> list = graph.VisibleNodes.ToList<DiagramNode>();
      if (scrollInfo == null || list.Count == 0 || this.DiagramSurface.ActualWidth <= 0.0 || this.DiagramSurface.ActualHeight <= 0.0)
        return;
      Point topLeft = new Point(list.Min<DiagramNode>(n => n.X) - DiagramControl.FitMargin, list.Min<DiagramNode>(n => n.Y) - DiagramControl.FitMargin);
      Point bottomRight = new Point(list.Max<DiagramNode>(n => n.X + n.Width) + DiagramControl.FitMargin, list.Max<DiagramNode>(n => n.Y + n.Height) + DiagramControl.FitMargin);
      Rect rectangle = new Rect(topLeft, bottomRight);
      double zoom = Math.Min(1.0, Math.Min(this.DiagramSurface.ActualWidth / rectangle.Width, this.DiagramSurface.ActualHeight / rectangle.Height));
      this.SetDiagramZoom(zoom);
      scrollInfo.BringIntoCenter(rectangle);
    }

    /// <summary>
    /// Keep leaves the viewport alone. KeepNodeInPlace pans by the focal node's movement scaled by
    /// zoom, so it stays at the same spot on screen. CentreOnNode centres the node. The last two do
    /// nothing without a focal node.
    /// </summary>
    private void UpdateViewport(DiagramControl.ViewportAfterLayout viewport, DiagramGraph graph, DiagramNode focalNode, Point focalNodeWas)
    {
      IScrollInfo scrollInfo = this._binder.ScrollInfo;
      if (scrollInfo == null)
        return;
      if (viewport == DiagramControl.ViewportAfterLayout.Fit)
      {
        this.Fit(graph: graph);
      }
      else if (viewport == DiagramControl.ViewportAfterLayout.KeepNodeInPlace && focalNode != null)
      {
        double currentZoom = scrollInfo.CurrentZoom;
        // For example, a node that moved 50 units right at zoom 2 needs the horizontal offset to
        // grow by 100 pixels.
        scrollInfo.PanTo(new Point(scrollInfo.HorizontalOffset + (focalNode.X - focalNodeWas.X) * currentZoom, scrollInfo.VerticalOffset + (focalNode.Y - focalNodeWas.Y) * currentZoom));
      }
      else if (viewport == DiagramControl.ViewportAfterLayout.CentreOnNode && focalNode != null)
      {
        scrollInfo.BringIntoCenter(new Rect(focalNode.X, focalNode.Y, focalNode.Width, focalNode.Height));
      }
    }

    /// <summary>
    /// Ignores messages while the control is not loaded, and messages older than the last completed
    /// update. Otherwise it queues UpdateDiagramAsync on the control's dispatcher.
    /// </summary>
    private void Application_OnEquationFormulaChanged(EquationFormulaChangedMessage message)
    {
      Validator.Validate(message, nameof (message));
      try
      {
        if (!this.IsLoaded)
          return;
      }
      catch (InvalidOperationException ex)
      {
        Telemetry.SubmitIssue("Could not determine if the diagram was loaded: " + ex.Message);
        return;
      }
      if (message.Timestamp < this._lastUpdateTimestamp)
        return;
      this.Dispatcher.InvokeAsync((Func<System.Threading.Tasks.Task>) (() => this.UpdateDiagramAsync(this.DataContext as DiagramViewModel)));
    }

    /// <summary>
    /// Moves the view-model event subscriptions from the old view model to the new one; both
    /// collapse events share one handler, as do both expand events. The update runs here only when
    /// the control is loaded; otherwise DiagramControl_OnLoaded does it.
    /// </summary>
    private async void DiagramControl_OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
    {
      if (sender != this)
        return;
      DiagramViewModel oldDiagramViewModel = e.OldValue as DiagramViewModel;
      DiagramViewModel newDiagramViewModel = e.NewValue as DiagramViewModel;
      if (oldDiagramViewModel != null)
      {
        oldDiagramViewModel.DependentNodesCollapsed -= new EventHandler<DiagramEquationNodeFoldingEventArgs>(this.DiagramViewModel_OnReferencedNodesCollapsed);
        oldDiagramViewModel.DependentNodesExpanded -= new EventHandler<DiagramEquationNodeFoldingEventArgs>(this.DiagramViewModel_OnReferencedNodesExpanded);
        oldDiagramViewModel.GraphRefreshed -= new EventHandler(this.DiagramViewModel_OnGraphRefreshed);
        oldDiagramViewModel.LayoutOrientationChanged -= new EventHandler(this.DiagramViewModel_OnLayoutOrientationChanged);
        oldDiagramViewModel.NodeIsFilteredOutChanged -= new EventHandler<DiagramEquationNodeViewModel>(this.DiagramViewModel_OnNodeIsFilteredOutChanged);
        oldDiagramViewModel.PrecedentNodesCollapsed -= new EventHandler<DiagramEquationNodeFoldingEventArgs>(this.DiagramViewModel_OnReferencedNodesCollapsed);
        oldDiagramViewModel.PrecedentNodesExpanded -= new EventHandler<DiagramEquationNodeFoldingEventArgs>(this.DiagramViewModel_OnReferencedNodesExpanded);
      }
      if (newDiagramViewModel != null)
      {
        newDiagramViewModel.DependentNodesCollapsed += new EventHandler<DiagramEquationNodeFoldingEventArgs>(this.DiagramViewModel_OnReferencedNodesCollapsed);
        newDiagramViewModel.DependentNodesExpanded += new EventHandler<DiagramEquationNodeFoldingEventArgs>(this.DiagramViewModel_OnReferencedNodesExpanded);
        newDiagramViewModel.GraphRefreshed += new EventHandler(this.DiagramViewModel_OnGraphRefreshed);
        newDiagramViewModel.LayoutOrientationChanged += new EventHandler(this.DiagramViewModel_OnLayoutOrientationChanged);
        newDiagramViewModel.NodeIsFilteredOutChanged += new EventHandler<DiagramEquationNodeViewModel>(this.DiagramViewModel_OnNodeIsFilteredOutChanged);
        newDiagramViewModel.PrecedentNodesCollapsed += new EventHandler<DiagramEquationNodeFoldingEventArgs>(this.DiagramViewModel_OnReferencedNodesCollapsed);
        newDiagramViewModel.PrecedentNodesExpanded += new EventHandler<DiagramEquationNodeFoldingEventArgs>(this.DiagramViewModel_OnReferencedNodesExpanded);
      }
      if (!this.IsLoaded)
        return;
      await this.UpdateDiagramAsync(diagramViewModel: newDiagramViewModel);
    }

    private async void DiagramControl_OnKeyDown(object sender, KeyEventArgs e)
    {
      // Only Ctrl alone with the main-row 0 key matches; Ctrl+Shift+0 or the numeric keypad 0 do
      // not.
      if (Keyboard.Modifiers == ModifierKeys.Control && e.Key == Key.D0)
      {
        // Held-down repeats are marked handled but do not start another update.
        if (!e.IsRepeat)
        {
          await this.UpdateDiagramAsync(diagramViewModel: this.DataContext as DiagramViewModel);
        }
        e.Handled = true;
      }
    }

    private async void DiagramControl_OnLoaded(object sender, RoutedEventArgs e)
    {
      this.AttachToDiagramSurface();
      await this.UpdateDiagramAsync(diagramViewModel: this.DataContext as DiagramViewModel);
      // Registered after the first update, which also sets the timestamp the message handler
      // compares against; passing true also delivers messages of derived types.
      Messenger.Default.Register<EquationFormulaChangedMessage>(this, true, new Action<EquationFormulaChangedMessage>(this.Application_OnEquationFormulaChanged));
    }

    /// <summary>
    /// Unsubscribes only the messenger; the view-model event subscriptions stay until the
    /// DataContext changes.
    /// </summary>
    private void DiagramControl_OnUnloaded(object sender, RoutedEventArgs e)
    {
      this._layoutInProgress?.Cancel();
      Messenger.Default.Unregister<EquationFormulaChangedMessage>(this, new Action<EquationFormulaChangedMessage>(this.Application_OnEquationFormulaChanged));
    }

    /// <summary>
    /// A rebuilt graph is laid out and then fitted to the view.
    /// </summary>
    private async void DiagramViewModel_OnGraphRefreshed(object sender, EventArgs e)
    {
      Validator.Validate(sender, nameof (sender));
      Validator.Validate(e, nameof (e));
      await this.UpdateGraphLayoutAsync(viewport: DiagramControl.ViewportAfterLayout.Fit, focalNode: null);
    }

    private async void DiagramViewModel_OnLayoutOrientationChanged(object sender, EventArgs e)
    {
      Validator.Validate(sender, nameof (sender));
      Validator.Validate(e, nameof (e));
      // Ranks nodes by how many precedents and dependents their model has.
      Func<DiagramEquationNodeViewModel, int> selector = n => n.UnderlyingEquationNodeViewModel.Model.Precedents.Count + n.UnderlyingEquationNodeViewModel.Model.Dependents.Count;
      // Prefers the most connected selected node and falls back to the most connected node
      // overall; with no nodes this is null, and the viewport is then left unchanged.
      DiagramEquationNodeViewModel node = ((DiagramViewModel) this.DataContext).Nodes.Where<DiagramEquationNodeViewModel>(n => n.UnderlyingEquationNodeViewModel.Selected).OrderByDescending<DiagramEquationNodeViewModel, int>(selector).FirstOrDefault<DiagramEquationNodeViewModel>() ?? ((DiagramViewModel) this.DataContext).Nodes.OrderByDescending<DiagramEquationNodeViewModel, int>(selector).FirstOrDefault<DiagramEquationNodeViewModel>();
      await this.UpdateGraphLayoutAsync(viewport: DiagramControl.ViewportAfterLayout.CentreOnNode, focalNode: node);
    }

    /// <summary>
    /// Filtering can add or remove many nodes, so the result is fitted to the view.
    /// </summary>
    private async void DiagramViewModel_OnNodeIsFilteredOutChanged(object sender, DiagramEquationNodeViewModel e)
    {
      Validator.Validate(sender, nameof (sender));
      Validator.Validate(e, nameof (e));
      await this.UpdateGraphLayoutAsync(viewport: DiagramControl.ViewportAfterLayout.Fit, focalNode: null);
    }

    /// <summary>
    /// After folding, the clicked node is kept at the same screen position.
    /// </summary>
    private async void DiagramViewModel_OnReferencedNodesCollapsed(object sender, DiagramEquationNodeFoldingEventArgs e)
    {
      Validator.Validate(sender, nameof (sender));
      Validator.Validate(e, nameof (e));
      await this.UpdateGraphLayoutAsync(viewport: DiagramControl.ViewportAfterLayout.KeepNodeInPlace, focalNode: e.Node);
    }

    private async void DiagramViewModel_OnReferencedNodesExpanded(object sender, DiagramEquationNodeFoldingEventArgs e)
    {
      Validator.Validate(sender, nameof (sender));
      Validator.Validate(e, nameof (e));
      await this.UpdateGraphLayoutAsync(viewport: DiagramControl.ViewportAfterLayout.KeepNodeInPlace, focalNode: e.Node);
    }

    /// <summary>
    /// Ctrl+wheel zooms around the cursor: the content point under the cursor is kept under it. The
    /// ratio is read back from the surface, so a clamped zoom still pans correctly. For example, at
    /// zoom 1 and offset 0 with the cursor at x=100, zooming to 1.2 gives an offset of
    /// (100+0)·1.2−100 = 20.
    /// </summary>
    private void DiagramSurface_OnPreviewMouseWheel(object sender, MouseWheelEventArgs e)
    {
      IScrollInfo scrollInfo = this._binder.ScrollInfo;
      if (scrollInfo == null || Keyboard.Modifiers != ModifierKeys.Control)
        return;
      double currentZoom = scrollInfo.CurrentZoom;
      double horizontalOffset = scrollInfo.HorizontalOffset;
      double verticalOffset = scrollInfo.VerticalOffset;
      Point position = e.GetPosition(this.DiagramSurface);
      double requestedZoom = currentZoom * (e.Delta > 0 ? DiagramControl.WheelZoomStep : 1.0 / DiagramControl.WheelZoomStep);
      this.SetDiagramZoom(Math.Max(0.01, Math.Min(10.0, requestedZoom)));
      double zoomRatio = scrollInfo.CurrentZoom / currentZoom;
      scrollInfo.PanTo(new Point((position.X + horizontalOffset) * zoomRatio - position.X, (position.Y + verticalOffset) * zoomRatio - position.Y));
      e.Handled = true;
    }

    /// <summary>
    /// Any pan or zoom of the surface, including one made by the surface itself, is copied into the
    /// Zoom property.
    /// </summary>
    private void GraphInfo_OnViewPortChanged(
      object sender,
      ChangeEventArgs<object, ScrollChanged> args)
    {
      this.ShowDiagramZoom();
    }

    /// <summary>
    /// A later element for the same node view model replaces the earlier entry.
    /// </summary>
    private void NodeContent_OnLoaded(object sender, RoutedEventArgs e)
    {
      FrameworkElement frameworkElement = (FrameworkElement) sender;
      if (!(frameworkElement.DataContext is DiagramEquationNodeViewModel key))
        return;
      this._nodeContent[key] = frameworkElement;
    }

    /// <summary>
    /// When a node's content grows or shrinks by at least 1 after rounding up, one relayout is
    /// queued at Background priority and keeps the current viewport. It is ignored while a layout
    /// runs, one is already queued, or the node awaits its first layout. The flag is cleared when
    /// the queued call starts, so later changes can queue another relayout.
    /// </summary>
    private void NodeContent_OnSizeChanged(object sender, SizeChangedEventArgs e)
    {
      if (!this.IsLoaded || this._layoutInProgress != null || this._relayoutScheduled)
        return;
      if (!(this.DataContext is DiagramViewModel diagramViewModel) || !(((FrameworkElement) sender).DataContext is DiagramEquationNodeViewModel nodeViewModel) || (nodeViewModel.AwaitingFirstLayout || !diagramViewModel.Graph.TryGetNode(nodeViewModel, out DiagramNode node)) || (Math.Abs(Math.Ceiling(e.NewSize.Width) - node.Width) < 1.0 && Math.Abs(Math.Ceiling(e.NewSize.Height) - node.Height) < 1.0))
        return;
      this._relayoutScheduled = true;
      this.Dispatcher.InvokeAsync((Func<System.Threading.Tasks.Task>) (async () =>
      {
        this._relayoutScheduled = false;
        await this.UpdateGraphLayoutAsync(viewport: DiagramControl.ViewportAfterLayout.Keep, focalNode: null);
      }), DispatcherPriority.Background);
    }

    /// <summary>
    /// Removes the entry only if it still points to this element, because a newer element for the
    /// same view model may already have replaced it in NodeContent_OnLoaded.
    /// </summary>
    private void NodeContent_OnUnloaded(object sender, RoutedEventArgs e)
    {
      FrameworkElement frameworkElement = (FrameworkElement) sender;
      if (!(frameworkElement.DataContext is DiagramEquationNodeViewModel key) || !this._nodeContent.TryGetValue(key, out FrameworkElement storedElement) || storedElement != frameworkElement)
        return;
      this._nodeContent.Remove(key);
    }

    /// <summary>
    /// Clears the awaiting flag only on visible nodes, so hidden ones stay marked until a later
    /// layout shows them.
    /// </summary>
    private static void RevealNodes(DiagramGraph graph)
    {
      foreach (DiagramNode node in graph.VisibleNodes)
        ((DiagramEquationNodeViewModel) node.Tag).AwaitingFirstLayout = false;
    }

    /// <summary>
    /// Commits the combo text to its source only when a selection was made while the list was open,
    /// then returns focus to the diagram.
    /// </summary>
    private void ZoomComboBox_OnDropDownClosed(object sender, EventArgs e)
    {
      if (!this._zoomComboBoxSelectionChanged)
        return;
      this._zoomComboBoxSelectionChanged = false;
      BindingExpression bindingExpression = ((ComboBox) sender).GetBindingExpression(ComboBox.TextProperty);
      if (bindingExpression == null)
        return;
      bindingExpression.UpdateSource();
      this.DiagramSurface.Focus();
    }

    /// <summary>
    /// Enter commits edited text if it validates, otherwise selects the text for correction; Enter
    /// with nothing edited just returns focus. Escape reloads the text from the source and selects
    /// it.
    /// </summary>
    private void ZoomComboBox_OnKeyDown(object sender, KeyEventArgs e)
    {
      if (e.Key != Key.Escape && e.Key != Key.Return && e.Key != Key.Return || !(sender is ComboBox comboBox))
        return;
      BindingExpression bindingExpression = comboBox.GetBindingExpression(ComboBox.TextProperty);
      TextBox controlTemplatePart = DiagramControl.GetControlTemplatePart<TextBox>(comboBox, "PART_EditableTextBox");
      if (e.Key == Key.Return || e.Key == Key.Return)
      {
        if (bindingExpression != null && bindingExpression.IsDirty)
        {
          if (bindingExpression.ValidateWithoutUpdate() && !bindingExpression.HasValidationError)
          {
            bindingExpression.UpdateSource();
            this.DiagramSurface.Focus();
          }
          else
            controlTemplatePart.SelectAll();
        }
        else
          this.DiagramSurface.Focus();
        e.Handled = true;
      }
      else
      {
        if (e.Key != Key.Escape)
          return;
        bindingExpression.UpdateTarget();
        controlTemplatePart.SelectAll();
        e.Handled = true;
      }
    }

    /// <summary>
    /// Leaving the combo with uncommitted text reloads the current zoom into it.
    /// </summary>
    private void ZoomComboBox_OnLostFocus(object sender, RoutedEventArgs e)
    {
      if (!(sender is ComboBox comboBox))
        return;
      BindingExpression bindingExpression = comboBox.GetBindingExpression(ComboBox.TextProperty);
      if (bindingExpression == null || !bindingExpression.IsDirty)
        return;
      bindingExpression.UpdateTarget();
    }

    private void ZoomComboBox_OnSelectionChanged(
      object sender,
      SelectionChangedEventArgs e)
    {
      this._zoomComboBoxSelectionChanged = true;
    }

    /// <summary>
    /// Applies outside changes of Zoom to the surface, but skips the echo when ShowDiagramZoom is
    /// the writer.
    /// </summary>
    private static void Zoom_OnChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
    {
      DiagramControl diagramControl = (DiagramControl) sender;
      if (diagramControl._showingDiagramZoom)
        return;
      diagramControl.SetDiagramZoom((double) e.NewValue);
    }

    /// <summary>
    /// Reads the zoom back after applying it, so Zoom shows the value the surface actually took,
    /// which may be limited by MinZoom and MaxZoom.
    /// </summary>
    private void SetDiagramZoom(double zoom)
    {
      IScrollInfo scrollInfo = this._binder.ScrollInfo;
      if (scrollInfo != null)
        scrollInfo.ZoomPan(new ZoomPositionParameter()
        {
          ZoomCommand = ZoomCommand.Zoom,
          ZoomTo = new double?(zoom)
        });
      this.ShowDiagramZoom();
    }

    private void ShowDiagramZoom()
    {
      IScrollInfo scrollInfo = this._binder.ScrollInfo;
      if (scrollInfo == null)
        return;
      this._showingDiagramZoom = true;
      this.Zoom = scrollInfo.CurrentZoom;
      this._showingDiagramZoom = false;
    }

    /// <summary>
    /// Checks the element itself, then its direct children, and then searches each child's subtree
    /// in turn. Both the name and the exact type must match; a derived type does not match. Returns
    /// null if no match is found.
    /// </summary>
    private static T GetControlTemplatePart<T>(FrameworkElement parentElement, string templatePartName) where T : FrameworkElement
    {
      Validator.Validate(parentElement, nameof (parentElement));
      Validator.Validate(templatePartName, nameof (templatePartName));
      if (parentElement.Name == templatePartName && parentElement.GetType() == typeof (T))
        return (T) parentElement;
      int childrenCount = VisualTreeHelper.GetChildrenCount(parentElement);
      for (int childIndex = 0; childIndex < childrenCount; ++childIndex)
      {
        FrameworkElement child = VisualTreeHelper.GetChild(parentElement, childIndex) as FrameworkElement;
        if (child != null && child.Name == templatePartName && child.GetType() == typeof (T))
          return (T) child;
      }
      for (int childIndex = 0; childIndex < childrenCount; ++childIndex)
      {
        FrameworkElement child = VisualTreeHelper.GetChild(parentElement, childIndex) as FrameworkElement;
        if (child != null)
        {
          T controlTemplatePart = DiagramControl.GetControlTemplatePart<T>(child, templatePartName);
          if (controlTemplatePart != null)
            return controlTemplatePart;
        }
      }
      return default (T);
    }

    /// <summary>
    /// Runs a small two-node, one-edge layout on the thread pool the first time a control is built,
    /// so the engine's start-up cost does not hit the first real layout. The flag is set before the
    /// task runs, and failures are only reported.
    /// </summary>
    private static void WarmUpLayoutEngine(IDiagramLayoutEngine layoutEngine)
    {
      if (DiagramControl._layoutEngineWarmedUp)
        return;
      DiagramControl._layoutEngineWarmedUp = true;
      System.Threading.Tasks.Task.Run((Action) (() =>
      {
        try
        {
          DiagramGraph diagramGraph = new DiagramGraph();
          diagramGraph.AddEdge(diagramGraph.AddNode(new object(), 100.0, 100.0), diagramGraph.AddNode(new object(), 100.0, 100.0));
          layoutEngine.Layout(diagramGraph, new LayoutOptions(), CancellationToken.None);
        }
        catch (Exception ex)
        {
          Telemetry.SubmitException(ex);
        }
      }));
    }
    #endregion

    /// <summary>
    /// Tells UpdateViewport how to move the view once a layout finishes.
    /// </summary>
    private enum ViewportAfterLayout
    {
      Keep,
      Fit,
      KeepNodeInPlace,
      CentreOnNode,
    }
  }
}

using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using GalaSoft.MvvmLight.Messaging;
using FenbeRo;
using UINext.Helpers;
using UINext.Messages;
using UINext.ViewModels;
using yWorks.Controls;
using yWorks.Geometry;
using yWorks.Graph;
using yWorks.Graph.Styles;
using yWorks.Layout;
using yWorks.Layout.Hierarchic;

namespace UINext.Views
{
	/// <summary>
	/// Interaction logic for DiagramControl.xaml
	/// </summary>
	internal sealed partial class DiagramControl
	{
		#region Constructor

		public DiagramControl()
		{
			InitializeComponent();

			_updateInProgress = false;
			_skipRelayoutOnNodeSizeChange = false;
			// Starts at the maximum so that any formula-change message arriving before the first
			// completed update is older than it and gets dropped; UpdateDiagramAsync sets it to
			// the current time once an update finishes.
			_lastUpdateTimestamp = DateTimeOffset.MaxValue;

			_zoomComboBoxSelectionChanged = false;

			// The bridge manager draws bridges where edges cross, treating the graph's items as
			// obstacles.
			var bridgeManager = new BridgeManager
				{
					BridgeCrossingPolicy = (BridgeCrossingPolicy)0,
					CanvasControl = GraphControl,
					DefaultBridgeCrossingStyle = (BridgeCrossingStyle)5
				};
			bridgeManager.AddObstacleProvider(new GraphObstacleProvider());
		}

		#endregion

		#region Private Methods

		private async Task AnimateViewportAsync(RectD newViewportBounds, TimeSpan animationDuration)
		{
			var viewportAnimation = new ViewportAnimation(GraphControl, newViewportBounds, animationDuration)
			{
				ScrollBarVisibility = ScrollBarVisibility.Visible
			};
			viewportAnimation.Initialize();
			await new Animator(GraphControl).Animate(viewportAnimation);
			viewportAnimation.CleanUp();
		}

		private void Application_OnEquationFormulaChanged(EquationFormulaChangedMessage message)
		{
			Validator.Validate(message, nameof(message));

			try
			{
				// IsLoaded can throw InvalidOperationException, for example when the message is
				// handled off the dispatcher thread; that case is reported and the message is
				// ignored.
				if (!IsLoaded)
					return;
			}
			catch (InvalidOperationException exception)
			{
				Telemetry.SubmitIssue($"Could not determine if the diagram was loaded: {exception.Message}");
				return;
			}


			// Events may arrive out of sync; if so, bail
			if (message.Timestamp < _lastUpdateTimestamp)
			{
				return;
			}


			// The order of the events being fired is not guaranteed; the Diagram might not be refreshed until an indirect dependent node
			// fires the event, of which the position might not have been reset yet. This will cause the view to "jump" a bit.
			// To mitigate this, dispatch the update so the Diagram can refresh before refreshing the viewport.
			Dispatcher.InvokeAsync(() => UpdateDiagramAsync(DataContext as DiagramViewModel));
		}

		private bool CheckIsLoaded()
		{
			return IsLoaded;
		}

		private async void DiagramControl_OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
		{
			// Ignores DataContext changes that are inherited by child elements and bubble up to
			// this handler.
			if (sender != this)
			{
				return;
			}

			var oldViewModel = e.OldValue as DiagramViewModel;
			var newViewModel = e.NewValue as DiagramViewModel;

			if (oldViewModel != null)
			{
				oldViewModel.DependentNodesCollapsed -= DiagramViewModel_OnReferencedNodesCollapsed;
				oldViewModel.DependentNodesExpanded -= DiagramViewModel_OnReferencedNodesExpanded;
				oldViewModel.GraphRefreshed -= DiagramViewModel_OnGraphRefreshed;
				oldViewModel.LayoutOrientationChanged -= DiagramViewModel_OnLayoutOrientationChanged;
				oldViewModel.NodeIsFilteredOutChanged -= DiagramViewModel_OnNodeIsFilteredOutChanged;
				oldViewModel.PrecedentNodesCollapsed -= DiagramViewModel_OnReferencedNodesCollapsed;
				oldViewModel.PrecedentNodesExpanded -= DiagramViewModel_OnReferencedNodesExpanded;
				oldViewModel.PreviewDependentNodesExpanded -= DiagramViewModel_OnPreviewReferencedNodesExpanded;
				oldViewModel.PreviewLayoutOrientationChanged -= DiagramViewModel_OnPreviewLayoutOrientationChanged;
				oldViewModel.PreviewPrecedentNodesExpanded -= DiagramViewModel_OnPreviewReferencedNodesExpanded;
			}

			if (newViewModel != null)
			{
				newViewModel.DependentNodesCollapsed += DiagramViewModel_OnReferencedNodesCollapsed;
				newViewModel.DependentNodesExpanded += DiagramViewModel_OnReferencedNodesExpanded;
				newViewModel.GraphRefreshed += DiagramViewModel_OnGraphRefreshed;
				newViewModel.LayoutOrientationChanged += DiagramViewModel_OnLayoutOrientationChanged;
				newViewModel.NodeIsFilteredOutChanged += DiagramViewModel_OnNodeIsFilteredOutChanged;
				newViewModel.PrecedentNodesCollapsed += DiagramViewModel_OnReferencedNodesCollapsed;
				newViewModel.PrecedentNodesExpanded += DiagramViewModel_OnReferencedNodesExpanded;
				newViewModel.PreviewDependentNodesExpanded += DiagramViewModel_OnPreviewReferencedNodesExpanded;
				newViewModel.PreviewLayoutOrientationChanged += DiagramViewModel_OnPreviewLayoutOrientationChanged;
				newViewModel.PreviewPrecedentNodesExpanded += DiagramViewModel_OnPreviewReferencedNodesExpanded;
			}

			// Before the control loads, the Loaded handler does the first update instead.
			if (IsLoaded)
			{
				await UpdateDiagramAsync(newViewModel);
			}
		}

		private async void DiagramControl_OnKeyDown(object sender, KeyEventArgs e)
		{
			// Ctrl+0 forces a full refresh. Key repeats are swallowed without refreshing, so
			// holding the keys does not queue many updates.
			if (Keyboard.Modifiers == ModifierKeys.Control && e.Key == Key.D0)
			{
				if (!e.IsRepeat)
				{
					await UpdateDiagramAsync(DataContext as DiagramViewModel);
				}

				e.Handled = true;
			}
		}

		private async void DiagramControl_OnLoaded(object sender, RoutedEventArgs e)
		{
			await UpdateDiagramAsync(DataContext as DiagramViewModel);

			// Registering only after the first update, with a matching unregister on unload, means
			// messages are handled only while the control is loaded. The registration also
			// receives messages of derived types.
			Messenger.Default.Register<EquationFormulaChangedMessage>(this, true, Application_OnEquationFormulaChanged);
		}

		private void DiagramControl_OnUnloaded(object sender, RoutedEventArgs e)
		{
			Messenger.Default.Unregister<EquationFormulaChangedMessage>(this, Application_OnEquationFormulaChanged);
		}

		private async void DiagramViewModel_OnGraphRefreshed(object sender, EventArgs e)
		{
			Validator.Validate(sender, nameof(sender));
			Validator.Validate(e, nameof(e));

			await UpdateGraphLayoutAsync(LayoutMode.FromScratch, GetLayoutOrientation(), true, GetAnimationDuration());
		}

		private async void DiagramViewModel_OnLayoutOrientationChanged(object sender, EventArgs e)
		{
			Validator.Validate(sender, nameof(sender));
			Validator.Validate(e, nameof(e));

			var oldViewportBounds = GraphControl.Viewport;
			var oldViewportCenter = oldViewportBounds.Center;

			var animationDuration = GetAnimationDuration();

			// Updating the graph layout will update the collection of nodes in the viewmodel, which must be updated.
			await UpdateGraphLayoutAsync(LayoutMode.FromScratch, GetLayoutOrientation(), true, animationDuration);


			// Select node with most precedents and dependents, and ensure position is the same.
			// Order of selection: 1. Selected nodes with most precedents* and dependents*, 2. Nodes with most precedents* and dependents*
			//	* most connections
			var viewModel = (DiagramViewModel)DataContext;
			Func<DiagramEquationNodeViewModel, int> getConnectionSumSelector = n => n.UnderlyingEquationNodeViewModel.Model.Precedents.Count + n.UnderlyingEquationNodeViewModel.Model.Dependents.Count;
			// Selected nodes are preferred; if none is selected, the node with the most precedents
			// plus dependents across the whole graph is used instead. If there are no nodes at
			// all, the viewport stays where it is.
			var selectedNode = viewModel.Nodes.Where(n => n.UnderlyingEquationNodeViewModel.Selected).OrderByDescending(getConnectionSumSelector).FirstOrDefault() ?? viewModel.Nodes.OrderByDescending(getConnectionSumSelector).FirstOrDefault();
			if (selectedNode != null)
			{
				var mapper = GetMapper();
				var graphNode = GetMappedGraphNode(selectedNode, mapper);
				var newViewportCenter = graphNode.Layout.GetCenter();

				// Centres the chosen node where the old viewport centre was, keeping the current
				// viewport size.
				var viewportDelta = new PointD(newViewportCenter.X - oldViewportCenter.X, newViewportCenter.Y - oldViewportCenter.Y);
				var newViewportBounds = oldViewportBounds.GetTranslated(viewportDelta);

				await AnimateViewportAsync(newViewportBounds, animationDuration);
			}

			// Pairs with DiagramViewModel_OnPreviewLayoutOrientationChanged, which turned relayout
			// off before the orientation changed.
			EnableRelayoutOnNodeSizeChange();
		}

		private async void DiagramViewModel_OnNodeIsFilteredOutChanged(object sender, DiagramEquationNodeViewModel e)
		{
			Validator.Validate(sender, nameof(sender));
			Validator.Validate(e, nameof(e));

			await UpdateGraphLayoutAsync(LayoutMode.FromScratch, GetLayoutOrientation(), true, GetAnimationDuration());
		}

		private void DiagramViewModel_OnPreviewLayoutOrientationChanged(object sender, EventArgs e)
		{
			Validator.Validate(sender, nameof(sender));
			Validator.Validate(e, nameof(e));

			// As the layout will be updated anyway.
			DisableRelayoutOnNodeSizeChange();
		}

		private void DiagramViewModel_OnPreviewReferencedNodesExpanded(object sender, DiagramEquationNodeFoldingEventArgs e)
		{
			Validator.Validate(sender, nameof(sender));
			Validator.Validate(e, nameof(e));

			// As the layout will be updated anyway.
			DisableRelayoutOnNodeSizeChange();
		}

		private async void DiagramViewModel_OnReferencedNodesCollapsed(object sender, DiagramEquationNodeFoldingEventArgs e)
		{
			Validator.Validate(sender, nameof(sender));
			Validator.Validate(e, nameof(e));

			// The viewport is not animated on collapse; the focal node is still kept in place by
			// the pan that follows the layout.
			await UpdateGraphLayoutAsync(LayoutMode.FromScratch, GetLayoutOrientation(), e.Node, false, GetAnimationDuration(), GetMapper());
		}

		private async void DiagramViewModel_OnReferencedNodesExpanded(object sender, DiagramEquationNodeFoldingEventArgs e)
		{
			Validator.Validate(sender, nameof(sender));
			Validator.Validate(e, nameof(e));

			await UpdateGraphLayoutAsync(LayoutMode.FromScratch, GetLayoutOrientation(), e.Node, true, GetAnimationDuration(), GetMapper());

			// Pairs with the preview-expanded handler, which turned relayout off before the
			// expansion. Collapsing has no preview handler, so it does not re-enable relayout
			// here.
			EnableRelayoutOnNodeSizeChange();
		}

		private void DisableRelayoutOnNodeSizeChange()
		{
			_skipRelayoutOnNodeSizeChange = true;
		}

		private void EnableRelayoutOnNodeSizeChange()
		{
			_skipRelayoutOnNodeSizeChange = false;
		}

		private TimeSpan GetAnimationDuration()
		{
			return ((DiagramViewModel)DataContext).AnimationDuration;
		}

		/// <summary>
		/// Checks all direct children of an element before descending into any of them, so the
		/// shallowest match wins. The type must match exactly, not as a subclass. Returns null when
		/// nothing matches.
		/// </summary>
		private static T GetControlTemplatePart<T>(FrameworkElement parentElement, string templatePartName) where T : FrameworkElement
		{
			Validator.Validate(parentElement, nameof(parentElement));
			Validator.Validate(templatePartName, nameof(templatePartName));

			// Search breadth first

			// Check children at this level
			if (parentElement.Name == templatePartName && parentElement.GetType() == typeof(T))
			{
				return (T)parentElement;
			}

			int childCount = VisualTreeHelper.GetChildrenCount(parentElement);

			for (int i = 0; i < childCount; i++)
			{
				var child = VisualTreeHelper.GetChild(parentElement, i) as FrameworkElement;
				if (child != null && child.Name == templatePartName && child.GetType() == typeof(T))
				{
					return (T)child;
				}
			}

			// No matching children were found, check children at next level
			for (int i = 0; i < childCount; i++)
			{
				var child = VisualTreeHelper.GetChild(parentElement, i) as FrameworkElement;
				if (child != null)
				{
					var controlTemplatePart = GetControlTemplatePart<T>(child, templatePartName);
					if (controlTemplatePart != null)
					{
						return controlTemplatePart;
					}
				}
			}

			return null;
		}

		private LayoutOrientation GetLayoutOrientation()
		{
			return ((DiagramViewModel)DataContext).LayoutOrientation;
		}

		private static INode GetMappedGraphNode(DiagramEquationNodeViewModel node, IMapper<DiagramEquationNodeViewModel, INode> mapper)
		{
			Validator.Validate(node, nameof(node));
			Validator.Validate(mapper, nameof(mapper));

			return mapper[node];
		}

		private IMapper<DiagramEquationNodeViewModel, INode> GetMapper()
		{
			return GraphControl.Graph.MapperRegistry.GetMapper<DiagramEquationNodeViewModel, INode>("DiagramEquationNodeViewModelToGraphNodeMapperTag");
		}

		private async Task UpdateDiagramAsync(DiagramViewModel diagramViewModel)
		{
			// If an update is already in progress, return.
			if (_updateInProgress)
			{
				return;
			}

			_updateInProgress = true;
			try
			{
				// Nodes resize while the refreshed graph is built, and each resize would otherwise
				// start its own relayout.
				DisableRelayoutOnNodeSizeChange();

				if (diagramViewModel == null)
				{
					GraphControl.Graph.Clear();
				}
				else
				{
					diagramViewModel.Refresh();

					// Yield to ensure the refreshed graph is in the dispatcher queue before the following dispatcher operations.
					await Dispatcher.Yield(DispatcherPriority.ContextIdle);
				}

				// The main panel must have focus in order to receive key events.
				GraphControl.Focus();

				_lastUpdateTimestamp = DateTimeOffset.Now;
			}
			finally
			{
				_updateInProgress = false;
			}

			// Re-enabled outside the finally block, so if an update throws, relayout on size
			// change stays off until a later call turns it back on.
			EnableRelayoutOnNodeSizeChange();
		}

		private async Task UpdateGraphLayoutAsync(LayoutMode layoutMode, LayoutOrientation layoutOrientation, bool animateViewport, TimeSpan animationDuration)
		{
			var layout = new HierarchicLayout
				{
					AutomaticEdgeGrouping = true,
					BackLoopRouting = true,
					BackLoopRoutingForSelfLoops = true,
					LayoutMode = layoutMode,
					LayoutOrientation = layoutOrientation,
					SeparateLayers = true
				};

			var layoutExecutor = new LayoutExecutor(GraphControl, GraphControl.Graph, layout)
				{
					AllowUserInteraction = false,
					AnimateViewport = animateViewport,
					Duration = animationDuration,
					EasedAnimation = true,
					RunInThread = true,
					UpdateContentRect = true
				};

			// Yield to prevent lockup due to layout updates while viewmodel is updating
			await Dispatcher.Yield(DispatcherPriority.ContextIdle);
			// With AllowUserInteraction off, the graph cannot be edited while the layout runs on a
			// worker thread and animates.
			await layoutExecutor.Start();
		}

		/// <summary>
		/// Updates the diagram graph layout. If an animation is shown where the focal node is located outside the original viewport, pan the graph so that
		/// the node is located in the same position within the viewport after the update.
		/// </summary>
		/// <param name="layoutMode">The layout mode.</param>
		/// <param name="layoutOrientation">The layout orientation.</param>
		/// <param name="focalNode">The focal node.</param>
		/// <param name="animateViewport">if set to <c>true</c>, animate changes to viewport instead of jumping.</param>
		/// <param name="animationDuration">The animation duration.</param>
		/// <param name="mapper">The mapper.</param>
		private async Task UpdateGraphLayoutAsync(LayoutMode layoutMode, LayoutOrientation layoutOrientation, DiagramEquationNodeViewModel focalNode, bool animateViewport, TimeSpan animationDuration, IMapper<DiagramEquationNodeViewModel, INode> mapper)
		{
			Validator.Validate(focalNode, nameof(focalNode));
			Validator.Validate(mapper, nameof(mapper));

			var graphNode = GetMappedGraphNode(focalNode, mapper);
			var oldZoomFactor = GraphControl.Zoom;
			var oldViewportBounds = GraphControl.Viewport;
			var oldFocalNodeCenterPoint = graphNode.Layout.GetCenter();

			await UpdateGraphLayoutAsync(layoutMode, layoutOrientation, animateViewport, animationDuration);

			// If the focal node is not located in the same position as before the update (possibly because the graph was panned), pan the graph so that
			// the focal node is located in the same position within the viewport after the update.
			var newZoomFactor = GraphControl.Zoom;
			var newFocalNodeCenterPoint = graphNode.Layout.GetCenter();
			// The tolerance of 0 means any drift of the focal node, however small, triggers the
			// pan; a zoom change alone also triggers it, because the same node position maps to a
			// different screen spot at another zoom.
			if (!newFocalNodeCenterPoint.EqualsEps(oldFocalNodeCenterPoint, 0) || newZoomFactor != oldZoomFactor)
			{
				// Shifting the old viewport by the node's own movement keeps the node at the same
				// spot on screen; for example, a node moving from (100, 50) to (160, 20) shifts
				// the viewport by (60, -30).
				var viewportDelta = new PointD(newFocalNodeCenterPoint.X - oldFocalNodeCenterPoint.X, newFocalNodeCenterPoint.Y - oldFocalNodeCenterPoint.Y);
				var newViewportBounds = oldViewportBounds.GetTranslated(viewportDelta);
				await AnimateViewportAsync(newViewportBounds, animationDuration);
			}
		}

		private void UpdateNodeSizeCommand_OnCanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			e.CanExecute = e.OriginalSource is NodeControl;
			e.Handled = true;
		}

		private async void UpdateNodeSizeCommand_OnExecuted(object sender, ExecutedRoutedEventArgs e)
		{
			if (!IsLoaded)
			{
				return;
			}

			if (e.OriginalSource is NodeControl nodeControl && e.Parameter is Size)
			{
				var size = (Size)e.Parameter;
				var graph = GraphControl.Graph;
				var graphNode = nodeControl.Item;
				var nodeViewModel = (DiagramEquationNodeViewModel)graphNode.Tag;
				var currentBounds = graphNode.Layout;
				// Differences under one unit in both dimensions count as unchanged, so rounding
				// noise from measuring does not cause a full relayout.
				var isSizeChanged = Math.Abs(size.Height - currentBounds.Height) >= 1d || Math.Abs(size.Width - currentBounds.Width) >= 1d;
				// The measured size is applied even when no relayout follows, so the graph's
				// bounds always match what the node control reports.
				graph.SetNodeLayout(graphNode, new RectD(currentBounds.X, currentBounds.Y, size.Width, size.Height));

				// Only update layout and positions if size has changed and the physical bounds of a node have changed because if that is not the case, the positions
				// of the nodes are unchanged because of the optimized rendering mode. (Some nodes may have been moved in the size refreshing step that
				// preceded this operation.)
				if ((!nodeViewModel.AwaitingFirstLayout) && (!_skipRelayoutOnNodeSizeChange) && isSizeChanged)
				{
					await UpdateGraphLayoutAsync(LayoutMode.FromScratch, GetLayoutOrientation(), false, GetAnimationDuration());
				}

				// The flag is cleared only after the check above, so the first size report of a
				// node never triggers a relayout and every later report can.
				if (nodeViewModel.AwaitingFirstLayout)
				{
					nodeViewModel.AwaitingFirstLayout = false;
				}

				e.Handled = true;
			}
		}

		private void ZoomComboBox_OnDropDownClosed(object sender, EventArgs e)
		{
			// Only a drop-down closing after a new item was picked commits the zoom; closing it
			// without a choice leaves the zoom unchanged.
			if (!_zoomComboBoxSelectionChanged)
			{
				return;
			}

			_zoomComboBoxSelectionChanged = false;

			var bindingExpression = ((ComboBox)sender).GetBindingExpression(ComboBox.TextProperty);
			if (bindingExpression != null)
			{
				bindingExpression.UpdateSource();
				GraphControl.Focus();
			}
		}

		private void ZoomComboBox_OnKeyDown(object sender, KeyEventArgs e)
		{
			if (!(e.Key == Key.Escape || e.Key == Key.Return || e.Key == Key.Return))
			{
				return;
			}

			var comboBox = sender as ComboBox;
			if (comboBox == null)
			{
				return;
			}

			var bindingExpression = comboBox.GetBindingExpression(ComboBox.TextProperty);
			var editableTextbox = GetControlTemplatePart<TextBox>(comboBox, "PART_EditableTextBox");

			// Commits only text that passes validation. Invalid text stays selected so the user
			// can retype it.
			if (e.Key == Key.Return || e.Key == Key.Return)
			{
				if (bindingExpression != null && bindingExpression.IsDirty)
				{
					if (bindingExpression.ValidateWithoutUpdate() && !bindingExpression.HasValidationError)
					{
						bindingExpression.UpdateSource();
						GraphControl.Focus();
					}
					else
					{
						editableTextbox.SelectAll();
					}
				}
				else
				{
					GraphControl.Focus();
				}

				e.Handled = true;
			}
			else if (e.Key == Key.Escape)
			{
				// Escape discards the typed text and restores the current zoom.
				bindingExpression.UpdateTarget();
				editableTextbox.SelectAll();

				e.Handled = true;
			}
		}

		private void ZoomComboBox_OnLostFocus(object sender, RoutedEventArgs e)
		{
			var comboBox = sender as ComboBox;
			if (comboBox == null)
			{
				return;
			}

			var bindingExpression = comboBox.GetBindingExpression(ComboBox.TextProperty);
			if (bindingExpression != null && bindingExpression.IsDirty)
			{
				// Leaving the box without committing reverts the uncommitted text to the current
				// zoom.
				bindingExpression.UpdateTarget();
			}
		}

		private void ZoomComboBox_OnSelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			_zoomComboBoxSelectionChanged = true;
		}

		#endregion

		#region Private Fields

		private bool _updateInProgress;
		private bool _skipRelayoutOnNodeSizeChange;
		private DateTimeOffset _lastUpdateTimestamp;
		private bool _zoomComboBoxSelectionChanged;

		#endregion
	}
}

/*
 * Acts as the view model for a board of top-level node columns, wrapping the project's top-level
 * nodes in group and equation view models that CreateViewModel builds. Keyboard commands select,
 * move and nest these view models, and each move runs inside a named UndoManager composite that is
 * pushed before the change and popped after it. Drag and drop comes in through the IDropTarget
 * members: a dragged group is placed in the top-level list, while any other node is sent to the
 * model's unallocated group. After a move, linked equation view models are told to re-read their
 * counterflow properties. Dispose walks the group tree and disposes the group and equation view
 * models beneath it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.CommandWpf;
using GongSolutions.Wpf.DragDrop;
using Microsoft.VisualBasic;
using ModelMaker;
using FenbeRo;
using UINext.Behaviors;
using UINext.Collections;
using UINext.Compatibility;
using UINext.Helpers;
using UINext.Helpers.DragHelpers;
using UINext.Services.VmServiceProvider;
using UINext.Views;

namespace UINext.ViewModels
{
    /// <summary>
    /// Implements both IDragInfoBuilder and IDropTarget for gong-wpf-dragdrop, so the same object
    /// builds drag info and handles drops onto the board.
    /// </summary>
    public class KanBanViewModel : ViewModelBase, IDragInfoBuilder, IDropTarget, IKanBanVmServiceProvider, IViewModelFinder, IDisposable
    {
        /// <summary>
        /// Shared handle to the board. The constructor sets it only when a main window view model
        /// is supplied, and HandleClickOnKanBan reads it instead of this.
        /// </summary>
        public static KanBanViewModel Instance { get; set; }
        /// <summary>
        /// Holds the expanded group list from the most recent DragSessionMessage;
        /// HandleDragSessionMessage replaces it on every message.
        /// </summary>
        private List<IGroupNode> _dragSessionExpandedGroupNodes;
        public IProject Model { get; private set; }
        /// <summary>
        /// View models that mirror Model.TopLevelNodes. The collection builds them with
        /// CreateViewModel and maps back to models with GetModelFromViewModel.
        /// </summary>
        public ViewModelCollection<NodeViewModel, INode> TopLevelNodes { get; private set; }
        /// <summary>
        /// Read from ProjectReportHandler.Instance on every access rather than cached in a field.
        /// </summary>
        internal static ProjectReportHandler ProjectReportHandler => ProjectReportHandler.Instance;
        public ICommand AddItemCommand { get; set; }
        public ICommand AddBalanceCommand { get; set; }
        public ICommand ValidateCommand { get; set; }
        public bool NameOrEquationEditMode { get; set; }
        public RelayCommand ClearSelectionCommand { get; set; }
        public RelayCommand MoveSelectionShiftLeftCommand { get; set; }
        public RelayCommand MoveSelectionShiftRightCommand { get; set; }
        public RelayCommand MoveSelectionLeftCommand { get; set; }
        public RelayCommand MoveSelectionRightCommand { get; set; }
        public RelayCommand MoveSelectionUpCommand { get; set; }
        public RelayCommand MoveSelectionDownCommand { get; set; }
        public RelayCommand ExtendSelectionDownCommand { get; set; }
        public RelayCommand ExtendSelectionUpCommand { get; set; }
        public RelayCommand FoldSectionBelowCommand { get; set; }
        public RelayCommand BeginEditEquationCommand { get; set; }
        public RelayCommand EndEditEquationCommand { get; set; }
        public RelayCommand DeleteSelectionCommand { get; set; }
        public RelayCommand AddPrecedentCommand { get; set; }
        public RelayCommand AddDependentCommand { get; set; }
        public RelayCommand AddGroupCommand { get; set; }
        public RelayCommand SelectFirstPrecedentCommand { get; set; }
        public RelayCommand SelectFirstDependentCommand { get; set; }
        public RelayCommand GoToNodeAboveCommand { get; set; }
        public RelayCommand GoToNodeBelowCommand { get; set; }
        public RelayCommand GoToNodeLeftCommand { get; set; }
        public RelayCommand GoToNodeRightCommand { get; set; }
        public RelayCommand BringPrecedentIntoViewCommand { get; set; }
        public RelayCommand BringDependentIntoViewCommand { get; set; }
        public RelayCommand SplitNodesCommand { get; set; }
        public RelayCommand MergeNodesCommand { get; set; }

        /// <summary>
        /// Starts at 1. The setter goes through MvvmLight's Set, which raises PropertyChanged for
        /// Scale only when the value actually changes.
        /// </summary>
        private double scale = 1;
        public double Scale {
            get { return scale; }
            set { Set(() => Scale, ref scale, value); }
        }
 
        /// <summary>
        /// Null when the board is built without a main window view model.
        /// </summary>
        internal MainWindowViewModel MainWindowVM { get; private set; }
        /// <summary>
        /// Set together with WhereToPutName by HandleClickOnKanBan when a click should insert a
        /// name at a caret offset.
        /// </summary>
        public bool InClickToInsertNameMode { get; set; }
        public int WhereToPutName { get; set; }

        /// <summary>
        /// A null model throws ArgumentNullException before anything else is set up. The node
        /// collection and the commands are built before the messenger registration.
        /// </summary>
        public KanBanViewModel(IProject model, MainWindowViewModel mainWindowVM = null)
        {
            Model = model ?? throw new ArgumentNullException("model");
            MainWindowVM = mainWindowVM;


            // Only a board tied to a main window becomes the static Instance, so a board built
            // without one leaves the existing Instance in place.
            if (mainWindowVM!=null)
            {
                Instance = this;
            }


            TopLevelNodes = new ViewModelCollection<NodeViewModel, INode>(Model.TopLevelNodes,
                                                                             CreateViewModel,
                                                                             GetModelFromViewModel);

            InitializeCommands();
            MessengerInstance.Register<DragSessionMessage>(this, HandleDragSessionMessage);
        }


        /// <summary>
        /// Forwards the pre-recalculation notice to each top-level group view model. Top-level
        /// nodes of any other type are skipped.
        /// </summary>
        internal void OnPreviewRecalc()
        {
            foreach (var item in TopLevelNodes.OfType<GroupNodeViewModel>())
            {
                item.OnPreviewRecalc();
            }
        }

        #region IDragInfoBuilder Implementation

        /// <summary>
        /// Enter and leave need no handling; all drag feedback is set in DragOver.
        /// </summary>
        void IDropTarget.DragEnter(IDropInfo dropInfo)
        {}

        void IDropTarget.DragLeave(IDropInfo dropInfo)
        {}

        /// <summary>
        /// Accepts the drag only when every dragged item is a node view model and no dragged group
        /// has CanDrag false. The first item that fails sets DragDropEffects.None and ends the
        /// check. An accepted drag shows an insertion adorner with the Copy effect.
        /// </summary>
        void IDropTarget.DragOver(IDropInfo dropInfo)
        {
            foreach (var item in dropInfo.GetDataList())
            {
                var node = item as NodeViewModel;
                var group = node as GroupNodeViewModel;

                if (node == null)
                {
                    dropInfo.Effects = DragDropEffects.None;
                    return;
                }

                if (group != null && !group.CanDrag)
                {
                    dropInfo.Effects = DragDropEffects.None;
                    return;
                }
            }

            dropInfo.DropTargetAdorner = DropTargetAdorners.Insert;
            dropInfo.Effects = DragDropEffects.Copy;
            // Runs on every accepted DragOver event, not only on the first one.
            GroupFoldingService.Try_FoldOld_UnfoldNew(null);
        }

        /// <summary>
        /// Stores the expanded group list carried by each DragSessionMessage. Drop sends such a
        /// message itself, and this handler receives it as a registered recipient.
        /// </summary>
        private void HandleDragSessionMessage(DragSessionMessage obj)
        {
            _dragSessionExpandedGroupNodes = obj.ExpandedGroupNodes;
        }

        void IDropTarget.Drop(IDropInfo dropInfo)
        {
            // Sent before any node moves. MvvmLight's messenger delivers it to every recipient
            // registered for DragSessionMessage, this view model included.
            MessengerInstance.Send(new DragSessionMessage(null));

            var dataList = dropInfo.GetDataList();
            var targetItem = dropInfo.TargetItem;

            // Outer composite around the whole drop. Each dragged item opens its own
            // DragSingleNode composite inside it, and the final PopComposite closes this one.
            UndoManager.Instance.PushComposite("DragNodes");

            foreach (var item in dataList)
            {
                var group = item as GroupNodeViewModel;
                // A group whose TrySubstringName returns Cancel is skipped, and the remaining
                // dragged items are still processed.
                if (group != null && group.TrySubstringName() == MessageBoxResult.Cancel)
                {
                    continue;
                }

                var sourceViewModel = item as NodeViewModel;
                var insertIndex = dropInfo.InsertIndex;
                var groupNode = sourceViewModel.Node as IGroupNode;
                EquationNodeViewModel equationViewModel = sourceViewModel as EquationNodeViewModel;


                // A group is placed among the top-level nodes at the drop position. Any other node
                // is detached and appended to the model's unallocated group.
                if (groupNode != null)
                {

                    UndoManager.Instance.PushComposite("DragSingleNode");

                    // The clamped index is compared with TopLevelNodes.Count below to choose
                    // between Insert and Add.
                    var correctInsertIndex = GetCorrectInsertIndex(insertIndex);

                    // A group nested inside another group is detached from its model parent,
                    // re-parented to the board, and inserted at the clamped position, or appended
                    // if that position is past the end.
                    if (sourceViewModel.Node.Group != null)
                    {
                        RemoveFromParentModel(sourceViewModel.Node);
                        sourceViewModel.Parent = this;

                        if (correctInsertIndex >= TopLevelNodes.Count)
                        {
                            TopLevelNodes.Add(sourceViewModel);
                        }
                        else
                        {
                            TopLevelNodes.Insert(correctInsertIndex, sourceViewModel);
                        }


                        //we want to unfold or we will overlap other
                        groupNode.Foldable = false;
                        groupNode.Folded = false;
                    }
                    else
                    {
                        // The group is already top-level, so it is moved within the list. Move
                        // takes the target index after the source has been removed, so a later
                        // target is reduced by one. Source 4 with insert index 7 becomes Move(4,
                        // 6), while source 7 with insert index 4 stays Move(7, 4).
                        var sourceIndex = TopLevelNodes.IndexOf(sourceViewModel);
                        if (correctInsertIndex >= TopLevelNodes.Count)
                        {
                            // An insert index at or past the end detaches the model node and
                            // appends the view model, instead of moving it.
                            RemoveFromParentModel(sourceViewModel.Node);
                            TopLevelNodes.Add(sourceViewModel);
                        }
                        else
                        {
                            TopLevelNodes.Move(sourceIndex, sourceIndex < correctInsertIndex ? correctInsertIndex - 1 : correctInsertIndex);
                        }
                    }

                    // Refreshes counterflow indicators for every equation anywhere inside the
                    // moved group, nested sections included.
                    UpdateEquationCounterflowIndicators(groupNode
                        .ChildrenEqnNodesIncludingSubGroups()
                        .Select(e => (EquationNodeViewModel)TryFindViewModel(e)));

                    UndoManager.Instance.PopComposite(false);
                }
                else
                {
                    UndoManager.Instance.PushComposite("DragSingleNode");

                    // A non-group node is detached from wherever it sits and added to the children
                    // of the model's unallocated group.
                    RemoveFromParentModel(sourceViewModel.Node);

                    Model.UnallocatedGroup.Children.Add(sourceViewModel.Node);
                    if (equationViewModel!=null)
                    {
                        UpdateEquationCounterflowIndicators(
                            new List<EquationNodeViewModel> { equationViewModel });
                    }

                    UndoManager.Instance.PopComposite(false);
                }


                // After each item, the top-level node whose Name equals the dragged item's name
                // gets ActivateLoadingEffect(null), provided it is a group view model.
                var group2 = TopLevelNodes.FirstOrDefault(a => a.Name.Equals(sourceViewModel?.Name)) as GroupNodeViewModel;
                group2?.ActivateLoadingEffect(null);
            }

            UndoManager.Instance.PopComposite(false);
        }

        /// <summary>
        /// Raises any index below 3 to 3 and leaves larger values unchanged. For example, 0 becomes
        /// 3 and 5 stays 5.
        /// </summary>
        private int GetCorrectInsertIndex(int insertIndex)
        {

            insertIndex = Math.Max(insertIndex, 3);

            return insertIndex;
        }

        /// <summary>
        /// Detaches a node from its group when it has one. A node without a group is removed from
        /// its project's top-level list instead; the node is cast to IProjectItem to reach that
        /// project, so it must implement that interface.
        /// </summary>
        internal static void RemoveFromParentModel(INode node)
        {
            var parent = node.Group;
            var parentProject = ((IProjectItem)node).Parent;

            if (parent != null)
            {
                parent.RemoveChild(node);
            }
            else
            {
                parentProject.TopLevelNodes.Remove(node);
            }
        }



        #endregion

        #region IDragItemBuilder Implementation

        /// <summary>
        /// Gives gong-wpf-dragdrop a KanBanDragInfo that carries the current project from
        /// ProjectReportHandler.
        /// </summary>
        public DragInfo CreateDragInfo(object sender, object originalSource, MouseButton mouseButton, Func<IInputElement, Point> getPosition)
        {
            return new KanBanDragInfo(sender, originalSource, mouseButton, getPosition, ProjectReportHandler.Project);
        }
        #endregion

        /// <summary>
        /// Works on the static Instance, not on this object. Returns false when no instance exists
        /// or the mode is variable. Otherwise it stores the caret offset in WhereToPutName, enters
        /// click-to-insert mode and returns true.
        /// </summary>
        public bool HandleClickOnKanBan(int caretOffset, EAutoCompleteMode mode)
        {
            if (Instance == null)
            {
                return false;
            }
            if (mode == EAutoCompleteMode.variable)
            {
                return false;
            }
            Instance.WhereToPutName = caretOffset;
            Instance.InClickToInsertNameMode = true;
            return true;
        }

        /// <summary>
        /// Returns the main window view model given to the constructor, which may be null.
        /// </summary>
        public IMainWindowVmServiceProvider GetIMainWindowVmServiceProvider()
        {
            return MainWindowVM;
        }

        #region Commands

        #region Initialization
        /// <summary>
        /// Builds the relay commands. Among those created here, only FoldSectionBelowCommand has a
        /// CanExecute check; the others are created without one.
        /// </summary>
        private void InitializeCommands()
        {
            ClearSelectionCommand = new RelayCommand(ClearSelection);
            DeleteSelectionCommand = new RelayCommand(DeleteSelection);

            MoveSelectionShiftLeftCommand = new RelayCommand(MoveSelectionShiftLeft);
            MoveSelectionShiftRightCommand = new RelayCommand(MoveSelectionShiftRight);
            MoveSelectionLeftCommand = new RelayCommand(MoveSelectionLeft);
            MoveSelectionRightCommand = new RelayCommand(MoveSelectionRight);
            MoveSelectionUpCommand = new RelayCommand(MoveSelectionUp);
            MoveSelectionDownCommand = new RelayCommand(MoveSelectionDown);

            ExtendSelectionDownCommand = new RelayCommand(ExtendDown);
            ExtendSelectionUpCommand = new RelayCommand(ExtendUp);

            FoldSectionBelowCommand = new RelayCommand(FoldSectionBelow, CanExecuteFoldSectionBelow);

            GoToNodeAboveCommand = new RelayCommand(GoUp);
            GoToNodeBelowCommand = new RelayCommand(GoDown);
            GoToNodeLeftCommand = new RelayCommand(GoLeft);
            GoToNodeRightCommand = new RelayCommand(GoRight);

            AddGroupCommand = new RelayCommand(AddGroup);

            AddPrecedentCommand = new RelayCommand(AddPrecedent);
            AddDependentCommand = new RelayCommand(AddDependent);

            SplitNodesCommand = new RelayCommand(SplitNodes);
            MergeNodesCommand = new RelayCommand(MergeNodes);
        }
        #endregion

        /// <summary>
        /// Returns the first entry of Selection(), which uses depth-first order starting from the
        /// first top-level group. Returns null when nothing is selected.
        /// </summary>
        private NodeViewModel selectedNode()
        {
            return Selection().FirstOrDefault();
        }

        /// <summary>
        /// Returns the sibling right after the node in its parent group when that sibling is a
        /// group. Returns null when the node has no group, is the last child, or its next sibling
        /// is not a group.
        /// </summary>
        private IGroupNode TryGetGroupBelow(INode node)
        {
            var group = node.Group;
            if (group == null)
            {
                return null;
            }
            var index = group.Children.IndexOf(node);
            if (index == group.Children.Count - 1)
            {
                return null;
            }
            return group.Children[index + 1] as IGroupNode;
        }


        /// <summary>
        /// Enabled only when exactly one node is selected and its next sibling is a group with
        /// Folded set to true.
        /// </summary>
        private bool CanExecuteFoldSectionBelow()
        {
            if (Model.Selection.Count != 1)
            {
                return false;
            }

            var selectedNode = Model.Selection.First();
            IGroupNode groupNodeBelow = TryGetGroupBelow(selectedNode);

            return (groupNodeBelow != null && groupNodeBelow.Folded == true);
        }

        /// <summary>
        /// Repeats the single-selection check, then sets Folded to false on the group that
        /// TryGetGroupBelow finds.
        /// </summary>
        private void FoldSectionBelow()
        {
            if (Model.Selection.Count != 1)
            {
                return;
            }
            var selectedNode = Model.Selection.First();
            var groupNodeBelow = TryGetGroupBelow(selectedNode);
            groupNodeBelow.Folded = false;
        }



        /// <summary>
        /// Moves a single-node selection to the neighbour NodeViewModelMover finds on the left. The
        /// old node is deselected, and the new one is selected and focused. Nothing changes when no
        /// node is selected or there is no neighbour.
        /// </summary>
        private void GoLeft()
        {
            var sel = selectedNode();
            if (sel != null)
            {
                var node = NodeViewModelMover.NodeToLeft(sel);
                if (node != null)
                {
                    sel.Selected = false;
                    node.Selected = true;
                    node.IsFocused = true;
                }
            }
        }

        /// <summary>
        /// Same steps as GoLeft, toward the node below. NodeBelow is passed true here, while
        /// ExtendDown passes false.
        /// </summary>
        private void GoDown()
        {
            var sel = selectedNode();
            if (sel != null)
            {
                var node = NodeViewModelMover.NodeBelow(sel, true);
                if (node != null)
                {
                    sel.Selected = false;
                    node.Selected = true;
                    node.IsFocused = true;
                }
            }
        }

        /// <summary>
        /// Same steps as GoLeft, toward the right neighbour.
        /// </summary>
        private void GoRight()
        {
            var sel = selectedNode();
            if (sel != null)
            {
                var node = NodeViewModelMover.NodeToRight(sel);
                if (node != null)
                {
                    sel.Selected = false;
                    node.Selected = true;
                    node.IsFocused = true;
                }
            }
        }

        /// <summary>
        /// Same steps as GoLeft, toward the node above, with true passed to NodeAbove.
        /// </summary>
        private void GoUp()
        {
            var sel = selectedNode();
            if (sel != null)
            {
                var node = NodeViewModelMover.NodeAbove(sel, true);
                if (node != null)
                {
                    sel.Selected = false;
                    node.Selected = true;
                    node.IsFocused = true;
                }
            }
        }

        /// <summary>
        /// Grows the selection by one step downward. Each selected node adds the node that
        /// NodeBelow finds for it (called with false), unless that node is already selected. The
        /// new nodes are collected first and selected only after the scan.
        /// </summary>
        private void ExtendDown()
        {
            var nodes = Selection();
            if (nodes == null || !nodes.Any())
            {
                return;
            }

            var nodesToBeSelected = new List<NodeViewModel>();
            foreach (var node in nodes)
            {
                var nodeBelow = NodeViewModelMover.NodeBelow(node, false);
                if (nodeBelow != null && nodeBelow.Selected == false)
                {
                    nodesToBeSelected.Add(nodeBelow);
                }
            }
            foreach (var node in nodesToBeSelected)
            {
                node.Selected = true;
            }
        }

        /// <summary>
        /// Mirror of ExtendDown that uses NodeAbove.
        /// </summary>
        private void ExtendUp()
        {
            var nodes = Selection();
            if (nodes == null || !nodes.Any())
            {
                return;
            }

            var nodesToBeSelected = new List<NodeViewModel>();
            foreach (var node in nodes)
            {
                var nodeAbove = NodeViewModelMover.NodeAbove(node, false);
                if (nodeAbove != null && nodeAbove.Selected == false)
                {
                    nodesToBeSelected.Add(nodeAbove);
                }
            }
            foreach (var node in nodesToBeSelected)
            {
                node.Selected = true;
            }
        }

        /// <summary>
        /// Clears the selection by reporting a null selected equation node to ProjectReportHandler.
        /// No view model flags are changed here.
        /// </summary>
        private void ClearSelection()
        {
            ProjectReportHandler.Instance.OnSelectedEquationNodeUpdated(null);
        }

        /// <summary>
        /// Resolves the bridge service and executes its command named DeleteCommand on the model's
        /// current selection.
        /// </summary>
        private void DeleteSelection()
        {
            ModelMaker.ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>()
                .CreateCommand("DeleteCommand").Execute(Model.Selection);
        }



        #region Deletion

        /// <returns>true means proceed</returns>
        private bool DeleteSelectionUserVerification(INode node, bool deleteReportLine = true)
        {
            // Top-level groups go through DeleteTopLevelGroupUserVerification first. An equation
            // used as a report line item then needs a Yes answer before deletion proceeds.
            var mainScreen = ProjectReportHandler.Instance.MainScreen;

            var group = node as IGroupNode;

            if (!DeleteTopLevelGroupUserVerification(group))
            {
                return false;
            }

            var equationNode = node as IEquationNode;

            if (equationNode?.IsReportLineItem == true)
            {
                if (mainScreen.ShowAlert(
                        node.Name + " is used on one or more reports. Deleting it will remove it from all reports. Do you want to continue?",
                        MsgBoxStyle.Question | MsgBoxStyle.YesNo | MsgBoxStyle.Critical) !=
                    MsgBoxResult.Yes)
                {
                    return false;
                }
            }
            return true;
        }


        /// <summary>
        /// A top-level built-in group cannot be deleted; an alert is shown and false is returned.
        /// Any other top-level group needs a Yes to the warning that deleting sheets clears the
        /// undo list. Groups below the top level pass without a prompt.
        /// </summary>
        private bool DeleteTopLevelGroupUserVerification(IGroupNode group)
        {
            var mainScreen = ProjectReportHandler.Instance.MainScreen;

            if (((INode)group).IsTopLevelNode)
            {
                if (group.IsBuiltIn)
                {
                    mainScreen.ShowAlert("You cannot delete " + ((INode)group).Name + ".");
                    return false;
                }

                return mainScreen.ShowAlert(
                           "Deleting sheets cannot be undone, and will clear the undo list. Are you sure you want to continue?",
                           MsgBoxStyle.Question | MsgBoxStyle.YesNo | MsgBoxStyle.Critical) == MsgBoxResult.Yes;
            }
            return true;
        }

        #endregion Deletion

        #region Movement
        /// <summary>
        /// Collects selected nodes depth-first. For each top-level group it takes the group itself
        /// if selected, then its selected descendants in child order. Top-level nodes that are not
        /// group view models contribute nothing.
        /// </summary>
        public IEnumerable<NodeViewModel> Selection()
        {
            var selection = new List<NodeViewModel>();
            foreach (var item in TopLevelNodes)
            {
                selection.AddRange(selectedItemsInGroup(item as GroupNodeViewModel, true));
            }
            return selection;
        }

        /// <summary>
        /// Splits the selection into selected top-level groups and everything selected beneath
        /// them. Passing false at the top level keeps top-level groups out of the second list,
        /// while nested selected groups stay in it. Both lists are materialised, so callers can
        /// reorder TopLevelNodes while iterating over them.
        /// </summary>
        private (IEnumerable<GroupNodeViewModel> group, IEnumerable<NodeViewModel> nonGroup) GetSelectedNodesByLevel()
        {
            var group = TopLevelNodes.OfType<GroupNodeViewModel>().Where(n => n.Selected).ToList();

            var nonGroup = new List<NodeViewModel>();
            foreach (var item in TopLevelNodes)
            {
                nonGroup.AddRange(selectedItemsInGroup(item as GroupNodeViewModel, false));
            }

            return (group, nonGroup);
        }

        /// <summary>
        /// Recursive helper. A null item yields an empty list, and includeGroup decides whether the
        /// item itself counts. Child groups are always searched with includeGroup true, and
        /// equation children are added only when selected.
        /// </summary>
        private IEnumerable<NodeViewModel> selectedItemsInGroup(GroupNodeViewModel item, bool includeGroup)
        {
            if (item == null)
            {
                return new List<NodeViewModel>();
            }

            var selection = new List<NodeViewModel>();

            if (includeGroup && item.Selected)
            {
                selection.Add(item);
            }
            if (item.Children != null)
            {
                foreach (var node in item.Children)
                {
                    var group = node as GroupNodeViewModel;
                    selection.AddRange(selectedItemsInGroup(group, true));

                    var equationNode = node as EquationNodeViewModel;
                    if (equationNode != null && equationNode.Selected)
                        selection.Add(equationNode);
                }
            }

            return selection;
        }


        /// <summary>
        /// Applies moveAction to each given top-level group in order. A null argument throws
        /// ArgumentNullException.
        /// </summary>
        private void MoveTopLevelNodes(IEnumerable<GroupNodeViewModel> topLevelGroupNodes,
            Action<GroupNodeViewModel> moveAction)
        {
            if (topLevelGroupNodes == null)
            {
                throw new ArgumentNullException("topLevelGroupNodes");
            }
            if (moveAction == null)
            {
                throw new ArgumentNullException("moveAction");
            }

            foreach (var node in topLevelGroupNodes)
            {
                moveAction(node);
            }
        }

        /// <summary>
        /// Moves each selected child one step up or down, relative to the neighbour that moveFunc
        /// returns. Equations pass true to moveFunc and groups pass false. When a downward move
        /// finds no neighbour, checkMoveOutofLastSectionIntoTLG may lift the node out of its last
        /// section. A neighbour whose parent is not a group view model leaves the node where it is.
        /// </summary>
        private void MoveChildNodesUpDown(IEnumerable<NodeViewModel> childNodes,
            Func<NodeViewModel, bool, NodeViewModel> moveFunc, bool moveUp)
        {
            if (childNodes == null)
            {
                throw new ArgumentNullException("childNodes");
            }
            if (moveFunc == null)
            {
                throw new ArgumentNullException("moveFunc");
            }

            foreach (var node in childNodes)
            {
                var selectionIsGroup = (node as GroupNodeViewModel) != null;

                var newNode = moveFunc(node, !selectionIsGroup);

                if (moveUp == false && newNode == null)
                {
                    checkMoveOutofLastSectionIntoTLG(node);
                }
                else if (newNode != null && newNode.Parent is GroupNodeViewModel)
                {
                    var newNodeAsGroup = newNode as GroupNodeViewModel;
                    var nodeParent = node.Parent as GroupNodeViewModel;

                    // An equation that meets an expanded group enters it instead of swapping.
                    // Moving down, it becomes the group's first child. Moving up, it becomes the
                    // group's last child, unless that group is its own parent.
                    if (!(node is GroupNodeViewModel) &&
                        newNodeAsGroup != null && newNodeAsGroup.Expanded == true)
                    {
                        if (moveUp)
                        {
                            // The neighbour above is the node's own group, so the node was that
                            // group's first child. The node is placed in the grandparent at the
                            // group's index, which puts it just before the group.
                            if (nodeParent == newNodeAsGroup)
                            {
                                var newNodeAsGroupParent = newNodeAsGroup.Parent as GroupNodeViewModel;
                                if (newNodeAsGroupParent != null)
                                {
                                    moveFromTo(node, nodeParent, newNodeAsGroupParent,
                                               newNodeAsGroupParent.Children.IndexOf(newNodeAsGroup));
                                }
                            }
                            else
                            {
                                moveFromTo(node, nodeParent, newNodeAsGroup);
                            }
                        }
                        else
                        {
                            moveFromTo(node, nodeParent, newNodeAsGroup, 0);
                        }
                    }
                    else
                    {
                        // changedGroups is true when the neighbour sits in a different group that
                        // is not top-level. In that case the node goes to the end of that group
                        // when moving up, and to its start when moving down.
                        var nodeNewParent = newNode.Parent as GroupNodeViewModel;
                        var changedGroups = nodeNewParent != nodeParent && nodeNewParent.IsTopLevelNode == false;

                        if (moveUp)
                        {
                            if (changedGroups)
                            {
                                moveFromTo(node, nodeParent, nodeNewParent);

                            }
                            else
                            {
                                // Same group: the index is read before moveFromTo removes the
                                // node, which produces a swap. With the node at 2 and the
                                // neighbour above at 1, index 1 is read, the node is removed and
                                // then inserted at 1.
                                moveFromTo(node, nodeParent, nodeNewParent, nodeNewParent.Children.IndexOf(newNode));
                            }
                        }
                        else
                        {
                            if (changedGroups)
                            {
                                moveFromTo(node, nodeParent, nodeNewParent, 0);
                            }
                            else
                            {

                                // With the node at 2 and the neighbour below at 3, index 3 is
                                // read. Removing the node shifts the neighbour to 2, and inserting
                                // at 3 places the node after it.
                                moveFromTo(node, nodeParent, nodeNewParent, nodeNewParent.Children.IndexOf(newNode));
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Appends to the end of the target, since -1 tells the four-argument overload to add
        /// rather than insert.
        /// </summary>
        private void moveFromTo(NodeViewModel node, GroupNodeViewModel fromGroup, GroupNodeViewModel toGroup)
        {
            moveFromTo(node, fromGroup, toGroup, -1);
        }

        /// <summary>
        /// Removes the node from fromGroup, or from TopLevelNodes when fromGroup is null. It then
        /// adds the node to toGroup, or to TopLevelNodes when toGroup is null, at indexInToGroup,
        /// with -1 meaning append. Parent is updated to match. Callers compute the index before
        /// this removal happens.
        /// </summary>
        private void moveFromTo(NodeViewModel node, GroupNodeViewModel fromGroup, GroupNodeViewModel toGroup, int indexInToGroup)
        {
            if (fromGroup == null) //was Top Level Group
            {
                TopLevelNodes.Remove(node);
            }
            else
            {
                fromGroup.Children.Remove(node);
            }

            if (toGroup == null) //moves to Top Level Group
            {
                if (indexInToGroup == -1)
                {
                    TopLevelNodes.Add(node);
                }
                else
                {
                    TopLevelNodes.Insert(indexInToGroup, node);
                }
                node.Parent = this;
            }
            else //moves to another Group
            {
                if (indexInToGroup == -1)
                {
                    toGroup.Children.Add(node);
                }
                else
                {
                    toGroup.Children.Insert(indexInToGroup, node);
                }
                node.Parent = toGroup;
            }
        }

        /// <summary>
        /// Lets an equation leave a section downward. It moves only when it is the last child of a
        /// non-top-level group that is itself the last child of its parent group; it is then
        /// appended to that parent. For a sheet holding sections A and B, with B last, moving B's
        /// last equation down makes it the sheet's last child, after B.
        /// </summary>
        private void checkMoveOutofLastSectionIntoTLG(NodeViewModel node)
        {
            var equationNode = node as EquationNodeViewModel;

            if (equationNode == null)
            {
                return;
            }

            var groupNode = equationNode.Parent as GroupNodeViewModel;
            if (groupNode == null)
            {
                return;
            }

            if (groupNode.IsTopLevelNode)
            {
                return;
            }

            var groupNodesParent = groupNode.Parent as GroupNodeViewModel;

            if (groupNodesParent == null)
            {
                return;
            }

            if (groupNode.Children.IndexOf(node) != groupNode.Children.Count - 1)
            {
                return;
            }

            if (groupNodesParent.Children.IndexOf(groupNode) != groupNodesParent.Children.Count - 1)
            {
                return;
            }

            // Any exception thrown by the move is caught and discarded.
            try
            {
                moveFromTo(node, groupNode, groupNodesParent);
            }
            catch (Exception)
            {
            }
            return;
        }


        /// <summary>
        /// Routes each node. A group passes a TrySubstringName check and then leaves its containing
        /// group via moveGroupFunc; any other node moves between groups via moveFunc. A Cancel from
        /// TrySubstringName returns from the method, so nodes later in the list are not moved.
        /// </summary>
        private void MoveChildNodesLeftRight(IEnumerable<NodeViewModel> childNodes,
            Func<NodeViewModel, NodeViewModel> moveFunc, Func<GroupNodeViewModel, int> moveGroupFunc)
        {
            if (childNodes == null)
            {
                throw new ArgumentNullException("childNodes");
            }
            if (moveFunc == null)
            {
                throw new ArgumentNullException("moveFunc");
            }

            foreach (var node in childNodes)
            {
                var groupNode = node as GroupNodeViewModel;

                if (groupNode != null)
                {
                    if (groupNode.TrySubstringName() == MessageBoxResult.Cancel)
                    {
                        return;
                    }
                    MoveChildNodeLeftRightOutsideContainingGroup(groupNode, moveGroupFunc);
                }
                else
                {
                    MoveChildNodeLeftRightInsideGroups(node, moveFunc);
                }
            }
        }

        /// <summary>
        /// moveGroupFunc gives the target top-level index, with -1 meaning no move. The group is
        /// removed from its current container and inserted into TopLevelNodes at that index, or
        /// appended when the index is at or past Count. It is then re-parented via ParentKB,
        /// expanded and focused.
        /// </summary>
        private void MoveChildNodeLeftRightOutsideContainingGroup(GroupNodeViewModel node, Func<GroupNodeViewModel, int> moveGroupFunc)
        {
            var index = moveGroupFunc(node);

            if (index == -1)
                return;

            if (node.IsTopLevelNode)
            {
                TopLevelNodes.Remove(node);
            }
            else
            {
                ((GroupNodeViewModel)node.Parent).Children.Remove(node);
            }

            if (index >= TopLevelNodes.Count)
            {
                TopLevelNodes.Add(node);
            }
            else
            {
                TopLevelNodes.Insert(index, node);
            }
            node.Parent = node.ParentKB();
            node.Expanded = true;
            node.IsFocused = true;
        }

        /// <summary>
        /// When the neighbour is top-level, the node is appended into it as a group. Otherwise the
        /// node is inserted into the neighbour's parent at the neighbour's index, read before
        /// removal, and focused. A null neighbour leaves the node in place.
        /// </summary>
        private void MoveChildNodeLeftRightInsideGroups(NodeViewModel node, Func<NodeViewModel, NodeViewModel> moveFunc)
        {
            var newNode = moveFunc(node);

            if (newNode == null)
                return;

            var nodesParent = node.Parent as GroupNodeViewModel;

            if (newNode.IsTopLevelNode)
            {
                moveFromTo(node, nodesParent, newNode as GroupNodeViewModel);
            }
            else if (newNode.Parent != null)
            {
                var newGroupParent = newNode.Parent as GroupNodeViewModel;

                moveFromTo(node, nodesParent, newGroupParent, newGroupParent.Children.IndexOf(newNode));

                node.IsFocused = true;
            }
        }


        /// <summary>
        /// Unlike MoveChildNodesLeftRight, every node, groups included, goes through
        /// MoveChildNodeLeftRightInsideGroups. There is no name check and no promotion to the top
        /// level.
        /// </summary>
        private void ShiftMoveChildNodesLeftRight(IEnumerable<NodeViewModel> childNodes,
            Func<NodeViewModel, NodeViewModel> moveFunc)
        {
            if (childNodes == null)
            {
                throw new ArgumentNullException("childNodes");
            }
            if (moveFunc == null)
            {
                throw new ArgumentNullException("moveFunc");
            }

            foreach (var node in childNodes)
            {
                MoveChildNodeLeftRightInsideGroups(node, moveFunc);
            }
        }


        #region SelectionMover

        /// <summary>
        /// Nests selected top-level groups into their right neighbour and shifts child nodes with
        /// NodeToRight, all within one undo composite.
        /// </summary>
        private void MoveSelectionShiftRight()
        {
            var undoManager = UndoManager.Instance;
            var levelNodes = GetSelectedNodesByLevel();
            var topLevelNodes = levelNodes.group;
            var childNodes = levelNodes.nonGroup;

            undoManager.PushComposite("MoveSelectionShiftRight");

            //shift Right only required for Top Level Groups, not the Children
            MoveTopLevelNodes(topLevelNodes,
                              node =>
                              {
                                  if (node.Model.IsBuiltIn)
                                  {
                                      return;
                                  }
                                  // A group at index 5 is removed and appended to the children of
                                  // the node that was at index 6. The last position, checked
                                  // against Model.TopLevelNodes.Count, stays put. The neighbour is
                                  // cast to GroupNodeViewModel.
                                  var index = TopLevelNodes.IndexOf(node);

                                  if (index != Model.TopLevelNodes.Count - 1)
                                  {
                                      var targetNode = TopLevelNodes[index + 1];
                                      TopLevelNodes.Remove(node);

                                      var group = (GroupNodeViewModel)targetNode;
                                      group.Children.Add(node);
                                      node.Parent = group;

                                      ProjectReportHandler.BringIntoView(node.Model, false);
                                  }
                              });

            ShiftMoveChildNodesLeftRight(childNodes, NodeViewModelMover.NodeToRight);

            undoManager.PopComposite(false);
        }

        /// <summary>
        /// Mirror of MoveSelectionShiftRight toward the left neighbour, limited by the index check
        /// below.
        /// </summary>
        private void MoveSelectionShiftLeft()
        {
            var undoManager = UndoManager.Instance;
            var levelNodes = GetSelectedNodesByLevel();
            var topLevelNodes = levelNodes.group;
            var childNodes = levelNodes.nonGroup;

            undoManager.PushComposite("MoveSelectionShiftLeft");

            //shift Left only required for Top Level Groups, not the Children
            MoveTopLevelNodes(topLevelNodes,
                              node =>
                              {
                                  if (node.Model.IsBuiltIn)
                                  {
                                      return;
                                  }
                                  var index = TopLevelNodes.IndexOf(node);

                                  // Only nodes at index 4 or later are nested into their left
                                  // neighbour, so the first three top-level nodes never receive a
                                  // sheet this way. A sheet at index 4 moves into the node at
                                  // index 3.
                                  if (index > 3)
                                  {
                                      var targetNode = TopLevelNodes[index - 1];
                                      TopLevelNodes.Remove(node);

                                      var group = (GroupNodeViewModel)targetNode;
                                      group.Children.Add(node);
                                      node.Parent = group;

                                      ProjectReportHandler.BringIntoView(node.Model, false);
                                  }
                              });

            ShiftMoveChildNodesLeftRight(childNodes, NodeViewModelMover.NodeToLeft);

            undoManager.PopComposite(false);
        }

        /// <summary>
        /// Swaps selected top-level groups one place to the left and moves child nodes left. It
        /// then refreshes counterflow indicators and restores focus.
        /// </summary>
        private void MoveSelectionLeft()
        {
            var undoManager = UndoManager.Instance;
            var levelNodes = GetSelectedNodesByLevel();
            var topLevelNodes = levelNodes.group;
            var childNodes = levelNodes.nonGroup;
            undoManager.PushComposite("MoveSelectionLeft");

            // Captured before the moves and re-applied after them, since the moves remove and
            // re-insert view models. SingleOrDefault throws if more than one of these nodes
            // reports focus.
            var focused = topLevelNodes.Union(childNodes).Where(n => n.IsFocused ?? false).SingleOrDefault();
            MoveTopLevelNodes(topLevelNodes,
                              node =>
                              {
                                  if (node.Model.IsBuiltIn)
                                  {
                                      return;
                                  }

                                  // A Cancel from TrySubstringName leaves this group in place, and
                                  // the other selected groups are still processed.
                                  if (node.TrySubstringName() == MessageBoxResult.Cancel)
                                  {
                                      return;
                                  }

                                  // A group at index 4 with a non-built-in node at 3 becomes
                                  // Move(4, 3). Index 0, or a built-in left neighbour, blocks the
                                  // move; the neighbour is looked up in Model.TopLevelNodes by
                                  // this index.
                                  var index = TopLevelNodes.IndexOf(node);

                                  //Enables only one possibility (top left) to insert new Top Level Nodes
                                  if (index > 0 && ((IGroupNode)Model.TopLevelNodes[index - 1]).IsBuiltIn == false)
                                  {
                                      TopLevelNodes.Move(index, index - 1);
                                      ProjectReportHandler.BringIntoView(node.Model, false);
                                  }
                              });

            MoveChildNodesLeftRight(childNodes, NodeViewModelMover.NodeToLeft, NodeViewModelMover.IndexNodeToLeft);

            // Only equation view models in the moved selection are refreshed here, together with
            // the nodes linked to them.
            UpdateEquationCounterflowIndicators(topLevelNodes.Union(childNodes).OfType<EquationNodeViewModel>());

            if (focused != null)
            {
                focused.IsFocused = true;
            }

            undoManager.PopComposite(false);
        }

        /// <summary>
        /// Mirror of MoveSelectionLeft: top-level groups swap with their right neighbour, and
        /// children move with NodeToRight.
        /// </summary>
        private void MoveSelectionRight()
        {
            var undoManager = UndoManager.Instance;
            var levelNodes = GetSelectedNodesByLevel();
            var topLevelNodes = levelNodes.group;
            var childNodes = levelNodes.nonGroup;
            undoManager.PushComposite("MoveSelectionRight");

            var focused = topLevelNodes.Union(childNodes).Where(n => n.IsFocused ?? false).SingleOrDefault();
            MoveTopLevelNodes(topLevelNodes,
                              node =>
                              {
                                  if (node.Model.IsBuiltIn)
                                  {
                                      return;// no point trying to shift a property sheet
                                  }


                                  if (node.TrySubstringName() == MessageBoxResult.Cancel)
                                  {
                                      return;
                                  }

                                  // A group at index 2 with a non-built-in node at 3 becomes
                                  // Move(2, 3). The last index, or a built-in right neighbour,
                                  // blocks the move.
                                  var index = TopLevelNodes.IndexOf(node);

                                  //Moving Top Level Nodes backwards is allowed with restrictions
                                  //Checks if Index is not out of Bound and if next node is not a Property Sheet
                                  if (index < Model.TopLevelNodes.Count - 1 &&
                                      ((IGroupNode)Model.TopLevelNodes[index + 1]).IsBuiltIn == false)
                                  {
                                      TopLevelNodes.Move(index, index + 1);
                                      ProjectReportHandler.BringIntoView(node.Model, false);
                                  }
                              });

            MoveChildNodesLeftRight(childNodes, NodeViewModelMover.NodeToRight, NodeViewModelMover.IndexNodeToRight);
            UpdateEquationCounterflowIndicators(topLevelNodes.Union(childNodes).OfType<EquationNodeViewModel>());

            if (focused != null)
            {
                focused.IsFocused = true;
            }

            undoManager.PopComposite(false);
        }

        /// <summary>
        /// Moves only child nodes. Selected top-level groups stay where they are, although they
        /// still take part in the focus capture.
        /// </summary>
        private void MoveSelectionUp()
        {
            var undoManager = UndoManager.Instance;
            var levelNodes = GetSelectedNodesByLevel();
            var topLevelNodes = levelNodes.group;
            var childNodes = levelNodes.nonGroup;
            undoManager.PushComposite("MoveSelectionUp");

            //Moves Nodes one position up. If not possible the lowest node of the upper group is taken for swapping
            var focused = topLevelNodes.Union(childNodes).Where(n => (n.IsFocused ?? false) == true).SingleOrDefault();

            MoveChildNodesUpDown(childNodes, NodeViewModelMover.NodeAbove, true);

            UpdateEquationCounterflowIndicators(topLevelNodes.Union(childNodes).OfType<EquationNodeViewModel>());

            if (focused != null)
            {
                focused.IsFocused = true;
            }

            undoManager.PopComposite(false);
        }

        /// <summary>
        /// Same as MoveSelectionUp but downward, which also lets an equation leave the last section
        /// through checkMoveOutofLastSectionIntoTLG.
        /// </summary>
        private void MoveSelectionDown()
        {
            var undoManager = UndoManager.Instance;
            var levelNodes = GetSelectedNodesByLevel();
            var topLevelNodes = levelNodes.group;
            var childNodes = levelNodes.nonGroup;
            undoManager.PushComposite("MoveSelectionDown");

            //Moves Nodes one position down. 
            //If not possible the highest node of the lower group is taken for swapping


            var focused = topLevelNodes.Union(childNodes).Where(n => (n.IsFocused ?? false) == true).SingleOrDefault();

            MoveChildNodesUpDown(childNodes, NodeViewModelMover.NodeBelow, false);

            UpdateEquationCounterflowIndicators(topLevelNodes.Union(childNodes).OfType<EquationNodeViewModel>());

            if (focused != null)
            {
                focused.IsFocused = true;
            }

            undoManager.PopComposite(false);
        }



        #endregion SelectionMover

        #endregion Movement

        #region Add
        /// <summary>
        /// Hands group creation to ProjectReportHandler.
        /// </summary>
        private void AddGroup()
        {
            ProjectReportHandler.AddGroup();
        }

        /// <summary>
        /// Adds one precedent to the selected equation node, passing false. Does nothing when no
        /// equation node is selected.
        /// </summary>
        private void AddPrecedent()
        {
            ProjectReportHandler.SelectedEquationNode?.AddPrecedents(1, false);
        }

        /// <summary>
        /// Adds one dependent in the same way, and likewise does nothing without a selected
        /// equation node.
        /// </summary>
        private void AddDependent()
        {
            ProjectReportHandler.SelectedEquationNode?.AddDependents(1, false);
        }
        #endregion Add
        #region Split & Merge

        /// <summary>
        /// Split and merge are handed to ProjectReportHandler; merge passes the model's selected
        /// equation nodes.
        /// </summary>
        private void SplitNodes()
        {
            ProjectReportHandler.SplitNodes();
        }

        private void MergeNodes()
        {
            ProjectReportHandler.MergeNodes(Model.SelectedEquationNodes);
        }
        #endregion Split & Merge

        #region Edit
        private void BeginEditEquation()
        {
        }
        private void EndEditEquation()
        {
        }
        #endregion Edit

        #endregion Commands
        /// <summary>
        /// For each node, raises change notifications for its four counterflow properties. It then
        /// does the same for every precedent and dependent that has an equation view model on this
        /// board, so both ends of each link re-read their values. Links without a view model are
        /// skipped.
        /// </summary>
        private void UpdateEquationCounterflowIndicators(IEnumerable<EquationNodeViewModel> equationNodeViewModels)
        {
            foreach (var equationNodeViewModel in equationNodeViewModels)
            {
                equationNodeViewModel.RaisePropertyChanged(() => equationNodeViewModel.HasVerticalCounterflows);
                equationNodeViewModel.RaisePropertyChanged(() => equationNodeViewModel.HasHorizontalCounterflows);
                equationNodeViewModel.RaisePropertyChanged(() => equationNodeViewModel.HasCounterflows);
                equationNodeViewModel.RaisePropertyChanged(() => equationNodeViewModel.CounterflowTooltip);

                foreach (var ancestor in equationNodeViewModel.Model.Precedents)
                {
                    var ancestorViewModel = TryFindViewModel(ancestor) as EquationNodeViewModel;
                    if (ancestorViewModel != null)
                    {
                        ancestorViewModel.RaisePropertyChanged(() => ancestorViewModel.HasVerticalCounterflows);
                        ancestorViewModel.RaisePropertyChanged(() => ancestorViewModel.HasHorizontalCounterflows);
                        ancestorViewModel.RaisePropertyChanged(() => ancestorViewModel.HasCounterflows);
                        ancestorViewModel.RaisePropertyChanged(() => ancestorViewModel.CounterflowTooltip);
                    }
                }

                foreach (var descendant in equationNodeViewModel.Model.Dependents)
                {
                    var descendantViewModel = TryFindViewModel(descendant) as EquationNodeViewModel;
                    if (descendantViewModel != null)
                    {
                        descendantViewModel.RaisePropertyChanged(() => descendantViewModel.HasVerticalCounterflows);
                        descendantViewModel.RaisePropertyChanged(() => descendantViewModel.HasHorizontalCounterflows);
                        descendantViewModel.RaisePropertyChanged(() => descendantViewModel.HasCounterflows);
                        descendantViewModel.RaisePropertyChanged(() => descendantViewModel.CounterflowTooltip);
                    }
                }
            }
        }

        /// <summary>
        /// Factory used by TopLevelNodes. A group model gets a GroupNodeViewModel and an equation
        /// model gets an EquationNodeViewModel, both parented to this board. Any other model throws
        /// InvalidOperationException.
        /// </summary>
        private NodeViewModel CreateViewModel(INode model)
        {
            var groupModel = model as IGroupNode;
            if (groupModel != null)
                return new GroupNodeViewModel(groupModel, this);

            var equationModel = model as IEquationNode;
            if (equationModel != null)
                return new EquationNodeViewModel(equationModel, this);

            throw new InvalidOperationException(string.Format("Unable to create view model for model: {0}.", model));
        }

        /// <summary>
        /// Inverse of CreateViewModel, used by the collection to reach the model behind a view
        /// model. Unknown view model types throw InvalidOperationException.
        /// </summary>
        private INode GetModelFromViewModel(NodeViewModel viewModel)
        {
            var group = viewModel as GroupNodeViewModel;
            if (group != null)
                return group.Model;

            var equation = viewModel as EquationNodeViewModel;
            if (equation != null)
                return equation.Model;

            throw new InvalidOperationException("Unable to get model for view model.");
        }

        /// <summary>
        /// Searches top-level nodes by reference first, then asks each group view model to search
        /// its own subtree and returns the first match. A non-node argument or an unmatched node
        /// gives null.
        /// </summary>
        public ViewModelBase TryFindViewModel(object model)
        {
            var nmodel = model as INode;
            if (nmodel == null)
            {
                return null;
            }
            foreach (var node in TopLevelNodes)
            {
                if (nmodel == node.Node)
                {
                    return node;
                }
            }

            var groups = TopLevelNodes.Where(vm => vm.Node is IGroupNode);
            foreach (var vm in groups)
            {
                var output = vm.TryFindViewModel(nmodel);
                if (output != null)
                {
                    return output;
                }
            }

            return null;
        }

        /// <summary>
        /// Disposes nested view models depth-first through ReleaseGroup, then disposes and clears
        /// the top-level collection.
        /// </summary>
        public void Dispose()
        {
            foreach (var topLevelNode in TopLevelNodes)
            {
                var group = topLevelNode as GroupNodeViewModel;
                if (group != null)
                    ReleaseGroup(group);
            }

            TopLevelNodes?.Dispose();
            TopLevelNodes?.Clear();
        }

        /// <summary>
        /// Children are released before the group itself: child groups recursively, and equation
        /// view models directly.
        /// </summary>
        private void ReleaseGroup(GroupNodeViewModel groupNode)
        {
            foreach (var child in groupNode.Children)
            {
                var group = child as GroupNodeViewModel;
                if (group != null)
                    ReleaseGroup(group);
                else
                {
                    var equation = child as EquationNodeViewModel;
                    if (equation != null)
                        equation.Dispose();
                }
            }
            groupNode.Dispose();
        }

        /// <summary>
        /// Passes the icon visibility flag to every top-level node view model.
        /// </summary>
        internal void OnToggleEquationNodeIcons(bool equationNodeIconsVisible)
        {
            foreach (var groupNode in this.TopLevelNodes)
            {
                groupNode.OnToggleEquationIconsVisible(equationNodeIconsVisible);
            }
        }

        /// <summary>
        /// Runs ManageTableSheetCommand on each selected, non-built-in top-level group. Inside an
        /// inputs group, selected nested groups run it as well.
        /// </summary>
        internal void ManageTableSheetCommand()
        {
            foreach (var item in TopLevelNodes.OfType<GroupNodeViewModel>())
            {
                if (item.Selected && !item.Model.IsBuiltIn)
                    item.ManageTableSheetCommand.Execute(null);

                if (item.Model.IsInputsGroup)
                    processTableSheetCommandOnChildGroups(item);
            }
        }

        /// <summary>
        /// Searches depth-first. A selected child group runs the command and its own children are
        /// not visited; an unselected one is searched further.
        /// </summary>
        private void processTableSheetCommandOnChildGroups(GroupNodeViewModel item)
        {
            foreach (var childItem in item.Children.OfType<GroupNodeViewModel>())
            {
                if (childItem.Selected)
                    childItem.ManageTableSheetCommand.Execute(null);
                else
                    processTableSheetCommandOnChildGroups(childItem);
            }
        }
    }
}

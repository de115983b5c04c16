/*
 * Backs a popup that picks and orders the arrays (dimensions) one equation node varies over.
 * Refresh rebuilds Subscripts with the node's own dimensions first, checked and in their current
 * order, followed by the project's other dimensions unchecked. Clicking an item records it as the
 * selection that the move-up and move-down commands act on, and only checked items can move.
 * Closing the popup gathers the checked items in list order, looks each up by header in the
 * project's dimensions, and assigns the result to the node. Disposing also disposes the parent
 * view model, with a flag that stops a repeated call from doing it twice.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq.Expressions;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.CommandWpf;
using ModelMaker;
using FenbeRo;
using UINext.Compatibility;
using UINext.Helpers;
using UINext.Properties;

namespace UINext.ViewModels
{
    public class EquationNodeDimensionsViewModel: ViewModelBase, IDisposable
    {
        private WeakPropertyWatcher<IEquationNode> PropertyWatcher;
        private bool _disposingParent;

        private EquationNodeViewModel ParentViewModel { get; }
        public IEquationNode Model => ParentViewModel.Model;

        private static bool enableDimensionsEdit(IEquationNode model)
        {
            // Dimensions can be edited only for inputs and placeholders; the tooltip explains that
            // a calculation's arrays follow from its inputs.
            return model.IsInput || model.IsPlaceholder;
        }

        public bool IsEnabled => enableDimensionsEdit(Model);
        
        public string IconPath => "pack://application:,,,/ModelMaker;component/assets/icons/equation-nodes/eqnode-dimensions.png";
        
        public string ToolTip
        {
            get
            {
                // The tooltip has three texts: no dimensions, editable dimensions, and read-only
                // dimensions with the explanation added.
                if (Model.HasDimensions)
                {
                    if (enableDimensionsEdit(Model))
                    {
                        return "Varies by " + Model.Dimensions;
                    }
                    else
                    {
                        return "Varies by " + Model.Dimensions +". You can't change the arrays for a calculation directly, since they depend on the arrays of its ultimate inputs. You can only change arrays for inputs or placeholders.";
                    }
                }
                else
                {
                    return "Does not vary over any array";
                }
                
            }
        }

        public ObservableCollection<MenuItemViewModel> Subscripts { get; private set; }

        public RelayCommand MoveUpCommand { get; set; }
        public RelayCommand MoveDownCommand { get; set; }
        public RelayCommand<string> AddOrEditSubscriptCommand { get; set; }
        public RelayCommand ArraysManageSelectionCommand { get; set; }
        public RelayCommand ClosePopupCommand { get; set; }
        public RelayCommand<MenuItemViewModel> ItemClickedCommand { get; set; }

        private MenuItemViewModel _selectedItem;

        public EquationNodeDimensionsViewModel(EquationNodeViewModel parentViewModel)
        {
            ParentViewModel = parentViewModel;
            // The tooltip text is built from Dimensions, so the watcher raises ToolTip whenever
            // the node's Dimensions change.
            PropertyWatcher = new WeakPropertyWatcher<IEquationNode>(Model)
                .RegisterHandler(_ => _.Dimensions, _ =>
                {
                    RaisePropertyChanged(nameof(ToolTip));
                });

            Subscripts = new ObservableCollection<MenuItemViewModel>();

            MoveUpCommand = new RelayCommand(MoveUp, CanMoveUp);
            MoveDownCommand = new RelayCommand(MoveDown, CanMoveDown);
            AddOrEditSubscriptCommand = new RelayCommand<string>(AddOrEditSubscript);
            ArraysManageSelectionCommand = new RelayCommand(ManageSubscripts);
            ClosePopupCommand = new RelayCommand(closePopupWindow);
            ItemClickedCommand = new RelayCommand<MenuItemViewModel>(OnItemClicked);
        }

        private bool CanMoveUp()
        {
            // A move up needs a selected, checked item that is not already first; after Dispose
            // sets Subscripts to null, the null-conditional makes the comparison false.
            return _selectedItem != null && _selectedItem.IsChecked && Subscripts?.IndexOf(_selectedItem) > 0;
        }

        private void MoveUp()
        {
            int oldIndex = Subscripts.IndexOf(_selectedItem);
            // This relies on CanMoveUp having held, so oldIndex is at least 1 and oldIndex - 1 is
            // a valid target.
            Subscripts.Move(oldIndex, oldIndex - 1);
        }

        private bool CanMoveDown()
        {
            if (Subscripts == null) { return false; }
            // The last index is Count - 1, so with three items only those at 0 and 1 can move
            // down.
            return _selectedItem != null && _selectedItem.IsChecked && Subscripts.IndexOf(_selectedItem) < Subscripts.Count - 1;
        }

        private void MoveDown()
        {
            int oldIndex = Subscripts.IndexOf(_selectedItem);
            Subscripts.Move(oldIndex, oldIndex + 1);
        }

        public void Refresh()
        {
            // The list is cleared first so that repeated refreshes don't add the same dimensions
            // again.
            Subscripts.Clear();
            var node = ParentViewModel.Model;
            if (node != null)
            {
                if (node.HasDimensions)
                {
                    // The node's dimensions are added first, checked and in order, and
                    // closePopupWindow keeps list order, so the node's order survives an unchanged
                    // popup.
                    for (var i = 0; i < node.Dimensions.Count; i++)
                    {
                        var newItem = new MenuItemViewModel(node.Dimensions[i].Name, ItemClickedCommand, null, true, node);
                        Subscripts.Add(newItem);
                    }
                }
            }

            foreach (var subscript in ParentViewModel.Project.Dimensions)
            {
                // Project dimensions the node lacks are added unchecked; if the node's Dimensions
                // is null, the comparison is null rather than false, so nothing is added here.
                if (node.Dimensions?.Contains(subscript) == false)
                {
                    var newItem = new MenuItemViewModel(subscript.Name, ItemClickedCommand, null, false, node);
                    Subscripts.Add(newItem);
                }
            }
        }

        /// <summary>
        /// The selection decides whether the move commands can run, so both are told to query
        /// CanExecute again.
        /// </summary>
        private void OnItemClicked(MenuItemViewModel item)
        {
            _selectedItem = item;
            MoveUpCommand?.RaiseCanExecuteChanged();
            MoveDownCommand?.RaiseCanExecuteChanged();
        }

        private void AddOrEditSubscript(string subscriptName)
        {
            var addOrEditSubscriptCommand = ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>().CreateCommand("AddOrEditSubscriptCommand");
            var parameters = new System.Collections.Generic.Dictionary<string, object>{{"node", ParentViewModel.Model}, {"subscript", subscriptName}};
            // The parent closes the dimensions popup before the bridge command runs; the command
            // receives the node and the subscript name in a dictionary under the keys "node" and
            // "subscript".
            ParentViewModel.CloseDimensionsCmd.Execute(null);
            addOrEditSubscriptCommand.Execute(parameters);
        }
        
        private void ManageSubscripts()
        {
            var cmd = ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>().CreateCommand("ArraysManageSelectionCommand");
            ParentViewModel.CloseDimensionsCmd.Execute(null);
            cmd.Execute(null);
        }
        private void closePopupWindow()
        {
            // A new set is built from the checked items in their current list order, so any moves
            // decide the node's dimension order; each header is looked up as a name in the
            // project's dimensions.
            MMDimensions selectedSubscripts = new MMDimensions();
            var dimensions = ParentViewModel.Project.Dimensions;
            for (int i = 0; i < Subscripts.Count; i++)
            {
                if (Subscripts[i].IsChecked)
                {
                    selectedSubscripts.Add(dimensions[Subscripts[i].Header]);
                }
            }
            ParentViewModel.Model.Dimensions = selectedSubscripts;

            // The popup is hidden only after the node's dimensions have been assigned.
            ParentViewModel.ShowDimensionsPopup = false;
        }

        public void Dispose()
        {
            // The flag is set before the parent's Dispose is called, so if the parent disposes
            // this view model in turn, the second call skips the parent.
            Subscripts = null;
            if (!_disposingParent)
            {
                _disposingParent = true;
                ParentViewModel?.Dispose();
            }
        }
    }
}

/*
 * Supplies the menu of flag nodes that an equation node can be given. UpdateFlags takes each
 * project equation node whose IsFlag is set and builds a menu item from its name and the parent's
 * SetFlagCommand. It runs once in the constructor and can be called again to rebuild the list.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using GalaSoft.MvvmLight;
using FenbeRo;
using System.Linq;

namespace UINext.ViewModels
{
    public class EquationNodeFlagMenuViewModel : ViewModelBase, IDisposable
    {
        bool canApplyFlag;

        public EquationNodeViewModel NodeViewModel { get; private set; }
        public ObservableCollection<MenuItemViewModel> FlagMenuItems { get; private set; }

        public bool CanApplyFlag
        {
            get => canApplyFlag;
            set => Set(nameof(CanApplyFlag), ref canApplyFlag, value);
        }

        public EquationNodeFlagMenuViewModel(EquationNodeViewModel nodeViewModel)
        {
            NodeViewModel = nodeViewModel;
            FlagMenuItems = new ObservableCollection<MenuItemViewModel>();
            UpdateFlags();
        }

        private IEnumerable<IEquationNode> GetAllFlags()
        {
            // With no project there are no flags, so the menu is left empty instead of failing.
            if (NodeViewModel.Project == null)
            {
                return new List<IEquationNode>();
            }
            return NodeViewModel.Project.EquationNodes().Where(n => n.IsFlag);
        }

        public void UpdateFlags()
        {
            var flags = GetAllFlags();
            FlagMenuItems.Clear();
            foreach (var flag in flags)
            {
                var flagItem = new MenuItemViewModel(flag.Name, NodeViewModel.SetFlagCommand, null, false, flag.Name);
                FlagMenuItems.Add(flagItem);
            }
        }

        public void Dispose()
        {
            // The items are cleared and released, and then the node view model passed in is
            // disposed as well.
            FlagMenuItems.Clear();
            FlagMenuItems = null;
            NodeViewModel?.Dispose();
        }
    }
}

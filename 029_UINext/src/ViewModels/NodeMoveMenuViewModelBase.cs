/*
 * Base for menus that list move destinations. Reading MoveMenuItems makes the subclass rebuild the
 * items first. GenerateSubMenuItems mirrors a group tree as nested menu items, and the subclass
 * supplies each item's command and tooltip for that destination.
 */
using System;
using System.Collections.ObjectModel;
using GalaSoft.MvvmLight;
using UINext.Services;
using FenbeRo;
using GalaSoft.MvvmLight.CommandWpf;

namespace UINext.ViewModels
{
	abstract public class NodeMoveMenuViewModelBase
	{
		public ObservableCollection<MenuItemViewModel> MoveMenuItems
		{
			get
			{
				// Every read regenerates the items before returning, and the same collection
				// instance is returned each time.
				GenerateMoveMenuItems();
				return FreshMenuItems;
			}
		}

        public abstract void GenerateMoveMenuItems();

		public readonly MoveServiceProvider ServiceProvider = new MoveServiceProvider();

        protected readonly ObservableCollection<MenuItemViewModel> FreshMenuItems;

        public abstract MoveCommandBase GetCommand(ViewModelBase destination);
        public abstract String GenerateTooltip(ViewModelBase destination);

        protected NodeMoveMenuViewModelBase()
        {
            FreshMenuItems = new ObservableCollection<MenuItemViewModel>();
        }

		public void GenerateSubMenuItems(GroupNodeViewModel node, MenuItemViewModel parentMenuItem, NodeViewModel nodeToIgnoreAdding = null)
		{
			// Returning here also leaves out every group beneath the ignored node.
			if(node == nodeToIgnoreAdding)
			{
				return;
			}

			// The child collection is created the first time a submenu is added.
			if(parentMenuItem.Children == null)
			{
				parentMenuItem.Children = new ObservableCollection<MenuItemViewModel>();
			}

            MenuItemViewModel newItem = new MenuItemViewModel(node.Name, GetCommand(node), GenerateTooltip(node));
		    parentMenuItem.Children.Add(newItem);
			
			foreach(var child in node.Children)
			{
				// Only group children become submenus; equations are not listed.
				var subGroup = child as GroupNodeViewModel;
				if(subGroup != null)
				{
					GenerateSubMenuItems(subGroup, newItem, nodeToIgnoreAdding);
				}
			}
		}
	}
}

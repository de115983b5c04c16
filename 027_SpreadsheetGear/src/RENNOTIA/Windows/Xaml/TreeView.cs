/*
 * Adapts a WPF TreeView to the ITreeView interface, forwarding size and items. It creates
 * check-box items whose Checked and Unchecked events are wired to caller-supplied handlers, and it
 * switches on panel virtualization when asked.
 */
using System.Windows;
using System.Windows.Controls;

namespace RENNOTIA.Windows.Xaml
{
	internal class TreeView : System.Windows.Controls.TreeView, ITreeView
    {
		double ITreeView.Height
		{
			get
			{
				return Height;
			}
			set
			{
				Height = value;
			}
		}

		double ITreeView.Width
		{
			get
			{
				return Width;
			}
			set
			{
				Width = value;
			}
		}
		
		void ITreeView.AddRange(ITreeViewItem[] items)
		{
			ItemsHelper.AddRange(Items, items);
		}
		
		ITreeViewItem ITreeView.MakeTreeViewItem(RoutedEventHandler itemChecked, RoutedEventHandler itemUnchecked)
		{
            TreeViewItem.CheckBoxTreeViewItem treeViewItem = new TreeViewItem.CheckBoxTreeViewItem();
        
			// The handlers attach to the inner CheckBox, so their sender is that CheckBox; its Tag
			// holds the tree item.
			treeViewItem.CheckBox.Checked += itemChecked;
            treeViewItem.CheckBox.Unchecked += itemUnchecked;

            return treeViewItem;
		}
		
		void ITreeView.VirtualizingPanelIsVirtualizingSetter()
		{
			System.Windows.Controls.VirtualizingPanel.SetIsVirtualizing(this, true);
		}
	}
}

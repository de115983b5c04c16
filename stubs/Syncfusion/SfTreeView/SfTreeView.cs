// Stand-in for Syncfusion's SfTreeView (Syncfusion.UI.Xaml.TreeView) and its node type (.TreeView.Engine):
// a tree over ItemsSource with the selected item. Compile-only: Mono has no WPF.
using System.Collections;
using System.Collections.ObjectModel;
using System.Windows.Controls;

namespace Syncfusion.UI.Xaml.TreeView
{
    public class SfTreeView : Control
    {
        public IEnumerable ItemsSource { get; set; }
        public string ChildPropertyName { get; set; }
        public object SelectedItem { get; set; }
    }
}

namespace Syncfusion.UI.Xaml.TreeView.Engine
{
    public class TreeViewNode
    {
        public object Content { get; set; }
        public TreeViewNode ParentNode { get; set; }
        public ObservableCollection<TreeViewNode> ChildNodes { get; } = new ObservableCollection<TreeViewNode>();
        public bool IsExpanded { get; set; }
        public int Level => ParentNode == null ? 0 : ParentNode.Level + 1;
    }
}

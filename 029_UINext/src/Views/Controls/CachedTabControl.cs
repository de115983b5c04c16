using System.Collections.Generic;
using System.Collections.Specialized;
using System.Windows;
using System.Windows.Controls;

namespace UINext.Views.Controls
{
    /// <summary>
    /// A TabControl that keeps the view of each tab while the tab exists: switching tabs shows the
    /// same view again (scroll position, selection, editing state) instead of building a new one
    /// from the content template. A view is dropped when its item leaves the tabs.
    /// </summary>
    public class CachedTabControl : TabControl
    {
        private readonly Dictionary<object, ContentControl> _views = new Dictionary<object, ContentControl>();

        protected override void PrepareContainerForItemOverride(DependencyObject element, object item)
        {
            base.PrepareContainerForItemOverride(element, item);
            if (element is TabItem tab && !(item is UIElement))
            {
                if (!_views.TryGetValue(item, out var view))
                {
                    view = new ContentControl { Content = item, ContentTemplate = ContentTemplate, ContentTemplateSelector = ContentTemplateSelector };
                    _views.Add(item, view);
                }
                tab.Content = view;
            }
        }

        protected override void OnItemsChanged(NotifyCollectionChangedEventArgs e)
        {
            base.OnItemsChanged(e);
            if (e.Action == NotifyCollectionChangedAction.Remove || e.Action == NotifyCollectionChangedAction.Replace || e.Action == NotifyCollectionChangedAction.Reset)
            {
                foreach (var item in new List<object>(_views.Keys))
                {
                    if (!Items.Contains(item))
                    {
                        _views.Remove(item);
                    }
                }
            }
        }
    }
}

/*
 * Chooses the undo-history row template from the runtime type of each item.
 */
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using ModelMaker;

namespace UINext.Views
{
    public class UndoHistoryItemDataTemplateSelector : DataTemplateSelector
    {
        /// <summary>
        /// The debugger steps over this method rather than into it.
        /// </summary>
        [DebuggerStepThrough]
        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            var element = container as FrameworkElement;
            if (element != null && item != null)
            {
                // Checked first, so a generic item type gets the Generic template even when it is
                // also a CompositeUndoable.
                if (item.GetType().IsGenericType)
                {
                    // FindResource searches upward from the container and throws when the key is
                    // not found.
                    return element.FindResource("DataTemplate.Generic") as DataTemplate;
                }
                if (item is CompositeUndoable)
                {
                    return element.FindResource("DataTemplate.Composite") as DataTemplate;
                }
                return element.FindResource("DataTemplate.NonGeneric") as DataTemplate;
            }
            // Returning null when the item is null or the container is not a FrameworkElement
            // leaves the choice to WPF's default template handling.
            return null;
        }
    }
}

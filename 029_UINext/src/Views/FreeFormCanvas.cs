using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace UINext.Views
{
    /// <summary>
    /// Shows the items of the focus view (its view model's Nodes: captions, node boxes, links) on
    /// a canvas, each at the X and Y of its view model (IBoundingObject), and writes each item's
    /// drawn size back to RenderedWidth and RenderedHeight, which FocusViewViewModel.Arrange lays
    /// the columns out by.
    /// </summary>
    public class FreeFormCanvas : ItemsControl
    {
        private static readonly ItemsPanelTemplate CanvasPanel = new ItemsPanelTemplate(new FrameworkElementFactory(typeof(Canvas)));

        public FreeFormCanvas()
        {
            ItemsPanel = CanvasPanel;
            SetBinding(ItemsSourceProperty, new Binding("Nodes"));
        }

        protected override void PrepareContainerForItemOverride(DependencyObject element, object item)
        {
            base.PrepareContainerForItemOverride(element, item);
            if (item is IBoundingObject && element is FrameworkElement container)
            {
                container.SetBinding(Canvas.LeftProperty, new Binding(nameof(IBoundingObject.X)));
                container.SetBinding(Canvas.TopProperty, new Binding(nameof(IBoundingObject.Y)));
                container.SizeChanged -= Container_SizeChanged;
                container.SizeChanged += Container_SizeChanged;
            }
        }

        private static void Container_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (((FrameworkElement)sender).DataContext is IBoundingObject bounds)
            {
                bounds.RenderedWidth = e.NewSize.Width;
                bounds.RenderedHeight = e.NewSize.Height;
            }
        }
    }
}

/*
 * Maps a child's full rendered rectangle into another element's coordinate space, giving its
 * bounds relative to that element.
 */
using System.Windows;

namespace UINext.Helpers
{
    public static class UIElementExtensions
    {
        public static Rect GetRelativeBounds(
            this UIElement childElement,
            UIElement relativeElement)
        {
            return childElement.TransformToVisual(relativeElement)
                .TransformBounds(new Rect(childElement.RenderSize));
        }
    }
}

using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows;
using System.Windows.Controls.Primitives;
using FenbeRo;

namespace UINext.Helpers
{
    public static class ControlExtensions
    {

        /// <summary>
        /// Moves focus to the nearest focusable ancestor. The search starts at the logical parent
        /// and then climbs the visual tree. If no ancestor is focusable, Focus is never called.
        /// </summary>
        public static void LoseFocus(this Control control)
        {
            // Lose focus
            DependencyObject element = control.Parent;
            while (element != null)
            {
                UIElement elementAsUIElement = element as UIElement;
                element = VisualTreeHelper.GetParent(element);

                if (elementAsUIElement != null)
                {
                    if (elementAsUIElement.Focusable)
                    {
                        elementAsUIElement.Focus();
                        break;
                    }
                }
            }
        }
        #region Focus Debugging

        public static void DumpFocus()
        {
            var i = Keyboard.FocusedElement;
            // Debugging use only
            if (i != null)
            {

                FrameworkElement e = i as FrameworkElement;
                if (e != null)
                {
                    if (e.Name != null && e.Name.Length > 0)
                        _ = e.Name;
                    else
                        e.GetType().ToString();
                    return;
                }
                FrameworkContentElement ce = i as FrameworkContentElement;
                if (ce != null)
                {
                    if (ce.Name != null && ce.Name.Length > 0)
                        _ = ce.Name;
                    else
                        ce.GetType().ToString();
                }
            }
        }
        #endregion
      
        /// <summary>
        /// Finds an element whose DataContext is the same reference as dataContext. depthFirst
        /// chooses the search order, and with several matches the two orders can return different
        /// elements.
        /// </summary>
        public static FrameworkElement TryFindVisualChild(this FrameworkElement element, object dataContext, bool depthFirst = false)
        {
            return depthFirst
                       ? pTryFindVisualChildDepthFirst(element, dataContext)
                       : pTryFindVisualChildBreadthFirst(element, dataContext);
        }

        /// <summary>
        /// Checks all direct children before recursing, but the recursion goes child by child. A
        /// deep match under the first child therefore wins over a shallower one under a later
        /// child. The starting element itself is never tested.
        /// </summary>
        private static FrameworkElement pTryFindVisualChildBreadthFirst(FrameworkElement element, object dataContext)
        {
            int count = VisualTreeHelper.GetChildrenCount(element);

            // try to find the child that's only a level down
            for(int i = 0; i < count; ++i)
            {
                // == on object compares references, so an equal but distinct data object does not
                // match.
                if (VisualTreeHelper.GetChild(element, i) is FrameworkElement child && child.DataContext == dataContext)
                    return child;
            }


            // It's not here, check each child to see if it has one
            for (int i = 0; i < count; ++i)
            {
                FrameworkElement next = VisualTreeHelper.GetChild(element, i) as FrameworkElement;
                if (next != null)
                {
                    var child = pTryFindVisualChildBreadthFirst(next, dataContext);
                    if (child != null)
                    {
                        return child;
                    }
                }
            }

            // It's not here at all
            return null;
        }

        private static FrameworkElement pTryFindVisualChildDepthFirst(FrameworkElement element, object dataContext)
        {
            // See if this element's data context is the one we're looking for
            if (element.DataContext == dataContext)
                return element;

            int count = VisualTreeHelper.GetChildrenCount(element);

            // It's not here, check each child to see if it has one
            for (int i = 0; i < count; ++i)
            {
                if (VisualTreeHelper.GetChild(element, i) is FrameworkElement child)
                {
                    FrameworkElement descendant = pTryFindVisualChildDepthFirst(child, dataContext);
                    if (descendant != null)
                    {
                        return descendant;
                    }
                }

            }

            // It's not anywhere below this element
            return null;

        }


        /// <summary>
        /// Reutrns the first descendant that is of type T or null if none exists. Generaclly use false for depthFirst unless you know it mkatters
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="dependencyObject"></param>
        /// <param name="depthFirst"></param>
        /// <returns></returns>
        public static DependencyObject TryFindVisualChild<T>(this DependencyObject dependencyObject, bool depthFirst)
        {
            // Only the breadth-first path skips the starting object; depth-first returns it when
            // it is already a T.
            return depthFirst
                       ? pTryFindVisualChildDepthFirst<T>(dependencyObject)
                       : pTryFindVisualChildBreadthFirst<T>(dependencyObject);
        }

        private static DependencyObject pTryFindVisualChildBreadthFirst<T>(DependencyObject dependencyObject)
        {
            int count = VisualTreeHelper.GetChildrenCount(dependencyObject);

            // try to find the child that's only a level down
            for (int i = 0; i < count; ++i)
            {
                var child = VisualTreeHelper.GetChild(dependencyObject, i);
                if (child != null && child is T variableChild)
                    return child;
            }


            // It's not here, check each child to see if it has one
            for (int i = 0; i < count; ++i)
            {
                var child = VisualTreeHelper.GetChild(dependencyObject, i);
                if (child != null)
                {
                    var descendant = pTryFindVisualChildBreadthFirst<T>(child);
                    if (descendant != null)
                    {
                        return descendant;
                    }
                }
            }

            // It's not here at all
            return null;
        }
       

        private static DependencyObject pTryFindVisualChildDepthFirst<T>(DependencyObject dependencyObject)
        {
            // Is this element what the user wants?
            if (dependencyObject is T)
                return dependencyObject;

            // A null start never matches 'is T', so it reaches this check before GetChildrenCount
            // could be called with null.
            if(dependencyObject == null)
            {
                Telemetry.SubmitIssue("null dependency object");
                return null;
            }

            int count = VisualTreeHelper.GetChildrenCount(dependencyObject);


            // It's not here, check each child to see if it has one
            for (int i = 0; i < count; ++i)
            {
                var child = VisualTreeHelper.GetChild(dependencyObject, i);
                if (child != null)
                {
                    // Recurses through the public entry with depthFirst true, which routes back to
                    // this method.
                    var descendant = TryFindVisualChild<T>(child, true);
                    if (descendant != null)
                    {
                        return descendant;
                    }
                }

            }

            // It's not anywhere below this element
            return null;

        }

        /// <summary>
        /// Tests only ancestors, never child itself, and returns null once the walk passes the
        /// root.
        /// </summary>
        public static T TryFindVisualParent<T>(this DependencyObject child) where T : DependencyObject
        {
            //get parent item
            DependencyObject parentObject = child;
            do
            {
                parentObject = VisualTreeHelper.GetParent(parentObject);

                if (parentObject is T parent)
                    return parent;

            } while (parentObject != null);
            return null;
        }
    }
}

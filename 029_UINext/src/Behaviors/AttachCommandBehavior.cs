/*
 * Runs the ICommand stored in the attached ToAttachCommand property of the TextBlock this behavior
 * is attached to, whenever the left mouse button goes down on the MenuItem that
 * TryFindVisualParent returns for that TextBlock. The MenuItem is looked up and hooked on each
 * Loaded event. It is kept in _menuItem so the handler can be removed on the next Loaded or on
 * detach.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Microsoft.Xaml.Behaviors;
using UINext.Helpers;

namespace UINext.Behaviors
{
    public class AttachCommandBehavior : Behavior<TextBlock>
    {
        /// <summary>
        /// Being attached, the command is read from the AssociatedObject TextBlock, not from the
        /// behavior instance. The default null means a click does nothing.
        /// </summary>
        public static readonly DependencyProperty ToAttachCommandProperty =
            DependencyProperty.RegisterAttached("ToAttachCommand", typeof(ICommand), typeof(AttachCommandBehavior),
                                                new PropertyMetadata(null));

        public static ICommand GetToAttachCommand(DependencyObject obj)
        {
            return (ICommand)obj.GetValue(ToAttachCommandProperty);
        }

        public static void SetToAttachCommand(DependencyObject obj, ICommand value)
        {
            obj.SetValue(ToAttachCommandProperty, value);
        }

        protected override void OnAttached()
        {
            AssociatedObject.Loaded += AssociatedObjectOnLoaded;
        }

        /// <summary>
        /// The MenuItem whose PreviewMouseLeftButtonDown is currently hooked, or null; kept so that
        /// same instance can be unhooked.
        /// </summary>
        private MenuItem _menuItem;

        protected override void OnDetaching()
        {
            base.OnDetaching();
            AssociatedObject.Loaded -= AssociatedObjectOnLoaded;
            if (_menuItem != null)
                _menuItem.PreviewMouseLeftButtonDown -= MenuItemOnPreviewMouseLeftButtonDown;
            _menuItem = null;
        }

        private void MenuItemOnPreviewMouseLeftButtonDown(object o, MouseButtonEventArgs args)
        {
            // The null-conditional call skips Execute when no command has been set.
            if (AssociatedObject != null)
                GetToAttachCommand(AssociatedObject)?.Execute(null);
        }

        private void AssociatedObjectOnLoaded(object sender, RoutedEventArgs e)
        {
            var tb = sender as TextBlock;
            var menuItem = tb?.TryFindVisualParent<MenuItem>();
            // The handler is replaced on every Loaded, and the command always
            // receives a null parameter.
            if (_menuItem != null)
                _menuItem.PreviewMouseLeftButtonDown -= MenuItemOnPreviewMouseLeftButtonDown;
            _menuItem = menuItem;
            if (menuItem != null)
                menuItem.PreviewMouseLeftButtonDown += MenuItemOnPreviewMouseLeftButtonDown;
        }
    }
}

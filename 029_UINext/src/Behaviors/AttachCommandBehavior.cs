using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Microsoft.Xaml.Behaviors;
using UINext.Helpers;

namespace UINext.Behaviors
{
    /// <summary>
    /// Put on a TextBlock inside a MenuItem so that pressing the menu entry runs the attached
    /// command.
    /// </summary>
    public class AttachCommandBehavior : Behavior<TextBlock>
    {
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

        protected override void OnDetaching()
        {
            base.OnDetaching();
            AssociatedObject.Loaded -= AssociatedObjectOnLoaded;
        }

        private void AssociatedObjectOnLoaded(object sender, RoutedEventArgs e)
        {
            // The parent MenuItem is looked up at Loaded time because the visual tree is not built
            // when the behaviour attaches.
            var tb = sender as TextBlock;
            var menuItem = tb?.TryFindVisualParent<MenuItem>();
            // The handler is added again on every Loaded and never removed, and the command always
            // receives a null parameter.
            if (menuItem != null)
                menuItem.PreviewMouseLeftButtonDown += (o, args) => GetToAttachCommand(tb)?.Execute(null);
        }
    }
}

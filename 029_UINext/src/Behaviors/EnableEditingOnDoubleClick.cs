/*
 * Makes a TextBox act like a label until it is double-clicked. It starts unfocusable with an arrow
 * cursor. A double-click on a box that isn't read-only passes it to TextBoxUtil.MakeEditable and
 * captures the mouse over its subtree, so a later click outside the box can drop focus. LostFocus
 * then restores the label look and releases capture. NotifyInEditMode is the hook called on
 * entering and leaving edit mode, and the notifying subclass forwards it to
 * TextBoxNotifyEditMode.IsInEditMode. The file also holds a behavior that keeps a tooltip beside
 * the mouse pointer while ShowTooltip is true.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Microsoft.Xaml.Behaviors;
using UINext.Helpers;
using UINext.Views.Controls;
using UINext.Views.Util;

namespace UINext.Behaviors
{
    public class EnableEditingOnDoubleClick : Behavior<TextBox>
    {
        protected override void OnAttached()
        {
            AssociatedObject.Focusable = false;
            AssociatedObject.Cursor = Cursors.Arrow;
            AssociatedObject.PreviewMouseDoubleClick += AssociatedObject_PreviewMouseDoubleClick;
            AssociatedObject.LostFocus += AssociatedObjectOnLostFocus;
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();
            AssociatedObject.LostFocus -= AssociatedObjectOnLostFocus;
            AssociatedObject.PreviewMouseDoubleClick -= AssociatedObject_PreviewMouseDoubleClick;
        }

        private void AssociatedObject_PreviewMouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Focusable is set false on attach and on every focus loss, so true here means the box
            // has been made focusable since, and the double-click is left alone.
            if (AssociatedObject.Focusable)
                return;

            if (!AssociatedObject.IsReadOnly)
            {
                new TextBoxUtil().MakeEditable(AssociatedObject);
                // SubTree capture sends mouse input from anywhere to this box, which is how a
                // click outside it still reaches AssociatedObjectOnPreviewMouseDown.
                Mouse.Capture(AssociatedObject, CaptureMode.SubTree);
                // Removed again in AssociatedObjectOnLostFocus.
                AssociatedObject.LostMouseCapture += AssociatedObjectOnLostMouseCapture;
                // Removed again by AssociatedObjectOnPreviewMouseDown once a click lands outside
                // the box.
                AssociatedObject.PreviewMouseLeftButtonDown += AssociatedObjectOnPreviewMouseDown;
                NotifyInEditMode(true);
                // Marking the event handled keeps the double-click from reaching the TextBox's own
                // handling.
                e.Handled = true;
            }
        }

        private void AssociatedObjectOnLostMouseCapture(object sender, MouseEventArgs e)
        {
            // Capture is taken back while the box still has focus, so clicks outside it keep
            // arriving.
            if (AssociatedObject.IsFocused)
                Mouse.Capture(AssociatedObject, CaptureMode.SubTree);
        }

        private void AssociatedObjectOnPreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            // Under capture, clicks from anywhere arrive here. IsMouseOver separates clicks inside
            // the box, which are left to normal editing, from clicks outside it, which end
            // editing.
            if (!AssociatedObject.IsMouseOver)
            {
                AssociatedObject.PreviewMouseLeftButtonDown -= AssociatedObjectOnPreviewMouseDown;
                AssociatedObject.ReleaseMouseCapture();
                AssociatedObject.LoseFocus();
            }
        }

        private void AssociatedObjectOnLostFocus(object sender, RoutedEventArgs e)
        {
            // LostFocus is the exit from edit mode however focus left, so the label look is
            // restored here.
            NotifyInEditMode(false);

            AssociatedObject.Cursor = Cursors.Arrow;
            AssociatedObject.Focusable = false;
            AssociatedObject.Background = Brushes.Transparent;
            AssociatedObject.BorderThickness = new Thickness(0);
            AssociatedObject.LostMouseCapture -= AssociatedObjectOnLostMouseCapture;
            AssociatedObject.ReleaseMouseCapture();
        }

        /// <summary>
        /// Empty by default; called with true after MakeEditable and with false on every LostFocus.
        /// </summary>
        protected virtual void NotifyInEditMode(bool isInEditMode)
        {
        }
    }

    public class FollowMouseTooltipBehavior : Behavior<FrameworkElement>
    {
        public static readonly DependencyProperty TooltipContentProperty =
            DependencyProperty.Register("TooltipContent", typeof(object), typeof(FollowMouseTooltipBehavior),
                                        new PropertyMetadata(null));

        public static readonly DependencyProperty ShowTooltipProperty =
            DependencyProperty.Register("ShowTooltip", typeof(bool),
                                        typeof(FollowMouseTooltipBehavior), new PropertyMetadata(false));

        protected override void OnAttached()
        {
            AssociatedObject.MouseMove += OnMouseMove;
        }

        protected override void OnDetaching()
        {
            AssociatedObject.MouseMove -= OnMouseMove;
        }

        public object TooltipContent
        {
            get => GetValue(TooltipContentProperty);
            set => SetValue(TooltipContentProperty, value);
        }

        public bool ShowTooltip
        {
            get => (bool)GetValue(ShowTooltipProperty);
            set => SetValue(ShowTooltipProperty, value);
        }

        private void OnMouseMove(object sender, MouseEventArgs e)
        {
            // Clearing the tooltip while disabled means a fresh ToolTip is created the next time
            // ShowTooltip is true.
            if (!ShowTooltip)
            {
                AssociatedObject.ToolTip = null;
                return;
            }

            if (AssociatedObject.ToolTip == null)
            {
                // Relative placement measures the offsets below from the element's top-left
                // corner, the same origin that GetPosition(AssociatedObject) uses.
                AssociatedObject.ToolTip = new ToolTip { Placement = System.Windows.Controls.Primitives.PlacementMode.Relative };
            }

            Point mousePosition = e.GetPosition(AssociatedObject);
            // A ToolTip value that isn't a ToolTip object is left untouched.
            if (AssociatedObject.ToolTip is ToolTip toolTip)
            {
                toolTip.Content = TooltipContent;
                // The tooltip sits 10 units right of and below the pointer, so a mouse at (40, 25)
                // gives offsets (50, 35).
                toolTip.HorizontalOffset = mousePosition.X + 10;
                toolTip.VerticalOffset = mousePosition.Y + 10;
            }
        }
    }

    public class EnableEditingOnDoubleClickWithNotification : EnableEditingOnDoubleClick
    {
        protected override void NotifyInEditMode(bool isInEditMode)
        {
            // Only TextBoxNotifyEditMode boxes receive the flag; other TextBoxes are ignored.
            if (AssociatedObject is TextBoxNotifyEditMode textBoxNotifyEditMode)
            {
                textBoxNotifyEditMode.IsInEditMode = isInEditMode;
            }
        }
    }
}

// Stand-in for GongSolutions.Wpf.DragDrop: the drop-target and drag-info-builder contracts that 029's view
// models implement, the drag and drop information they read and write, and the DragDrop attached properties.
// Compile-only: Mono has no WPF, so no drag starts here.
using System;
using System.Collections;
using System.Windows;
using System.Windows.Input;

namespace GongSolutions.Wpf.DragDrop
{
    /// <summary>
    /// Registers the attached properties that mark elements as drag sources or drop targets, and
    /// the handler and builder those elements use. They have no change callbacks, so setting them
    /// only stores a value and hooks no mouse or drag events. The library, by contrast, starts
    /// listening once IsDragSource or IsDropTarget becomes true.
    /// </summary>
    public static class DragDrop
    {
        public static readonly DependencyProperty DragDropContextProperty =
            DependencyProperty.RegisterAttached("DragDropContext", typeof(string), typeof(DragDrop), new PropertyMetadata(string.Empty));

        public static readonly DependencyProperty IsDragSourceProperty =
            DependencyProperty.RegisterAttached("IsDragSource", typeof(bool), typeof(DragDrop), new PropertyMetadata(false));

        public static readonly DependencyProperty IsDropTargetProperty =
            DependencyProperty.RegisterAttached("IsDropTarget", typeof(bool), typeof(DragDrop), new PropertyMetadata(false));

        public static readonly DependencyProperty DropHandlerProperty =
            DependencyProperty.RegisterAttached("DropHandler", typeof(IDropTarget), typeof(DragDrop));

        public static readonly DependencyProperty DragInfoBuilderProperty =
            DependencyProperty.RegisterAttached("DragInfoBuilder", typeof(IDragInfoBuilder), typeof(DragDrop));

        public static string GetDragDropContext(UIElement target) => (string)target.GetValue(DragDropContextProperty);
        public static void SetDragDropContext(UIElement target, string value) => target.SetValue(DragDropContextProperty, value);
        public static bool GetIsDragSource(UIElement target) => (bool)target.GetValue(IsDragSourceProperty);
        public static void SetIsDragSource(UIElement target, bool value) => target.SetValue(IsDragSourceProperty, value);
        public static bool GetIsDropTarget(UIElement target) => (bool)target.GetValue(IsDropTargetProperty);
        public static void SetIsDropTarget(UIElement target, bool value) => target.SetValue(IsDropTargetProperty, value);
        public static IDropTarget GetDropHandler(UIElement target) => (IDropTarget)target.GetValue(DropHandlerProperty);
        public static void SetDropHandler(UIElement target, IDropTarget value) => target.SetValue(DropHandlerProperty, value);
        public static IDragInfoBuilder GetDragInfoBuilder(UIElement target) => (IDragInfoBuilder)target.GetValue(DragInfoBuilderProperty);
        public static void SetDragInfoBuilder(UIElement target, IDragInfoBuilder value) => target.SetValue(DragInfoBuilderProperty, value);
    }

    public interface IDropTarget
    {
        void DragEnter(IDropInfo dropInfo);
        void DragOver(IDropInfo dropInfo);
        void DragLeave(IDropInfo dropInfo);
        void Drop(IDropInfo dropInfo);
    }

    public interface IDragInfoBuilder
    {
        DragInfo CreateDragInfo(object sender, object originalSource, MouseButton mouseButton, Func<IInputElement, Point> getPosition);
    }

    public interface IDragInfo
    {
        object Data { get; set; }
        IEnumerable SourceItems { get; }
        object VisualSource { get; }
        MouseButton MouseButton { get; }
        Point DragStartPosition { get; }
    }

    public interface IDropInfo
    {
        object Data { get; set; }
        IDragInfo DragInfo { get; }
        object TargetItem { get; }
        int InsertIndex { get; }
        Type DropTargetAdorner { get; set; }
        DragDropEffects Effects { get; set; }
    }

    /// <summary>What a drag starts from: the element, the mouse button, where it went down and the items dragged.</summary>
    public class DragInfo : IDragInfo
    {
        /// <summary>
        /// SourceItems and Data stay null, and RefreshSelectedItems below is empty, where the
        /// library fills them from the source's selected items.
        /// </summary>
        public DragInfo(object sender, object originalSource, MouseButton mouseButton, Func<IInputElement, Point> getPosition)
        {
            VisualSource = sender;
            OriginalSource = originalSource;
            MouseButton = mouseButton;
            if (sender is IInputElement element && getPosition != null)
                DragStartPosition = getPosition(element);
        }

        public object Data { get; set; }
        public IEnumerable SourceItems { get; protected set; }
        public object VisualSource { get; }
        public object OriginalSource { get; }
        public MouseButton MouseButton { get; }
        public Point DragStartPosition { get; }

        /// <summary>Reads the source items again before the drag begins.</summary>
        public virtual void RefreshSelectedItems(object sender)
        {
        }
    }

    /// <summary>Where a drop lands: the dragged data, the target item and the insert position.</summary>
    public class DropInfo : IDropInfo
    {
        public DropInfo(IDragInfo dragInfo, object targetItem, int insertIndex)
        {
            DragInfo = dragInfo;
            Data = dragInfo?.Data;
            TargetItem = targetItem;
            InsertIndex = insertIndex;
        }

        public object Data { get; set; }
        public IDragInfo DragInfo { get; }
        public object TargetItem { get; }
        public int InsertIndex { get; }
        public Type DropTargetAdorner { get; set; }
        public DragDropEffects Effects { get; set; }
    }

    public static class DropTargetAdorners
    {
        public static Type Highlight => typeof(DropTargetHighlightAdorner);
        public static Type Insert => typeof(DropTargetInsertionAdorner);
    }

    public class DropTargetHighlightAdorner
    {
    }

    public class DropTargetInsertionAdorner
    {
    }
}

// Stand-in for Syncfusion's SfDiagram control and its node and connector view models
// (Syncfusion.UI.Xaml.Diagram, .Diagram.Controls). The diagram holds the node and connector collections it
// is given and a scroll/zoom state; nothing is drawn (compile-only: Mono has no WPF).
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Syncfusion.UI.Xaml.Diagram.Controls;

namespace Syncfusion.UI.Xaml.Diagram
{
    [Flags]
    public enum GraphConstraints : long
    {
        None = 0,
        Bridging = 1L << 9
    }

    /// <summary>
    /// NodeConstraints, ConnectorConstraints and Tool hold only None in this stub, while Syncfusion
    /// defines many constraint flags and tools, so no other value can be named.
    /// </summary>
    [Flags]
    public enum NodeConstraints : ulong
    {
        None = 0
    }

    [Flags]
    public enum ConnectorConstraints : uint
    {
        None = 0
    }

    public enum Tool
    {
        None = 0
    }

    public enum BridgeDirection
    {
        Left,
        Right,
        Top,
        Bottom
    }

    public enum ConnectorType
    {
        Orthogonal,
        Line,
        CubicBezier,
        Straight,
        Custom
    }

    public class PageSettings
    {
        public Brush PageBackground { get; set; }
        public Brush PageBorderBrush { get; set; }
    }

    public class SfDiagram : Control
    {
        public SfDiagram()
        {
            ScrollSettings = new ScrollSettings();
            Info = new GraphInfo((ScrollInfo)ScrollSettings.ScrollInfo);
        }

        public GraphConstraints Constraints { get; set; }
        public Tool Tool { get; set; }
        public BridgeDirection BridgeDirection { get; set; }
        public ConnectorType DefaultConnectorType { get; set; }
        public PageSettings PageSettings { get; set; }
        public object Nodes { get; set; }
        public object Connectors { get; set; }
        public ScrollSettings ScrollSettings { get; set; }
        public object Info { get; }
    }

    public class NodeViewModel
    {
        public object Content { get; set; }
        public DataTemplate ContentTemplate { get; set; }
        public NodeConstraints Constraints { get; set; }
        public Style ShapeStyle { get; set; }
        public double UnitWidth { get; set; }
        public double UnitHeight { get; set; }
        public double OffsetX { get; set; }
        public double OffsetY { get; set; }
    }

    public class ConnectorViewModel
    {
        public ConnectorConstraints Constraints { get; set; }
        public Style ConnectorGeometryStyle { get; set; }
        public Style TargetDecoratorStyle { get; set; }
        public object SourceDecorator { get; set; }
        public object SourceNode { get; set; }
        public object TargetNode { get; set; }
        public Point SourcePoint { get; set; }
        public Point TargetPoint { get; set; }
        public object Segments { get; set; }
    }

    public class NodeCollection : ObservableCollection<NodeViewModel>
    {
    }

    public class ConnectorCollection : ObservableCollection<ConnectorViewModel>
    {
    }

    public class CubicCurveSegment
    {
        public Point Point1 { get; set; }
        public Point Point2 { get; set; }
        public Point Point3 { get; set; }
    }

    public class StraightSegment
    {
        public Point? Point { get; set; }
    }

    public class ScrollChanged
    {
    }

    public class ChangeEventArgs<TItem, TCause> : EventArgs
    {
        public TItem Item { get; set; }
        public TCause Cause { get; set; }
    }

    public delegate void ViewPortChangedEventHandler(object sender, ChangeEventArgs<object, ScrollChanged> args);

    public interface IGraphInfo
    {
        event ViewPortChangedEventHandler ViewPortChangedEvent;
    }

    internal sealed class GraphInfo : IGraphInfo
    {
        public GraphInfo(ScrollInfo scrollInfo)
        {
            scrollInfo.Changed += (s, e) => ViewPortChangedEvent?.Invoke(this, new ChangeEventArgs<object, ScrollChanged> { Item = s, Cause = new ScrollChanged() });
        }

        public event ViewPortChangedEventHandler ViewPortChangedEvent;
    }
}

namespace Syncfusion.UI.Xaml.Diagram.Controls
{
    public enum ZoomCommand
    {
        Zoom,
        ZoomIn,
        ZoomOut,
        Reset
    }

    public interface IZoomParameter
    {
        ZoomCommand ZoomCommand { get; set; }
        double? ZoomTo { get; set; }
    }

    public class ZoomPositionParameter : IZoomParameter
    {
        public ZoomCommand ZoomCommand { get; set; }
        public double? ZoomTo { get; set; }
        public Point? FocusPoint { get; set; }
    }

    public interface IScrollInfo
    {
        double MinZoom { get; set; }
        double MaxZoom { get; set; }
        double CurrentZoom { get; }
        double HorizontalOffset { get; }
        double VerticalOffset { get; }
        void BringIntoCenter(Rect rect);
        void PanTo(Point point);
        void ZoomPan(IZoomParameter parameter);
    }

    public class ScrollSettings
    {
        public IScrollInfo ScrollInfo { get; } = new ScrollInfo();
    }

    /// <summary>The viewport's zoom and offset: zoom is kept between MinZoom and MaxZoom.</summary>
    internal sealed class ScrollInfo : IScrollInfo
    {
        public double MinZoom { get; set; } = 0.3;
        public double MaxZoom { get; set; } = 3.0;
        public double CurrentZoom { get; private set; } = 1.0;
        public double HorizontalOffset { get; private set; }
        public double VerticalOffset { get; private set; }
        public Size ViewportSize { get; set; }

        public event EventHandler Changed;

        public void BringIntoCenter(Rect rect)
        {
            // The diagram here never sets ViewportSize, so it stays 0 by 0 and the rectangle's
            // centre lands at the viewport's top-left corner, where Syncfusion centres it in the
            // visible area: a rectangle at (100, 50) sized 40 by 20 at zoom 1 gives offsets (120,
            // 60).
            PanTo(new Point((rect.X + rect.Width / 2) * CurrentZoom - ViewportSize.Width / 2,
                            (rect.Y + rect.Height / 2) * CurrentZoom - ViewportSize.Height / 2));
        }

        public void PanTo(Point point)
        {
            HorizontalOffset = point.X;
            VerticalOffset = point.Y;
            Changed?.Invoke(this, EventArgs.Empty);
        }

        public void ZoomPan(IZoomParameter parameter)
        {
            // The FocusPoint of a ZoomPositionParameter is ignored and the offsets never move when
            // the zoom changes, unlike Syncfusion, which zooms about that point. ZoomIn from 1.0
            // gives 1.2, and repeated steps stop at MaxZoom 3.0.
            var zoom = parameter.ZoomCommand switch
            {
                ZoomCommand.Zoom => parameter.ZoomTo ?? CurrentZoom,
                ZoomCommand.ZoomIn => CurrentZoom * 1.2,
                ZoomCommand.ZoomOut => CurrentZoom / 1.2,
                _ => 1.0
            };
            CurrentZoom = Math.Max(MinZoom, Math.Min(MaxZoom, zoom));
            Changed?.Invoke(this, EventArgs.Empty);
        }
    }
}

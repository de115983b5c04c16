/*
 * Holds diagram layout settings, defaulting layer separation to 90, node separation to 15 and
 * FlowSidePorts to true.
 */
using UINext.Diagram.Model;

namespace UINext.Diagram.Layout
{
    public sealed class LayoutOptions
    {
        public double LayerSeparation { get; set; } = 90;
        public double NodeSeparation { get; set; } = 15;
        public bool FlowSidePorts { get; set; } = true;
        public DiagramOrientation Orientation { get; set; }
        public EdgeRouting Routing { get; set; }
    }
}

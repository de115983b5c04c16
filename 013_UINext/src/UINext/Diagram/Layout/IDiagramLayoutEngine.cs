using System.Threading;
using UINext.Diagram.Model;

namespace UINext.Diagram.Layout
{
    /// <summary>
    /// Places the visible nodes of a graph and shapes its visible edges, writing the results back
    /// into the graph's nodes and edges.
    /// </summary>
    public interface IDiagramLayoutEngine
    {
        void Layout(DiagramGraph graph, LayoutOptions options, CancellationToken token);
    }
}

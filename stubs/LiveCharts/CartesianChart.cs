// Stand-in for LiveCharts.Wpf's CartesianChart. 029's equation-node control places a hidden one only so that
// the chart library is loaded; nothing is charted. Compile-only: Mono has no WPF.
using System.Windows.Controls;

namespace LiveCharts.Wpf
{
    public class CartesianChart : Control
    {
    }
}

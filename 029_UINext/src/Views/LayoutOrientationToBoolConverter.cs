using System.Windows;
using yWorks.Layout;

namespace UINext.Views
{
    /// <summary>Implements the LayoutOrientationToBoolConverter class. </summary>
    /// <remarks>A converter for binding the layout orientation to a boolean value.</remarks>
    internal sealed class LayoutOrientationToBoolConverter : EnumToBoolConverter<LayoutOrientation>
    {
    }
}

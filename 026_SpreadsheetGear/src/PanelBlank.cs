/*
 * Empty panel that adds no controls, fields or overrides to its base 䨢.
 */
using System.Windows.Forms;

using SpreadsheetGear.Shapes;
#pragma warning disable 0618
#pragma warning disable 1591
internal class PanelBlank : 䨢
{
    public PanelBlank()
    {
    }
}
#pragma warning restore 0618
#pragma warning restore 1591

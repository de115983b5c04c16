using System.Windows;

namespace UINext
{
    /// <summary>
    /// The WPF application of the UINext windows. Its namespace is the prefix of the resources
    /// embedded with them (FormulaBar.LoadHighlightingDefinition reads "UINext.&lt;file&gt;").
    /// </summary>
    public class App : Application
    {
    }
}

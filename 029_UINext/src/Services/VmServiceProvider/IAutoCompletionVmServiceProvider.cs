/*
 * Lets callers set a click flag and try to read the selected completion item.
 */
using ICSharpCode.AvalonEdit.CodeCompletion;
using UINext.Views;

namespace UINext.Services.VmServiceProvider
{
    public interface IAutoCompletionVmServiceProvider
    {
        void SetClicked(bool clicked);
        string TryGetSelectedItem();
    }
}

// Stand-in for AvalonEdit's code-completion item (the WPF text editor is not here).
// Compile-only: an item of an auto-completion list, with the text it inserts.
namespace ICSharpCode.AvalonEdit.CodeCompletion
{
    public interface ICompletionData
    {
        string Text { get; }
    }
}

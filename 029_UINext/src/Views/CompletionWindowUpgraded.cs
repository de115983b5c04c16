using ICSharpCode.AvalonEdit.CodeCompletion;
using ICSharpCode.AvalonEdit.Editing;

namespace UINext.Views
{
    /// <summary>
    /// The formula bar's completion window: AvalonEdit's CompletionWindow, whose list the formula
    /// bar fills with names, functions and subscripts.
    /// </summary>
    public class CompletionWindowUpgraded : CompletionWindow
    {
        public CompletionWindowUpgraded(TextArea textArea) : base(textArea)
        {
        }
    }
}

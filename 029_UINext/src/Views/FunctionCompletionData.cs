using ICSharpCode.AvalonEdit.CodeCompletion;

namespace UINext.Views
{
    /// <summary>
    /// A function of the formula language offered in the completion list (from 007's function
    /// table): inserts its name; Description is its syntax help.
    /// </summary>
    public class FunctionCompletionData : ICompletionData
    {
        public FunctionCompletionData(string name, string syntaxHelp)
        {
            Text = name;
            Description = syntaxHelp;
        }

        public string Text { get; }

        public object Description { get; }

        public override string ToString() => Text;
    }
}

// Stand-in for AvalonEdit's code-completion window and list (compile-only: Mono has no WPF).
// The list holds the items; RequestInsertion inserts the selected item's text at the caret and raises InsertionRequested.
using System;
using System.Collections.Generic;
using System.Windows;
using ICSharpCode.AvalonEdit.Editing;

namespace ICSharpCode.AvalonEdit.CodeCompletion
{
    public class CompletionList
    {
        public IList<ICompletionData> CompletionData { get; } = new List<ICompletionData>();

        public ICompletionData SelectedItem { get; set; }

        public event EventHandler InsertionRequested;

        public void RequestInsertion(EventArgs e) => InsertionRequested?.Invoke(this, e);
    }

    public class CompletionWindowBase : Window
    {
        public CompletionWindowBase(TextArea textArea)
        {
            TextArea = textArea ?? throw new ArgumentNullException(nameof(textArea));
            StartOffset = EndOffset = textArea.Caret.Offset;
        }

        public TextArea TextArea { get; }
        public int StartOffset { get; set; }
        public int EndOffset { get; set; }
    }

    public class CompletionWindow : CompletionWindowBase
    {
        public CompletionWindow(TextArea textArea) : base(textArea)
        {
            CompletionList.InsertionRequested += (s, e) =>
            {
                var item = CompletionList.SelectedItem;
                if (item == null)
                    return;
                var document = TextArea.Document;
                var length = Math.Max(0, Math.Min(EndOffset, document.TextLength) - StartOffset);
                // This stub writes the item's Text itself and never calls the item's Complete,
                // whereas in AvalonEdit the completion item inserts its own text.
                document.Replace(StartOffset, length, item.Text);
                TextArea.Caret.Offset = StartOffset + item.Text.Length;
                Close();
            };
        }

        public CompletionList CompletionList { get; } = new CompletionList();
    }
}

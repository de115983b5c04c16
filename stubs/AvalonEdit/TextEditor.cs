// Stand-in for AvalonEdit's TextEditor control (compile-only: Mono has no WPF).
// The members that 029's formula bar calls: its text area, caret offset and highlighting.
using System.Windows.Controls;
using System.Windows.Markup;
using ICSharpCode.AvalonEdit.Document;
using ICSharpCode.AvalonEdit.Editing;
using ICSharpCode.AvalonEdit.Highlighting;

[assembly: XmlnsDefinition("http://icsharpcode.net/sharpdevelop/avalonedit", "ICSharpCode.AvalonEdit")]

namespace ICSharpCode.AvalonEdit
{
    public class TextEditor : Control
    {
        public TextEditor() : this(new TextArea()) { }

        protected TextEditor(TextArea textArea)
        {
            TextArea = textArea;
        }

        public TextArea TextArea { get; }

        public TextDocument Document
        {
            get => TextArea.Document;
            set => TextArea.Document = value;
        }

        public string Text
        {
            get => Document.Text;
            set => Document.Text = value;
        }

        public int CaretOffset
        {
            get => TextArea.Caret.Offset;
            set => TextArea.Caret.Offset = value;
        }

        public IHighlightingDefinition SyntaxHighlighting { get; set; }
    }
}

// Stand-in for AvalonEdit's editing surface (TextArea and its Caret); compile-only: Mono has no WPF.
// Text typed through PerformTextInput goes into the document at the caret, raising TextEntering and TextEntered.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using ICSharpCode.AvalonEdit.Document;

namespace ICSharpCode.AvalonEdit.Editing
{
    public class TextArea : Control
    {
        private TextDocument _document = new TextDocument();

        public TextArea()
        {
            Caret = new Caret(this);
        }

        public TextDocument Document
        {
            get => _document;
            set
            {
                // Setting null puts an empty document in its place in this stub, whereas
                // AvalonEdit lets the text area's Document be null.
                _document = value ?? new TextDocument();
                Caret.Offset = Math.Min(Caret.Offset, _document.TextLength);
            }
        }

        public Caret Caret { get; }

        public event TextCompositionEventHandler TextEntering;
        public event TextCompositionEventHandler TextEntered;
        public event EventHandler SelectionChanged;

        /// <summary>Inserts the text at the caret, as if typed.</summary>
        public void PerformTextInput(string text)
        {
            var composition = new TextComposition(InputManager.Current, this, text);
            var args = new TextCompositionEventArgs(Keyboard.PrimaryDevice, composition);
            TextEntering?.Invoke(this, args);
            if (args.Handled)
                return;
            var offset = Caret.Offset;
            Document.Insert(offset, text);
            Caret.Offset = offset + text.Length;
            TextEntered?.Invoke(this, args);
        }

        /// <summary>The services the area offers (the highlighter, when one is registered).</summary>
        public object GetService(Type serviceType) => Services.TryGetValue(serviceType, out var service) ? service : null;

        public System.Collections.Generic.Dictionary<Type, object> Services { get; } = new System.Collections.Generic.Dictionary<Type, object>();

        protected void OnSelectionChanged() => SelectionChanged?.Invoke(this, EventArgs.Empty);
    }

    public sealed class Caret
    {
        private readonly TextArea _textArea;
        private int _offset;

        internal Caret(TextArea textArea)
        {
            _textArea = textArea;
        }

        public int Offset
        {
            get => _offset;
            set
            {
                var clamped = Math.Max(0, Math.Min(value, _textArea.Document.TextLength));
                if (clamped == _offset)
                    return;
                _offset = clamped;
                PositionChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        public TextLocation Location
        {
            get => _textArea.Document.GetLocation(_offset);
            set => Offset = _textArea.Document.GetOffset(value.Line, value.Column);
        }

        public event EventHandler PositionChanged;
    }
}

// Stand-in for AvalonEdit's text document: the text, offsets and 1-based line/column locations.
using System;
using System.Text;

namespace ICSharpCode.AvalonEdit.Document
{
    public sealed class TextDocument
    {
        private readonly StringBuilder _text;

        public TextDocument() : this(string.Empty) { }

        public TextDocument(string initialText)
        {
            _text = new StringBuilder(initialText ?? string.Empty);
        }

        public string Text
        {
            get => _text.ToString();
            set
            {
                _text.Clear();
                _text.Append(value ?? string.Empty);
                Changed?.Invoke(this, EventArgs.Empty);
            }
        }

        public int TextLength => _text.Length;

        public event EventHandler Changed;

        public char GetCharAt(int offset) => _text[offset];

        public string GetText(int offset, int length) => _text.ToString(offset, length);

        public void Insert(int offset, string text)
        {
            _text.Insert(offset, text);
            Changed?.Invoke(this, EventArgs.Empty);
        }

        public void Remove(int offset, int length)
        {
            _text.Remove(offset, length);
            Changed?.Invoke(this, EventArgs.Empty);
        }

        public void Replace(int offset, int length, string text)
        {
            _text.Remove(offset, length);
            _text.Insert(offset, text);
            Changed?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>The offset of a 1-based line and column; past the end of a line gives the line's end.</summary>
        public int GetOffset(int line, int column)
        {
            var offset = 0;
            for (var l = 1; l < line; l++)
            {
                // Only '\n' ends a line in this stub, whereas AvalonEdit also breaks lines on '\r'
                // and "\r\n"; for CRLF text the '\r' stays part of the line here.
                var next = IndexOfLineBreak(offset);
                if (next < 0)
                    return _text.Length;
                offset = next + 1;
            }
            var end = IndexOfLineBreak(offset);
            if (end < 0)
                end = _text.Length;
            return Math.Min(offset + Math.Max(column, 1) - 1, end);
        }

        public TextLocation GetLocation(int offset)
        {
            int line = 1, lineStart = 0;
            for (var i = 0; i < offset && i < _text.Length; i++)
            {
                if (_text[i] == '\n')
                {
                    line++;
                    lineStart = i + 1;
                }
            }
            return new TextLocation(line, offset - lineStart + 1);
        }

        private int IndexOfLineBreak(int from)
        {
            for (var i = from; i < _text.Length; i++)
                if (_text[i] == '\n')
                    return i;
            return -1;
        }
    }

    public struct TextLocation
    {
        public TextLocation(int line, int column)
        {
            Line = line;
            Column = column;
        }

        public int Line { get; }
        public int Column { get; }

        public override string ToString() => $"(Line {Line} Col {Column})";
    }

    public interface ISegment
    {
        int Offset { get; }
        int Length { get; }
        int EndOffset { get; }
    }
}

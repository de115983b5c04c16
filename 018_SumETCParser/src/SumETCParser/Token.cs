/*
 * Holds one scanned token: its type, the half-open span [StartPos, EndPos) in the input, its text,
 * an optional parsed value and a list of skipped tokens. UpdateRange widens the span to cover
 * another token, and ToString prints the type followed by the quoted text.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace SumETCParser
{
    /// <summary>
    /// Positions are offsets into the scanned input, end exclusive: Length = EndPos - StartPos.
    /// </summary>
    [Serializable]
    public class Token
    {
        private int m_startPos;
        private int m_endPos;
        private string m_text;
        private object m_value;
        private List<Token> m_skipped;

        /// <summary>
        /// XmlSerializer writes this field as an attribute, while the settable properties become
        /// elements.
        /// </summary>
        [XmlAttribute]
        public TokenType Type;

        public int StartPos
        {
            get { return m_startPos; }
            set { m_startPos = value; }
        }

        public int EndPos
        {
            get { return m_endPos; }
            set { m_endPos = value; }
        }

        public int Length
        {
            // The length is derived, not stored: StartPos 3 and EndPos 7 give 4. It turns negative
            // if EndPos is set below StartPos.
            get { return m_endPos - m_startPos; }
        }

        public string Text
        {
            get { return m_text; }
            set { m_text = value; }
        }

        /// <summary>
        /// The constructors leave this null, so readers must check for null before iterating.
        /// </summary>
        public List<Token> Skipped
        {
            get { return m_skipped; }
            set { m_skipped = value; }
        }

        public object Value
        {
            get { return m_value; }
            set { m_value = value; }
        }

        /// <summary>
        /// Gives an empty span at offset 0.
        /// </summary>
        public Token()
            : this(0, 0)
        { }

        public Token(int start, int endPos)
        {
            // A new token is _UNDETERMINED_ until the scanner assigns its type.
            Type = TokenType._UNDETERMINED_;
            m_startPos = start;
            m_endPos = endPos;
            Text = "";
            Value = null;
        }

        /// <summary>
        /// Only grows the range, e.g. [3,5] merged with [1,4] gives [1,5].
        /// </summary>
        public void UpdateRange(Token token)
        {
            if (token.StartPos < m_startPos)
            {
                m_startPos = token.StartPos;
            }
            if (token.EndPos > m_endPos)
            {
                m_endPos = token.EndPos;
            }
        }

        public override string ToString()
        {
            // Text starts as empty, so this normally prints "TYPE ''" for tokens without text.
            if (Text != null)
            {
                return Type.ToString() + " '" + Text + "'";
            }
            else
            {
                return Type.ToString();
            }
        }
    }
}

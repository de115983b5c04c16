/*
 * Holds one parse error's message, code and location (line, column, position and length), set once
 * by the constructor and exposed only through read-only properties.
 */
using System;

namespace SumETCParser
{
    /// <summary>
    /// One syntax error of the sum-formula grammar; the parser collects them in ParseTree.Errors.
    /// </summary>
    [Serializable]
    public class ParseError
    {
        /// <summary>
        /// Only the constructor assigns these fields, so an error's location stays fixed after the
        /// parser records it.
        /// </summary>
        private string m_message;
        private int m_code;
        private int m_line;
        private int m_col;
        private int m_pos;
        private int m_length;

        public int Code
        {
            get { return m_code; }
        }

        public int Line
        {
            get { return m_line; }
        }

        public int Column
        {
            get { return m_col; }
        }

        public int Position
        {
            get { return m_pos; }
        }

        public int Length
        {
            get { return m_length; }
        }

        public string Message
        {
            get { return m_message; }
        }

        /// <summary>
        /// Arguments are stored as given, with no range checks; col is exposed as Column and pos as
        /// Position.
        /// </summary>
        public ParseError(string message, int code, int line, int col, int pos, int length)
        {
            m_message = message;
            m_code = code;
            m_line = line;
            m_col = col;
            m_pos = pos;
            m_length = length;
        }
    }
}

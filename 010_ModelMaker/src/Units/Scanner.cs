/*
 * Tokenizes unit strings with one compiled regular expression per token type. LookAhead tries the
 * expected types plus whitespace at the current position and keeps the longest match that starts
 * exactly there. It gathers skipped whitespace, and keeps the result pending until Scan consumes
 * it by moving the position to the token's end. Init must be called for each new input because it
 * resets positions, skipped tokens and the pending lookahead.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;

namespace ModelMaker.Units
{
    class Scanner
    {
        public string Input;
        /// <summary>
        /// StartPos is where the next lookahead begins; EndPos is used as the end of zero-width
        /// tokens and of unmatched ones.
        /// </summary>
        public int StartPos;
        public int EndPos;
        public int CurrentLine;
        public int CurrentColumn;
        public int CurrentPosition;
        /// <summary>
        /// Skipped tokens wait here until the next non-skipped token takes the list as its own.
        /// </summary>
        public List<Token> Skipped;

        public Dictionary<TokenType, Regex> Patterns;
        private Token LookAheadToken;
        /// <summary>
        /// Registration order; used as the full set to try when LookAhead is called without
        /// expected types.
        /// </summary>
        private List<TokenType> Tokens;
        private List<TokenType> SkipList;


        internal Scanner(CultureInfo cultureInfo)
        {
            Patterns = new Dictionary<TokenType, Regex>();
            Tokens = new List<TokenType>();
            LookAheadToken = null;
            Skipped = new List<Token>();
            SkipList = new List<TokenType>();
            // Whitespace is the only type that is skipped, and it is added to every expected set.
            SkipList.Add(TokenType.WHITESPACE);
            Regex p;
            // An atomic unit is any run of characters other than '/' and '*', digits and spaces
            // included; for "kg*m" at position 0 it matches "kg".
            p = new Regex("[^/*]+", RegexOptions.Compiled);
            Patterns.Add(TokenType.ATOMICUNIT, p);
            Tokens.Add(TokenType.ATOMICUNIT);
            p = new Regex(@"\*", RegexOptions.Compiled);
            Patterns.Add(TokenType.ASTERISK, p);
            Tokens.Add(TokenType.ASTERISK);
            p = new Regex(@"\/", RegexOptions.Compiled);
            Patterns.Add(TokenType.SLASH, p);
            Tokens.Add(TokenType.SLASH);
            // Matches only at the end of the input, when the remaining text is empty, and gives a
            // zero-length token.
            p = new Regex(@"^$", RegexOptions.Compiled);
            Patterns.Add(TokenType.EOF, p);
            Tokens.Add(TokenType.EOF);
            p = new Regex(@"1", RegexOptions.Compiled);
            Patterns.Add(TokenType.ONE, p);
            Tokens.Add(TokenType.ONE);
            p = new Regex(@"PER", RegexOptions.Compiled);
            Patterns.Add(TokenType.PER, p);
            Tokens.Add(TokenType.PER);

            p = new Regex(@"\s+", RegexOptions.Compiled);
            Patterns.Add(TokenType.WHITESPACE, p);
            Tokens.Add(TokenType.WHITESPACE);

        }

        public void Init(string input)
        {
            Input = input;
            StartPos = 0;
            EndPos = 0;
            CurrentLine = 0;
            CurrentColumn = 0;
            CurrentPosition = 0;
            Skipped = new List<Token>();
            LookAheadToken = null;
        }

        /// <summary>
        /// Creates the zero-width token at the current position that a parser rule node starts from
        /// and then widens.
        /// </summary>
        public Token GetToken(TokenType type)
        {
            Token t = new Token(StartPos, EndPos);
            t.Type = type;
            return t;
        }

        /// <summary>
        /// Consuming moves both StartPos and EndPos to the token's end. For an unmatched token that
        /// end is the current EndPos, so the position does not advance.
        /// </summary>
        public Token Scan(params TokenType[] expectedtokens)
        {
            Token t = LookAhead(expectedtokens);
            LookAheadToken = null;
            StartPos = t.EndPos;
            EndPos = t.EndPos;
            return t;
        }

        public Token LookAhead(params TokenType[] expectedtokens)
        {
            int i;
            int start = StartPos;
            Token t = null;
            // A pending token of a determined type is returned whatever types this call expects,
            // so a following Scan for a different type still gets it. Unmatched tokens and a type
            // of value 0 are never reused.
            if (LookAheadToken != null && LookAheadToken.Type != TokenType._UNDETERMINED_ && LookAheadToken.Type != 0)
            {
                return LookAheadToken;
            }
            else
            {
                List<TokenType> scanTokens;
                if (expectedtokens.Length == 0)
                    scanTokens = Tokens;
                else
                {
                    // Only the expected types and whitespace are tried, so a token type the caller
                    // did not ask for is never produced.
                    scanTokens = new List<TokenType>(expectedtokens);
                    scanTokens.AddRange(SkipList);
                }
                do
                {
                    int matchLen = -1;
                    TokenType tokFound = (TokenType)Microsoft.VisualBasic.CompilerServices.Conversions.ToInteger((int.MaxValue));
                    // Matching on the remaining substring and then requiring index 0 matters
                    // because Regex.Match searches the whole string. For "kg/m" with SLASH
                    // expected at 0, the '/' found at index 2 is rejected.
                    string input = Input.Substring(start);
                    t = new Token(start, EndPos);
                    for (i = 0; i <= scanTokens.Count - 1; i++)
                    {
                        Match m = Patterns[scanTokens[i]].Match(input);
                        if (m.Success && m.Index == 0)
                        {
                            // The longest match wins. On equal lengths the type with the lower
                            // enum value wins, so when "1" is read as both ONE and ATOMICUNIT, the
                            // order of TokenType decides.
                            if (m.Length > matchLen || (scanTokens[i] < tokFound && m.Length == matchLen))
                            {
                                matchLen = m.Length;
                                tokFound = scanTokens[i];
                            }
                        }
                    }
                    // Both conditions hold only when some pattern matched at the current position.
                    if (tokFound >= 0 && matchLen >= 0)
                    {
                        t.EndPos = start + matchLen;
                        t.Text = Input.Substring(t.StartPos, matchLen);
                        t.Type = tokFound;
                    }
                    else
                    {
                        // With no match the type stays undetermined, and the text is set to one
                        // character only when the token spans more than one position; otherwise it
                        // stays empty.
                        if (t.StartPos < t.EndPos - 1)
                        {
                            t.Text = Input.Substring(t.StartPos, 1);
                        }
                    }
                    // A skipped token moves the start past itself and the loop tries again, so
                    // leading whitespace is collected before the real token.
                    if (SkipList.Contains(t.Type))
                    {
                        start = t.EndPos;
                        Skipped.Add(t);
                    }
                    else
                    {
                        // The token takes ownership of the whitespace skipped before it, and a new
                        // list is started for the next token.
                        t.Skipped = Skipped;
                        Skipped = new List<Token>();
                    }
                } while (SkipList.Contains(t.Type));
                // Undetermined results are stored here too, but the check at the top of LookAhead
                // ignores them.
                LookAheadToken = t;
                return t;
            }
        }
    }
}

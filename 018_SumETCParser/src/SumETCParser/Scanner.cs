/*
 * Turns the input string into tokens on demand by matching one regular expression per token type
 * at the current position. Parser calls LookAhead to peek and Scan to consume. LookAhead caches
 * its token, so the next Scan or LookAhead returns it without rescanning, until Scan clears the
 * cache and moves StartPos and EndPos to the token's end. Whitespace matches are skipped and
 * attached to the next real token. Init must run before each new input to reset positions and the
 * cache.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace SumETCParser
{
	public class Scanner
	{
		#region properties
		public string Input;
		public int StartPos;
		public int EndPos;
		public int CurrentLine;
		public int CurrentColumn;
		public int CurrentPosition;
	
        /// <summary>
        /// Whitespace tokens gathered since the last real token; LookAhead hands this list to that
        /// token and starts a new one.
        /// </summary>
        public List<Token> Skipped;
		
		public Dictionary<TokenType, Regex> Patterns;
		/// <summary>
		/// Cached result of the last LookAhead, cleared by Scan; it is returned even when a later
		/// call asks for other token types.
		/// </summary>
		private Token LookAheadToken;
		private List<TokenType> Tokens;
		private List<TokenType> SkipList;
		#endregion // Properties
		
		#region API
		public Scanner()
		{
			
			this.Patterns = new Dictionary<TokenType, Regex>();
			this.Tokens = new List<TokenType>();
			this.LookAheadToken = null;
            Skipped = new List<Token>();
			SkipList = new List<TokenType>();

			// WHITESPACE is the only skipped type; LookAhead adds it to every restricted scan so
			// spaces never block a match.
			SkipList.Add(TokenType.WHITESPACE);

			Regex regex = new Regex("[0-9]+", RegexOptions.Compiled);
			Patterns.Add(TokenType.NUMBER, regex);
			Tokens.Add(TokenType.NUMBER);

			regex = new Regex("(\\+|-)", RegexOptions.Compiled);
			Patterns.Add(TokenType.PLUSMINUS, regex);
			Tokens.Add(TokenType.PLUSMINUS);

			regex = new Regex("\\*|/", RegexOptions.Compiled);
			Patterns.Add(TokenType.MULTDIV, regex);
			Tokens.Add(TokenType.MULTDIV);

			regex = new Regex("\\(", RegexOptions.Compiled);
			Patterns.Add(TokenType.BROPEN, regex);
			Tokens.Add(TokenType.BROPEN);

			regex = new Regex("\\)", RegexOptions.Compiled);
			Patterns.Add(TokenType.BRCLOSE, regex);
			Tokens.Add(TokenType.BRCLOSE);

			regex = new Regex("^$", RegexOptions.Compiled);
			Patterns.Add(TokenType.EOF, regex);
			Tokens.Add(TokenType.EOF);

			regex = new Regex("SUM", RegexOptions.Compiled);
			Patterns.Add(TokenType.SUM, regex);
			Tokens.Add(TokenType.SUM);

            // The lazy match stops at the first closing bracket, so "[a],[b]" yields "[a]" rather
            // than the whole text.
            regex = new Regex("\\[(.*?)\\]", RegexOptions.Compiled);
			Patterns.Add(TokenType.VarName, regex);
			Tokens.Add(TokenType.VarName);

			regex = new Regex(",", RegexOptions.Compiled);
			Patterns.Add(TokenType.COMMA, regex);
			Tokens.Add(TokenType.COMMA);

			regex = new Regex("\\s+", RegexOptions.Compiled);
			Patterns.Add(TokenType.WHITESPACE, regex);
			Tokens.Add(TokenType.WHITESPACE);

		}
	
		public void Init(string input)
		{
			this.Input = input;
			this.StartPos = 0;
			this.EndPos = 0;
			this.CurrentLine = 0;
			this.CurrentColumn = 0;
			this.CurrentPosition = 0;
			this.LookAheadToken = null;
		}
		
		/// <summary>
		/// Builds a token spanning StartPos to EndPos, which are equal after each Scan, for a
		/// nonterminal node to start from.
		/// </summary>
		public Token GetToken(TokenType type) 
		{
			return new Token(this.StartPos, this.EndPos) {Type=type};
		}
		
		public Token Scan(params TokenType[] expectedtokens)
		{
			Token retval = this.LookAhead(expectedtokens);
			this.LookAheadToken = null;
			this.StartPos = retval.EndPos;
			this.EndPos = retval.EndPos;
			return retval;
		}
		
		public Token LookAhead(params TokenType[] expectedtokens) 
		{
			int i;
			int tempStart = this.StartPos;
			Token foundToken = null;
		
			if (this.LookAheadToken != null && this.LookAheadToken.Type != TokenType._UNDETERMINED_ && this.LookAheadToken.Type != TokenType._NONE_)
				return this.LookAheadToken;
			List<TokenType> scantokens;
			// With no expected types, every registered pattern is tried.
			if (expectedtokens.Length == 0) {
               scantokens = this.Tokens;
            }
            else {
				// Then we must make sure that the WhiteSpaceTokens are added so that they get matched and is ignored
				scantokens = new List<TokenType>(expectedtokens);
				scantokens.AddRange(this.SkipList);
			}
			
			do 
			{
				int max = -1;
				TokenType maxTokenType = (TokenType)Int32.MaxValue;
				string restOfInput = this.Input.Substring(tempStart);
				foundToken = new Token(tempStart, this.EndPos);
				for (i=0; i<scantokens.Count;i++)
				{
					Match m = Patterns[scantokens[i]].Match(restOfInput);
					// Match searches the whole remainder, so a hit counts only when it starts at
					// the current position.
					if (m.Success == true && m.Index == 0)
					{
						// The longest match wins; on equal length, the lower TokenType value wins.
						if (m.Length > max  || (scantokens[i] < maxTokenType) && m.Length == max)
						{
							max = m.Length;
							maxTokenType = scantokens[i];
							
						}
					}
				}
				if (maxTokenType >= 0 && max >= 0) // found a match
				{
					foundToken.EndPos = tempStart + max;
					foundToken.Text = this.Input.Substring(foundToken.StartPos, max);
					foundToken.Type = maxTokenType;
				}
				else 
				{
					if (foundToken.StartPos < foundToken.EndPos - 1)
						foundToken.Text = this.Input.Substring(foundToken.StartPos,1);
				}
				// A whitespace match moves tempStart past it and the loop scans again; "  SUM"
				// skips two spaces and returns SUM starting at 2.
				if (this.SkipList.Contains(foundToken.Type)) 
				{
					tempStart = foundToken.EndPos;
					this.Skipped.Add(foundToken);
				} else {
					foundToken.Skipped = this.Skipped;
					this.Skipped = new List<Token>();
				}
			}
			while(this.SkipList.Contains(foundToken.Type));
			this.LookAheadToken = foundToken;
			return foundToken;
		}
		#endregion // API
		
	}
}

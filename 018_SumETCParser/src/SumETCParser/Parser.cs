/*
 * Builds a parse tree from a string by recursive descent over the scanner's tokens. The grammar is
 * a list of signed terms, where each term is a number, a SUM over bracketed names, or bracketed
 * names joined by signs. Parse resets the scanner, and ParseStart calls ParseAddExpr, which calls
 * ParseExpression for each term; that in turn calls ParseCSVarList or ParseVarExpression. Every
 * rule creates its node through the parent's CreateNode, adds it to the parent before consuming
 * anything, and appends each scanned token as a child node. Syntax errors are added to the tree's
 * Errors list instead of being thrown, and the rule that found them stops, leaving a partial tree.
 */
using System;

namespace SumETCParser
{
	public class Parser
	{
		/// <summary>
		/// Holds the input position and the cached lookahead shared by all the rule methods; Parse
		/// resets it with Init at the start of each parse.
		/// </summary>
		private Scanner scanner;
		/// <summary>
		/// The tree whose Errors list every rule writes to; Parse sets it so nested rules need not
		/// pass it along.
		/// </summary>
		private ParseTree tree;
		
		#region API
		public Parser(Scanner scanner)
		{
			this.scanner = scanner;
		}
	
		public ParseTree Parse(string input)
		{
			// A fresh tree per call, so nodes and errors from an earlier parse are not carried
			// over.
			tree = new ParseTree();
			return Parse(input,tree);
		}
	
		/// <summary>
		/// Passing an existing tree appends another Start node to its Nodes, while ParseTree.Eval
		/// only evaluates Nodes[0], so a reused tree keeps evaluating its first parse.
		/// </summary>
		public ParseTree Parse(string input, ParseTree tree)
		{
			scanner.Init(input);
			this.tree = tree;
			// Errors land in tree.Errors rather than being thrown, so callers must inspect that
			// list to know whether the input was valid.
			this.ParseStart(tree);
			// Hands over the skipped-token list the scanner holds after the final scan.
			tree.Skipped = scanner.Skipped;
			return tree;
		}
		#endregion // API
		
		#region Parsing
		
		private void ParseStart(ParseNode parent) 
		{
			Token token;
			ParseNode node;
			// GetToken gives a zero-width token at the scanner's current position; this node's
			// token is then passed to UpdateRange with each consumed token.
			ParseNode current = parent.CreateNode(scanner.GetToken(TokenType.Start),"Start");
			parent.Nodes.Add(current);
			
			// Only these four token types can begin an expression; with any other next token, as
			// on empty input, the expression is left out and only EOF is expected.
			token = scanner.LookAhead( TokenType.PLUSMINUS, TokenType.VarName, TokenType.SUM, TokenType.NUMBER);
			if (token.Type == TokenType.PLUSMINUS || token.Type == TokenType.VarName || token.Type == TokenType.SUM || token.Type == TokenType.NUMBER)
			{
				this.ParseAddExpr(current);
			}
            // Whatever follows the expression must scan as end of input; otherwise an error is
            // recorded.
            token = scanner.Scan(TokenType.EOF);
            node = current.CreateNode(token, token.ToString());
            current.Token.UpdateRange(token);
            current.Nodes.Add(node);

            // On this failure the method returns before the root tree's token is updated.
            if (token.Type != TokenType.EOF)
            {
                // The same code, 0x1001, is used for every expected-token error in this parser,
                // while ParseExpression uses 2 when no term form fits.
                this.tree.Errors.Add(new ParseError("Unexpected token '" + token.Text.Replace("\n", "") + "' found. Expected " + TokenType.EOF.ToString(), 0x1001, 0, token.StartPos, token.StartPos, token.Length));
				return;
			}
            parent.Token.UpdateRange(current.Token);
        }

		/// <summary>
		/// Parses an optional leading sign, one term, then any number of sign and term pairs; for
		/// "-3 + SUM([a],[b])" the children are -, Expression, +, Expression.
		/// </summary>
		private void ParseAddExpr(ParseNode parent) 
		{
			Token token;
			ParseNode node;
			ParseNode current = parent.CreateNode(scanner.GetToken(TokenType.AddExpr),"AddExpr");
			parent.Nodes.Add(current);
			
			// The scanner may return the token it cached from ParseStart's wider lookahead, so the
			// test on its type, not the requested set, decides whether a sign is present.
			token = scanner.LookAhead( TokenType.PLUSMINUS);
			if (token.Type == TokenType.PLUSMINUS)
			{
				token = scanner.Scan(TokenType.PLUSMINUS);
				node = current.CreateNode(token, token.ToString());
                current.Token.UpdateRange(token);
                current.Nodes.Add(node);

				if (token.Type != TokenType.PLUSMINUS)
				{
                    this.tree.Errors.Add(new ParseError("Unexpected token '" + token.Text.Replace("\n", "") + "' found. Expected " + TokenType.PLUSMINUS.ToString(), 0x1001, 0, token.StartPos, token.StartPos, token.Length));
					return;
				}
			}
			this.ParseExpression(current);
			token = scanner.LookAhead( TokenType.PLUSMINUS);
			// Each sign must be followed by another term, which ParseExpression parses and checks.
			while (token.Type == TokenType.PLUSMINUS) 
			{
				token = scanner.Scan(TokenType.PLUSMINUS);
				node = current.CreateNode(token, token.ToString());
                current.Token.UpdateRange(token);
                current.Nodes.Add(node);

				if (token.Type != TokenType.PLUSMINUS)
				{
                    this.tree.Errors.Add(new ParseError("Unexpected token '" + token.Text.Replace("\n", "") + "' found. Expected " + TokenType.PLUSMINUS.ToString(), 0x1001, 0, token.StartPos, token.StartPos, token.Length));
					return;
				}
				this.ParseExpression(current);
				token = scanner.LookAhead( TokenType.PLUSMINUS);
			}
            parent.Token.UpdateRange(current.Token);
        }

		/// <summary>
		/// Parses a bracketed name and further names joined by signs, so "[a]-[b]+[c]" becomes one
		/// VarExpression with five children. Because this loop takes the signs between names, a
		/// sign here must be followed by another name, and after a successful name term
		/// ParseAddExpr's loop finds no sign left to take.
		/// </summary>
		private void ParseVarExpression(ParseNode parent) 
		{
			Token token;
			ParseNode node;
			ParseNode current = parent.CreateNode(scanner.GetToken(TokenType.VarExpression),"VarExpression");
			parent.Nodes.Add(current);
			
			token = scanner.Scan(TokenType.VarName);
			node = current.CreateNode(token, token.ToString());
            current.Token.UpdateRange(token);
            current.Nodes.Add(node);

			if (token.Type != TokenType.VarName)
			{
                this.tree.Errors.Add(new ParseError("Unexpected token '" + token.Text.Replace("\n", "") + "' found. Expected " + TokenType.VarName.ToString(), 0x1001, 0, token.StartPos, token.StartPos, token.Length));
				return;
			}
			token = scanner.LookAhead( TokenType.PLUSMINUS);
			while (token.Type == TokenType.PLUSMINUS) 
			{
				token = scanner.Scan(TokenType.PLUSMINUS);
				node = current.CreateNode(token, token.ToString());
                current.Token.UpdateRange(token);
                current.Nodes.Add(node);

				if (token.Type != TokenType.PLUSMINUS)
				{
                    this.tree.Errors.Add(new ParseError("Unexpected token '" + token.Text.Replace("\n", "") + "' found. Expected " + TokenType.PLUSMINUS.ToString(), 0x1001, 0, token.StartPos, token.StartPos, token.Length));
					return;
				}
				token = scanner.Scan(TokenType.VarName);
				node = current.CreateNode(token, token.ToString());
                current.Token.UpdateRange(token);
                current.Nodes.Add(node);

				if (token.Type != TokenType.VarName)
				{
                    this.tree.Errors.Add(new ParseError("Unexpected token '" + token.Text.Replace("\n", "") + "' found. Expected " + TokenType.VarName.ToString(), 0x1001, 0, token.StartPos, token.StartPos, token.Length));
					return;
				}
				token = scanner.LookAhead( TokenType.PLUSMINUS);
			}
            parent.Token.UpdateRange(current.Token);
        }

		/// <summary>
		/// Parses names separated by commas; "[a], [b]" gives VarName, COMMA, VarName children,
		/// with the space skipped by the scanner.
		/// </summary>
		private void ParseCSVarList(ParseNode parent) 
		{
			Token token;
			ParseNode node;
			ParseNode current = parent.CreateNode(scanner.GetToken(TokenType.CSVarList),"CSVarList");
			parent.Nodes.Add(current);
			
			token = scanner.Scan(TokenType.VarName);
			node = current.CreateNode(token, token.ToString());
            current.Token.UpdateRange(token);
            current.Nodes.Add(node);

			if (token.Type != TokenType.VarName)
			{
                this.tree.Errors.Add(new ParseError("Unexpected token '" + token.Text.Replace("\n", "") + "' found. Expected " + TokenType.VarName.ToString(), 0x1001, 0, token.StartPos, token.StartPos, token.Length));
				return;
			}
			token = scanner.LookAhead( TokenType.COMMA);
			while (token.Type == TokenType.COMMA) 
			{
				token = scanner.Scan(TokenType.COMMA);
				node = current.CreateNode(token, token.ToString());
                current.Token.UpdateRange(token);
                current.Nodes.Add(node);

				if (token.Type != TokenType.COMMA)
				{
                    this.tree.Errors.Add(new ParseError("Unexpected token '" + token.Text.Replace("\n", "") + "' found. Expected " + TokenType.COMMA.ToString(), 0x1001, 0, token.StartPos, token.StartPos, token.Length));
					return;
				}
				token = scanner.Scan(TokenType.VarName);
				node = current.CreateNode(token, token.ToString());
                current.Token.UpdateRange(token);
                current.Nodes.Add(node);

				if (token.Type != TokenType.VarName)
				{
                    this.tree.Errors.Add(new ParseError("Unexpected token '" + token.Text.Replace("\n", "") + "' found. Expected " + TokenType.VarName.ToString(), 0x1001, 0, token.StartPos, token.StartPos, token.Length));
					return;
				}
				token = scanner.LookAhead( TokenType.COMMA);
			}
            parent.Token.UpdateRange(current.Token);
        }

		/// <summary>
		/// Not reached from ParseExpression, which parses SUM and its list of names itself.
		/// </summary>
		private void ParseSumExpression(ParseNode parent) 
		{
			Token token;
			ParseNode node;
			ParseNode current = parent.CreateNode(scanner.GetToken(TokenType.SumExpression),"SumExpression");
			parent.Nodes.Add(current);
			
			token = scanner.Scan(TokenType.SUM);
			node = current.CreateNode(token, token.ToString());
            current.Token.UpdateRange(token);
            current.Nodes.Add(node);

			if (token.Type != TokenType.SUM)
			{
                this.tree.Errors.Add(new ParseError("Unexpected token '" + token.Text.Replace("\n", "") + "' found. Expected " + TokenType.SUM.ToString(), 0x1001, 0, token.StartPos, token.StartPos, token.Length));
				return;
			}
			token = scanner.Scan(TokenType.BROPEN);
			node = current.CreateNode(token, token.ToString());
			current.Token.UpdateRange(token);
			current.Nodes.Add(node);
			if (token.Type != TokenType.BROPEN) 
			{
				this.tree.Errors.Add(new ParseError("Unexpected token '" + token.Text.Replace("\n","") + "' found. Expected "+TokenType.BROPEN.ToString(), 0x1001, 0,token.StartPos, token.StartPos,token.Length ));
				return;
			}
			this.ParseCSVarList(current);
			token = scanner.Scan(TokenType.BRCLOSE);
			node = current.CreateNode(token, token.ToString());
			current.Token.UpdateRange(token);
			current.Nodes.Add(node);
			if (token.Type != TokenType.BRCLOSE) 
			{
				this.tree.Errors.Add(new ParseError("Unexpected token '" + token.Text.Replace("\n","") + "' found. Expected "+TokenType.BRCLOSE.ToString(), 0x1001, 0,token.StartPos, token.StartPos,token.Length ));
				return;
			}
            parent.Token.UpdateRange(current.Token);
        }

		/// <summary>
		/// Chooses the term form from the next token: SUM starts a bracketed name list parsed
		/// inline, a number becomes a single child, a bracketed name goes to ParseVarExpression,
		/// and anything else is an error.
		/// </summary>
		private void ParseExpression(ParseNode parent) 
		{
			Token token;
			ParseNode node;
			ParseNode current = parent.CreateNode(scanner.GetToken(TokenType.Expression),"Expression");
			parent.Nodes.Add(current);
			
			// If ParseStart's lookahead is still cached, that token comes back unchanged; the
			// switch relies only on its type.
			token = scanner.LookAhead( TokenType.VarName, TokenType.SUM, TokenType.NUMBER);
			switch (token.Type) 
			{
				case TokenType.SUM:
					token = scanner.Scan(TokenType.SUM);
					node = current.CreateNode(token, token.ToString());
					current.Token.UpdateRange(token);
					current.Nodes.Add(node);
					if (token.Type != TokenType.SUM) 
					{
                        this.tree.Errors.Add(new ParseError("Unexpected token '" + token.Text.Replace("\n", "") + "' found. Expected " + TokenType.SUM.ToString(), 0x1001, 0, token.StartPos, token.StartPos, token.Length));
						return;
					}
					// SUM must be followed by an opening bracket, with any whitespace between them
					// skipped.
					token = scanner.Scan(TokenType.BROPEN);
					node = current.CreateNode(token, token.ToString());
					current.Token.UpdateRange(token);
					current.Nodes.Add(node);
					if (token.Type != TokenType.BROPEN) 
					{
						this.tree.Errors.Add(new ParseError("Unexpected token '" + token.Text.Replace("\n","") + "' found. Expected "+TokenType.BROPEN.ToString(), 0x1001, 0,token.StartPos, token.StartPos,token.Length ));
						return;
					}
					// The SUM body is a comma-separated list of names, so "SUM([a],[b])" is accepted while
					// "SUM([a],2)" fails at the number.
					this.ParseCSVarList(current);
					// A missing closing bracket, as in "SUM([a]", is reported here after the name
					// list has parsed.
					token = scanner.Scan(TokenType.BRCLOSE);
					node = current.CreateNode(token, token.ToString());
					current.Token.UpdateRange(token);
					current.Nodes.Add(node);
					if (token.Type != TokenType.BRCLOSE) 
					{
						this.tree.Errors.Add(new ParseError("Unexpected token '" + token.Text.Replace("\n","") + "' found. Expected "+TokenType.BRCLOSE.ToString(), 0x1001, 0,token.StartPos, token.StartPos,token.Length ));
						return;
					}
					break;

				case TokenType.NUMBER:
					// NUMBER matches one or more digits, so a term such as 12 is one node with no
					// sign or decimal part of its own.
					token = scanner.Scan(TokenType.NUMBER);
					node = current.CreateNode(token, token.ToString());
					current.Token.UpdateRange(token);
					current.Nodes.Add(node);
					if (token.Type != TokenType.NUMBER) 
					{
						this.tree.Errors.Add(new ParseError("Unexpected token '" + token.Text.Replace("\n","") + "' found. Expected "+TokenType.NUMBER.ToString(), 0x1001, 0,token.StartPos, token.StartPos,token.Length ));
						return;
					}
					break;
				default: 
					if (token.Type == TokenType.VarName) 
					{
						this.ParseVarExpression(current);
					}
					else
					{
						// No token is consumed here, so the same token is met again by the
						// caller's next lookahead or by the final EOF scan.
						this.tree.Errors.Add(new ParseError("Unexpected token '" + token.Text.Replace("\n","") + "' found.", 2, 0,token.StartPos, token.StartPos,token.Length ));
					}
					break;
			}
            // Runs even after the default-branch error, unlike the early returns in the other
            // branches.
            parent.Token.UpdateRange(current.Token);
        }
		#endregion // Parsing
		
	}

	
}

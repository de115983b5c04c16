/*
 * Parses unit strings such as "kg*m/s" by recursive descent. Start reads an optional Expression
 * and then EOF. Expression is an XoverY when it begins with an atomic unit and a OneOver when it
 * begins with "1". XoverY is a Multiplicative followed by any number of "/" Multiplicative pairs,
 * and OneOver is "1", then PER or "/", then a Multiplicative. Multiplicative is an atomic unit
 * followed by any number of "*" atomic unit pairs. Errors are collected in the tree instead of
 * being thrown, and each rule stops at its first error. Scanners are cached per culture and parsed
 * trees per unit string, in static dictionaries without locking. A cached tree is the same object
 * for every caller asking for that string.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

namespace ModelMaker.Units
{
    /// <summary>
    /// A scanner is built once per culture and reused afterwards, so every parse with the same
    /// culture shares one Scanner instance and its position state.
    /// </summary>
    static class UnitScannerCache
    {
        static Dictionary<CultureInfo, Scanner> _scannerCache = new Dictionary<CultureInfo, Scanner>();
        /// <summary>
        /// ContainsKey and Add are separate steps, and nothing locks them against another thread
        /// doing the same.
        /// </summary>
        internal static Scanner GetScanner(CultureInfo culture)
        {
            if (!_scannerCache.ContainsKey(culture))
            {
                _scannerCache.Add(culture, new Scanner(culture));
            }
            return _scannerCache[culture];
        }

        internal static Scanner GetScanner()
        {
            return GetScanner(System.Globalization.CultureInfo.InvariantCulture);
        }
    }

    class ParserCache
    {
        /// <summary>
        /// Each rule method creates its rule node with a zero-width token at the current scanner
        /// position. It then adds the child tokens and nested rules, widening that token over them
        /// with UpdateRange, and widens the parent's token only when the rule finished without an
        /// early return.
        /// </summary>
        private class Parser
        {
            private Scanner m_scanner;
            private ParseTree m_tree;

            public Parser(Scanner scanner)
            {
                m_scanner = scanner;
            }
            public ParseTree Parse(string input)
            {
                m_tree = new ParseTree();
                return Parse(input, m_tree);
            }

            /// <summary>
            /// Init resets the shared scanner, so two parses on the same scanner must not overlap.
            /// Nodes are appended to whatever the given tree already holds.
            /// </summary>
            public ParseTree Parse(string input, ParseTree tree)
            {
                m_scanner.Init(input);
                m_tree = tree;
                ParseStart(m_tree);
                // The tree receives only the skipped tokens the scanner still holds, meaning those
                // not yet attached to a returned token's own Skipped list.
                m_tree.Skipped = m_scanner.Skipped;
                return m_tree;
            }
            private void ParseStart(ParseNode parent)
            {
                Token t;
                ParseNode node;
                ParseNode nt = parent.CreateNode(m_scanner.GetToken(TokenType.Start), "Start");
                parent.Nodes.Add(nt);
                // For input like "" or "/x", neither alternative matches, so no Expression node is
                // made and the input goes straight to the EOF check. An empty string therefore
                // yields a Start node holding only EOF, with no errors.
                t = m_scanner.LookAhead(TokenType.ONE, TokenType.ATOMICUNIT);
                if (t.Type == TokenType.ONE || t.Type == TokenType.ATOMICUNIT)
                {
                    ParseExpression(nt);
                }
                // Any text left over after the expression is reported here as an unexpected token,
                // with code 0x1001 and the offending token's position and length.
                t = m_scanner.Scan(TokenType.EOF);
                node = nt.CreateNode(t, t.ToString());
                nt.Token.UpdateRange(t);
                nt.Nodes.Add(node);
                if (t.Type != TokenType.EOF)
                {
                    m_tree.Errors.Add(new ParseError("Unexpected token '" + t.Text.Replace("\\n", "") + "' found. Expected " + TokenType.EOF.ToString(), 0x1001, 0, t.StartPos, t.StartPos, t.EndPos - t.StartPos));
                }
                else
                {
                    // The root's range is widened only when EOF was actually reached.
                    parent.Token.UpdateRange(nt.Token);
                }
            }

            private void ParseMultiplicativeExpression(ParseNode parent)
            {
                Token t;
                ParseNode node;
                ParseNode nt = parent.CreateNode(m_scanner.GetToken(TokenType.MultiplicativeExpression), "MultiplicativeExpression");
                parent.Nodes.Add(nt);


                // The first atomic unit is required; if it is missing the error is recorded, and
                // the parent's range is left as it was.
                t = m_scanner.Scan(TokenType.ATOMICUNIT);
                node = nt.CreateNode(t, t.ToString());
                nt.Token.UpdateRange(t);
                nt.Nodes.Add(node);
                if (t.Type != TokenType.ATOMICUNIT)
                {
                    m_tree.Errors.Add(new ParseError("Unexpected token '" + t.Text.Replace("\\n", "") + "' found. Expected " + TokenType.ATOMICUNIT.ToString(), 0x1001, 0, t.StartPos, t.StartPos, t.EndPos - t.StartPos));
                }
                else
                {
                    t = m_scanner.LookAhead(TokenType.ASTERISK);
                    // For "kg*m*s" this loop runs twice, adding ASTERISK and ATOMICUNIT nodes
                    // after the first unit. It stops as soon as the next token is not "*".
                    while (t.Type == TokenType.ASTERISK)
                    {
                        t = m_scanner.Scan(TokenType.ASTERISK);
                        node = nt.CreateNode(t, t.ToString());
                        nt.Token.UpdateRange(t);
                        nt.Nodes.Add(node);
                        if (t.Type != TokenType.ASTERISK)
                        {
                            m_tree.Errors.Add(new ParseError("Unexpected token '" + t.Text.Replace("\\n", "") + "' found. Expected " + TokenType.ASTERISK.ToString(), 0x1001, 0, t.StartPos, t.StartPos, t.EndPos - t.StartPos));
                            // An error inside the loop ends the rule at once, and the parent's
                            // range is not widened.
                            return;
                        }
                        else
                        {
                            t = m_scanner.Scan(TokenType.ATOMICUNIT);
                            node = nt.CreateNode(t, t.ToString());
                            nt.Token.UpdateRange(t);
                            nt.Nodes.Add(node);
                            if (t.Type != TokenType.ATOMICUNIT)
                            {
                                m_tree.Errors.Add(new ParseError("Unexpected token '" + t.Text.Replace("\\n", "") + "' found. Expected " + TokenType.ATOMICUNIT.ToString(), 0x1001, 0, t.StartPos, t.StartPos, t.EndPos - t.StartPos));
                                return;
                            }
                        }
                        t = m_scanner.LookAhead(TokenType.ASTERISK);
                    }
                    parent.Token.UpdateRange(nt.Token);
                }
            }

            private void ParseXoverYExpression(ParseNode parent)
            {
                Token t;
                ParseNode node;
                ParseNode nt = parent.CreateNode(m_scanner.GetToken(TokenType.XoverYExpression), "XoverYExpression");
                parent.Nodes.Add(nt);


                // The rule always starts with a multiplicative part; for "kg/m" that part takes
                // "kg", the loop consumes "/", and the next multiplicative part takes "m".
                ParseMultiplicativeExpression(nt);
                t = m_scanner.LookAhead(TokenType.SLASH);
                while (t.Type == TokenType.SLASH)
                {
                    t = m_scanner.Scan(TokenType.SLASH);
                    node = nt.CreateNode(t, t.ToString());
                    nt.Token.UpdateRange(t);
                    nt.Nodes.Add(node);
                    if (t.Type != TokenType.SLASH)
                    {
                        m_tree.Errors.Add(new ParseError("Unexpected token '" + t.Text.Replace("\\n", "") + "' found. Expected " + TokenType.SLASH.ToString(), 0x1001, 0, t.StartPos, t.StartPos, t.EndPos - t.StartPos));
                        return;
                    }
                    // An error inside the nested multiplicative part is recorded there, but this
                    // loop still carries on looking for a further slash.
                    ParseMultiplicativeExpression(nt);

                    t = m_scanner.LookAhead(TokenType.SLASH);
                }
                parent.Token.UpdateRange(nt.Token);
            }

            private void ParseOneOverExpression(ParseNode parent)
            {
                Token t;
                ParseNode node;
                ParseNode nt = parent.CreateNode(m_scanner.GetToken(TokenType.OneOverExpression), "OneOverExpression");
                parent.Nodes.Add(nt);
                // ParseExpression enters this rule only after a lookahead of type ONE, so the Scan
                // here receives that pending token.
                t = m_scanner.Scan(TokenType.ONE);
                node = nt.CreateNode(t, t.ToString());
                nt.Token.UpdateRange(t);
                nt.Nodes.Add(node);
                if (t.Type != TokenType.ONE)
                {
                    m_tree.Errors.Add(new ParseError("Unexpected token '" + t.Text.Replace("\\n", "") + "' found. Expected " + TokenType.ONE.ToString(), 0x1001, 0, t.StartPos, t.StartPos, t.EndPos - t.StartPos));
                    return;
                }
                else
                {


                    // Either PER or "/" may follow the "1", so "1/s" and "1 PER s" follow the same
                    // path into a single multiplicative denominator.
                    t = m_scanner.LookAhead(TokenType.PER, TokenType.SLASH);
                    switch (t.Type)
                    {
                        case TokenType.PER:
                            t = m_scanner.Scan(TokenType.PER);
                            node = nt.CreateNode(t, t.ToString());
                            nt.Token.UpdateRange(t);
                            nt.Nodes.Add(node);
                            if (t.Type != TokenType.PER)
                            {
                                m_tree.Errors.Add(new ParseError("Unexpected token '" + t.Text.Replace("\\n", "") + "' found. Expected " + TokenType.PER.ToString(), 0x1001, 0, t.StartPos, t.StartPos, t.EndPos - t.StartPos));
                                return;
                            }
                            break;
                        case TokenType.SLASH:
                            t = m_scanner.Scan(TokenType.SLASH);
                            node = nt.CreateNode(t, t.ToString());
                            nt.Token.UpdateRange(t);
                            nt.Nodes.Add(node);
                            if (t.Type != TokenType.SLASH)
                            {
                                m_tree.Errors.Add(new ParseError("Unexpected token '" + t.Text.Replace("\\n", "") + "' found. Expected " + TokenType.SLASH.ToString(), 0x1001, 0, t.StartPos, t.StartPos, t.EndPos - t.StartPos));
                                return;
                            }
                            break;
                        default:
                            // When neither PER nor "/" follows, the error carries code 0x0002,
                            // which marks a missing choice rather than one specific expected
                            // token. The denominator is still parsed after it.
                            m_tree.Errors.Add(new ParseError("Unexpected token '" + t.Text.Replace("\\n", "") + "' found.", 0x0002, 0, t.StartPos, t.StartPos, t.EndPos - t.StartPos));
                            break;
                    }


                    ParseMultiplicativeExpression(nt);
                    parent.Token.UpdateRange(nt.Token);
                }
            }


            private void ParseExpression(ParseNode parent)
            {
                Token t;
                ParseNode nt = parent.CreateNode(m_scanner.GetToken(TokenType.Expression), "Expression");
                parent.Nodes.Add(nt);
                t = m_scanner.LookAhead(TokenType.ONE, TokenType.ATOMICUNIT);
                // The same lookahead types as in ParseStart pick the branch; the token stays
                // pending, so the chosen rule's first Scan consumes it.
                switch (t.Type)
                {
                    case TokenType.ATOMICUNIT:
                        ParseXoverYExpression(nt);
                        break;
                    case TokenType.ONE:
                        ParseOneOverExpression(nt);
                        break;
                    // Like ParseStart, this uses code 0x0002 when none of the alternatives
                    // matched.
                    default:
                        m_tree.Errors.Add(new ParseError("Unexpected token '" + t.Text.Replace("\\n", "") + "' found.", 0x0002, 0, t.StartPos, t.StartPos, t.EndPos - t.StartPos));
                        break;
                }
                // Unlike the other rules, the parent's range is widened here even after an error.
                parent.Token.UpdateRange(nt.Token);
            }



        }




        /// <summary>
        /// Null and empty strings bypass the cache, since a null dictionary key would throw; they
        /// are parsed into a fresh tree each time. A null unit fails inside the scanner when it
        /// reads the input.
        /// </summary>
        internal static ParseTree ParserTreeFor(string unit)
        {
            if (enableCaching &&  !String.IsNullOrEmpty(unit))
            {
                if (_unitParserCache.ContainsKey(unit))
                    return _unitParserCache[unit];
                else
                {
                    // Cached trees are always built with the invariant-culture scanner.
                    var pt = new Parser(UnitScannerCache.GetScanner()).Parse(unit);
                    _unitParserCache.Add(unit, pt);
                    return pt;
                }
            }
            else
                return ParserTreeFor(unit, new ParseTree());
        }

        /// <summary>
        /// This overload never uses the cache, and the caller owns the tree it passes in; passing a
        /// tree that already has children makes Eval read the older first child.
        /// </summary>
        internal static ParseTree ParserTreeFor(string unit, ParseTree tree)
        {
            return new Parser(UnitScannerCache.GetScanner()).Parse(unit, tree);
        }

        /// <summary>
        /// When false, every call parses into a new tree, even for a string seen before.
        /// </summary>
        private static bool enableCaching = true;
        /// <summary>
        /// Entries are only ever added, so the cache grows with each distinct unit string and keeps
        /// it for the life of the process.
        /// </summary>
        static Dictionary<string, ParseTree> _unitParserCache = new Dictionary<string, ParseTree>();
    }
}

' Turns an expression string into a ParseTree by recursive descent over a scanner's token stream.
' Parse resets the scanner and calls ParseStart, which turns input that starts with an apostrophe
' or with an INPUTWITHSEPARATORS token into a single whole-input node. Otherwise it descends
' through Expression, Equality, Relational, Concat, Additive, Multiplicative, Power and Primary,
' each level binding tighter than the one that calls it. Every Parse method adds its own node
' under the caller's node, consumes terminals through LookAhead and Scan, and finally widens the
' caller's token range. Mismatches are appended to the tree's Errors list instead of being thrown,
' and the callers go on parsing after them.
Option Explicit On
Option Strict On

Imports System.Globalization


''' <summary>
''' m_scanner and m_tree are instance state read by every Parse method, and each top-level Parse
''' call overwrites m_tree and re-initializes the scanner, so one instance handles one parse at a
''' time.
''' </summary>
Class Parser

  ''' <summary>
  ''' Chosen once by the constructor and kept; Parse calls Init on it for each new input rather than
  ''' replacing it.
  ''' </summary>
  Private m_scanner As Scanner
  ''' <summary>
  ''' Tree being built; every error path appends to its Errors list, so it must be assigned before
  ''' ParseStart runs, which the Parse overloads do.
  ''' </summary>
  Private m_tree As ParseTree

  ''' <summary>
  ''' Takes the scanner for this culture from MainScannerCache instead of constructing one here.
  ''' </summary>
  Friend Sub New(ByVal cultureInfo As CultureInfo)
    m_scanner = MainScannerCache.GetScannerFor(cultureInfo)
  End Sub

  ''' <summary>
  ''' Same as the culture constructor, but with the cache's invariant scanner.
  ''' </summary>
  Friend Sub New()
    m_scanner = MainScannerCache.GetInvariantScanner()
  End Sub

  ''' <summary>
  ''' Starts from a new ParseTree on each call, so nodes and errors from an earlier parse are not
  ''' carried into the result.
  ''' </summary>
  Friend Function Parse(ByVal input As String) As ParseTree
    m_tree = New ParseTree
    Return Me.Parse(input, m_tree)
  End Function

  ''' <summary>
  ''' Lets the caller supply the tree: the Start node is appended under it and errors go into its
  ''' Errors list next to anything it already held. The scanner's Skipped value is copied onto the
  ''' tree only after ParseStart returns, that is once all scanning for this input is done.
  ''' </summary>
  Friend Function Parse(ByVal input As String, ByVal tree As ParseTree) As ParseTree
    m_scanner.Init(input)
    m_tree = tree
    ParseStart(m_tree)
    m_tree.Skipped = m_scanner.Skipped
    Return m_tree
  End Function

  ''' <summary>
  ''' Used when the first character of the input is an apostrophe: the whole input, apostrophe
  ''' included, becomes the text of one STRINGLITERAL node without being scanned, so 'abc yields a
  ''' single node with text 'abc. Only Type and Text are set on that built-up token, and no range is
  ''' widened here; ParseStart returns right after, so neither the Start node nor its parent has its
  ''' range updated on this path.
  ''' </summary>
  Private Sub parseQuoteString(ByVal startNode As ParseNode)
    Dim token As New Token
    token.Type = TokenType.STRINGLITERAL
    token.Text = m_scanner.Input
    startNode.Nodes.Add(startNode.CreateNode(token, token.ToString))
    ' Moving StartPos to the end of the input makes the following Scan(EOF) read from the end, so
    ' the closing node is the end-of-input token and not the start of the string again.
    m_scanner.StartPos = m_scanner.Input.Length
    Dim endToken As Token = m_scanner.Scan(TokenType.EOF)
    Dim endNode As ParseNode = startNode.CreateNode(endToken, endToken.ToString)
    startNode.Nodes.Add(endNode)
  End Sub

  ''' <summary>
  ''' Used when the very first peeked token is INPUTWITHSEPARATORS: the whole raw input, not just
  ''' that token's text, is stored in one INPUTWITHSEPARATORS node, and as with the apostrophe path
  ''' no range is widened.
  ''' </summary>
  Private Sub parseInputWithSeparators(ByVal startNode As ParseNode)
    Dim token As New Token
    token.Type = TokenType.INPUTWITHSEPARATORS
    ' The input is captured here, before the Init call below replaces the scanner's input.
    token.Text = m_scanner.Input
    startNode.Nodes.Add(startNode.CreateNode(token, token.ToString))
    ' After Init with an empty string, Input.Length is 0, so StartPos becomes 0 and Scan(EOF) runs
    ' against an empty input to produce the closing node.
    m_scanner.Init("")
    m_scanner.StartPos = m_scanner.Input.Length
    Dim endToken As Token = m_scanner.Scan(TokenType.EOF)
    Dim endNode As ParseNode = startNode.CreateNode(endToken, endToken.ToString)
    startNode.Nodes.Add(endNode)
  End Sub

  ''' <summary>
  ''' Root rule. At most one of three routes runs: the apostrophe shortcut, an expression, or the
  ''' INPUTWITHSEPARATORS shortcut. Only the expression route, or an input whose first token starts
  ''' none of them, goes on to the end-of-input check.
  ''' </summary>
  Private Sub ParseStart(ByVal parent As ParseNode)
    Dim node As ParseNode = parent.CreateNode(m_scanner.GetToken(TokenType.Start), "Start")
    parent.Nodes.Add(node)

    ' Tested on the raw input string before any token is scanned, so an apostrophe anywhere but at
    ' index 0 goes through the normal token route.
    If Left(m_scanner.Input, 1) = _
        "'" Then
      parseQuoteString(node)
      Return
    End If

    ' One peek decides the route. INPUTWITHSEPARATORS is listed here but not in the
    ' expression-start sets of ParseFnWithArgs and ParseParams, so it is recognised only at the
    ' very start of the input.
    Dim lookAheadToken As Token = m_scanner.LookAhead(TokenType.MINUS, _
                                                      TokenType.FN, _
                                                      TokenType.INPUTWITHSEPARATORS, _
                                                      TokenType.VARIABLE, _
                                                      TokenType.DECIMALINTEGERLITERAL, _
                                                      TokenType.REALLITERAL, _
                                                      TokenType.STRINGLITERAL, _
                                                      TokenType.BOOLEANLITERAL, _
                                                      TokenType.BRACKETOPEN)

    ' The eight token types that can begin a PrimaryExpression, counting unary minus; each
    ' trailing = True comparison leaves its test unchanged.
    If lookAheadToken.Type = TokenType.FN Or _
        lookAheadToken.Type = TokenType.VARIABLE Or _
        lookAheadToken.Type = TokenType.DECIMALINTEGERLITERAL Or _
        lookAheadToken.Type = TokenType.REALLITERAL = True Or _
        lookAheadToken.Type = TokenType.STRINGLITERAL Or _
        lookAheadToken.Type = TokenType.BOOLEANLITERAL Or _
        lookAheadToken.Type = TokenType.BRACKETOPEN Or _
        lookAheadToken.Type = TokenType.MINUS = True Then
      ParseExpression(node)
    End If

    ' Still tests the token peeked before any expression was parsed, so after ParseExpression this
    ' branch cannot be taken.
    If lookAheadToken.Type = TokenType.INPUTWITHSEPARATORS Then
      parseInputWithSeparators(node)
      Return
    End If

    ' Whatever follows must be the end of input. A token that no lower rule consumed, such as the
    ' second ^ in 2^3^4 or the second < in a<b<c, is what this Scan meets. When the first token
    ' starts no expression, nothing is parsed and this Scan alone decides whether the input is
    ' accepted.
    Dim token As Token = m_scanner.Scan(TokenType.EOF)
    Dim terminalNode As ParseNode = node.CreateNode(token, token.ToString)
    node.Token.UpdateRange(token)
    node.Nodes.Add(terminalNode)

    If token.Type <> TokenType.EOF Then
      ' Code 4097 marks a Scan that returned a type other than the one requested. Line is 0, the
      ' token's start offset fills both column and position, and length is EndPos - StartPos.
      ' Every such check in this class builds its error the same way.
      m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.EOF.ToString, _
                                       4097, _
                                       0, _
                                       token.StartPos, _
                                       token.StartPos, _
                                       token.EndPos - token.StartPos))
      Return
    End If

    ' Reached only when EOF matched, so after a trailing-token error the caller's range is left as
    ' it was.
    parent.Token.UpdateRange(node.Token)
  End Sub

  ''' <summary>
  ''' Parses FN, an opening bracket, optional Params and a closing bracket; since the argument list
  ''' is optional, f() yields just the three terminal nodes. Each failed Scan returns at once,
  ''' leaving the rest of the call unparsed here without widening the parent's range. The caller
  ''' gets no signal and resumes with whatever token comes next.
  ''' </summary>
  Private Sub ParseFnWithArgs(ByVal parent As ParseNode)
    Dim node As ParseNode = parent.CreateNode(m_scanner.GetToken(TokenType.FnWithArgs), "FnWithArgs")
    parent.Nodes.Add(node)

    Dim token As Token = m_scanner.Scan(TokenType.FN)
    Dim terminalNode As ParseNode = node.CreateNode(token, token.ToString)
    node.Token.UpdateRange(token)
    node.Nodes.Add(terminalNode)

    If token.Type <> TokenType.FN Then
      m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.FN.ToString, _
                                       4097, _
                                       0, _
                                       token.StartPos, _
                                       token.StartPos, _
                                       token.EndPos - token.StartPos))
      Return
    End If

    token = m_scanner.Scan(TokenType.BRACKETOPEN)
    terminalNode = node.CreateNode(token, token.ToString)
    node.Token.UpdateRange(token)
    node.Nodes.Add(terminalNode)

    If token.Type <> TokenType.BRACKETOPEN Then
      m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.BRACKETOPEN.ToString, _
                                       4097, _
                                       0, _
                                       token.StartPos, _
                                       token.StartPos, _
                                       token.EndPos - token.StartPos))
      Return
    End If

    ' Same starters as in ParseStart minus INPUTWITHSEPARATORS. A first argument that starts with
    ' anything else, as in f(,1), skips Params, so the BRACKETCLOSE scan below meets the separator
    ' and records an error.
    Dim lookAheadToken As Token = m_scanner.LookAhead(TokenType.MINUS, _
                                                      TokenType.FN, _
                                                      TokenType.VARIABLE, _
                                                      TokenType.DECIMALINTEGERLITERAL, _
                                                      TokenType.REALLITERAL, _
                                                      TokenType.STRINGLITERAL, _
                                                      TokenType.BOOLEANLITERAL, _
                                                      TokenType.BRACKETOPEN)

    If lookAheadToken.Type = TokenType.FN Or _
        lookAheadToken.Type = TokenType.VARIABLE Or _
        lookAheadToken.Type = TokenType.DECIMALINTEGERLITERAL Or _
        lookAheadToken.Type = TokenType.REALLITERAL = True Or _
        lookAheadToken.Type = TokenType.STRINGLITERAL Or _
        lookAheadToken.Type = TokenType.BOOLEANLITERAL Or _
        lookAheadToken.Type = TokenType.BRACKETOPEN Or _
        lookAheadToken.Type = TokenType.MINUS = True Then
      ParseParams(node)
    End If

    ' The closing bracket must follow the last argument; for an unclosed call such as f(1 the
    ' error reports whatever token Scan returns in its place.
    token = m_scanner.Scan(TokenType.BRACKETCLOSE)
    terminalNode = node.CreateNode(token, token.ToString)
    node.Token.UpdateRange(token)
    node.Nodes.Add(terminalNode)

    If token.Type <> TokenType.BRACKETCLOSE Then
      m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.BRACKETCLOSE.ToString, _
                                       4097, _
                                       0, _
                                       token.StartPos, _
                                       token.StartPos, _
                                       token.EndPos - token.StartPos))
      Return
    End If

    parent.Token.UpdateRange(node.Token)
  End Sub

  ''' <summary>
  ''' Optional single unary minus, then exactly one operand: a function call, a variable, a literal
  ''' or a parenthesized expression. The minus is a terminal placed in front of the operand inside
  ''' the same PrimaryExpression node, so -x gives children MINUS and VARIABLE. The operand peek
  ''' below does not list MINUS, so --x reaches Case Else, while -(-x) is accepted through the
  ''' parentheses.
  ''' </summary>
  Private Sub ParsePrimaryExpression(ByVal parent As ParseNode)
    Dim node As ParseNode = parent.CreateNode(m_scanner.GetToken(TokenType.PrimaryExpression), "PrimaryExpression")
    parent.Nodes.Add(node)

    Dim token As Token
    Dim terminalNode As ParseNode

    Dim lookAheadToken As Token = m_scanner.LookAhead(TokenType.MINUS)

    If lookAheadToken.Type = TokenType.MINUS Then
      token = m_scanner.Scan(TokenType.MINUS)
      terminalNode = node.CreateNode(token, token.ToString)
      node.Token.UpdateRange(token)
      node.Nodes.Add(terminalNode)

      If token.Type <> TokenType.MINUS Then
        m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.MINUS.ToString, _
                                         4097, _
                                         0, _
                                         token.StartPos, _
                                         token.StartPos, _
                                         token.EndPos - token.StartPos))
        Return
      End If
    End If

    lookAheadToken = m_scanner.LookAhead(TokenType.FN, _
                                         TokenType.VARIABLE, _
                                         TokenType.DECIMALINTEGERLITERAL, _
                                         TokenType.REALLITERAL, _
                                         TokenType.STRINGLITERAL, _
                                         TokenType.BOOLEANLITERAL, _
                                         TokenType.BRACKETOPEN)

    ' The peeked type picks the branch; the four literal kinds all go to ParseLiteral, which peeks
    ' again and makes the same choice itself.
    Select Case lookAheadToken.Type
      Case TokenType.FN
        ParseFnWithArgs(node)
      Case TokenType.VARIABLE
        token = m_scanner.Scan(TokenType.VARIABLE)
        terminalNode = node.CreateNode(token, token.ToString)
        node.Token.UpdateRange(token)
        node.Nodes.Add(terminalNode)

        If token.Type <> TokenType.VARIABLE Then
          m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.VARIABLE.ToString, _
                                           4097, _
                                           0, _
                                           token.StartPos, _
                                           token.StartPos, _
                                           token.EndPos - token.StartPos))
          Return
        End If
      Case TokenType.DECIMALINTEGERLITERAL
        ParseLiteral(node)
      Case TokenType.REALLITERAL
        ParseLiteral(node)
      Case TokenType.STRINGLITERAL
        ParseLiteral(node)
      Case TokenType.BOOLEANLITERAL
        ParseLiteral(node)
      Case TokenType.BRACKETOPEN
        ParseParenthesizedExpression(node)
      ' Code 2 is used when a peek matches no alternative. The offending token is not consumed and
      ' the method does not return, so the PrimaryExpression node stays without an operand, the
      ' parent range is still widened, and the token is left for an outer rule or for the final
      ' EOF check.
      Case Else : m_tree.Errors.Add(New ParseError("Unexpected token '" & lookAheadToken.Text.Replace("\n", "") & "' found.", _
                                                   2, _
                                                   0, _
                                                   lookAheadToken.StartPos, _
                                                   lookAheadToken.StartPos, _
                                                   lookAheadToken.EndPos - lookAheadToken.StartPos))
    End Select

    parent.Token.UpdateRange(node.Token)
  End Sub

  ''' <summary>
  ''' Parses a bracketed expression. The inside goes through ParseExpression, so it restarts at the
  ''' loosest level and may hold comparisons or nested brackets. In (1+2)*3 the sum becomes a single
  ''' primary operand of the multiplication.
  ''' </summary>
  Private Sub ParseParenthesizedExpression(ByVal parent As ParseNode)
    Dim node As ParseNode = parent.CreateNode(m_scanner.GetToken(TokenType.ParenthesizedExpression), "ParenthesizedExpression")
    parent.Nodes.Add(node)

    Dim token As Token = m_scanner.Scan(TokenType.BRACKETOPEN)
    Dim terminalNode As ParseNode = node.CreateNode(token, token.ToString)
    node.Token.UpdateRange(token)
    node.Nodes.Add(terminalNode)

    If token.Type <> TokenType.BRACKETOPEN Then
      m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.BRACKETOPEN.ToString, _
                                       4097, _
                                       0, _
                                       token.StartPos, _
                                       token.StartPos, _
                                       token.EndPos - token.StartPos))
      Return
    End If

    ' No peek guards this call: for empty brackets () the descent ends in the Case Else of
    ' ParsePrimaryExpression with code 2, and the BRACKETCLOSE scan below still succeeds.
    ParseExpression(node)

    token = m_scanner.Scan(TokenType.BRACKETCLOSE)
    terminalNode = node.CreateNode(token, token.ToString)
    node.Token.UpdateRange(token)
    node.Nodes.Add(terminalNode)

    If token.Type <> TokenType.BRACKETCLOSE Then
      m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.BRACKETCLOSE.ToString, _
                                       4097, _
                                       0, _
                                       token.StartPos, _
                                       token.StartPos, _
                                       token.EndPos - token.StartPos))
      Return
    End If

    parent.Token.UpdateRange(node.Token)
  End Sub

  ''' <summary>
  ''' Allows at most one ^: a Primary, then, if POWER follows, the operator and a second Primary.
  ''' There is no loop and no recursion into PowerExpression, so in 2^3^4 this method consumes 2^3
  ''' and leaves the second ^ to its callers. The right operand is a Primary with its own optional
  ''' unary minus, so 2^-1 is accepted.
  ''' </summary>
  Private Sub ParsePowerExpression(ByVal parent As ParseNode)
    Dim node As ParseNode = parent.CreateNode(m_scanner.GetToken(TokenType.PowerExpression), "PowerExpression")
    parent.Nodes.Add(node)

    ParsePrimaryExpression(node)
    Dim token As Token

    Dim lookAheadToken As Token = m_scanner.LookAhead(TokenType.POWER)

    If lookAheadToken.Type = TokenType.POWER Then
      token = m_scanner.Scan(TokenType.POWER)
      Dim terminalNode As ParseNode = node.CreateNode(token, token.ToString)
      node.Token.UpdateRange(token)
      node.Nodes.Add(terminalNode)

      If token.Type <> TokenType.POWER Then
        m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.POWER.ToString, _
                                         4097, _
                                         0, _
                                         token.StartPos, _
                                         token.StartPos, _
                                         token.EndPos - token.StartPos))
        Return
      End If

      ParsePrimaryExpression(node)
    End If

    ' Widening the caller's range last makes ranges flow bottom-up: each completed child's range
    ' is passed to its parent through UpdateRange, while a method that returned on a failed Scan
    ' skips this step.
    parent.Token.UpdateRange(node.Token)
  End Sub

  ''' <summary>
  ''' Left-to-right loop of * and / between PowerExpressions. Operands and operators all land as
  ''' siblings in this one node instead of nesting: 6/3*2 gives children Power(6), SLASH, Power(3),
  ''' ASTERISK, Power(2). Any grouping among them is left to whatever walks the tree.
  ''' </summary>
  Private Sub ParseMultiplicativeExpression(ByVal parent As ParseNode)
    Dim node As ParseNode = parent.CreateNode(m_scanner.GetToken(TokenType.MultiplicativeExpression), "MultiplicativeExpression")
    parent.Nodes.Add(node)

    ParsePowerExpression(node)

    Dim token As Token

    Dim lookAheadToken As Token = m_scanner.LookAhead(TokenType.ASTERISK, _
                                                      TokenType.SLASH)

    While lookAheadToken.Type = TokenType.ASTERISK Or _
        lookAheadToken.Type = TokenType.SLASH = True
      lookAheadToken = m_scanner.LookAhead(TokenType.ASTERISK, _
                                           TokenType.SLASH)
      ' Re-peeks the two types the loop condition just tested; the branch taken decides which
      ' operator terminal is scanned.
      Select Case lookAheadToken.Type
        Case TokenType.ASTERISK
          token = m_scanner.Scan(TokenType.ASTERISK)
          Dim terminalNode As ParseNode = node.CreateNode(token, token.ToString)
          node.Token.UpdateRange(token)
          node.Nodes.Add(terminalNode)

          If token.Type <> TokenType.ASTERISK Then
            m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.ASTERISK.ToString, _
                                             4097, _
                                             0, _
                                             token.StartPos, _
                                             token.StartPos, _
                                             token.EndPos - token.StartPos))
            Return
          End If
        Case TokenType.SLASH
          token = m_scanner.Scan(TokenType.SLASH)
          Dim terminalNode As ParseNode = node.CreateNode(token, token.ToString)
          node.Token.UpdateRange(token)
          node.Nodes.Add(terminalNode)

          If token.Type <> TokenType.SLASH Then
            m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.SLASH.ToString, _
                                             4097, _
                                             0, _
                                             token.StartPos, _
                                             token.StartPos, _
                                             token.EndPos - token.StartPos))
            Return
          End If
        ' Records code 2 without consuming anything, then still goes on to parse a
        ' PowerExpression.
        Case Else : m_tree.Errors.Add(New ParseError("Unexpected token '" & lookAheadToken.Text.Replace("\n", "") & "' found.", _
                                                     2, _
                                                     0, _
                                                     lookAheadToken.StartPos, _
                                                     lookAheadToken.StartPos, _
                                                     lookAheadToken.EndPos - lookAheadToken.StartPos))
      End Select

      ' The operand after each operator is a whole PowerExpression, so in 2*3^2 the part 3^2 is
      ' one operand.
      ParsePowerExpression(node)

      lookAheadToken = m_scanner.LookAhead(TokenType.ASTERISK, _
                                           TokenType.SLASH)
    End While

    parent.Token.UpdateRange(node.Token)
  End Sub

  ''' <summary>
  ''' Same looping shape as the multiplicative rule, one level looser: + and - separate
  ''' MultiplicativeExpressions. A minus here is binary because an operand has just been parsed. A
  ''' minus right after it, as in a - -b, is read as unary by ParsePrimaryExpression, giving
  ''' Additive(Mult(a), MINUS, Mult(-b)).
  ''' </summary>
  Private Sub ParseAdditiveExpression(ByVal parent As ParseNode)
    Dim node As ParseNode = parent.CreateNode(m_scanner.GetToken(TokenType.AdditiveExpression), "AdditiveExpression")
    parent.Nodes.Add(node)

    ParseMultiplicativeExpression(node)

    Dim token As Token

    Dim lookAheadToken As Token = m_scanner.LookAhead(TokenType.PLUS, _
                                                      TokenType.MINUS)

    While lookAheadToken.Type = TokenType.PLUS Or _
        lookAheadToken.Type = TokenType.MINUS = True
      lookAheadToken = m_scanner.LookAhead(TokenType.PLUS, _
                                           TokenType.MINUS)
      Select Case lookAheadToken.Type
        Case TokenType.PLUS
          token = m_scanner.Scan(TokenType.PLUS)
          Dim terminalNode As ParseNode = node.CreateNode(token, token.ToString)
          node.Token.UpdateRange(token)
          node.Nodes.Add(terminalNode)

          If token.Type <> TokenType.PLUS Then
            m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.PLUS.ToString, _
                                             4097, _
                                             0, _
                                             token.StartPos, _
                                             token.StartPos, _
                                             token.EndPos - token.StartPos))
            Return
          End If
        Case TokenType.MINUS
          token = m_scanner.Scan(TokenType.MINUS)
          Dim terminalNode As ParseNode = node.CreateNode(token, token.ToString)
          node.Token.UpdateRange(token)
          node.Nodes.Add(terminalNode)

          If token.Type <> TokenType.MINUS Then
            m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.MINUS.ToString, _
                                             4097, _
                                             0, _
                                             token.StartPos, _
                                             token.StartPos, _
                                             token.EndPos - token.StartPos))
            Return
          End If
        Case Else : m_tree.Errors.Add(New ParseError("Unexpected token '" & lookAheadToken.Text.Replace("\n", "") & "' found.", _
                                                     2, _
                                                     0, _
                                                     lookAheadToken.StartPos, _
                                                     lookAheadToken.StartPos, _
                                                     lookAheadToken.EndPos - lookAheadToken.StartPos))
      End Select

      ' A return from an error deeper in the chain does not stop this loop; it peeks again for +
      ' or - after whatever was consumed.
      ParseMultiplicativeExpression(node)

      lookAheadToken = m_scanner.LookAhead(TokenType.PLUS, _
                                           TokenType.MINUS)
    End While

    parent.Token.UpdateRange(node.Token)
  End Sub

  ''' <summary>
  ''' Joins AdditiveExpressions with &amp; any number of times. Because this level sits above the
  ''' additive one, arithmetic is grouped first: 1+2&amp;3 gives Concat(Additive(1+2), AMP,
  ''' Additive(3)).
  ''' </summary>
  Private Sub ParseConcatEpression(ByVal parent As ParseNode)
    Dim node As ParseNode = parent.CreateNode(m_scanner.GetToken(TokenType.ConcatEpression), "ConcatEpression")
    parent.Nodes.Add(node)

    ParseAdditiveExpression(node)

    Dim token As Token

    Dim lookAheadToken As Token = m_scanner.LookAhead(TokenType.AMP)

    ' Only one operator type exists at this level, so no select is needed before scanning it.
    While lookAheadToken.Type = TokenType.AMP = True
      token = m_scanner.Scan(TokenType.AMP)
      Dim terminalNode As ParseNode = node.CreateNode(token, token.ToString)
      node.Token.UpdateRange(token)
      node.Nodes.Add(terminalNode)

      If token.Type <> TokenType.AMP Then
        m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.AMP.ToString, _
                                         4097, _
                                         0, _
                                         token.StartPos, _
                                         token.StartPos, _
                                         token.EndPos - token.StartPos))
        Return
      End If

      ParseAdditiveExpression(node)

      lookAheadToken = m_scanner.LookAhead(TokenType.AMP)
    End While

    parent.Token.UpdateRange(node.Token)
  End Sub

  ''' <summary>
  ''' One optional comparison between two ConcatEpressions. This is an If, not a loop, so
  ''' comparisons do not chain and the second &lt; in a&lt;b&lt;c is left to the callers. The
  ''' operands are concat expressions, so in a&amp;b&lt;c the left side of &lt; is the whole
  ''' concatenation a&amp;b.
  ''' </summary>
  Private Sub ParseRelationalExpression(ByVal parent As ParseNode)
    Dim node As ParseNode = parent.CreateNode(m_scanner.GetToken(TokenType.RelationalExpression), "RelationalExpression")
    parent.Nodes.Add(node)

    ParseConcatEpression(node)

    Dim token As Token

    Dim lookAheadToken As Token = m_scanner.LookAhead(TokenType.LESSTHAN, _
                                                      TokenType.LESSEQUAL, _
                                                      TokenType.GREATERTHAN, _
                                                      TokenType.GREATEREQUAL)

    If lookAheadToken.Type = TokenType.LESSTHAN Or _
        lookAheadToken.Type = TokenType.LESSEQUAL Or _
        lookAheadToken.Type = TokenType.GREATERTHAN Or _
        lookAheadToken.Type = TokenType.GREATEREQUAL = True Then
      lookAheadToken = m_scanner.LookAhead(TokenType.LESSTHAN, _
                                           TokenType.LESSEQUAL, _
                                           TokenType.GREATERTHAN, _
                                           TokenType.GREATEREQUAL)
      ' The branch taken decides which of the four comparison terminals is scanned; Case Else
      ' records code 2 and still parses a right operand.
      Select Case lookAheadToken.Type
        Case TokenType.LESSTHAN
          token = m_scanner.Scan(TokenType.LESSTHAN)
          Dim terminalNode As ParseNode = node.CreateNode(token, token.ToString)
          node.Token.UpdateRange(token)
          node.Nodes.Add(terminalNode)

          If token.Type <> TokenType.LESSTHAN Then
            m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.LESSTHAN.ToString, _
                                             4097, _
                                             0, _
                                             token.StartPos, _
                                             token.StartPos, _
                                             token.EndPos - token.StartPos))
            Return
          End If
        Case TokenType.LESSEQUAL
          token = m_scanner.Scan(TokenType.LESSEQUAL)
          Dim terminalNode As ParseNode = node.CreateNode(token, token.ToString)
          node.Token.UpdateRange(token)
          node.Nodes.Add(terminalNode)

          If token.Type <> TokenType.LESSEQUAL Then
            m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.LESSEQUAL.ToString, _
                                             4097, _
                                             0, _
                                             token.StartPos, _
                                             token.StartPos, _
                                             token.EndPos - token.StartPos))
            Return
          End If
        Case TokenType.GREATERTHAN
          token = m_scanner.Scan(TokenType.GREATERTHAN)
          Dim terminalNode As ParseNode = node.CreateNode(token, token.ToString)
          node.Token.UpdateRange(token)
          node.Nodes.Add(terminalNode)

          If token.Type <> TokenType.GREATERTHAN Then
            m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.GREATERTHAN.ToString, _
                                             4097, _
                                             0, _
                                             token.StartPos, _
                                             token.StartPos, _
                                             token.EndPos - token.StartPos))
            Return
          End If
        Case TokenType.GREATEREQUAL
          token = m_scanner.Scan(TokenType.GREATEREQUAL)
          Dim terminalNode As ParseNode = node.CreateNode(token, token.ToString)
          node.Token.UpdateRange(token)
          node.Nodes.Add(terminalNode)

          If token.Type <> TokenType.GREATEREQUAL Then
            m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.GREATEREQUAL.ToString, _
                                             4097, _
                                             0, _
                                             token.StartPos, _
                                             token.StartPos, _
                                             token.EndPos - token.StartPos))
            Return
          End If
        Case Else : m_tree.Errors.Add(New ParseError("Unexpected token '" & lookAheadToken.Text.Replace("\n", "") & "' found.", _
                                                     2, _
                                                     0, _
                                                     lookAheadToken.StartPos, _
                                                     lookAheadToken.StartPos, _
                                                     lookAheadToken.EndPos - lookAheadToken.StartPos))
      End Select

      ' The right operand is again a full concat expression, so a<b&c compares a with b&c.
      ParseConcatEpression(node)
    End If

    parent.Token.UpdateRange(node.Token)
  End Sub

  ''' <summary>
  ''' One optional = or &lt;&gt; above the relational level, again without chaining: a&lt;b=c parses
  ''' as Equality(Relational(a&lt;b), EQUAL, Relational(c)), while a=b=c stops after a=b and leaves
  ''' the second = unconsumed.
  ''' </summary>
  Private Sub ParseEqualityExpression(ByVal parent As ParseNode)
    Dim node As ParseNode = parent.CreateNode(m_scanner.GetToken(TokenType.EqualityExpression), "EqualityExpression")
    parent.Nodes.Add(node)

    ParseRelationalExpression(node)

    Dim token As Token

    Dim lookAheadToken As Token = m_scanner.LookAhead(TokenType.EQUAL, _
                                                      TokenType.NOTEQUAL)

    If lookAheadToken.Type = TokenType.EQUAL Or _
        lookAheadToken.Type = TokenType.NOTEQUAL = True Then
      lookAheadToken = m_scanner.LookAhead(TokenType.EQUAL, _
                                           TokenType.NOTEQUAL)
      Select Case lookAheadToken.Type
        Case TokenType.EQUAL
          token = m_scanner.Scan(TokenType.EQUAL)
          Dim terminalNode As ParseNode = node.CreateNode(token, token.ToString)
          node.Token.UpdateRange(token)
          node.Nodes.Add(terminalNode)

          If token.Type <> TokenType.EQUAL Then
            m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.EQUAL.ToString, _
                                             4097, _
                                             0, _
                                             token.StartPos, _
                                             token.StartPos, _
                                             token.EndPos - token.StartPos))
            Return
          End If

        Case TokenType.NOTEQUAL
          token = m_scanner.Scan(TokenType.NOTEQUAL)
          Dim terminalNode As ParseNode = node.CreateNode(token, token.ToString)
          node.Token.UpdateRange(token)
          node.Nodes.Add(terminalNode)

          If token.Type <> TokenType.NOTEQUAL Then
            m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.NOTEQUAL.ToString, _
                                             4097, _
                                             0, _
                                             token.StartPos, _
                                             token.StartPos, _
                                             token.EndPos - token.StartPos))
            Return
          End If

        Case Else : m_tree.Errors.Add(New ParseError("Unexpected token '" & lookAheadToken.Text.Replace("\n", "") & "' found.", _
                                                     2, _
                                                     0, _
                                                     lookAheadToken.StartPos, _
                                                     lookAheadToken.StartPos, _
                                                     lookAheadToken.EndPos - lookAheadToken.StartPos))
      End Select

      ParseRelationalExpression(node)
    End If

    parent.Token.UpdateRange(node.Token)
  End Sub

  ''' <summary>
  ''' Parses one literal. Integer and real literals may be followed by a PERCENT token, scanned into
  ''' this same Literal node right after the number, so 5% gives DECIMALINTEGERLITERAL and PERCENT
  ''' children. String and boolean literals take no suffix, so a % after them is left to the
  ''' callers.
  ''' </summary>
  Private Sub ParseLiteral(ByVal parent As ParseNode)
    Dim node As ParseNode = parent.CreateNode(m_scanner.GetToken(TokenType.Literal), "Literal")
    parent.Nodes.Add(node)

    Dim token As Token
    Dim terminalNode As ParseNode

    Dim lookAheadToken As Token = m_scanner.LookAhead(TokenType.DECIMALINTEGERLITERAL, _
                                                      TokenType.REALLITERAL, _
                                                      TokenType.STRINGLITERAL, _
                                                      TokenType.BOOLEANLITERAL)

    Select Case lookAheadToken.Type
      Case TokenType.DECIMALINTEGERLITERAL
        token = m_scanner.Scan(TokenType.DECIMALINTEGERLITERAL)
        terminalNode = node.CreateNode(token, token.ToString)
        node.Token.UpdateRange(token)
        node.Nodes.Add(terminalNode)

        If token.Type <> TokenType.DECIMALINTEGERLITERAL Then
          m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.DECIMALINTEGERLITERAL.ToString, _
                                           4097, _
                                           0, _
                                           token.StartPos, _
                                           token.StartPos, _
                                           token.EndPos - token.StartPos))
          Return
        End If

        ' Peeked only once, so a second % after 5% is not part of this literal.
        lookAheadToken = m_scanner.LookAhead(TokenType.PERCENT)

        If lookAheadToken.Type = TokenType.PERCENT Then
          token = m_scanner.Scan(TokenType.PERCENT)
          terminalNode = node.CreateNode(token, token.ToString)
          node.Token.UpdateRange(token)
          node.Nodes.Add(terminalNode)

          If token.Type <> TokenType.PERCENT Then
            m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.PERCENT.ToString, _
                                             4097, _
                                             0, _
                                             token.StartPos, _
                                             token.StartPos, _
                                             token.EndPos - token.StartPos))
            Return
          End If
        End If
      Case TokenType.REALLITERAL
        token = m_scanner.Scan(TokenType.REALLITERAL)
        terminalNode = node.CreateNode(token, token.ToString)
        node.Token.UpdateRange(token)
        node.Nodes.Add(terminalNode)

        If token.Type <> TokenType.REALLITERAL Then
          m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.REALLITERAL.ToString, _
                                           4097, _
                                           0, _
                                           token.StartPos, _
                                           token.StartPos, _
                                           token.EndPos - token.StartPos))
          Return
        End If

        ' Same optional suffix as for integers: 2.5% keeps REALLITERAL and PERCENT together in one
        ' Literal node.
        lookAheadToken = m_scanner.LookAhead(TokenType.PERCENT)

        If lookAheadToken.Type = TokenType.PERCENT Then
          token = m_scanner.Scan(TokenType.PERCENT)
          terminalNode = node.CreateNode(token, token.ToString)
          node.Token.UpdateRange(token)
          node.Nodes.Add(terminalNode)

          If token.Type <> TokenType.PERCENT Then
            m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.PERCENT.ToString, _
                                             4097, _
                                             0, _
                                             token.StartPos, _
                                             token.StartPos, _
                                             token.EndPos - token.StartPos))
            Return
          End If
        End If
      Case TokenType.STRINGLITERAL
        token = m_scanner.Scan(TokenType.STRINGLITERAL)
        terminalNode = node.CreateNode(token, token.ToString)
        node.Token.UpdateRange(token)
        node.Nodes.Add(terminalNode)

        If token.Type <> TokenType.STRINGLITERAL Then
          m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.STRINGLITERAL.ToString, _
                                           4097, _
                                           0, _
                                           token.StartPos, _
                                           token.StartPos, _
                                           token.EndPos - token.StartPos))
          Return
        End If
      Case TokenType.BOOLEANLITERAL
        token = m_scanner.Scan(TokenType.BOOLEANLITERAL)
        terminalNode = node.CreateNode(token, token.ToString)
        node.Token.UpdateRange(token)
        node.Nodes.Add(terminalNode)

        If token.Type <> TokenType.BOOLEANLITERAL Then
          m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.BOOLEANLITERAL.ToString, _
                                           4097, _
                                           0, _
                                           token.StartPos, _
                                           token.StartPos, _
                                           token.EndPos - token.StartPos))
          Return
        End If
      ' Code 2 as in ParsePrimaryExpression; nothing is consumed and the parent range is still
      ' widened.
      Case Else : m_tree.Errors.Add(New ParseError("Unexpected token '" & lookAheadToken.Text.Replace("\n", "") & "' found.", _
                                                   2, _
                                                   0, _
                                                   lookAheadToken.StartPos, _
                                                   lookAheadToken.StartPos, _
                                                   lookAheadToken.EndPos - lookAheadToken.StartPos))
    End Select

    parent.Token.UpdateRange(node.Token)
  End Sub

  ''' <summary>
  ''' Wraps a single EqualityExpression, the loosest level, in an Expression node. ParseStart and
  ''' ParseParenthesizedExpression call this method, but ParseParams calls ParseEqualityExpression
  ''' directly, so function arguments have no Expression node above them.
  ''' </summary>
  Private Sub ParseExpression(ByVal parent As ParseNode)
    Dim node As ParseNode = parent.CreateNode(m_scanner.GetToken(TokenType.Expression), "Expression")
    parent.Nodes.Add(node)
    ParseEqualityExpression(node)
    parent.Token.UpdateRange(node.Token)
  End Sub

  ''' <summary>
  ''' Argument list separated by LISTSEPARATOR tokens, each argument an EqualityExpression placed
  ''' directly in the Params node. The first argument is parsed without a peek because
  ''' ParseFnWithArgs calls this method only after seeing an expression start.
  ''' </summary>
  Private Sub ParseParams(ByVal parent As ParseNode)
    Dim node As ParseNode = parent.CreateNode(m_scanner.GetToken(TokenType.Params), "Params")
    parent.Nodes.Add(node)

    ParseEqualityExpression(node)

    Dim token As Token

    Dim lookAheadToken As Token = m_scanner.LookAhead(TokenType.LISTSEPARATOR)

    While lookAheadToken.Type = TokenType.LISTSEPARATOR = True
      token = m_scanner.Scan(TokenType.LISTSEPARATOR)
      Dim terminalNode As ParseNode = node.CreateNode(token, token.ToString)
      node.Token.UpdateRange(token)
      node.Nodes.Add(terminalNode)

      If token.Type <> TokenType.LISTSEPARATOR Then
        m_tree.Errors.Add(New ParseError("Unexpected token '" & token.Text.Replace("\n", "") & "' found. Expected " & TokenType.LISTSEPARATOR.ToString, _
                                         4097, _
                                         0, _
                                         token.StartPos, _
                                         token.StartPos, _
                                         token.EndPos - token.StartPos))
        Return
      End If

      ' After a separator the next argument is optional: if no expression start follows, no
      ' argument node is added and the loop just checks for another separator. So f(1,,2) gives
      ' children Equality(1), LISTSEPARATOR, LISTSEPARATOR, Equality(2), and f(1,) ends with a
      ' bare separator before the closing bracket.
      lookAheadToken = m_scanner.LookAhead(TokenType.MINUS, _
                                           TokenType.FN, _
                                           TokenType.VARIABLE, _
                                           TokenType.DECIMALINTEGERLITERAL, _
                                           TokenType.REALLITERAL, _
                                           TokenType.STRINGLITERAL, _
                                           TokenType.BOOLEANLITERAL, _
                                           TokenType.BRACKETOPEN)

      If lookAheadToken.Type = TokenType.FN Or _
          lookAheadToken.Type = TokenType.VARIABLE Or _
          lookAheadToken.Type = TokenType.DECIMALINTEGERLITERAL Or _
          lookAheadToken.Type = TokenType.REALLITERAL = True Or _
          lookAheadToken.Type = TokenType.STRINGLITERAL Or _
          lookAheadToken.Type = TokenType.BOOLEANLITERAL Or _
          lookAheadToken.Type = TokenType.BRACKETOPEN Or _
          lookAheadToken.Type = TokenType.MINUS = True Then
        ParseEqualityExpression(node)
      End If

      ' Peeked again after each argument or gap; the loop ends at the first token that is not a
      ' separator, which ParseFnWithArgs then scans as BRACKETCLOSE.
      lookAheadToken = m_scanner.LookAhead(TokenType.LISTSEPARATOR)
    End While

    parent.Token.UpdateRange(node.Token)
  End Sub

End Class

Option Explicit On
Option Strict On

Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' A regex scanner for the OBX formula grammar. A pattern counts only when it matches at the
''' current position, and only the token types the parser expects are tried (whitespace is always
''' tried, and skipped). The list separator and the decimal separator follow the culture, so
''' "f(1,5;2)" under a culture with ";" and "," holds the real number 1,5 and a second argument.
''' </summary>
Friend Class Scanner
  Public Input As String
  Public StartPos As Integer
  Public EndPos As Integer
  Public CurrentLine As Integer
  Public CurrentColumn As Integer
  Public CurrentPosition As Integer
  Public Skipped As List(Of Token)

  Public Patterns As Dictionary(Of TokenType, Regex)
  Private LookAheadToken As Token
  Private Tokens As List(Of TokenType)
  Private SkipList As List(Of TokenType)

  Friend Sub New(ByVal cultureInfo As CultureInfo)
    Patterns = New Dictionary(Of TokenType, Regex)
    Tokens = New List(Of TokenType)
    LookAheadToken = Nothing
    Skipped = New List(Of Token)
    SkipList = New List(Of TokenType)
    SkipList.Add(TokenType.WHITESPACE)

    Dim listSeparator As String = Regex.Escape(cultureInfo.TextInfo.ListSeparator)
    Dim decimalSeparator As String = Regex.Escape(cultureInfo.NumberFormat.NumberDecimalSeparator)
    ' Any separator a number may be written with, in this culture or the invariant one.
    Dim separators As String = charClass(",." & cultureInfo.TextInfo.ListSeparator & _
                                         cultureInfo.NumberFormat.NumberGroupSeparator & _
                                         cultureInfo.NumberFormat.NumberDecimalSeparator)

    addPattern(TokenType.BRACKETOPEN, "\(")
    addPattern(TokenType.BRACKETCLOSE, "\)")
    addPattern(TokenType.LISTSEPARATOR, listSeparator)
    ' A name counts as a function only when an opening bracket follows. Dots belong to the name,
    ' as in NORM.DIST.
    addPattern(TokenType.FN, "[\p{L}_][\p{L}\p{Nd}_.]*(?=\s*\()")
    ' Variables are written in square brackets, e.g. [Unit Cost].
    addPattern(TokenType.VARIABLE, "\[[^\[\]]*\]")
    addPattern(TokenType.DECIMALINTEGERLITERAL, "-?[0-9]+")
    addPattern(TokenType.REALLITERAL, "-?(?:[0-9]*" & decimalSeparator & "[0-9]+(?:[eE][-+]?[0-9]+)?|[0-9]+[eE][-+]?[0-9]+)")
    ' The whole input, when it is a number written with separators that no expression can hold,
    ' e.g. 1,000,000 or 1.234,5.
    addPattern(TokenType.INPUTWITHSEPARATORS, "^-?[0-9]+(?:" & separators & "[0-9]+)+$")
    ' Quotes inside a string are doubled, as in Excel: "say ""hi""".
    addPattern(TokenType.STRINGLITERAL, """(?:[^""]|"""")*""")
    addPattern(TokenType.BOOLEANLITERAL, "(?:TRUE|FALSE)\b", RegexOptions.IgnoreCase)
    addPattern(TokenType.PLUS, "\+")
    addPattern(TokenType.MINUS, "-")
    addPattern(TokenType.ASTERISK, "\*")
    addPattern(TokenType.SLASH, "/")
    addPattern(TokenType.POWER, "\^")
    addPattern(TokenType.PERCENT, "%")
    addPattern(TokenType.AMP, "&")
    ' "<" and ">" leave "<=", "<>" and ">=" whole for the rules that expect them.
    addPattern(TokenType.LESSTHAN, "<(?![=>])")
    addPattern(TokenType.LESSEQUAL, "<=")
    addPattern(TokenType.GREATERTHAN, ">(?!=)")
    addPattern(TokenType.GREATEREQUAL, ">=")
    addPattern(TokenType.EQUAL, "==?")
    addPattern(TokenType.NOTEQUAL, "<>|!=")
    ' "^$" matches only when the remaining input is empty.
    addPattern(TokenType.EOF, "^$")
    addPattern(TokenType.WHITESPACE, "\s+")
  End Sub

  Private Sub addPattern(ByVal type As TokenType, ByVal pattern As String, Optional ByVal options As RegexOptions = RegexOptions.None)
    Patterns.Add(type, New Regex(pattern, RegexOptions.Compiled Or options))
    Tokens.Add(type)
  End Sub

  ''' <summary>
  ''' A character class holding each of the given characters once, written as \uXXXX so that none
  ''' of them has a special meaning.
  ''' </summary>
  Private Shared Function charClass(ByVal chars As String) As String
    Dim sb As New StringBuilder("[")
    For Each c As Char In chars.Distinct()
      sb.Append("\u").Append(AscW(c).ToString("X4"))
    Next
    Return sb.Append("]").ToString()
  End Function

  Public Sub Init(ByVal input As String)
    Me.Input = input
    StartPos = 0
    EndPos = 0
    CurrentLine = 0
    CurrentColumn = 0
    CurrentPosition = 0
    Skipped = New List(Of Token)
    LookAheadToken = Nothing
  End Sub

  Public Function GetToken(ByVal type As TokenType) As Token
    Dim t As New Token(StartPos, EndPos)
    t.Type = type
    Return t
  End Function

  Public Function Scan(ParamArray expectedtokens As TokenType()) As Token
    Dim t As Token = LookAhead(expectedtokens)
    LookAheadToken = Nothing
    StartPos = t.EndPos
    EndPos = t.EndPos
    Return t
  End Function

  Public Function LookAhead(ParamArray expectedtokens As TokenType()) As Token
    Dim start As Integer = StartPos
    Dim t As Token = Nothing

    ' A peeked token is reused on the next call even if other token types are asked for; Scan
    ' clears it.
    If LookAheadToken IsNot Nothing AndAlso LookAheadToken.Type <> TokenType._UNDETERMINED_ AndAlso LookAheadToken.Type <> TokenType._NONE_ Then
      Return LookAheadToken
    End If

    Dim scanTokens As List(Of TokenType)
    If expectedtokens.Length = 0 Then
      scanTokens = Tokens
    Else
      scanTokens = New List(Of TokenType)(expectedtokens)
      ' Whitespace is always scanned as well so it can be skipped between tokens.
      scanTokens.AddRange(SkipList)
    End If

    Do
      Dim matchLen As Integer = -1
      Dim tokFound As TokenType = CType(Integer.MaxValue, TokenType)
      Dim rest As String = Input.Substring(start)
      t = New Token(start, start)
      For Each candidate As TokenType In scanTokens
        Dim m As Match = Patterns(candidate).Match(rest)
        ' Longest match wins; on equal length the lower enum value wins.
        If m.Success AndAlso m.Index = 0 AndAlso _
            (m.Length > matchLen OrElse (candidate < tokFound AndAlso m.Length = matchLen)) Then
          matchLen = m.Length
          tokFound = candidate
        End If
      Next
      If matchLen >= 0 Then
        t.EndPos = start + matchLen
        t.Text = Input.Substring(start, matchLen)
        t.Type = tokFound
      ElseIf start < Input.Length Then
        ' Nothing expected fits: the token stays _UNDETERMINED_ with no text (input that does not
        ' parse, such as a series {1,2,3}, gives an empty result) and spans the next character, so
        ' an error can place it.
        t.EndPos = start + 1
      End If

      ' Skipped tokens pile up and attach to the next real token, then the list starts over.
      If SkipList.Contains(t.Type) Then
        start = t.EndPos
        Skipped.Add(t)
      Else
        t.Skipped = Skipped
        Skipped = New List(Of Token)
      End If
    Loop While SkipList.Contains(t.Type)

    LookAheadToken = t
    Return t
  End Function
End Class

Option Explicit On
Option Strict On

''' <summary>
''' Token kinds of the OBX formula grammar: the rule names (non-terminals) first, in the order that
''' ParseNode.Eval dispatches them, then the terminals that the Scanner matches. When two patterns
''' match equally long text the lower value wins, so REALLITERAL comes before INPUTWITHSEPARATORS.
''' </summary>
Public Enum TokenType
  _NONE_ = 0
  _UNDETERMINED_ = 1

  'Non terminal tokens:
  Start = 2
  FnWithArgs = 3
  PrimaryExpression = 4
  ParenthesizedExpression = 5
  PowerExpression = 6
  MultiplicativeExpression = 7
  AdditiveExpression = 8
  ConcatEpression = 9
  RelationalExpression = 10
  EqualityExpression = 11
  Literal = 12
  Expression = 13
  Params = 14

  'Terminal tokens:
  BRACKETOPEN = 15
  BRACKETCLOSE = 16
  LISTSEPARATOR = 17
  FN = 18
  VARIABLE = 19
  DECIMALINTEGERLITERAL = 20
  REALLITERAL = 21
  INPUTWITHSEPARATORS = 22
  STRINGLITERAL = 23
  BOOLEANLITERAL = 24
  PLUS = 25
  MINUS = 26
  ASTERISK = 27
  SLASH = 28
  POWER = 29
  PERCENT = 30
  AMP = 31
  LESSTHAN = 32
  LESSEQUAL = 33
  GREATERTHAN = 34
  GREATEREQUAL = 35
  EQUAL = 36
  NOTEQUAL = 37
  EOF = 38
  WHITESPACE = 39
End Enum

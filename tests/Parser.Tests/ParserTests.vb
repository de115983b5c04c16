' Checks the formula parser through ParserCached: the tree shapes for functions, operators and
' literals, culture-dependent separators, error positions and codes, and tree caching. It also
' covers argument-count checks and the BEG and PREVIOUSVALUE self-reference helpers. FirstOf and
' Leaves walk the ParseNode tree, so assertions can target one node type or the flat token
' sequence. Trees come from a cache and may be shared between tests, so tests only read them.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports Parser
Imports Xunit

' The parser shares one scanner per culture and its caches are not locked, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ParserTests

	''' <summary>
	''' Uses the default culture, and the same text returns the same cached tree object.
	''' </summary>
	Private Shared Function Parse(formula As String) As ParseTree
		Return ParserCached.ParserTreeFor(formula)
	End Function

	''' <summary>
	''' Depth-first and pre-order: the node itself, then each child from left to right, so the
	''' outermost, leftmost match wins; Nothing when no node matches.
	''' </summary>
	Private Shared Function FirstOf(node As ParseNode, type As TokenType) As ParseNode
		If node.Token.Type = type Then Return node
		For Each child In node.Nodes
			Dim found = FirstOf(child, type)
			If found IsNot Nothing Then Return found
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Returns leaf tokens in source order, including the final EOF token; for example, 5% gives
	''' DECIMALINTEGERLITERAL, PERCENT, EOF.
	''' </summary>
	Private Shared Function Leaves(node As ParseNode) As List(Of Token)
		If node.Nodes.Count = 0 Then Return New List(Of Token) From {node.Token}
		Return node.Nodes.SelectMany(Function(n) Leaves(n)).ToList()
	End Function

	<Fact>
	Public Sub FormulaWithVariablesAndFunctionsGivesTheirNodes()
		Dim tree = Parse("IF([Unit Cost] >= 100, SUM([a],[b]), PI())")
		Assert.Empty(tree.Errors)
		Dim ifNode = FirstOf(tree, TokenType.FnWithArgs)
		Assert.Equal("IF", ifNode.Nodes(0).Token.Text)
		Assert.Equal(TokenType.Params, ifNode.Nodes(2).Token.Type)
		' Three arguments plus the two separators between them make five nodes under Params.
		Assert.Equal(5, ifNode.Nodes(2).Nodes.Count)
		' Variable tokens keep their square brackets and inner spaces.
		Assert.Equal({"[Unit Cost]", "[a]", "[b]"}, Leaves(tree).Where(Function(t) t.Type = TokenType.VARIABLE).Select(Function(t) t.Text))
		' A call without arguments has no Params node: name, "(" and ")".
		Dim pi = ParseTree.findChildNodeWithFunctionOfName(tree, "PI").Parent
		Assert.Equal(3, pi.Nodes.Count)
		' True only for BEG called with no argument.
		Assert.True(ParseTree.ParsedFormulaContainsBEGFunctionNoArgs("BEG()+[x]"))
		Assert.False(ParseTree.ParsedFormulaContainsBEGFunctionNoArgs("BEG([x])"))
	End Sub

	<Fact>
	Public Sub OperatorsFollowPrecedenceAndBracketsOverrideIt()
		Dim additive = FirstOf(Parse("1+2*3^2"), TokenType.AdditiveExpression)
		' Multiplication binds tighter than addition, so the additive node holds two
		' multiplicative children, 1 and 2*3^2, around PLUS.
		Assert.Equal(New TokenType() {TokenType.MultiplicativeExpression, TokenType.PLUS, TokenType.MultiplicativeExpression}, additive.Nodes.Select(Function(n) n.Token.Type).ToArray())
		Dim product = additive.Nodes(2)
		Assert.Equal(TokenType.ASTERISK, product.Nodes(1).Token.Type)
		' Within 2*3^2, the power sits one level lower, inside the right operand of the asterisk.
		Assert.Equal(TokenType.POWER, product.Nodes(2).Nodes(1).Token.Type)

		additive = FirstOf(Parse("(1+2)*3"), TokenType.AdditiveExpression)
		' With brackets, the outer expression is a single multiplicative term and the addition is
		' nested in its parenthesized part.
		Assert.Single(additive.Nodes)
		Assert.NotNull(FirstOf(additive.Nodes(0).Nodes(0), TokenType.ParenthesizedExpression))

		Dim types = Leaves(Parse("[a]<>[b] & 1<=2")).Select(Function(t) t.Type).ToList()
		Assert.Contains(TokenType.NOTEQUAL, types)
		Assert.Contains(TokenType.LESSEQUAL, types)
		' Two-character operators are scanned as one token, so <= yields no LESSTHAN.
		Assert.DoesNotContain(TokenType.LESSTHAN, types)
	End Sub

	<Fact>
	Public Sub LiteralsAreScannedByKind()
		Dim leafTokens = Leaves(Parse("""say """"hi"""""" & TRUE & 1.5 & 5% & -7"))
		' The minus of -7 and the percent sign of 5% are separate tokens, not parts of the number
		' literals.
		Assert.Equal(New TokenType() {TokenType.STRINGLITERAL, TokenType.AMP, TokenType.BOOLEANLITERAL, TokenType.AMP, TokenType.REALLITERAL, TokenType.AMP,
					  TokenType.DECIMALINTEGERLITERAL, TokenType.PERCENT, TokenType.AMP, TokenType.MINUS, TokenType.DECIMALINTEGERLITERAL, TokenType.EOF},
					 leafTokens.Select(Function(t) t.Type).ToArray())
		' Doubled quotes inside a string do not end it, and the literal keeps its outer and
		' doubled quotes as written.
		Assert.Equal("""say """"hi""""""", leafTokens(0).Text)
		' A number written with separators is kept whole as input; a leading quote keeps text as text.
		Assert.Equal(TokenType.INPUTWITHSEPARATORS, Parse("1,000,000").Nodes(0).Nodes(0).Token.Type)
		Assert.Equal("'12", Parse("'12").Nodes(0).Nodes(0).Token.Text)
	End Sub

	<Fact>
	Public Sub CultureDecidesListAndDecimalSeparators()
		Dim german = ParserCached.ParserTreeFor("ROUND(1,5;0)", New CultureInfo("de-DE"))
		Assert.Empty(german.Errors)
		Dim args = FirstOf(german, TokenType.Params)
		' German culture uses the comma as decimal separator and the semicolon between arguments,
		' so 1,5 stays one literal.
		Assert.Equal({"1,5", ";", "0"}, Leaves(args).Select(Function(t) t.Text))
		' Under the default culture, the same text is not accepted.
		Assert.NotEmpty(Parse("ROUND(1,5;0)").Errors)
	End Sub

	<Fact>
	Public Sub SyntaxErrorsGiveTheirPosition()
		Dim err = Parse("[a]+*2").Errors.Single()
		' Position is zero-based: the asterisk at index 4 is the unexpected token, one character
		' long.
		Assert.Equal(4, err.Position)
		Assert.Equal(1, err.Length)
		Assert.Equal(2, err.Code)
		Assert.Equal(0, DirectCast(err, FenbeRo.IParseError).Line)

		err = Parse("SUM([a] [b]").Errors.First()
		' Index 8 is the start of [b], where a closing bracket was expected.
		Assert.Equal(8, err.Position)
		Assert.Equal(4097, err.Code)
		Assert.Contains("BRACKETCLOSE", err.Message)
		Assert.Equal(0, Parse("unknown").Errors.Single().Position)
	End Sub

	<Fact>
	Public Sub CacheReturnsOneTreePerCultureAndText()
		Dim tree = Parse("[x]*2")
		' The same text and culture give the same object, while another culture gets its own tree.
		Assert.Same(tree, Parse("[x]*2"))
		Assert.NotSame(tree, ParserCached.ParserTreeFor("[x]*2", New CultureInfo("de-DE")))
		' A leading minus is parsed as 0-..., and the 0 is dropped from the cached tree.
		Dim negative = Parse("-[x]")
		Assert.Empty(negative.Errors)
		' The trailing empty text is the EOF token.
		Assert.Equal({"", "-", "[x]", ""}, Leaves(negative).Select(Function(t) t.Text))
	End Sub

	<Fact>
	Public Sub CheckArgsFlagsTooFewAndTooManyArguments()
		Dim fnOf = Function(formula As String) FirstOf(Parse(formula), TokenType.FnWithArgs)
		Assert.True(ArgNumberChecker.CheckArgs(fnOf("IF([a],1,2)")))
		' PREVIOUSVALUE accepts zero arguments, while ROUND does not.
		Assert.True(ArgNumberChecker.CheckArgs(fnOf("PREVIOUSVALUE()")))
		Assert.False(ArgNumberChecker.CheckArgs(fnOf("IF([a])")))
		Assert.False(ArgNumberChecker.CheckArgs(fnOf("NOT(1,2)")))
		Assert.False(ArgNumberChecker.CheckArgs(fnOf("ROUND()")))
		' A function unknown to the checker throws instead of returning False.
		Assert.Throws(Of InvalidOperationException)(Function() ArgNumberChecker.CheckArgs(fnOf("NOSUCH(1)")))
	End Sub

	<Fact>
	Public Sub FormulaWithSyntaxErrorHasNoArgumentlessBEG()
		' When the formula has a syntax error, BEG() is not reported even though the text contains
		' it.
		Assert.False(ParseTree.ParsedFormulaContainsBEGFunctionNoArgs("BEG()+"))
	End Sub

	<Fact>
	Public Sub ExpressionMayStartWithUnaryMinus()
		' This uses the overload that takes a ParseTree; unary minus is accepted at the start of a
		' formula and inside an argument list.
		Assert.Empty(ParserCached.ParserTreeFor("-[x]*2", New ParseTree()).Errors)
		Assert.Empty(Parse("MAX(-[x],0)").Errors)
	End Sub

	<Fact>
	Public Sub SelfReferenceIsABEGOrPREVIOUSVALUECallOnTheItemItself()
		Dim formula = "[a]+BEG([Cash])*PREVIOUSVALUE([Sales])"
		Dim tree = Parse(formula)
		' Item names are matched regardless of case, so [cash] finds BEG([Cash]), and the BEG
		' call's node is returned.
		Assert.Equal("BEG", ParseTree.ContainsBEGWithSelfRef(formula, tree, "[cash]").Token.Text)
		Assert.Null(ParseTree.ContainsBEGWithSelfRef(formula, tree, "[Sales]"))
		Assert.Null(ParseTree.ContainsPREVIOUSVALUEWithSelfRef(formula, tree, "[Cash]"))
		Assert.NotNull(ParseTree.ContainsPREVIOUSVALUEWithSelfRef(formula, tree, "[Sales]"))
		' A BEG with no argument names no item, so the result is Nothing.
		Assert.Null(ParseTree.ContainsBEGWithSelfRef("BEG()", Parse("BEG()"), "[Cash]"))
	End Sub

End Class

' Parses equation text into trees, memoising results per culture keyed by the exact input string.
' A leading minus is handled by prefixing a zero so the grammar sees a subtraction, then removing
' that zero leaf from the resulting tree. Repeated calls with the same text and culture return the
' same tree instance.
Option Strict On
Option Explicit On


Imports System.Globalization

Public NotInheritable Class ParserCached
	'this class caches previously parsed equations, separately for each culture
	Private Class ParserForCulture
		Inherits Dictionary(Of String, ParseTree)
	End Class

	Private Shared enableCaching As Boolean = True
	Private Shared _parserCache As New Dictionary(Of CultureInfo, ParserForCulture)

	Public Shared Function ParserTreeFor(ByVal toParse As String) As ParseTree
		Return ParserTreeFor(toParse, CultureInfo.InvariantCulture)
	End Function

	Public Shared Function ParserTreeFor(ByVal toParse As String, ByVal culture As CultureInfo) As ParseTree
		Dim leading0 = False
		Dim toParseUnchanged = toParse 'when storing trees in the cache, we must use the unchanged string (instead of using "0" & -1), to allow timely retrieval. 
		' For example "-x" is parsed as "0-x".
		If toParse.StartsWith("-") Then
			toParse = "0" & toParse
			leading0 = True
		End If

		' Empty input and disabled caching skip the cache and parse with a Parser built without
		' the culture.
		If enableCaching AndAlso Not String.IsNullOrEmpty(toParse) Then
			Dim cache = getCache(culture)
			If cache.ContainsKey(toParseUnchanged) Then
				Return cache(toParseUnchanged)
			Else
				Dim tree = (New Parser(culture)).Parse(toParse)
				If leading0 Then tree = trimLeading0Node(tree)
				cache.Add(toParseUnchanged, tree)
				Return tree
			End If
		Else
			Dim tree = New Parser().Parse(toParse)
			If leading0 Then
				Return trimLeading0Node(tree)
			Else
				Return tree
			End If
		End If
	End Function

	Private Shared Function trimLeading0Node(ByVal tree As ParseTree) As ParseTree
		If tree Is Nothing Then Return tree
		Dim token As ParseNode = tree
		While True
			' The prefixed zero is the leftmost leaf, reached by following first children down
			' from the root.
			If token.Nodes.Count = 0 AndAlso token.Token.Text = "0" Then
				'remove from parent
				token.Parent.Nodes.Remove(token)
				Return tree
			End If
			token = token.Nodes(0)
		End While
	End Function

	Private Shared Function getCache(ByVal culture As CultureInfo) As ParserForCulture
		If Not _parserCache.ContainsKey(culture) Then _parserCache.Add(culture, New ParserForCulture)
		Return _parserCache(culture)
	End Function

	''' <summary>
	''' This overload never consults or fills the cache.
	''' </summary>
	Public Shared Function ParserTreeFor(ByVal equationText As String, ByVal oldUnitChecker As ParseTree) As ParseTree
		Return New Parser().Parse(equationText, oldUnitChecker)
	End Function
End Class

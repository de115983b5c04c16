' Checks that a parsed function call's argument count lies within the named function's inclusive
' minimum and maximum, throwing for unknown functions or for nodes that are not calls.
Option Strict On
Option Explicit On

Public Class ArgNumberChecker
	Public Shared Function CheckArgs(ByVal fnWithParams As ParseNode) As Boolean
		'check that the number of parsed arguments is valid

		If fnWithParams.Token.Type = TokenType.FnWithArgs Then
			'get number of actual args
			Dim providedArgCount As Integer
			If fnWithParams.Nodes.Count = 3 Then
				providedArgCount = 0
			Else
				' Arguments alternate with separators, so five children (arg, sep, arg, sep, arg)
				' give (5+1)/2 = 3.
				providedArgCount = CInt((fnWithParams.Nodes(2).Nodes.Count + 1) / 2)
			End If
			Dim fnName = fnWithParams.Nodes(0).Token.Text
			Dim fn = Functions.FunctionsInfo.FunctionDetails(fnName)
			If fn Is Nothing Then Throw New InvalidOperationException("Could not find the function " & fnName)

			Return providedArgCount >= fn.MinArgs AndAlso providedArgCount <= fn.MaxArgs
		Else
			Throw New ArgumentException()
		End If
	End Function
End Class

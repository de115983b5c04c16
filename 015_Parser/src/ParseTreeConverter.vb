Imports Functions
Imports FenbeRo

Public Class ParseTreeConverter

    Private ReadOnly _errors As New ParseErrors

    ''' <summary>
    ''' A de-duplicated copy. Changing the returned list does not affect this converter.
    ''' </summary>
    Public ReadOnly Property DimensionsExpanded As List(Of String)
        Get
            Return _dimensionsExpanded.Distinct.ToList
        End Get
    End Property

    Private _dimensionsCollapsedAll As Boolean = False

    ''' <summary>
    ''' Dimensions that the formula varies by
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property DimensionsCollapsed As List(Of String)
        Get
            ' A de-duplicated copy. The internal list can hold the same name more than once.
            Return _dimensionsCollapsed.Distinct.ToList
        End Get
    End Property

    Public ReadOnly Property DimensionsCollapsedAll As Boolean
        Get
            Return _dimensionsCollapsedAll
        End Get
    End Property

    Public ReadOnly Property ErrorsFound As ParseErrors
        Get
            Return _errors
        End Get
    End Property

    Private _dimensionsCollapsed As List(Of String) = New List(Of String)
    Private _dimensionsExpanded As List(Of String) = New List(Of String)

    Private _containsConstant As Boolean

    Private ReadOnly _usedFunctions As SourceModelVariables
    Private ReadOnly _itemName As String

    Private ReadOnly _nameOfPeriodNumber As String

    ''' <summary>
    ''' UsedFunctions may be Nothing. Several lookups then return Nothing or skip dimension checks.
    ''' </summary>
    Public Sub New(UsedFunctions As SourceModelVariables, itemName As String, nameOfPeriodNumber As String)
        If String.IsNullOrEmpty(itemName) Then
            Throw New ArgumentException($"'{NameOf(itemName)}' cannot be null or empty.", NameOf(itemName))
        End If

        If String.IsNullOrEmpty(nameOfPeriodNumber) Then
            Throw New ArgumentNullException(NameOf(nameOfPeriodNumber))
        End If

        _usedFunctions = UsedFunctions
        _itemName = itemName
        _nameOfPeriodNumber = nameOfPeriodNumber
    End Sub

    ''' <summary>
    ''' Collects leaf token texts depth-first, left to right.
    ''' </summary>
    Private Function tokensBelowMeAsList(rootNode As ParseNode) As List(Of String)
        If rootNode.Nodes.Count = 0 Then
            Return New List(Of String) From {rootNode.Token.Text}
        Else
            Dim resultList = New List(Of String)
            For Each n In rootNode.Nodes
                resultList.AddRange(tokensBelowMeAsList(n))
            Next
            Return resultList
        End If
    End Function

    Public ReadOnly Property ContainsConstant As Boolean
        Get
            Return _containsConstant
        End Get
    End Property

    Private Function evalVariable(varToken As String) As List(Of String)
        'removes [] around variable names and wraps variables in {} for xmile
        Dim newVarName As String = trimmedVarName(varToken)
        Return New List(Of String) From {"{", newVarName, "}"}

    End Function

    Public Function Eval(tree As ParseTree) As List(Of String)
        ' Only this flag is reset per call. The dimension lists, the collapse-all flag and the
        ' errors keep accumulating if one instance evaluates several trees.
        _containsConstant = False
        Return EvalStart(tree)
    End Function

    Protected Function EvalStart(tree As ParseNode) As List(Of String)

        'Start symbol
        Select Case tree.Nodes(0).Token.Type
            ' Nested Start nodes are unwrapped. Any other first child type yields Nothing.
            Case TokenType.Start
                Return EvalStart(tree.Nodes(0))
            Case TokenType.Expression
                Return EvalExpression(tree.Nodes(0))
            Case Else
                Return Nothing
        End Select

    End Function


    ''' <summary>
    ''' Function to handle the PREVIOUSVALUE / NEXTVALUE functions, which allow values to be summed, or averaged, over a previous range of time
    ''' </summary>
    ''' <param name="baseNode"></param>
    ''' <returns></returns>
    Private Function evalPreviousOrNextValueFunction(baseNode As ParseNode, prevValue As Boolean, fnName As String) As List(Of String)
        Dim retVal As New List(Of String) From {"{"}

        If prevValue Then
            'lag 1 - previousvalue function, or previousvalues function, lag all
            Select Case fnName
                ' Matched case-sensitively against the function name text passed in. Any other
                ' spelling throws.
                Case "PREVIOUSVALUE"
                    retVal.Add("ME LAG 1")
                Case "PREVIOUSVALUES"
                    retVal.Add("ME LAG ALL")
                Case Else
                    Throw New InvalidOperationException("unknown prev fn :" & fnName)
            End Select
        Else
            'fwd 1 = nextvalue function 
            retVal.Add("ME FWD 1")
        End If

        retVal.Add("}") 'end the new fn tag

        baseNode.IsConstant = False
        'get the params
        retVal.Add("(")
        ' With no arguments, Nodes(2) is not a Params node, and the output ends in empty brackets.
        If baseNode.Nodes(2).Token.Type = TokenType.Params Then
            Dim strs = EvalParams(baseNode.Nodes(2))
            If strs Is Nothing Then Return Nothing

            ' A single variable evaluates to exactly three tokens, { name }, so strs(1) is its
            ' name. The name check ignores case. E.g. PREVIOUSVALUE([Revenue]) gives { ME LAG 1 }
            ' ( { Revenue } ).
            If strs.Count = 3 Then
                'common error is to put name of this variable
                If strs(1).ToUpper = _itemName.ToUpper Then
                    _errors.Add(New ParseError($"In the formula for {_itemName} it should read {fnName}() not {fnName}({_itemName})"))
                    Return Nothing
                End If

                retVal.AddRange(strs)
            Else
                _errors.Add(New ParseError($"The argument for {fnName} must be the name of a single item, not a calculation. {fnName}([Revenue]) is ok, {fnName}([Revenue]-[Cost]) is not." & vbCrLf & vbCrLf &
                        $"Separate out what is in the {fnName} parameters as a separate formula"))
                Return Nothing
            End If
        End If

        retVal.Add(")")
        Return retVal
    End Function
    Private Function evalArrayValues(baseNode As ParseNode) As List(Of String)
        Dim retval As New List(Of String)
        Dim astFnArgs As ParseNode = baseNode.Nodes(2)  'the array of arguments for the function
        Dim variableName As String = ""

        retval.Add("{")
        retval.Add("ARRAYVALUES")

        Dim variableNode As ParseNode
        'get the variable name as the first element of the array
        variableNode = findLeafNodeOfType(astFnArgs.Nodes(0), TokenType.VARIABLE)
        If variableNode Is Nothing Then
            _errors.Add(New ParseError($"In {variableName} the function ARRAYVALUES must only have a single item as its first argument", 1, baseNode))
            Return Nothing
        End If
        variableName = trimmedVarName(variableNode.Token.Text)
        retval.Add(variableName)

        ' For finding the number, we have to poke around looking, because the constants could be in brackets 
        Select Case baseNode.Nodes(2).Nodes.Count
            Case 1
                ' With only the array given, every dimension is collapsed.
                _dimensionsCollapsedAll = True
            Case 3 'ARRAYVALUES (A, C)
                Dim subscriptNode = findLeafNodeOfType(astFnArgs.Nodes(2), TokenType.STRINGLITERAL)
                If subscriptNode Is Nothing Then
                    _errors.Add(New ParseError($"In {variableName}, I cannot work out what to get the ARRAYVALUES for", 1, baseNode))
                    Return Nothing
                End If
                Dim subscriptName = subscriptNode.Token.Text.Trim(""""c)

                retval.Add(subscriptName)
                _dimensionsCollapsed.Add(subscriptName)
            Case 5 ' arrayvalues with matching array value (A, C,1)
                'see if the final element is 1
                Dim subscriptnameNode = findLeafNodeOfType(astFnArgs.Nodes(2), TokenType.STRINGLITERAL)
                If subscriptnameNode Is Nothing Then
                    _errors.Add(New ParseError($"In {variableName}, I cannot work out what to get the ARRAYVALUES For", 1, baseNode))
                    Return Nothing
                End If

                Dim arrayNumberNode = findLeafNodeOfType(astFnArgs.Nodes(4), TokenType.DECIMALINTEGERLITERAL)
                If arrayNumberNode Is Nothing Then
                    _errors.Add(New ParseError($"In {variableName}, the last argument/ parameter for ARRAYVALUES Is  Not valid", 1, baseNode))
                    Return Nothing
                End If

                ' Compared as text, so only the literal "1" adds the subscript. Any other integer
                ' still succeeds, but it emits no subscript and collapses nothing.
                If arrayNumberNode.Token.Text = "1" Then
                    Dim subscriptName = subscriptnameNode.Token.Text.Trim(""""c)

                    retval.Add(subscriptName)
                    _dimensionsCollapsed.Add(subscriptName)
                End If

            Case Else
                _errors.Add(New ParseError($"In {variableName} the function ARRAYVALUES has invalid arguments", 1, baseNode))
                Return Nothing
        End Select

        retval.Add("}")
        Return retval
    End Function

    Private Function evalElementNames(basenode As ParseNode) As List(Of String)
        Dim retval As New List(Of String) From {"{", "ELEMENTNAME"}

        ' One argument only expands the dimension. Two arguments also collapse all dimensions. The
        ' second argument's content is never read.
        If basenode.Nodes(2).Nodes.Count = 1 Then
            'just one dimension
            Dim node = findLeafNodeOfType(basenode.Nodes(2).Nodes(0), TokenType.STRINGLITERAL)
            If node Is Nothing Then
                _errors.Add(New ParseError($"Can't process ELEMENTNAMES function", 1, basenode))
                Return Nothing
            End If
            _dimensionsExpanded.Add(node.Token.Text.Trim(""""c))
        ElseIf basenode.Nodes(2).Nodes.Count = 3 Then
            Dim node = findLeafNodeOfType(basenode.Nodes(2).Nodes(0), TokenType.STRINGLITERAL)
            If node Is Nothing Then
                _errors.Add(New ParseError($"Can't process ELEMENTNAMES function", 1, basenode))
                Return Nothing
            End If
            _dimensionsExpanded.Add(node.Token.Text.Trim(""""c))
            _dimensionsCollapsedAll = True
        Else
            _errors.Add(New ParseError($"Can't process ELEMENTNAMES function", 1, basenode))
            Return Nothing
        End If

        retval.Add("}")
        Return retval
    End Function

    Private Function evalSubscriptFunction(baseNode As ParseNode) As List(Of String)
        Dim retval As New List(Of String)

        Dim subname As String = baseNode.Nodes(0).Token.Text

        Select Case subname.ToUpper
            Case "ARRAYVALUES"
                Return evalArrayValues(baseNode)
            Case "ELEMENTNAME"
                Return evalElementNames(baseNode)
            Case Else
                'Must be of form XXXXXOVER....
                If Right(subname, 4) <> "OVER" Then
                    Throw New ArgumentException     'shouldn't happen by this point; should be picked up in grammar
                End If
                subname = Left(subname, Len(subname) - 4)
        End Select

        Dim astFnArgs As ParseNode = baseNode.Nodes(2)  'the array of arguments for the function
        Dim variableName As String = ""
        Dim subscriptname As String

        retval.Add(subname)
        retval.Add("(")
        retval.Add("{")

        'The first item is the array (the item with the matching dimension)
        Dim variableNode = findLeafNodeOfType(astFnArgs.Nodes(0), TokenType.VARIABLE)
        If variableNode Is Nothing Then
            _errors.Add(New ParseError($"In {variableName} the function {subname} must only have a single item as its first argument", 1, baseNode))
            Return Nothing
        End If
        variableName = trimmedVarName(variableNode.Token.Text)
        retval.Add(variableName)

        'after that, the subselection
        If baseNode.Nodes(2).Nodes.Count = 1 Then
            _dimensionsCollapsedAll = True
        Else
            ' Arguments sit at even indexes 2, 4, and so on. Each named dimension is only recorded
            ' as collapsed; none is written into the output tokens.
            For i As Integer = 2 To baseNode.Nodes(2).Nodes.Count - 1 Step 2
                Dim j = findLeafNodeOfType(astFnArgs.Nodes(i), TokenType.STRINGLITERAL)
                If j Is Nothing Then
                    _errors.Add(New ParseError($"In {variableName}, I cannot work out what to {subname}", 1, baseNode))
                    Return Nothing
                End If
                subscriptname = j.Token.Text.Trim(""""c)
                _dimensionsCollapsed.Add(subscriptname)
            Next
        End If

        ' Output is e.g. SUM ( { Sales } ).
        retval.Add("}") : retval.Add(")")

        Return retval
    End Function

    ''' <summary>
    ''' Trims every leading and trailing bracket, e.g. "[Revenue]" becomes "Revenue".
    ''' </summary>
    Private Shared Function trimmedVarName(nameWithBrackets As String) As String
        Return nameWithBrackets.Trim("["c, "]"c)
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no variable list, when the variable is unknown, or when it
    ''' does not vary by that dimension.
    ''' </summary>
    Private Function getSubscript(collapsedSubscript As String, baseVariableName As String, usedFunctions As SourceModelVariables) As MMDimension

        If usedFunctions IsNot Nothing AndAlso usedFunctions.ContainsVariableOfName(baseVariableName) Then
            'a quick checker to see that an item has the given dimensions
            Dim baseVariable As ISourceModelVariable =
                usedFunctions.ItemByName(baseVariableName, False)

            If baseVariable.HasDimensions AndAlso baseVariable.Dimensions.Contains(collapsedSubscript) Then
                Return baseVariable.Dimensions(collapsedSubscript)
            Else
                Return Nothing
            End If
        Else
            'always going to be the case if we have a UDF. Will need to hope  (or attempt to check that)
            'the user writes things which work in other formulas
            Return Nothing
        End If

    End Function

    Private Function evalSelectFunction(baseNode As ParseNode) As List(Of String)
        Dim retval As New List(Of String)

        Dim functionName As String = baseNode.Nodes(0).Token.Text

        'Must be SELECT or SELECTN
        Dim astFnArgs As ParseNode = baseNode.Nodes(2)  'the array of arguments for the function

        retval.Add("{")
        retval.Add("SELECT")

        'The first item is the array.
        Dim variableNode = findLeafNodeOfType(astFnArgs.Nodes(0), TokenType.VARIABLE)
        If variableNode Is Nothing Then
            _errors.Add(New ParseError($"Select functions must only have a single variable as their first argument", 1, baseNode))
            Return Nothing
        End If
        Dim arrayNameWithDimensions As String = trimmedVarName(variableNode.Token.Text)
        retval.Add(arrayNameWithDimensions)

        'next item is the index value or name. 
        'For the string name version, it's a variable, which will evaluate to the right value, so we can look for a variable
        Dim lookupVariableNode = findLeafNodeOfType(astFnArgs.Nodes(2), TokenType.VARIABLE)
        Dim lookupVariableName As String
        ' Only a variable or a plain integer literal is accepted as the index. A negative number
        ' or a calculation reaches the error below.
        If lookupVariableNode Is Nothing Then
            'it's an index value, not a variable name
            lookupVariableName = ""
            lookupVariableNode = findLeafNodeOfType(astFnArgs.Nodes(2), TokenType.DECIMALINTEGERLITERAL)
            If lookupVariableNode Is Nothing Then
                _errors.Add(New ParseError($"In {variableNode.Token.Text} I cannot find the value to lookup", 1, baseNode))
                Return Nothing
            Else
                retval.Add(lookupVariableNode.Token.Text)
            End If
        Else
            lookupVariableName = trimmedVarName(lookupVariableNode.Token.Text)
            retval.Add(lookupVariableName)
        End If

        'Finally, the optional dimention select. To SELECT On.
        If astFnArgs.Nodes.Count = 5 Then
            'Get the dimension
            Dim variableElementName = findLeafNodeOfType(astFnArgs.Nodes(4), TokenType.STRINGLITERAL)
            If variableElementName Is Nothing Then
                _errors.Add(New ParseError($"In {variableNode.Token.Text} I cannot find the array to select from", 1, baseNode))
                Return Nothing
            End If

            retval.Add(variableElementName.Token.Text.Trim(""""c))
        End If

        ' With no variable list, nothing can be checked. Nothing is returned without adding an
        ' error, so the caller throws.
        If _usedFunctions Is Nothing Then
            Return Nothing
        Else
            'We need to find the subscript that is being selected on, and hence varied over.
            'This is returned with the call to eval().

            Dim selectedItem As ISourceModelVariable =
              _usedFunctions.ItemByName(arrayNameWithDimensions, False)
            If selectedItem Is Nothing Then
                _errors.Add(New ParseError($"Cannot find {arrayNameWithDimensions} to select from", 1, baseNode))
                Return Nothing
            End If
            ' Every dimension of the array is counted as collapsed first. Those the lookup
            ' variable also varies by are then taken back out. E.g. array by Region and Product
            ' with a lookup by Region leaves only Product.
            If selectedItem.HasDimensions Then

                'The returned function varies by everything in the array except the look-up variable
                For i As Integer = 0 To selectedItem.DimensionCount - 1
                    _dimensionsCollapsed.Add(selectedItem.Dimensions(i).Name)
                Next

                'But, if the look-up variable varies by a dimension, then we have to remove it from the list of subscripts that it varies by
                If Not String.IsNullOrEmpty(lookupVariableName) Then
                    Dim lookupItem As ISourceModelVariable =
                _usedFunctions.ItemByName(lookupVariableName, False)
                    If lookupItem IsNot Nothing AndAlso lookupItem.HasDimensions Then
                        For Each d In lookupItem.Dimensions
                            ' List.Remove drops one occurrence only. A name added twice, by this
                            ' or an earlier function, stays in the list once.
                            If _dimensionsCollapsed.Contains(d.Name) Then _dimensionsCollapsed.Remove(d.Name)
                        Next
                    End If
                End If

            End If


            retval.Add("}")
            Return retval

        End If

    End Function

    Private Function evalLookUpFunction(baseNode As ParseNode) As List(Of String)
        Dim retval As New List(Of String)

        ' This comparison is case-sensitive, unlike the check inside evalIntersect.
        If baseNode.Nodes(0).Token.Text = "INTERSECT" Then
            Return evalIntersect(baseNode)
        End If

        Dim astFnArgs As ParseNode = baseNode.Nodes(2)
        Dim arrayDimensionVar As String
        Dim lookupVariableName As String
        Dim subscriptname As String = ""

        retval.Add("{") : retval.Add("LOOKUP")

        'First item is the array to look into. Must only involve a single variable
        Dim variableNode = findLeafNodeOfType(astFnArgs.Nodes(0), TokenType.VARIABLE)
        If variableNode Is Nothing Then
            _errors.Add(New ParseError($"Lookup functions must only have a single variable as their first argument", 1, baseNode))
            Return Nothing
        End If
        arrayDimensionVar = trimmedVarName(variableNode.Token.Text)
        retval.Add(arrayDimensionVar)

        'Next item is the value we are looking for 
        variableNode = findLeafNodeOfType(astFnArgs.Nodes(2), TokenType.STRINGLITERAL)
        If variableNode Is Nothing Then
            variableNode = findLeafNodeOfType(astFnArgs.Nodes(2), TokenType.VARIABLE)
            If variableNode Is Nothing Then
                _errors.Add(New ParseError($"Cannot find the value to lookup", 1, baseNode))
                Return Nothing
            Else
                lookupVariableName = trimmedVarName(variableNode.Token.Text)
                retval.Add(lookupVariableName)
            End If
        Else
            'XMile lookup is expecting a variable name, not a string. 
            'so place this string value in quotat1ions so that it is recognised as a quoted variable name
            'this is a hack at present, until XMile has a way of specifying string values in its LOOKUP func
            subscriptname = variableNode.Token.Text.Trim(""""c)
            ' String lookups are emitted as $text$, e.g. "North" becomes $North$. This lets the
            ' value pass as a quoted variable name.
            retval.Add("$" & subscriptname & "$")
        End If


        Dim dimensionSpecified As String
        Dim firstArray As MMDimension

        'If we are given the dimension that is required, the use it to find the look up value
        If astFnArgs.Nodes.Count = 5 Then
            Dim dimensionNode = findLeafNodeOfType(astFnArgs.Nodes(4), TokenType.STRINGLITERAL)
            If dimensionNode Is Nothing Then
                _errors.Add(New ParseError($"In {arrayDimensionVar} I cannot find the array to look up on", 1, baseNode))
                Return Nothing
            End If
            dimensionSpecified = dimensionNode.Token.Text.Trim(""""c)
            firstArray = getSubscript(dimensionSpecified, arrayDimensionVar, _usedFunctions)
            If firstArray IsNot Nothing Then
                retval.Add(dimensionSpecified)
                _dimensionsCollapsed.Add(dimensionSpecified)
            Else
                _errors.Add(New ParseError($"{arrayDimensionVar} does not appear to vary by '{dimensionSpecified}", 1, baseNode))
                Return Nothing
            End If
        Else

            'Try and put the names of the dimensions in
            Dim selectedVar As ISourceModelVariable =
                _usedFunctions?.ItemByName(arrayDimensionVar, False)
            If selectedVar Is Nothing Then
                _errors.Add(New ParseError($"Cannot find {arrayDimensionVar} to look up in", 1, baseNode))
                Return Nothing
            End If
            ' Without an explicit dimension, the array must have exactly one, and that one is
            ' used.
            If selectedVar.HasDimensions AndAlso selectedVar.DimensionCount = 1 Then
                firstArray = selectedVar.Dimensions(0)
                retval.Add(firstArray.Name)
                _dimensionsCollapsed.Add(firstArray.Name)
            Else
                If selectedVar.HasDimensions Then
                    _errors.Add(New ParseError($"{arrayDimensionVar}' must have only one array. But it varies by " & selectedVar.Dimensions.ToString, 1, baseNode))
                Else
                    _errors.Add(New ParseError($"{arrayDimensionVar}' does not have any arrays, so you cannot do a lookup on it.", 1, baseNode))
                End If
                Return Nothing
            End If

        End If
        'Now correct so that the output does not include any array name/dimension/subscript names as this is XMILE, not MM

        If Not String.IsNullOrEmpty(lookupVariableName) Then
            'check to see if the lookup variable varies by more than one dimension.
            'if it varies by two or more dimensions then remove them from the dimensionvariesby (unless of course
            'it's the same array that we are varying by (the one being looked up, above)
            Dim lookupVar As ISourceModelVariable =
                _usedFunctions.ItemByName(lookupVariableName, False)
            If lookupVar IsNot Nothing AndAlso lookupVar.HasDimensions Then
                For Each d In lookupVar.Dimensions
                    If _dimensionsCollapsed.Contains(d.Name) Then _dimensionsCollapsed.Remove(d.Name)
                Next
            End If
        End If

        If _usedFunctions Is Nothing Then
            Return Nothing
        Else
            Dim mainArray As ISourceModelVariable =
            _usedFunctions.ItemByName(arrayDimensionVar, False)

            ' A string lookup value must be an element of the chosen dimension. Failing the
            ' dimension check returns Nothing with no message.
            If mainArray.HasDimensions AndAlso mainArray.Dimensions.Contains(firstArray) Then
                If subscriptname = "" OrElse firstArray.Elements.Contains(subscriptname) Then
                    retval.Add("}")
                Else
                    _errors.Add(New ParseError(firstArray.Name & " does not contain " & subscriptname, 1, baseNode))
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End If
        Return retval
    End Function

    Private Function evalIntersect(baseNode As ParseNode) As List(Of String)

        Dim retval As New List(Of String)
        Dim functionName As String = baseNode.Nodes(0).Token.Text
        If functionName.ToUpperInvariant <> "INTERSECT" Then
            Throw New InvalidOperationException("Tried to parse " & functionName & " as intersect")
        End If

        Dim astFnArgs As ParseNode = baseNode.Nodes(2)
        Dim arrayDimensionVar As String
        Dim variableNode As ParseNode
        Dim subscriptname As String = ""

        retval.Add("{") : retval.Add("INTERSECT")

        'First item is the array to look into. Must only involve a single variable
        variableNode = findLeafNodeOfType(astFnArgs.Nodes(0), TokenType.VARIABLE)
        If variableNode Is Nothing Then
            _errors.Add(New ParseError($"Intersect functions must only have a single variable as their first argument", 1, baseNode))
            Return Nothing
        End If
        arrayDimensionVar = trimmedVarName(variableNode.Token.Text)
        retval.Add(arrayDimensionVar)

        'second item is the rwo value we are looking for start
        If astFnArgs.Nodes.Count <> 5 Then
            _errors.Add(New ParseError($"{arrayDimensionVar} has a missing argument for the INTERSECT function", 1, baseNode))
            Return Nothing
        End If


        'Next item is the ROW SUBSCRIPT value we are looking for 
        variableNode = findLeafNodeOfType(astFnArgs.Nodes(2), TokenType.STRINGLITERAL)
        If variableNode Is Nothing Then
            variableNode = findLeafNodeOfType(astFnArgs.Nodes(2), TokenType.VARIABLE)
            If variableNode Is Nothing Then
                _errors.Add(New ParseError($"Cannot find the value to lookup for the rows", 1, baseNode))
                Return Nothing
            Else
                Dim lookupVariableName = trimmedVarName(variableNode.Token.Text)
                retval.Add(lookupVariableName)
            End If
        Else
            'XMile lookup is expecting a variable name, not a string. 
            'so place this string value in quotes so that it is recognised as a quoted variable name
            'this is a hack at present, until XMile has a way of specifying string values in its LOOKUP func
            subscriptname = variableNode.Token.Text.Trim(""""c)
            retval.Add("$" & subscriptname & "$")
        End If

        'Next item is the COLUMN SUBSCRIPT value we are looking for 
        variableNode = findLeafNodeOfType(astFnArgs.Nodes(4), TokenType.STRINGLITERAL)
        If variableNode Is Nothing Then
            variableNode = findLeafNodeOfType(astFnArgs.Nodes(4), TokenType.VARIABLE)
            If variableNode Is Nothing Then
                _errors.Add(New ParseError($"Cannot find the value to lookup for the columns", 1, baseNode))
                Return Nothing
            Else
                Dim lookupVariableName = trimmedVarName(variableNode.Token.Text)
                retval.Add(lookupVariableName)
            End If
        Else
            'XMile lookup is expecting a variable name, not a string. 
            'so place this string value in quotes so that it is recognised as a quoted variable name
            'this is a hack at present, until XMile has a way of specifying string values in its LOOKUP func
            subscriptname = variableNode.Token.Text.Trim(""""c)
            retval.Add("$" & subscriptname & "$")
        End If
        retval.Add("}")

        _dimensionsCollapsedAll = True  ' we always collapse dimensions with intersect
        Return retval
    End Function

    ''' <summary>
    ''' Returns the first token in the tree matching the type specified.
    ''' </summary>
    ''' <param name="baseNode"></param>
    ''' <param name="typeToFind"></param>
    ''' <returns></returns>
    Private Shared Function findLeafNodeOfType(baseNode As ParseNode, typeToFind As TokenType) As ParseNode
        If baseNode.Token.Type = typeToFind Then
            Return baseNode
        ElseIf baseNode.Nodes.Count <> 1 Then
            Return Nothing
        Else
            Return findLeafNodeOfType(baseNode.Nodes(0), typeToFind)
        End If
    End Function


    Private Function evalHistoricFunction(baseNode As ParseNode) As List(Of String)
        Dim retval As New List(Of String)

        Dim functionName As String = baseNode.Nodes(0).Token.Text.ToUpper()

        If functionName.StartsWith("PAST") Then
            'e.g PastValue(), PastAverage() etc.

            Select Case functionName
                Case "PASTVALUES"
                    Return privEvalHistoricFunction(baseNode)
                Case Else
                    ' Mid is 1-based, so this drops the "PAST" prefix. E.g. PASTAVERAGE becomes
                    ' AVERAGE( ... ).
                    retval.Add(Mid(functionName, 5))
                    retval.Add("(")

                    retval.AddRange(privEvalHistoricFunction(baseNode))

                    retval.Add(")")
            End Select

        Else
            Throw New ArgumentException(functionName & " is not a historic values function")
        End If

        Return retval
    End Function

    Private Function privEvalHistoricFunction(baseNode As ParseNode) As List(Of String)
        ' Output shape is { EARLIER COLUMN <marker> } , <first argument>.
        Dim retval As New List(Of String) From {"{", "EARLIER COLUMN"}

        'add to the parameter list, the Starting period (an earlier column), if we know it is a boolean
        Dim prefix As String
        Select Case CInt(EvalEqualityExpression(baseNode.Nodes(2).Nodes(2))(0))
            Case 1 'value is true
                prefix = "T"
            Case 0 'value is 0
                prefix = "F"
            Case Else
                Throw New ArgumentException
        End Select

        ' Three child nodes means only two arguments. The start marker is then prefix & "0", e.g.
        ' "T0".
        If baseNode.Nodes(2).Nodes.Count = 3 Then
            'missing the optional 'current column' parameter; use the period number
            retval.Add(prefix & "0")
        Else
            Dim tokens = EvalEqualityExpression(baseNode.Nodes(2).Nodes(4))

            'calc is a straight calc; no longer a label
            Select Case tokens.Count
                Case 1 : 'constant
                    retval.Add(prefix & tokens(0))
                Case 3 : 'variable
                    retval.Add(prefix & tokens(1))
                Case Else
                    Throw New InvalidOperationException
            End Select
        End If
        retval.Add("}")
        'now add the formula
        retval.Add(",")

        retval.AddRange(EvalExpression(baseNode.Nodes(2).Nodes(0)))

        Return retval
    End Function

    Private Function evalFutureFunction(baseNode As ParseNode) As List(Of String)

        Dim functionName As String = baseNode.Nodes(0).Token.Text.ToUpper()
        Dim retval As New List(Of String) From {"{", "LATER COLUMN"}
        Dim resultPrefix As String
        Dim workingList As List(Of String)

        'add to the parameter list, the Starting period (an earlier column), if we know it is a boolean


        'baseNode.Nodes(2) = arguments
        Dim arg3 = findLeafNodeOfType(baseNode.Nodes(2).Nodes(2), TokenType.DECIMALINTEGERLITERAL)

        Dim arg3Val As Integer
        If Integer.TryParse(arg3.Token.Text, arg3Val) Then
            Select Case arg3Val
                Case 1 'value is true
                    resultPrefix = "T"
                Case 0 'value is 0
                    resultPrefix = "F"
                Case Else
                    Throw New InvalidOperationException("Problem parsing " & functionName)
            End Select
        Else
            Throw New InvalidOperationException("Missing current column argument for " & functionName)
        End If

        If baseNode.Nodes(2).Nodes.Count = 3 Then
            retval.Add(resultPrefix & "0")
        Else
            workingList = EvalEqualityExpression(baseNode.Nodes(2).Nodes(4))
            ' Strips one outer pair of braces so the prefix attaches to the bare name. E.g. {
            ' Period } becomes "TPeriod".
            If workingList(0) = "{" Then workingList.RemoveAt(0)
            If workingList(workingList.Count - 1) = "}" Then workingList.RemoveAt(workingList.Count - 1)
            workingList(0) = resultPrefix & workingList(0)
            retval.AddRange(workingList)
        End If
        retval.Add("}")

        'now add the formula
        retval.Add(",")

        ' The formula argument is re-wrapped in a single pair of braces after its own outer braces
        ' are removed.
        workingList = EvalEqualityExpression(baseNode.Nodes(2).Nodes(0))

        'calc is a straight calc; no longer a label
        If workingList(0) = "{" Then workingList.RemoveAt(0)
        If workingList(workingList.Count - 1) = "}" Then workingList.RemoveAt(workingList.Count - 1)
        retval.Add("{")
        retval.AddRange(workingList)
        retval.Add("}")

        Return retval
    End Function

    Private Function evalDelayFunction(baseNode As ParseNode) As List(Of String)


        Dim delayParameters = EvalParamsAsSeparateLists(baseNode.Nodes(2))

        ' Exactly three arguments selects the SUMIF form. Any other count goes to the OFFSET form,
        ' which reads only params(0) and params(1).
        If delayParameters.Count = 3 Then
            'Delay(val,steps,init)
            Return evalDelayOtherFunction(delayParameters)
        Else
            'Delay(val,steps)
            Return evalDelayThisFunction(delayParameters)
        End If



    End Function

    Private Function evalDelayOtherFunction(params As List(Of List(Of String))) As List(Of String)

        ' Output is IF({period} < 1 + p1, p2, SUMIF({ALLVALUES}({period}), {period} - p1,
        ' {ALLVALUES}(p0))). The three ")" at the end close ALLVALUES, SUMIF and IF in that order.
        Dim retvalx = New List(Of String) From {"IF", "(", "{", _nameOfPeriodNumber, "}", "<", "1", "+"}

        'time variable
        retvalx.AddRange(params(1))
        retvalx.Add(",")
        retvalx.AddRange(params(2))
        retvalx.AddRange({",", "SUMIF", "("})

        'will be sum over everything of items that are within the lag period,
        'by comparing the year with the current year - lag.
        'SUMIF(ALLSUBELEMENTS(year), year > yr-4, ARRAYVALUES(year, allsubelements(year)))ION
        'Assume only IF is this time.

        'First parameter - range. Now entirely magic - looking up on this week and current value and all subelements
        retvalx.AddRange({"{", "ALLVALUES", "}", "(", "{", _nameOfPeriodNumber, "}", ")", ","})

        'second parameter is the date test
        retvalx.AddRange({"{", _nameOfPeriodNumber, "}", "-"})
        retvalx.AddRange(params(1))


        retvalx.Add(","  'third parameter
        )
        retvalx.AddRange({"{", "ALLVALUES", "}", "("})
        retvalx.AddRange(params(0))
        retvalx.AddRange({")", ")", ")"})

        Return retvalx
    End Function

    Private Function evalDelayThisFunction(params As List(Of List(Of String))) As List(Of String)

        'OFFSET is an MM macro
        'If (Time <= 1 + n, cell, OFFSET(THISCELL, 0, -1 * n))
        Dim retval = New List(Of String) From {"If", "(", "{", _nameOfPeriodNumber, "}", "<", "1", "+"}
        retval.AddRange(params(0))
        retval.Add(",")  'first parameter
        retval.AddRange(params(1))
        retval.Add(","  'second parameter
        )
        retval.AddRange({"OFFSET", "(", "{", "THISCELL", "}", ",", "0", ",", "-", "1", "*", "("})

        retval.AddRange(params(0))
        retval.AddRange({")", ")", ")"})

        Return retval
    End Function

    Protected Friend Function EvalFnWithArgs(pNode As ParseNode) As List(Of String)
        Dim fullResult As New List(Of String)

        Dim fname As String = pNode.Nodes(0).Token.Text

        Dim fInfo = Functions.FunctionsInfo.FunctionDetails(fname)

        If fInfo Is Nothing Then
            _errors.Add(New ParseError("The Function " & fname.ToUpper & " Is Not recognised.", 1, pNode))
            Return Nothing
        End If

        ' The argument count is checked before dispatch. Handlers below index argument nodes
        ' directly on that basis.
        If ArgNumberChecker.CheckArgs(pNode) = False Then
            _errors.Add(New ParseError("Wrong number Of arguments For Function " & fname.ToUpper, 1, pNode))
            Return Nothing
        End If

        'Special cases where all params are the same, and just the function name changes
        Select Case fInfo.ParseType

            Case FunctionParseType.select
                Return evalSelectFunction(pNode)
            Case FunctionParseType.lookup
                Return evalLookUpFunction(pNode)
            Case FunctionParseType.evalover
                Return evalSubscriptFunction(pNode)

            Case FunctionParseType.past
                'part supplied by user via code/params, part returned as an Expression to be formatted
                Return evalHistoricFunction(pNode)

            Case FunctionParseType.future

                Return evalFutureFunction(pNode)

            Case FunctionParseType.delay

                Return evalDelayFunction(pNode)

            Case FunctionParseType.primary
                Return evalAxisFunction(pNode, 1)
            Case FunctionParseType.secondary
                Return evalAxisFunction(pNode, 2)

            ' "UDF", "LABEL" and "ExcelLink" are matched case-sensitively. Any other name is
            ' written as is and gets the generic bracketed parameters below.
            Case FunctionParseType.standard, FunctionParseType.pivotdata

                Select Case pNode.Nodes(0).Token.Text
                    Case "UDF"
                        Return evalUDFFunction(pNode)
                    Case "LABEL"
                        Return evalLabelFunction(pNode)
                    Case "ExcelLink"
                        Return evalExcelLinkFunction(pNode)
                    Case Else
                        'must be a UDF
                        fullResult.Add(pNode.Nodes(0).Token.Text)
                End Select

            Case FunctionParseType.na
                fullResult.Add(pNode.Nodes(0).Token.Text)
                pNode.IsConstant = False

            Case FunctionParseType.prev
                Return evalPreviousOrNextValueFunction(pNode, True, pNode.Nodes(0).Token.Text)

            Case FunctionParseType.beg
                ' BEG adds only { ME OPENING }. The generic code below then appends the bracketed
                ' argument, e.g. { ME OPENING } ( { Revenue } ).
                Dim x = evalBEGFunction(pNode)
                If x Is Nothing Then Return Nothing
                fullResult.AddRange(x)

            Case FunctionParseType.next
                Return evalPreviousOrNextValueFunction(pNode, False, "NEXTVALUE")
            Case FunctionParseType.allfinal
                Return evalAllOrFinalFunction(pNode)
            Case FunctionParseType.lambda
                Return evalLambdaOrRecurseFunction(pNode)
            ' The error is recorded, but control still reaches the generic code below. A
            ' non-Nothing result of just the bracketed parameters comes back.
            Case Else
                _errors.Add(New ParseError(fname.ToUpper & " Is Not a valid Function", 1, pNode.Nodes(0)))
        End Select


        fullResult.Add("(")
        'If there are 1 or more parameters, evaluate them.
        If pNode.Nodes(2).Token.Type = TokenType.Params Then
            Dim params = EvalParams(pNode.Nodes(2))

            If params Is Nothing Then Return Nothing
            fullResult.AddRange(params)
        End If
        fullResult.Add(")")

        Return fullResult

    End Function

    Private Function evalExcelLinkFunction(pnode As ParseNode) As List(Of String)
        Dim retval As New List(Of String) From {"ExcelLink"}
        Dim p = EvalParams(pnode.Nodes(2))
        ' Only the first token of the flattened parameters is used. Its quotes are trimmed and it
        ' is uppercased.
        retval.Add(p(0).Trim(""""c).ToUpperInvariant)
        Return retval
    End Function

    Private Function evalUDFFunction(pNode As ParseNode) As List(Of String)
        Dim params = EvalParams(pNode.Nodes(2))

        Dim retval As New List(Of String)
        'First add the code
        retval.Add(params(0).Trim(""""c).ToUpperInvariant)
        retval.Add("(")

        'then for the rest of the parameters, just pass the formula
        'params(0) is the name of the function, so it can be ignored
        For i = 2 To params.Count - 1
            retval.Add(params(i))
        Next

        retval.Add(")")
        Return retval
    End Function

    Private Function evalAllOrFinalFunction(ByRef pNode As ParseNode) As List(Of String)

        Dim retval As New List(Of String) From {"{"}
        Dim FieldName As String = pNode.Nodes(0).Token.Text
        retval.Add(FieldName) : retval.Add("}")

        ' Unlike other handlers, this marks the node as constant.
        pNode.IsConstant = True

        'put function printing out here so that we just have to change what fn is called, not much else
        retval.Add("(")  'XML functions: remember params have to be in brackets.....

        'If there are 1 or more parameters, evaluate them.
        If pNode.Nodes(2).Token.Type = TokenType.Params Then
            Dim params = EvalParams(pNode.Nodes(2))

            If params Is Nothing Then Return Nothing
            retval.AddRange(params)
        End If
        retval.Add(")")


        Return retval
    End Function

    Private Function evalLabelFunction(pNode As ParseNode) As List(Of String)

        Dim lv = findLeafNodeOfType(pNode.Nodes(2), TokenType.VARIABLE)
        If lv Is Nothing Then
            ErrorsFound.Add(New ParseError("Can't find the label"))
            ' An empty list, not Nothing, is returned so the caller does not throw. The error is
            ' still recorded.
            Return New List(Of String)
        End If

        'Puts quotes around label
        Return New List(Of String) From {"""", lv.Token.Text, """"}

    End Function

    Private Function evalBEGFunction(pNode As ParseNode) As List(Of String)

        If pNode.Nodes(2).Token.Type = TokenType.Params Then
            Dim strs = EvalParams(pNode.Nodes(2))
            If strs Is Nothing Then Return Nothing

            If strs.Count = 3 Then
                'common error is to put name of this variable
                If strs(1).ToUpper = _itemName.ToUpper Then
                    _errors.Add(New ParseError($"In the formula for {_itemName} it should read BEG() not BEG({_itemName})"))
                    Return Nothing
                End If

            Else
                _errors.Add(New ParseError($"The argument for BEG must be the name of a single item, not a calculation. BEG([Revenue]) is ok, BEG([Revenue]-[Cost]) is not." & vbCrLf & vbCrLf &
                        "Separate out what is in the BEG parameters as a separate formula"))
                Return Nothing
            End If
        End If

        Return New List(Of String) From {"{", "ME OPENING", "}"}

    End Function

    Private Function evalLambdaOrRecurseFunction(pNode As ParseNode) As List(Of String)
        Dim fnName = pNode.Nodes(0).Token.Text.ToUpper

        Select Case fnName
            Case "LAMBDA"
                Return evalLambdaFn(pNode)
            Case "RECURSE"
                Return evalRecurseFn(pNode)
        End Select
        Throw New InvalidOperationException("Unable to evaluate the function " & fnName)
    End Function

    Private Function evalRecurseFn(pNode As ParseNode) As List(Of String)
        'NOT SUPPORTED AT PRESENT

        Return New List(Of String) From {"NA()"}

    End Function


    Private Function evalLambdaFn(pNode As ParseNode) As List(Of String)
        Dim expressionNode = pNode.Nodes(2)
        ' The last child is the final argument, the body. Earlier arguments are not emitted.
        Dim x = expressionNode.Nodes(expressionNode.Nodes.Count - 1)

        Return EvalEqualityExpression(x)
    End Function

    Private Function evalAxisFunction(baseNode As ParseNode, axisIndex As Integer) As List(Of String)

        Dim retval2 As New List(Of String) From {"{", "SPECIFIC AXIS", CStr(axisIndex), "}"}

        'add the formula after the list of arguments

        Dim items = EvalExpression(baseNode.Nodes(2).Nodes(0))
        ' The token count lets a reader know how many following tokens belong to the axis formula.
        ' E.g. [A]+1 gives { SPECIFIC AXIS 1 } 5 { A } + 1.
        retval2.Add(CStr(items.Count))
        retval2.AddRange(items)

        Return retval2
    End Function

    Protected Function EvalPrimaryExpression(pNode As ParseNode) As List(Of String)
        Dim retVal As New List(Of String)

        Dim firstNode = pNode.Nodes(0)

        ' A leading minus is emitted as its own token before the operand.
        If firstNode.Token.Type = TokenType.MINUS Then
            'Is for a negative number
            retVal.Add("-")
            firstNode = pNode.Nodes(1)
        End If

        'may need to distinguish between constants and variables in here ... maybe not
        Select Case firstNode.Token.Type
            Case TokenType.FnWithArgs
                Dim ret = EvalFnWithArgs(firstNode)
                ' Any handler returning Nothing ends the whole conversion here with an exception.
                ' Messages the handler already added stay in ErrorsFound. Changes already made to
                ' the dimension lists are not undone.
                If ret Is Nothing Then Throw New CalmetoFormulaException(Nothing, "Could not parse formula: " & pNode.Text)
                retVal.AddRange(ret)

            Case TokenType.VARIABLE
                retVal.AddRange(evalVariable(firstNode.Token.Text))

            Case TokenType.Literal
                retVal.AddRange(EvalLiteral(firstNode))

            Case TokenType.ParenthesizedExpression
                retVal.AddRange(EvalParenthesizedExpression(firstNode))

            Case Else
                Throw New ArgumentException()
        End Select

        Return retVal
    End Function

    Protected Function EvalParenthesizedExpression(pNode As ParseNode) As List(Of String)
        'remember the brackets..
        Dim retVal As New List(Of String) From {"("}

        retVal.AddRange(EvalExpression(pNode.Nodes(1)))

        retVal.Add(")")
        Return retVal
    End Function

    Protected Function EvalPowerExpression(pNode As ParseNode) As List(Of String)
        Dim retVal As List(Of String) = EvalPrimaryExpression(pNode.Nodes(0))

        If retVal Is Nothing Then Return Nothing

        If (pNode.Nodes.Count > 1) Then
            retVal.Add("^")
            retVal.AddRange(EvalPrimaryExpression(pNode.Nodes(2)))
        End If

        Return retVal
    End Function

    Protected Function EvalMultiplicativeExpression(pNode As ParseNode) As List(Of String)
        Dim retVal As New List(Of String)

        retVal = EvalPowerExpression(pNode.Nodes(0))
        If retVal Is Nothing Then Return Nothing

        If (pNode.Nodes.Count > 1) Then
            ' Child nodes alternate operand and operator, so operators sit at odd indexes.
            For i As Integer = 1 To pNode.Nodes.Count - 2 Step 2
                Select Case pNode.Nodes(i).Token.Type
                    Case TokenType.ASTERISK : retVal.Add("*")
                    Case TokenType.SLASH : retVal.Add("/")
                    Case Else
                        Throw New ArgumentException()
                End Select

                Dim evalpow = EvalPowerExpression(pNode.Nodes(i + 1))
                If evalpow Is Nothing Then
                    Return Nothing
                Else
                    retVal.AddRange(evalpow)
                End If
            Next
        End If

        Return retVal
    End Function

    Protected Function EvalAdditiveExpression(pNode As ParseNode) As List(Of String)
        Dim retVal As New List(Of String)

        retVal = EvalMultiplicativeExpression(pNode.Nodes(0))
        If retVal Is Nothing Then Return Nothing

        If (pNode.Nodes.Count > 1) Then
            For i As Integer = 1 To pNode.Nodes.Count - 2 Step 2
                Select Case pNode.Nodes(i).Token.Type
                    Case TokenType.PLUS : retVal.Add("+")
                    Case TokenType.MINUS : retVal.Add("-")
                    Case Else
                        Throw New ArgumentException()
                End Select

                retVal.AddRange(EvalMultiplicativeExpression(pNode.Nodes(i + 1)))
            Next

        End If

        Return retVal
    End Function

    Protected Function EvalConcatEpression(pNode As ParseNode) As List(Of String)
        Dim retVal As New List(Of String)

        retVal = EvalAdditiveExpression(pNode.Nodes(0))

        If retVal Is Nothing Then Return Nothing

        If (pNode.Nodes.Count > 1) Then
            For i As Integer = 1 To pNode.Nodes.Count - 2 Step 2
                ' The operator node is not read; "&" is always emitted.
                retVal.Add("&")
                retVal.AddRange(EvalAdditiveExpression(pNode.Nodes(i + 1)))
            Next
        End If

        Return retVal
    End Function

    Protected Function EvalRelationalExpression(pNode As ParseNode) As List(Of String)
        Dim retVal As New List(Of String)

        retVal = EvalConcatEpression(pNode.Nodes(0))

        If retVal Is Nothing Then Return Nothing

        If (pNode.Nodes.Count > 1) Then
            ' The comparison operator is copied as written. Only one comparison per level is
            ' handled.
            retVal.Add(pNode.Nodes(1).Token.Text)
            retVal.AddRange(EvalConcatEpression(pNode.Nodes(2)))
        End If

        Return retVal
    End Function

    Protected Function EvalEqualityExpression(pNode As ParseNode) As List(Of String)

        Dim retVal As New List(Of String)

        retVal = EvalRelationalExpression(pNode.Nodes(0))

        If retVal Is Nothing Then Return Nothing

        If (pNode.Nodes.Count > 1) Then

            ' Equality is normalised to "=" or "<>", whatever the source spelling.
            Select Case pNode.Nodes(1).Token.Type
                Case TokenType.EQUAL : retVal.Add("=")
                Case TokenType.NOTEQUAL : retVal.Add("<>")
                Case Else
                    Throw New ArgumentException
            End Select
            retVal.AddRange(EvalRelationalExpression(pNode.Nodes(2)))
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Flattens a node to return a list of its parse tree contents
    ''' </summary>
    ''' <param name="pNode"></param>
    ''' <returns></returns>
    Protected Function EvalExpression(pNode As ParseNode) As List(Of String)
        ' Only a relational or equality expression is expected as the single child. Anything else
        ' throws.
        Select Case pNode.Nodes(0).Token.Type
            Case TokenType.RelationalExpression
                'No function applies with less precendence than relationship
                Return EvalRelationalExpression(pNode.Nodes(0))

            Case TokenType.EqualityExpression
                'No function applies with less precendence than relationship
                Return EvalEqualityExpression(pNode.Nodes(0))

            Case Else
                Throw New ArgumentException
        End Select
    End Function

    Protected Function EvalParams(pNode As ParseNode) As List(Of String)
        'Evaluates a linked list of parameters
        Dim retVal As New List(Of String)


        Dim x = EvalEqualityExpression(pNode.Nodes(0))
        If x Is Nothing Then Return Nothing

        retVal.AddRange(x)

        If pNode.Nodes.Count > 1 Then
            ' Arguments sit at even indexes with commas between them. Commas are re-emitted as ","
            ' tokens. Any argument that fails makes the whole list Nothing.
            For i As Integer = 2 To pNode.Nodes.Count - 1 Step 2
                retVal.Add(",")

                x = EvalEqualityExpression(pNode.Nodes(i))
                If x Is Nothing Then
                    Return Nothing
                Else
                    retVal.AddRange(x)
                End If
            Next
        End If

        Return retVal
    End Function
    ''' <summary>
    ''' Flattens a node to return a list of its parse tree contents
    ''' </summary>
    ''' <param name="pNode"></param>
    ''' <returns></returns>
    Protected Function EvalParamsAsSeparateLists(pNode As ParseNode) As List(Of List(Of String))
        Dim retVal As New List(Of List(Of String))


        retVal.Add(EvalEqualityExpression(pNode.Nodes(0)))

        If retVal Is Nothing Then Return Nothing

        If pNode.Nodes.Count > 1 Then
            ' One list per argument, without comma tokens. An inner list can be Nothing if that
            ' argument failed.
            For i As Integer = 2 To pNode.Nodes.Count - 1 Step 2
                retVal.Add(EvalEqualityExpression(pNode.Nodes(i)))
            Next
        End If

        Return retVal
    End Function

    ' Should deal with this data type conversion in the print
    Protected Function EvalLiteral(pNode As ParseNode) As List(Of String)
        Dim retVal As List(Of String) = New List(Of String)

        ' A literal node with no children yields an empty list rather than Nothing.
        If pNode.Nodes Is Nothing OrElse pNode.Nodes.Any = False Then
            Return retVal
        End If

        Select Case pNode.Nodes(0).Token.Type
            Case TokenType.REALLITERAL
                retVal.Add(pNode.Nodes(0).Token.Text)
                _containsConstant = True
                If pNode.Nodes.Count() > 1 Then
                    ' A percent sign becomes its own "%" token, e.g. 5% gives "5", "%".
                    If pNode.Nodes(1).Token.Type = TokenType.PERCENT Then
                        retVal.Add("%")
                    End If
                End If
            ' Integers 0, 1 and -1 do not mark the formula as containing a constant. Real literals
            ' always do.
            Case TokenType.DECIMALINTEGERLITERAL
                'remove all except 0 and 1 constants.
                'These should be recognised as user-entered values with the new
                'default item recognition
                Dim val = pNode.Nodes(0).Token.Text
                If val <> "0" AndAlso val <> "1" AndAlso val <> "-1" Then
                    _containsConstant = True
                End If
                retVal.Add(val)
                If pNode.Nodes.Count() > 1 Then
                    If pNode.Nodes(1).Token.Type = TokenType.PERCENT Then
                        retVal.Add("%")
                    End If
                End If
            Case TokenType.STRINGLITERAL
                ' String literals keep their surrounding quotes.
                retVal.Add(pNode.Nodes(0).Token.Text)
            Case TokenType.BOOLEANLITERAL
                retVal.Add(pNode.Nodes(0).Token.Text)
            Case Else
                Throw New ArgumentOutOfRangeException()
        End Select

        Return retVal
    End Function

End Class

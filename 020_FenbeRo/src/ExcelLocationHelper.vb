' Resolves the names of line items in a tokenised formula template into SpreadSheetGear cell
' references and turns them into address text for the formula being built at a destination cell.
' Each name is first looked up among the base variable's used functions. Then either a dimensioned
' or an undimensioned path finds its opening or closing location, shifts it by a column offset and
' tags it with row and column anchoring. Ranges that share a worksheet and anchoring are unioned
' before being joined with commas. The token index is shared by reference across calls, and the
' shared ModelPeriodVariable must be set before any name falls back to it.
Imports SpreadsheetGear
Imports FenbeRo.MMRange

''' <summary>
''' Part 2 of 3 for definining the location of a line item, ideally this should be one or none columns
''' So for balance sheet and cash flow statements this should be the closing column
''' For any other case, this is wherever depreciation or PPE is, which should be the opening column actually
''' </summary>
''' <remarks></remarks>
Public Class ExcelLocationHelper
    ''' <summary>
    ''' Resolves each precedent in turn and merges them into one comma-separated address. Because i
    ''' is passed on by reference to convertLineItemNameToRanges, this local copy advances as each
    ''' precedent is processed, so later names are searched further along the template.
    ''' </summary>
    Friend Shared Function consolidateRangesForSum(baseFunction As ISourceModelVariable, precedentsToConsolidate As List(Of String), subscriptElementsLhs As MMElements, formulaTemplate() As String, i As Integer, returnClosing As Boolean, destCell As IRange, destSheetName As String, anchorRows As Boolean, v As Integer, mainAxis As TimeAxis, Optional expandAll As Boolean = False) As String
        ' Keyed by sheet plus anchoring, so every precedent landing on the same sheet with the
        ' same anchoring becomes one unioned range.
        Dim rngs As New Dictionary(Of sheetAndAnchoring, RangeWithAnchoring)
        For Each precedentToConsolidate In precedentsToConsolidate
            Dim rngsForPrec As List(Of RangeWithAnchoring)


            ' A precedent written as the lag prefix wrapping a name in brackets is resolved by its
            ' inner name, and every resulting range is then shifted one column to the left.
            If precedentToConsolidate.StartsWith("ME LAG 1") AndAlso precedentToConsolidate.EndsWith(")") Then
                ' Skips the prefix and the character after it and drops the final ")", e.g. "ME
                ' LAG 1(Revenue)" has length 17, so it takes 7 characters from index 9, giving
                ' "Revenue".
                Dim precedentName = precedentToConsolidate.Substring("ME LAG 1".Length + 1, precedentToConsolidate.Length - "ME LAG 1".Length - 2)
                ' expandAll is forced to False for the lagged form, whatever the caller passed.
                Dim rng As List(Of RangeWithAnchoring) =
                    convertLineItemNameToRanges(baseFunction, precedentName, subscriptElementsLhs, formulaTemplate, i, returnClosing, destCell, destSheetName, anchorRows, v, False)

                rngsForPrec = rng.Select(Function(x) x.Offset(0, -1)).ToList
            Else

                ' This token refers to the destination cell's own left neighbour, on the
                ' destination's own sheet, with no line item lookup.
                If precedentToConsolidate = "ME LAG ALL" Then
                    rngsForPrec = New List(Of RangeWithAnchoring) From {
                        New RangeWithAnchoring(destCell.Offset(0, -1), destCell.Worksheet.Name, anchorRows, Nothing)
                    }
                Else
                    rngsForPrec =
                        convertLineItemNameToRanges(baseFunction, precedentToConsolidate, subscriptElementsLhs, formulaTemplate, i, returnClosing, destCell, destSheetName, anchorRows, v, expandAll)
                End If
            End If
            rngs = addNewRange(rngs, rngsForPrec)
        Next
        ' Order of the joined parts follows the dictionary's values, one part per sheet and
        ' anchoring pair.
        Return convertListOfRangesToAddress(rngs.Values.ToList)
    End Function

#Region " Getting Address "

    ''' <summary>
    ''' For a dimensioned variable, every element combination of its dimensions that contains all of
    ''' the given subscript elements yields one location. An undimensioned variable yields a single
    ''' location, looked up with the subscript elements as given.
    ''' </summary>
    Friend Shared Function GetAllMatchingLocationsInExcelOpeningOrClosing(varToCheck As ISourceModelVariable, subScriptElements As MMElements, returnClosingIfBalance As Boolean, axis As TimeAxis) As List(Of IRange)
        Dim retValue As New List(Of IRange)
        If varToCheck.HasDimensions Then
            For Each allElems In varToCheck.Dimensions.AllCombinations
                If partialElemsAreSubsetOfFull(allElems, subScriptElements) Then
                    retValue.Add(GetWhereInExcelOpeningOrClosing(varToCheck, allElems, returnClosingIfBalance, axis))
                End If
            Next
        Else
            retValue.Add(GetWhereInExcelOpeningOrClosing(varToCheck, subScriptElements, returnClosingIfBalance, axis))
        End If
        Return retValue
    End Function


    ''' <summary>
    ''' True when every partial element appears in the full list; a Nothing or empty partial list
    ''' matches anything. E.g. full {North, Retail} with partial {North} gives True, and with
    ''' partial {South} gives False.
    ''' </summary>
    Private Shared Function partialElemsAreSubsetOfFull(fullElems As MMElements, partialElems As MMElements) As Boolean
        If (partialElems Is Nothing) Then Return True
        For Each pe In partialElems
            If Not fullElems.ToList.Contains(pe) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' The closing location is used only when the caller asks for it and the variable is a balance;
    ''' otherwise the plain location is returned. Either lookup may return Nothing, and callers
    ''' check for that themselves.
    ''' </summary>
    Friend Shared Function GetWhereInExcelOpeningOrClosing(varToCheck As ISourceModelVariable, subScriptElements As MMElements, returnClosingIfBalance As Boolean, axis As TimeAxis) As IRange
        Dim retValue As IRange

        '    While amended for fixing issue with summaries within summaries (RetainedProfitForTheFinancialYear within RetainedProfitBrought
        If returnClosingIfBalance AndAlso varToCheck.IsBalance Then
            retValue = varToCheck.GetWhereClosingInExcel(subScriptElements, False, axis)
        Else
            retValue = varToCheck.GetWhereInExcel(subScriptElements, False, axis)
        End If
        Return retValue
    End Function

    ''' <summary>
    ''' Dictionary key used to group ranges. Two keys are equal only when sheet name and both
    ''' anchoring flags match. The hash uses the sheet name alone, which is consistent with Equals
    ''' because equal keys always share a sheet name.
    ''' </summary>
    Private Class sheetAndAnchoring

        Friend Sub New(SheetName As String, RowAbsolute As Boolean, ColumnAbsolute As Boolean)
            Me.SheetName = SheetName
            Me.RowAbsolute = RowAbsolute
            Me.ColumnAbsolute = ColumnAbsolute
        End Sub
        Public ReadOnly Property SheetName As String
        Public ReadOnly Property RowAbsolute As Boolean
        Public ReadOnly Property ColumnAbsolute As Boolean

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As sheetAndAnchoring = TryCast(obj, sheetAndAnchoring)
            If other Is Nothing Then Return False
            Return other.SheetName = SheetName AndAlso other.ColumnAbsolute = ColumnAbsolute AndAlso other.RowAbsolute = RowAbsolute
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return SheetName.GetHashCode
        End Function

    End Class

    ''' <summary>
    ''' Builds a reference to one cell, prefixed with its quoted sheet name only when it is not on
    ''' the destination sheet. With twoDCellRef the same cell is written twice, first with an
    ''' absolute column and then with a relative one. For B5 with rows relative this gives "$B5:B5".
    ''' </summary>
    Public Shared Function ExcelAddressOf(precedentCell As IRange, destSheetName As String, rowAbsolute As Boolean, columnAbsolute As Boolean, twoDCellRef As Boolean) As String
        Dim otherSheet As Boolean = precedentCell.Worksheet.Name <> destSheetName
        Dim precedentAddress As String
        If twoDCellRef Then
            precedentAddress = precedentCell.GetAddress(rowAbsolute, True) & ":" & precedentCell.GetAddress(rowAbsolute, False)
        Else
            precedentAddress = precedentCell.GetAddress(rowAbsolute, columnAbsolute)
        End If
        If otherSheet Then
            ' Apostrophes inside the sheet name are doubled inside the quotes, so a sheet named
            ' Q'1 gives "'Q''1'!B5".
            Return "'" & duplicateApostrophes(precedentCell.Worksheet.Name) & "'!" & precedentAddress
        Else
            Return precedentAddress
        End If
    End Function

    Private Shared Function duplicateApostrophes(name As String) As String
        Return name.Replace("'", "''")
    End Function

    ''' <summary>
    ''' The sheet prefix is left out only when cellUsedIn is given and on the same sheet. A Nothing
    ''' cellUsedIn always produces a sheet-qualified address, with apostrophes doubled the same way
    ''' as in ExcelAddressOf.
    ''' </summary>
    Public Shared Function WorkbookLevelAddress(xlRange As IRange, cellUsedIn As IRange, rowAbsolute As Boolean, colAbsolute As Boolean) As String
        If xlRange Is Nothing Then Throw New ArgumentNullException("xlRange")
        Dim res As String
        If cellUsedIn IsNot Nothing AndAlso xlRange.Worksheet.Name = cellUsedIn.Worksheet.Name Then
            res = xlRange.GetAddress(rowAbsolute, colAbsolute)
        Else
            Dim otherSH As String = xlRange.Worksheet.Name
            If otherSH.Contains("'") Then otherSH = otherSH.Replace("'", "''")
            res = "'" & otherSH & "'!" & xlRange.GetAddress(rowAbsolute, colAbsolute)
        End If
        Return res
    End Function

    Public Shared Function WorkbookLevelAddress(xlRange As IRange, cellUsedIn As IRange) As String
        Return WorkbookLevelAddress(xlRange, cellUsedIn, False, False)
    End Function


    ''' <summary>
    ''' Resolves one precedent without expansion and strips any bracketed workbook name from the
    ''' joined address. i is advanced by reference exactly as convertLineItemNameToRanges does.
    ''' </summary>
    Public Shared Function ConvertLineItemNameToReference(baseFunction As ISourceModelVariable, precedentName As String, subscriptElementsLHS As MMElements, formulaTemplate() As String, ByRef i As Integer, returnClosing As Boolean, destCell As IRange, destSheetName As String, anchorRows As Boolean, columnOffset As Integer) As String
        Return TrimWorkbookNameFromExternalAddress(convertListOfRangesToAddress _
            (convertLineItemNameToRanges(baseFunction, precedentName, subscriptElementsLHS, formulaTemplate, i, returnClosing, destCell, destSheetName, anchorRows, columnOffset, False)))
    End Function

    ''' <summary>
    ''' Removes only the first bracketed part, e.g. "'[Book1]Sheet1'!A1" becomes "'Sheet1'!A1". Text
    ''' without both brackets is returned unchanged.
    ''' </summary>
    Private Shared Function TrimWorkbookNameFromExternalAddress(res As String) As String
        Dim index As Integer = res.IndexOf("[")
        Dim index2 As Integer = res.IndexOf("]")
        If index >= 0 AndAlso index2 > 0 Then
            Return res.Substring(0, index) + res.Substring(index2 + 1)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Fallback precedent for names not found among used functions. convertLineItemNameToRanges
    ''' reads its Name in that case, so it has to be set before then.
    ''' </summary>
    Shared Public Property ModelPeriodVariable As ISourceModelVariable

#End Region

#Region " Part 2 location finding "

    ''' <summary>
    ''' Looks in the local used functions first and then in the non-local ones. When neither has the
    ''' name, the result is a pair whose Key is Nothing, which callers use as the not-found signal.
    ''' </summary>
    Friend Shared Function precedentFromNameAndElems(baseFunction As ISourceModelVariable, precedentName As String, elements As MMElements) As KeyValuePair(Of VariableNameAndType, ISourceModelVariable)
        Dim retValue = baseFunction.UsedFunctions.KeyAndVarByNameAndElements(precedentName, elements, False)
        If retValue.Key IsNot Nothing Then
            Return retValue
        ElseIf baseFunction.UsedFunctionsNotLocal Is Nothing Then
            Return New KeyValuePair(Of VariableNameAndType, ISourceModelVariable)(Nothing, Nothing)
        Else
            Return baseFunction.UsedFunctionsNotLocal.KeyAndVarByNameAndElements(precedentName, elements, False)
        End If
    End Function

    ''' <summary>
    ''' Core resolver: finds the precedent, moves the shared token index one step past the current
    ''' token, and hands over to the dimensioned or undimensioned path. On the dimensioned path a
    ''' failed name search shows a message and returns an empty list, which later joins to an empty
    ''' address.
    ''' </summary>
    Friend Shared Function convertLineItemNameToRanges(baseFunction As ISourceModelVariable, precedentName As String, subscriptElementsLHS As MMElements, formulaTemplate() As String, ByRef i As Integer, returnClosing As Boolean, destCell As IRange, destSheetName As String, anchorRows As Boolean, columnOffset As Integer, expandAll As Boolean) As List(Of RangeWithAnchoring)
        Dim precedent As ISourceModelVariable
        Dim precedentAxis As TimeAxis
        Dim destinationCell As IRange = Nothing
        If baseFunction.UsedFunctions Is Nothing Then Throw New InvalidOperationException("Tried to find the precedent " & precedentName & " of " & baseFunction.Name & " but it does not have any precedents")
        ' returnClosing is passed by value, so this suffix forces the opening location only for
        ' this lookup.
        If precedentName.EndsWith("!!BEG") Then returnClosing = False
        Dim precedentNameAndType = precedentFromNameAndElems(baseFunction, precedentName, subscriptElementsLHS)
        If precedentNameAndType.Key Is Nothing Then
            ' A self-reference uses the destination cell itself as its location. The model period
            ' fallback leaves the cell as Nothing, so it is located later, and it keeps the
            ' default axis value.
            If precedentName = baseFunction.Name Then
                precedent = baseFunction
                destinationCell = destCell
            ElseIf precedentName = ModelPeriodVariable.Name Then
                precedent = ModelPeriodVariable
            Else
                Throw New InvalidOperationException("Can't find " & precedentName)
            End If
        Else
            precedent = precedentNameAndType.Value
            precedentAxis = precedentNameAndType.Key.Axis
        End If

        ' This increment is the only change to i that survives the call; the dimensioned path
        ' restores i to this value afterwards.
        If i < formulaTemplate.Length Then i += 1
        ' Subscript elements are cut down to the precedent's own dimensions before any lookup.
        Dim relevantElements = onlyRelevantElements(subscriptElementsLHS, precedent)
        If precedent.HasDimensions Then
            Dim oldi As Integer = i
            Try
                ' The search start is moved four tokens further when the token just before is a
                ' lag or forward marker. i then points one past the name found, where any element
                ' list follows.
                If formulaTemplate(i - 1) = "ME LAG 1" OrElse formulaTemplate(i - 1) = "ME FWD 1" Then
                    i = whereLineItemName(formulaTemplate, precedentName, oldi + 4) + 1
                Else
                    i = whereLineItemName(formulaTemplate, precedentName, oldi) + 1
                End If
            Catch ex As ArgumentException
                Telemetry.SubmitException(ex, Nothing)
                MsgBox(ex.Message & ", which is the formula for " & baseFunction.Name, , "Calmeto")
                Return New List(Of RangeWithAnchoring)
            End Try

            Dim res = dimensionedNameToRange(baseFunction, precedent, destCell, returnClosing, anchorRows, columnOffset, formulaTemplate, i, relevantElements, destSheetName, precedentAxis, expandAll)
            i = oldi
            Return res
        Else
            Return undimensionedNameToRange(baseFunction, precedent, destinationCell, returnClosing, precedentAxis, destSheetName, columnOffset, anchorRows)
        End If
    End Function

    ''' <summary>
    ''' Keeps only the caller's elements whose parent dimension belongs to the precedent. An empty
    ''' result becomes Nothing, so lookups behave as if no subscript was given. An undimensioned
    ''' precedent gets the full list back.
    ''' </summary>
    Friend Shared Function onlyRelevantElements(subscriptElementsLHS As MMElements, precedent As ISourceModelVariable) As MMElements
        If subscriptElementsLHS Is Nothing Then
            Return Nothing
        ElseIf precedent.HasDimensions Then
            Dim res As New MMElements()
            For Each e In subscriptElementsLHS
                If precedent.Dimensions.Contains(e.Parent) Then res.Add(e)

            Next
            If res.Any Then Return res Else Return Nothing
        Else
            Return subscriptElementsLHS
        End If
    End Function


    Private Shared Function dimensionedNameToRange(baseFunction As ISourceModelVariable, precedent As ISourceModelVariable, destCell As IRange, returnClosing As Boolean, anchorRows As Boolean, columnOffset As Integer, formulaTemplate() As String, i As Integer, subscriptElementsLHS As MMElements, destSheetName As String, precedentAxis As TimeAxis, expandAll As Boolean) As List(Of RangeWithAnchoring)
        ' A closing brace directly after the name means no elements were written for this
        ' precedent.
        If formulaTemplate(i) = "}" Then
            Return dimensionedNameToRangeNoElementsSpecified(baseFunction, precedent, returnClosing, anchorRows, columnOffset, formulaTemplate, i, subscriptElementsLHS, destSheetName, precedentAxis, expandAll)
        Else
            Return dimensionedNameToRangeElementsSpecified(precedent, destCell, returnClosing, anchorRows, columnOffset, formulaTemplate, i, subscriptElementsLHS, destSheetName, precedentAxis)
        End If
    End Function

    ''' <summary>
    ''' i is a local copy here, so the tokens consumed below do not move the caller's position.
    ''' </summary>
    Private Shared Function dimensionedNameToRangeElementsSpecified(precedent As ISourceModelVariable, destCell As IRange, returnClosing As Boolean, anchorRows As Boolean, columnOffset As Integer, formulaTemplate() As String, i As Integer, subscriptElementsLHS As MMElements, destSheetName As String, precedentAxis As TimeAxis) As List(Of RangeWithAnchoring)
        If precedent Is Nothing Then Throw New ArgumentNullException("precedent")
        Dim formulaTemplateLen = formulaTemplate.Length
        Dim leftSubscriptElements As New MMElements
        Dim dimOfPrec As MMDimension
        Dim doesAdim As Boolean
        Dim rngs As New Dictionary(Of sheetAndAnchoring, RangeWithAnchoring)
        ' In the bracket form the tokens inside the brackets are skipped unread. The location
        ' comes from the caller's elements, keeping only the first element for each dimension
        ' name.
        If formulaTemplate(i) = "[" Then
            i += 1
            While formulaTemplate(i) <> "]"
                i += 1
            End While
            i += 1
            If subscriptElementsLHS IsNot Nothing Then
                For Each elemFromCaller In subscriptElementsLHS

                    dimOfPrec = elemFromCaller.Parent
                    doesAdim = False
                    For Each elemFromPrec In leftSubscriptElements
                        If dimOfPrec.Name = elemFromPrec.Parent.Name Then
                            doesAdim = True
                        End If
                    Next
                    If Not doesAdim Then leftSubscriptElements.Add(elemFromCaller)
                Next
            End If
            ' Row anchoring comes from the caller, and the precedent's constant flag is passed as
            ' the other anchoring argument.
            rngs = addNewRange(rngs, New RangeWithAnchoring(GetWhereInExcelOpeningOrClosing(precedent, leftSubscriptElements, returnClosing, precedentAxis).Offset(0, columnOffset), destSheetName, anchorRows, precedent.IsConstant))

        Else
            ' Otherwise each token up to the closing brace names a dimension of the precedent to
            ' expand over, while the caller's elements stay fixed.
            Dim rhsDimensions = New MMDimensions
            Dim dimsOfPrec = precedent.Dimensions
            If dimsOfPrec Is Nothing Then
                Telemetry.SubmitException(New CalmetoReportException("No dimensions found"), precedent)
            End If
            While formulaTemplate(i) <> "}"
                rhsDimensions.Add(dimsOfPrec(formulaTemplate(i)))
                i += 1
            End While

            rngs = addNewRange(rngs, ExpandDimensions(precedent, destCell, rhsDimensions, subscriptElementsLHS, destSheetName, returnClosing, columnOffset, precedentAxis))
        End If

        Return rngs.Values.ToList
    End Function

    Private Shared Function dimensionedNameToRangeNoElementsSpecified(baseFunction As ISourceModelVariable, precedent As ISourceModelVariable, returnClosing As Boolean, anchorRows As Boolean, columnOffset As Integer, formulaTemplate() As String, i As Integer, subscriptElementsLHS As MMElements, destSheetName As String, precedentAxis As TimeAxis, expandAll As Boolean) As List(Of RangeWithAnchoring)
        Dim formulaTemplateLen = formulaTemplate.Length
        ' Constants get the absolute flag when everything is expanded or when the base variable is
        ' not on a table sheet.
        Dim makeAbsolute As Boolean = (precedent.IsConstant AndAlso (expandAll OrElse Not baseFunction.IsOnTableSheet))
        Dim precedentsDimensionCount As Integer = precedent.DimensionCount
        ' Taken when more tokens follow the closing brace; when the brace is the last token, a
        ' single cell is resolved instead.
        If i < formulaTemplateLen - 1 Then
            Dim rngs As New Dictionary(Of sheetAndAnchoring, RangeWithAnchoring)
            Dim leftSubscriptElements As New MMElements
            ' A precedent with fewer dimensions than the base variable has its rows anchored.
            If precedentsDimensionCount < baseFunction.DimensionCount Then anchorRows = True
            If expandAll Then
                ' An empty element list matches every combination, so every location of the
                ' precedent is included.
                For Each precedentCell In GetAllMatchingLocationsInExcelOpeningOrClosing(precedent, New MMElements, returnClosing, precedentAxis)
                    rngs = addNewRange(rngs, New RangeWithAnchoring(precedentCell.Offset(0, columnOffset), destSheetName, anchorRows, makeAbsolute))
                Next

            ElseIf precedentsDimensionCount > baseFunction.DimensionCount OrElse baseFunction.ExpandedDimensions.Any Then
                ' Precedents with more dimensions, or base variables with expanded dimensions,
                ' take every location consistent with the caller's elements.
                For Each precedentCell In GetAllMatchingLocationsInExcelOpeningOrClosing(precedent, subscriptElementsLHS, returnClosing, precedentAxis)
                    rngs = addNewRange(rngs, New RangeWithAnchoring(precedentCell.Offset(0, columnOffset), destSheetName, anchorRows, makeAbsolute))
                Next

            Else
                Dim precedentCell = GetWhereInExcelOpeningOrClosing(precedent, subscriptElementsLHS, returnClosing, precedentAxis)
                If precedentCell Is Nothing Then Throw New CalmetoFormulaException(precedent, "Cannot find all necessary parts of " & precedent.Name)
                rngs = addNewRange(rngs, New RangeWithAnchoring(precedentCell.Offset(0, columnOffset), destSheetName, anchorRows, makeAbsolute))
            End If
            Return rngs.Values.ToList

        Else
            Return dimensionedNameToRangeNoElementsNothingOnRHS(baseFunction, precedent, returnClosing, anchorRows, columnOffset, subscriptElementsLHS, destSheetName, precedentAxis).Values.ToList
        End If
    End Function

    ''' <summary>
    ''' Resolves one cell and fails with a report exception when it cannot be found. Rows are
    ''' anchored only for local clones. Constants are absolute only when the base is neither a local
    ''' clone nor on a table sheet.
    ''' </summary>
    Private Shared Function dimensionedNameToRangeNoElementsNothingOnRHS(baseFunction As ISourceModelVariable, precedent As ISourceModelVariable, returnClosing As Boolean, anchorRows As Boolean, columnOffset As Integer, subscriptElementsLHS As MMElements, destSheetName As String, precedentAxis As TimeAxis) As Dictionary(Of sheetAndAnchoring, RangeWithAnchoring)
        Dim precedentCell As IRange
        precedentCell = GetWhereInExcelOpeningOrClosing(precedent, subscriptElementsLHS, returnClosing, precedentAxis)
        If precedentCell Is Nothing Then
            Telemetry.SubmitIssue("Can't find " & precedent.Name & " in the spreadsheet. Is it inserted? ", Nothing)
            Throw New CalmetoReportException("Can't find " & precedent.Name & " in the spreadsheet")
        End If

        Dim anchorRowsForThis As Boolean = anchorRows AndAlso baseFunction.IsLocalClone
        Dim makeAbsolute As Boolean = (precedent.IsConstant AndAlso Not baseFunction.IsLocalClone AndAlso Not baseFunction.IsOnTableSheet)
        Dim rngs As New Dictionary(Of sheetAndAnchoring, RangeWithAnchoring)
        Return addNewRange(rngs, New RangeWithAnchoring(precedentCell.Offset(0, columnOffset), destSheetName, anchorRowsForThis, makeAbsolute))
    End Function

    ''' <summary>
    ''' Constants and series differ in how a missing cell is searched for and how the result is
    ''' anchored.
    ''' </summary>
    Private Shared Function undimensionedNameToRange(baseFunction As ISourceModelVariable, precedent As ISourceModelVariable, precedentCell As IRange, returnClosing As Boolean, precedentAxis As TimeAxis, destSheetName As String, columnOffset As Integer, anchorRows As Boolean) As List(Of RangeWithAnchoring)
        If precedent.IsConstant Then
            Return undimensionedConstantToRange(baseFunction, precedent, precedentCell, precedentAxis, destSheetName, columnOffset)
        Else
            Return undimensionedSeriesToRange(baseFunction, precedent, precedentCell, returnClosing, precedentAxis, destSheetName, columnOffset, anchorRows)
        End If
    End Function

    ''' <summary>
    ''' A cell already supplied (a self-reference) is used as it is. Otherwise the constant is
    ''' looked up without elements on the requested axis and then through its equivalent on the
    ''' other axis: a primary-axis constant falls back to its secondary equivalent, and the reverse.
    ''' </summary>
    Private Shared Function undimensionedConstantToRange(baseFunction As ISourceModelVariable, precedent As ISourceModelVariable, precedentCell As IRange, precedentAxis As TimeAxis, destSheetName As String, columnOffset As Integer) As List(Of RangeWithAnchoring)
        If precedentCell Is Nothing Then
            precedentCell = precedent.GetWhereInExcel(Nothing, False, precedentAxis)
            If precedentCell Is Nothing Then
                Select Case precedent.MainAxis
                    Case TimeAxis.Primary
                        If precedent.SecondaryEquivalent Is Nothing Then
                            Throw New InvalidOperationException("Cannot find " & precedent.Name & " on the secondary axis")
                        Else
                            precedentCell = precedent.SecondaryEquivalent.GetWhereInExcel(Nothing, False)
                        End If
                    Case TimeAxis.Secondary
                        If precedent.PrimaryEquivalent Is Nothing Then
                            Throw New InvalidOperationException("Cannot find " & precedent.Name & " on the primary axis")
                        Else
                            precedentCell = precedent.PrimaryEquivalent.GetWhereInExcel(Nothing, False)
                        End If
                    Case Else
                        Throw New InvalidOperationException("Unknown axis" & precedent.MainAxis)
                End Select
            End If
        End If
        If precedentCell Is Nothing Then Throw New InvalidOperationException("Could not find " & precedent.Name & ", on the " & precedentAxis & " axis, in the model. Base formula is " & baseFunction.SourceFormula)
        Dim rngs As New Dictionary(Of sheetAndAnchoring, RangeWithAnchoring)
        Dim anchorRows As Boolean
        ' Rows are anchored for local clones or dimensioned base variables. The absolute flag
        ' below is cleared only for local clones.
        If baseFunction.IsLocalClone Then
            anchorRows = True
        ElseIf baseFunction.HasDimensions Then
            anchorRows = True
        Else
            anchorRows = False
        End If
        Dim makeAbsolute As Boolean
        If baseFunction.IsLocalClone Then
            makeAbsolute = False
        Else
            makeAbsolute = True
        End If


        Dim dependingOnSumRange As RangeWithAnchoring
        dependingOnSumRange = New RangeWithAnchoring(precedentCell.Offset(0, columnOffset), destSheetName, anchorRows, makeAbsolute)

        Return addNewRange(rngs, dependingOnSumRange).Values.ToList

    End Function

    ''' <summary>
    ''' Falls back from the opening or closing lookup to a lookup on the base variable's
    ''' ReportCalculatedOn, when that is set. Rows are anchored when the base has dimensions or the
    ''' caller asked for it, and the other anchoring flag is always False.
    ''' </summary>
    Private Shared Function undimensionedSeriesToRange(baseFunction As ISourceModelVariable, precedent As ISourceModelVariable, precedentCell As IRange, returnClosing As Boolean, precedentAxis As TimeAxis, destSheetName As String, columnOffset As Integer, anchorRows As Boolean) As List(Of RangeWithAnchoring)
        If precedentCell Is Nothing Then
            precedentCell = GetWhereInExcelOpeningOrClosing(precedent, Nothing, returnClosing, precedentAxis)
        End If
        If precedentCell Is Nothing AndAlso baseFunction.ReportCalculatedOn IsNot Nothing Then
            precedentCell = precedent.GetWhereInExcel(baseFunction.ReportCalculatedOn, Nothing, False)
        End If
        If precedentCell Is Nothing Then Throw New InvalidOperationException("Could not find " & precedent.Name & ", on the " & precedentAxis & " axis, in the model. Base formula is " & baseFunction.SourceFormula)
        Dim rngs As New Dictionary(Of sheetAndAnchoring, RangeWithAnchoring)
        Dim anchorRowsForThis As Boolean
        If baseFunction.Dimensions Is Nothing Then
            anchorRowsForThis = False
        Else
            anchorRowsForThis = True
        End If
        If anchorRows Then anchorRowsForThis = True

        Return addNewRange(rngs, New RangeWithAnchoring(precedentCell.Offset(0, columnOffset), destSheetName, anchorRowsForThis, False)).Values.ToList

    End Function

    ''' <summary>
    ''' Searches backwards from the token just before storeReali and returns the nearest earlier
    ''' match. If there is none, it throws ArgumentException with the whole template joined, which
    ''' convertLineItemNameToRanges catches.
    ''' </summary>
    Private Shared Function whereLineItemName(formulaTemplate() As String, name As String, storeReali As Integer) As Integer
        Dim out As Integer
        For i = storeReali - 1 To 0 Step -1
            If formulaTemplate(i) = name Then
                out = i
                GoTo outfor
            End If
        Next
        Dim str = New System.Text.StringBuilder
        For k = 0 To formulaTemplate.Length - 1
            str.Append(formulaTemplate(k))
        Next
        Throw New ArgumentException("Could not find " & name & " in " & str.ToString)
outfor:  Return out
    End Function

    ''' <summary>
    ''' Merges each range in turn; an empty list leaves the dictionary unchanged.
    ''' </summary>
    Private Shared Function addNewRange(retValue As Dictionary(Of sheetAndAnchoring, RangeWithAnchoring), rangeWithAnchoring As List(Of RangeWithAnchoring)) As Dictionary(Of sheetAndAnchoring, RangeWithAnchoring)
        If rangeWithAnchoring.Any Then
            For Each ra In rangeWithAnchoring
                retValue = addNewRange(retValue, ra)
            Next
        End If
        Return retValue
    End Function

    ''' <summary>
    ''' A range whose sheet and anchoring match an existing entry is unioned into it. For example,
    ''' B5 then D5 on one sheet with equal flags becomes a single B5,D5 entry. Otherwise it becomes
    ''' a new entry. The same dictionary instance is modified and returned.
    ''' </summary>
    Private Shared Function addNewRange(retValue As Dictionary(Of sheetAndAnchoring, RangeWithAnchoring), rangeWithAnchoring As RangeWithAnchoring) As Dictionary(Of sheetAndAnchoring, RangeWithAnchoring)
        Dim sA = New sheetAndAnchoring(rangeWithAnchoring.Range.Worksheet.Name, rangeWithAnchoring.RowAbsolute, rangeWithAnchoring.ColumnAbsolute)
        If retValue.ContainsKey(sA) Then
            retValue(sA) = New RangeWithAnchoring(retValue(sA).Range.Union(rangeWithAnchoring.Range), rangeWithAnchoring.DestinationSheet, rangeWithAnchoring.RowAbsolute, rangeWithAnchoring.ColumnAbsolute)
        Else
            retValue.Add(sA, rangeWithAnchoring)
        End If
        Return retValue
    End Function

    ''' <summary>
    ''' Groups by worksheet only, ignoring anchoring, and writes each group with rows relative and
    ''' columns absolute. The external form of the address is requested only for groups on a sheet
    ''' other than destSheetName.
    ''' </summary>
    Friend Shared Function ConsolidateListOfRangesAndGetAddress(rngs As List(Of RangeWithAnchoring), destSheetName As String) As String
        Dim retval As New System.Text.StringBuilder
        Dim first As Boolean = True
        For Each rng In ConsolidateListOfRanges(rngs)

            Dim otherSheet As Boolean = rng.Worksheet.Name <> destSheetName
            If first Then
                first = False
            Else
                retval.Append(",")
            End If
            retval.Append(rng.GetAddress(False, True, , otherSheet))
        Next
        Return retval.ToString
    End Function

    ''' <summary>
    ''' One unioned range per worksheet, matched by worksheet object rather than by name.
    ''' </summary>
    Friend Shared Function ConsolidateListOfRanges(rngs As List(Of RangeWithAnchoring)) As List(Of IRange)
        Dim sheetToRanges As New Dictionary(Of IWorksheet, IRange)
        For Each rng In rngs.Select(Function(x) x.Range)
            Dim sht = rng.Worksheet
            If Not sheetToRanges.ContainsKey(sht) Then
                sheetToRanges.Add(sht, rng)
            End If
            sheetToRanges(sht) = sheetToRanges(sht).Union(rng)
        Next
        Return sheetToRanges.Values.ToList
    End Function

    ''' <summary>
    ''' Looks up one location for each combination of the dimensions being expanded, with the fixed
    ''' elements placed first. Results are unioned per sheet name. For Region with North and South
    ''' and fixed {Retail}, it looks up {Retail, North} and {Retail, South}. Each group gets False
    ''' as its row anchoring and the variable's constant flag as the other anchoring argument.
    ''' </summary>
    Private Shared Function ExpandDimensions(variable As ISourceModelVariable, destinationCell As IRange, dimensionsToExpand As MMDimensions, fixedElements As MMElements, destSheetName As String, returnClosing As Boolean, columnOffset As Integer, axis As TimeAxis) As List(Of RangeWithAnchoring)
        Dim variableElements As MMElements
        Dim allCombos As List(Of MMElements)
        allCombos = dimensionsToExpand.AllCombinations
        Dim rangeFromSheet As New Dictionary(Of String, RangeWithAnchoring)
        Dim precedentCell As IRange
        Dim sheetName As String
        For Each mee In allCombos
            variableElements = New MMElements
            If fixedElements IsNot Nothing Then
                For Each opfe In fixedElements
                    variableElements.Add(opfe)
                Next
            End If
            For Each opve In mee
                variableElements.Add(opve)
            Next
            precedentCell = GetWhereInExcelOpeningOrClosing(variable, variableElements, returnClosing, axis)
            precedentCell = precedentCell.Offset(0, columnOffset)
            sheetName = precedentCell.Worksheet.Name
            If Not rangeFromSheet.ContainsKey(sheetName) Then
                rangeFromSheet.Add(sheetName, New RangeWithAnchoring(precedentCell, destSheetName, False, variable.IsConstant))
            Else
                precedentCell = precedentCell.Union(rangeFromSheet(sheetName).Range)
                rangeFromSheet(sheetName) = New RangeWithAnchoring(precedentCell, destSheetName, False, variable.IsConstant)
            End If
        Next
        Return rangeFromSheet.Values.ToList
    End Function

    ''' <summary>
    ''' Changes a list of ranges into a string with a comma between each range.  After this is run we expect something reasonable like: F4:H4,F12:H12
    ''' </summary>
    ''' <param name="expandedDimensionsRange"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function convertListOfRangesToAddress(expandedDimensionsRange As List(Of RangeWithAnchoring)) As String
        ' Each part comes from the entry's own Address, so anchoring and any sheet prefix are
        ' decided by RangeWithAnchoring. An empty list gives an empty string.
        Dim retval As New System.Text.StringBuilder
        For i As Integer = 0 To expandedDimensionsRange.Count - 1
            Dim str As String = expandedDimensionsRange(i).Address
            If i = 0 Then
                retval.Append(str)
            Else
                retval.Append(",").Append(str)
            End If
        Next
        Return retval.ToString
    End Function

#End Region

End Class

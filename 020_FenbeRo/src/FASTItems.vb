' Holds the FAST layout options, copied once from a ModelMakerOptions, and writes row totals into
' a fixed totals column. AddRowTotalIfRequired is the entry point: it returns Nothing when no
' totals column is set or when NeedsRowTotal rules out the variable. Otherwise it writes a SUM
' over the row's period cells and copies their number format. NeedsRowTotal works through the
' variable's kind, units, name and precedents, and uses hasOnlyBalancesAsPrecedents for one of its
' checks. The RowTotalFormula overloads build the SUM text, with or without spaces inside the
' brackets.
Imports SpreadsheetGear

Class FASTItems
    Public ReadOnly Property SpacingBeforeReferences As Boolean

    Public ReadOnly Property SpacingBetweenIngredients As Boolean

    Public ReadOnly Property FASTPyramidStructure As Boolean

    Public ReadOnly Property SpacingRowsSmall As Boolean

    Public ReadOnly Property SpacingRowsSize As Integer

    Public ReadOnly Property FASTTotalsColumn As Integer

    Public ReadOnly Property AnchorAllRows As Boolean

    Public ReadOnly Property SevenRowBalances As Boolean

    Public ReadOnly Property FASTBlockStructure As Boolean


    ''' <summary>
    ''' Values are copied here, so later changes to MyOptions do not reach this instance.
    ''' SpacingBeforeReferences is taken from FastSpacesBetweenArguments.
    ''' </summary>
    Public Sub New(MyOptions As ModelMakerOptions)
        _FASTBlockStructure = MyOptions.FastBlockStructure
        _SpacingBeforeReferences = MyOptions.FastSpacesBetweenArguments
        _FASTTotalsColumn = MyOptions.FastTotalsColumn
        _SpacingBetweenIngredients = MyOptions.SpacerRowsBetweenIngredients
        _FASTPyramidStructure = MyOptions.FASTPyramidStructure
        _SpacingRowsSmall = MyOptions.SpacingRowsSmall
        _SpacingRowsSize = MyOptions.SpacingRowsSize
        _AnchorAllRows = MyOptions.FASTRowAnchorAllLinks
        _SevenRowBalances = MyOptions.FAST7RowBalances
    End Sub


    ''' <summary>
    ''' Checks run in order and the first match decides. A variable with Units set but none of the
    ''' earlier flags gets Units.InsertRowTotal. When Units is Nothing, the answer is True.
    ''' </summary>
    Friend Shared Function NeedsRowTotal(underlyingFunction As ISourceModelVariable) As Boolean

        If underlyingFunction.IsBalance OrElse underlyingFunction.IsBalanceButNotCorkscrew Then
            Return False 'FASTcorkscrews do not have totals
        End If

        If underlyingFunction.IsConstant OrElse underlyingFunction.IsTimeBase Then
            Return False
        End If


        If underlyingFunction.IsTerminalValue OrElse (underlyingFunction.IsLocalClone AndAlso underlyingFunction.OriginalVariableOfLocalClone.IsBalance) Then
            Return False
        End If
        If underlyingFunction.IsFactor And Not underlyingFunction.IsFlag Then
            Return False
        End If

        ' UnitsSource is compared in lower case, so "Year" and "YEAR" are also excluded.
        If underlyingFunction.IsDate OrElse underlyingFunction.UnitsSource.ToLower = "counter" OrElse underlyingFunction.UnitsSource.ToLower = "year" OrElse underlyingFunction.UnitsSource.ToLower = "day" Then
            Return False
        End If
        If underlyingFunction.IsDimensionLess OrElse underlyingFunction.IsPercent OrElse underlyingFunction.IsRatio Then  'these don't need totals
            ' A match here returns True before the precedents and Units checks run. For example, a
            ' percent variable named "Sales Profile" gets a total, while "Sales Share" does not.
            If underlyingFunction.Name.ToLowerInvariant.Contains("profile") Then
                Return True
            Else
                Return False
            End If
        End If
        
        If hasOnlyBalancesAsPrecedents(underlyingFunction) Then Return False
        If underlyingFunction.Units IsNot Nothing Then
            Return underlyingFunction.Units.InsertRowTotal
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Returns True only when there is at least one precedent and every precedent is a balance. A
    ''' missing or empty precedent list gives False, so the caller goes on to the Units check.
    ''' Sum-of-above variables take their precedents from UsedFunctionsForSumOfAbove rather than
    ''' UsedFunctions.
    ''' </summary>
    Private Shared Function hasOnlyBalancesAsPrecedents(underlyingFunction As ISourceModelVariable) As Boolean
        If underlyingFunction Is Nothing Then Throw New ArgumentNullException("underlyingFunction")
        Dim usedFCTNs As IEnumerable(Of ISourceModelVariable)
        If underlyingFunction.IsSumOfAbove Then
            usedFCTNs = underlyingFunction.UsedFunctionsForSumOfAbove
        Else
            Dim usedVars = underlyingFunction.UsedFunctions
            If usedVars Is Nothing Then Return False
            usedFCTNs = usedVars.Values
        End If
        If usedFCTNs Is Nothing OrElse Not usedFCTNs.Any Then Return False
        For Each usedFCTN In usedFCTNs
            If Not usedFCTN.IsBalance AndAlso Not usedFCTN.IsBalanceButNotCorkscrew Then Return False
        Next
        Return True

    End Function

    Public Function AddRowTotalIfRequired(firstFormulaCell As IRange, underlyingFunction As ISourceModelVariable, NumberOfPeriods As Integer) As IRange
        If _FASTTotalsColumn = 0 Then Return Nothing
        If Not NeedsRowTotal(underlyingFunction) Then Return Nothing

        ' _FASTTotalsColumn is 1-based from the row's first cell. For example, value 4 with a
        ' formula row starting at F10 puts the total in D10.
        Dim totalCell = firstFormulaCell.EntireRow.Cells(0, 0).Offset(0, _FASTTotalsColumn - 1)
        ' The sum covers NumberOfPeriods cells from the first formula cell across its row. For
        ' example, 12 periods from F10 gives F10:Q10.
        Dim cellsToSum = firstFormulaCell(0, 0, 0, NumberOfPeriods - 1)
        FormulaPutter.SetFormula(totalCell, RowTotalFormula(cellsToSum, _SpacingBeforeReferences))
        ' The total takes the first summed cell's number format, so it displays like the row it
        ' totals.
        totalCell.NumberFormat = cellsToSum.Cells(0, 0).NumberFormat
        Return totalCell
    End Function

    ''' <summary>
    ''' The address is relative A1 with no sheet name. The spaced form gives "= SUM( F10:Q10 )" and
    ''' the other gives "=SUM(F10:Q10)".
    ''' </summary>
    Friend Shared Function RowTotalFormula(cellsToSum As IRange, spacingBeforeReferences As Boolean) As String
        If spacingBeforeReferences Then
            Return "= SUM( " + cellsToSum.GetAddress(False, False, ReferenceStyle.A1, False, Nothing) + " )"
        Else
            Return "=SUM(" + cellsToSum.GetAddress(False, False, ReferenceStyle.A1, False, Nothing) + ")"
        End If
    End Function

    ''' <summary>
    ''' Trims cellsToSum to its first row and first colsAcross columns before building the same
    ''' formula.
    ''' </summary>
    Friend Shared Function RowTotalFormula(cellsToSum As IRange, colsAcross As Integer, spacingBeforeReferences As Boolean) As String
        Return RowTotalFormula(cellsToSum.Cells(0, 0, 0, colsAcross - 1), spacingBeforeReferences)
    End Function
End Class

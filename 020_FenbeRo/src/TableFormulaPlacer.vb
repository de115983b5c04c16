' Lays out time-invariant variables on a table sheet: elements of the across dimensions run along
' columns, and the remaining dimensions run down rows. PlaceFormula rejects anything that varies
' over time, can place a formula's constant ingredients first through recursive calls, and then
' picks a starting column. It writes one row per down combination through placeFormulaOneRow and
' placeOneItem. A variable lacking some across dimension goes to the base FormulaPlacer instead.
' Each placement returns a first-column cell, so the next call continues below it.
Imports SpreadsheetGear

''' <summary>
''' Raised when a variable cannot go on a table sheet; Where is the formula being placed at that
''' call, even when the message names one of its ingredients.
''' </summary>
Public Class CalmetoTableException
    Inherits Exception

    Public Sub New(where As ISourceModelVariable, message As String)
        MyBase.New(message)
        _where = where
    End Sub

    Public ReadOnly Property Where() As ISourceModelVariable
        Get
            Return _where
        End Get
    End Property

    Private _where As ISourceModelVariable
End Class

Friend Class TableFormulaPlacer
    Inherits FormulaPlacer

    ''' <summary>
    ''' initialise with all across dimensions
    ''' </summary>
    Friend Sub New(ByVal DimensionsAcross As MMDimensions, formatter As Formatter)
        _dimensionsAcross = DimensionsAcross
        _formatter = formatter
        ' Computed once, so every row gets one cell per combination, in the order AllCombinations
        ' yields them.
        combsOfDimensionsAcross = DimensionsAcross.AllCombinations
    End Sub

    Public Overrides Function PlaceOneFormulaNotBlock(ByVal resultNotCalc As Boolean,
                                      ByVal startOfRow As SpreadsheetGear.IRange,
                                      ByVal formulaToAdd As ISourceModelVariable,
                                      ByVal anchorRows As Boolean,
                                      ByVal spacerRowsAfter As Boolean,
                                        axis As TimeAxis, sheetRepeatElements As List(Of MMElements)) As SpreadsheetGear.IRange
        Throw New InvalidOperationException()
    End Function

    Public Overrides Function AddRowTotalOrScenarioDependent(startRow As IRange, axis As TimeAxis, pElemComb As MMElements, sheetByElems As Boolean,
                                                    sheetRepeatElements As List(Of MMElements), depFormula As ISourceModelVariable) As IRange
        Throw New NotImplementedException()
    End Function

    Friend Overrides Function PlaceFormula(resultNotCalc As Boolean, startOfRow As IRange, formulaToAdd As ISourceModelVariable, anchorRows As Boolean, spacerRowsAfter As Boolean, axis As TimeAxis, sheetRepeatElements As List(Of MMElements), Optional pElemComb As MMElements = Nothing) As IRange
        If Not formulaToAdd.IsConstant Then
            Throw New CalmetoTableException(formulaToAdd, formulaToAdd.Name & " varies over time and so cannot go on a table sheet")
        End If

        ' When an ingredient is a local clone, its recursive call skips this block and goes
        ' straight to its own layout.
        If ModelMakerOptions.Instance.TableCalculationsHaveFASTIngredients AndAlso Not formulaToAdd.IsLocalClone Then
            formulaToAdd.SetUsedFunctionsLocal(New List(Of ISourceModelVariable), False, Nothing)
            For Each localVariable In formulaToAdd.UsedFunctionsNotLocal
                ' Only constant non-local ingredients get a local clone, and only when
                ' respectAddTablesInBlocksSetting agrees; one that varies over time is passed over
                ' here.
                If localVariable.Value.IsConstant AndAlso respectAddTablesInBlocksSetting(formulaToAdd, localVariable.Value, ModelMakerOptions.Instance.DontShowTableIngredientsInABlock) Then
                    getOrMakeLocalClone(formulaToAdd, localVariable.Value, localVariable.Value.Dimensions, True)
                End If
            Next
            For Each localIngredient In formulaToAdd.UsedFunctionsLocal 'things that are at or below the across dimensions
                If Not localIngredient.Value.HasDimensions Then
                    If Not localIngredient.Value.IsConstant Then
                        Throw New CalmetoTableException(formulaToAdd, "Ingredient " & localIngredient.Value.Name & " of " & formulaToAdd.Name & " varies over time and so cannot go on a table sheet")
                    End If
                    ' Dimensionless ingredients are placed before dimensioned ones, each above the
                    ' formula, and startOfRow moves on to the first-column cell each placement
                    ' returns.
                    startOfRow = PlaceFormula(resultNotCalc, startOfRow, localIngredient.Value, anchorRows, spacerRowsAfter, axis, sheetRepeatElements)
                End If
            Next
            For Each localIngredient In formulaToAdd.UsedFunctionsLocal 'things that are expanded by the across dimensions
                If localIngredient.Value.HasDimensions Then
                    If Not localIngredient.Value.IsConstant Then
                        Throw New CalmetoTableException(formulaToAdd, "Ingredient " & localIngredient.Value.Name & " of " & formulaToAdd.Name & " varies over time and so cannot go on a table sheet")
                    End If
                    startOfRow = PlaceFormula(resultNotCalc, startOfRow, localIngredient.Value, anchorRows, spacerRowsAfter, axis, sheetRepeatElements)
                End If
            Next
        End If

        Dim firstTimeColumnLocal As Integer
        ' The chosen column is 1-based and turned into an offset below; a scalar goes in the
        ' constants column, and a formula spanning every across dimension starts at the first time
        ' column.
        If Not formulaToAdd.HasDimensions Then
            firstTimeColumnLocal = ModelMakerOptions.Instance.ConstantsColumn
        ElseIf containDimensionsAcross(formulaToAdd.Dimensions, _dimensionsAcross) Then
            firstTimeColumnLocal = ModelMakerOptions.Instance.FirstTimeColumn
        Else
            ' This placer's constructor leaves the inherited column fields unset, so they are
            ' filled as 0-based offsets from the shared options before the base placer handles the
            ' formula.
            _inputConstantsColumn = ModelMakerOptions.Instance.ConstantsColumn - 1
            _defaultFirstTimeColumn = ModelMakerOptions.Instance.FirstTimeColumn - 1
            Return MyBase.PlaceFormula(resultNotCalc, startOfRow, formulaToAdd, anchorRows, spacerRowsAfter, axis, sheetRepeatElements)
        End If

        Dim dimensionsDown = getDimensionsDown(formulaToAdd.Dimensions, _dimensionsAcross)
        ' Each combination of the remaining dimensions gets its own row, each starting in the
        ' same column. For example, across Region (3) and down Product (2) gives 2 rows of 3 cells.
        If dimensionsDown.Any Then
            dimensionsDown.AllCombinations()
            For Each combDown In dimensionsDown.AllCombinations
                ' Subtracting startOfRow.Column makes the offset absolute, e.g. with
                ' FirstTimeColumn 4 every down row starts at column index 3, whatever column
                ' startOfRow is in.
                startOfRow = placeFormulaOneRow(resultNotCalc, startOfRow.Offset(0, firstTimeColumnLocal - 1 - startOfRow.Column), formulaToAdd, anchorRows, spacerRowsAfter, combDown)
            Next
        Else
            ' This offset is relative; placements in this method hand back first-column cells, so
            ' from column A a constants column of 3 lands on index 2.
            startOfRow = placeFormulaOneRow(resultNotCalc, startOfRow.Offset(0, firstTimeColumnLocal - 1), formulaToAdd, anchorRows, spacerRowsAfter, Nothing)
        End If

        Dim lastCell As IRange
        ' placeFormulaOneRow already returned the row below the last one written, e.g. rows 10 and
        ' 11 give row 12. A clone returns row 12, while other formulas return row 13 and leave row
        ' 12 blank, both in column A.
        If formulaToAdd.IsLocalClone Then
            lastCell = startOfRow.Offset(0, 0 - startOfRow.Column)
        Else
            lastCell = startOfRow.Offset(1, 0 - startOfRow.Column)
        End If
        Return lastCell
    End Function

    Private Shared Function respectAddTablesInBlocksSetting(formulaToAdd As ISourceModelVariable, value As ISourceModelVariable, dontShowTableIngredientsInABlock As Boolean) As Boolean
        ' With the option on, only ingredients sharing a dimension with the formula are cloned;
        ' otherwise every constant ingredient is.
        If dontShowTableIngredientsInABlock Then
            Return haveOverlappingDimensions(formulaToAdd, value)
        End If
        Return True
    End Function

    Private Shared Function haveOverlappingDimensions(formulaToAdd As ISourceModelVariable, value As ISourceModelVariable) As Boolean
        ' A dimensionless variable overlaps nothing, so either side lacking dimensions gives
        ' False.
        If formulaToAdd.HasDimensions AndAlso value.HasDimensions Then
            For Each d In formulaToAdd.Dimensions
                If value.Dimensions.Contains(d) Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns true if dimensionsAcross is a subset of dimensions (possibly equal)
    ''' </summary>
    Private Function containDimensionsAcross(ByVal dimensions As MMDimensions, ByVal dimensionsAcross As MMDimensions) As Boolean
        If dimensions Is Nothing Then Throw New ArgumentNullException(NameOf(dimensions))
        If dimensionsAcross Is Nothing Then Throw New ArgumentNullException(NameOf(dimensionsAcross))
        ' An empty across set gives True, so any formula with dimensions would then start at the
        ' first time column.
        For Each dim1 As MMDimension In dimensionsAcross
            If Not dimensions.Contains(dim1) Then Return False
        Next
        Return True
    End Function

    Private Function placeFormulaOneRow(ByVal resultNotCalc As Boolean,
                        ByVal startOfRow As SpreadsheetGear.IRange,
                        ByVal formulaToAdd As ISourceModelVariable,
                        ByVal anchorRows As Boolean,
                        ByVal spacerRowsAfter As Boolean,
                        ByVal elemComb As MMElements) As SpreadsheetGear.IRange
        Dim nextCol = startOfRow
        ' A dimensioned formula gets one cell per across combination, left to right; a
        ' dimensionless one gets a single cell.
        If formulaToAdd.HasDimensions Then
            For Each combAcross In combsOfDimensionsAcross
                nextCol = placeOneItem(resultNotCalc, nextCol, formulaToAdd, anchorRows, elemComb, combAcross)
            Next
        Else
            nextCol = placeOneItem(resultNotCalc, nextCol, formulaToAdd, anchorRows, elemComb, Nothing)
        End If

        Return nextCol.Offset(1, 0)
    End Function

    ''' <summary>
    ''' Place one item on the sheet. Used for constants or blocks so only supporting one time across all times,
    ''' so tElems supplied can only be new - ie correspond to a single timestep
    ''' </summary>
    Private Function placeOneItem(ByVal resultNotCalc As Boolean, ByVal targetCell As SpreadsheetGear.IRange,
                                  ByVal formulaToAdd As ISourceModelVariable, ByVal anchorRows As Boolean,
                                  ByVal elemComb As MMElements, ByVal tElems As MMElements) As IRange

        Dim combinedElements As MMElements
        If elemComb Is Nothing Then
            combinedElements = New MMElements
        Else
            combinedElements = New MMElements(elemComb)
        End If
        If tElems IsNot Nothing AndAlso formulaToAdd.HasDimensions Then
            For Each elem In tElems
                ' Only across elements whose dimension the formula has are added, e.g. across
                ' {North, Y1} for a formula over Region and Product adds just North.
                If elem.Parent IsNot Nothing AndAlso formulaToAdd.Dimensions.Contains(elem.Parent) Then
                    combinedElements.Add(elem)
                End If
            Next
        End If
        ' Lookups and recorded positions here always use the primary time axis, whatever axis the
        ' caller passed to PlaceFormula.
        Dim where = formulaToAdd.GetWhereInExcel(combinedElements, True, TimeAxis.Primary)
        ' An item already placed is not written again; its column is left empty and the next
        ' cell is returned as for a new item.
        If where Is Nothing Then
            formulaToAdd.InitialisePositionInExcel(targetCell, combinedElements, TimeAxis.Primary)
            _formatter.FormatAsCalculation(targetCell, formulaToAdd)
        End If
        ' Advancing one column in every case keeps each row's cells under the same across
        ' combinations.
        Return targetCell.Offset(0, 1)
    End Function


    Private Function getDimensionsDown(ByVal dimensions As MMDimensions, dimensionsAcross As ICollection(Of MMDimension)) As MMDimensions
        Dim result As New MMDimensions
        ' Keeps the formula's own dimension order; a Nothing set gives an empty result, which the
        ' caller lays out as a single row.
        If dimensions IsNot Nothing Then
            For i = 0 To dimensions.Count - 1
                If Not dimensionsAcross.Contains(dimensions(i)) Then
                    result.Add(dimensions(i))
                End If
            Next
        End If

        Return result
    End Function

    Private ReadOnly _dimensionsAcross As MMDimensions
    Private ReadOnly combsOfDimensionsAcross As List(Of MMElements) 'is all combinations of dimensionsAcross
End Class

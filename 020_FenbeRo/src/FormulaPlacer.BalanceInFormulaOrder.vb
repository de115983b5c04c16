' Lays out one balance for one element: the opening cell is formatted on the first row, each flow
' gets a row of its own below it, and the closing cell goes in the row after the last flow. Flows
' are ordered by where their names first appear in the balance's formula. The placed flows and the
' opening and closing cells are then recorded on the balance.
Imports SpreadsheetGear

Partial Friend MustInherit Class FormulaPlacer

    ''' <summary>
    ''' This workbook is passed on when a flow row may need converting to a local placeholder.
    ''' </summary>
    Protected _myBook As WorkbookExtended

    ''' <summary>
    ''' The same layout as addBalanceOneElementInflowsFirst (opening, flows, closing), but the
    ''' inflows and outflows are placed together in the order in which the balance's formula
    ''' names them. Flows that the formula does not name follow, inflows first.
    ''' </summary>
    Private Function addBalanceOneElementFormulaOrder(ByVal formulaToAdd As ISourceModelVariable, ByVal startOfRow As IRange, ByVal mainAxis As TimeAxis, ByVal elem As MMElements) As IRange
        Dim startOfOpening As IRange = startOfRow.Offset(0, _defaultFirstTimeColumn)
        _formatter.FormatAsCalculation(startOfOpening, formulaToAdd)
        Dim targetCell As IRange = startOfRow.Offset(1, 0)
        Dim flowLocs As New Dictionary(Of String, IRange)
        Dim usedVars As New List(Of ISourceModelVariable)

        ' Both the formula and the names are upper-cased, so the search ignores case. A missing
        ' formula gives "", and then no flow name is found in it.
        Dim formulaText As String = If(formulaToAdd.SourceFormula, "").ToUpperInvariant
        Dim flows = formulaToAdd.InFlows.Select(Function(x) New KeyValuePair(Of ISourceModelVariable, String)(x, "plus")).
            Concat(formulaToAdd.OutFlows.Select(Function(x) New KeyValuePair(Of ISourceModelVariable, String)(x, "less"))).
            OrderBy(Function(x)
                        ' This is the first occurrence of the name, even inside a longer name. For
                        ' example, "=OPEN+SALES-COST" puts SALES at 6 and COST at 12, so SALES
                        ' comes first.
                        Dim pos As Integer = formulaText.IndexOf(x.Key.Name.ToUpperInvariant)
                        ' OrderBy is stable, so flows the formula does not name keep their input
                        ' order at the end, with inflows first.
                        Return If(pos < 0, Integer.MaxValue, pos)
                    End Function).ToList

        For Each flow In flows
            Dim newFlow As ISourceModelVariable = getOrMakeLocalClone(formulaToAdd, flow.Key, formulaToAdd.Dimensions, True)
            ' A flow already placed for this element gets no row here and is left out of usedVars
            ' and flowLocs.
            If newFlow.GetWhereInExcel(elem, False) Is Nothing Then
                usedVars.Add(newFlow)
                ' Dictionary.Add throws if two placed flows have the same name.
                flowLocs.Add(newFlow.Name, startOfOpening)
                targetCell = addFlowFormulaSubscripted(targetCell, newFlow, elem, _anchorBalanceFlows, mainAxis)
                Dim ColDiff As Integer
                If newFlow.IsConstant Then
                    ColDiff = _inputNameColumn - _inputConstantsColumn - 1
                Else
                    ' For example, with _inputNameColumn 2 and _defaultFirstTimeColumn 5, ColDiff
                    ' is 2 - 5 - 1 = -4.
                    ColDiff = _inputNameColumn - _defaultFirstTimeColumn - 1
                End If
                For Each loc As IRange In newFlow.Locations.AllLocations
                    loc.Offset(0, ColDiff).Value = flow.Value
                Next
                markRowForConversionToLocalPlaceholderIfNecessary(_showPlaceholdersInPlace, newFlow, _myBook)
            End If
        Next
        ' Only the flows placed in this call are recorded as used.
        formulaToAdd.SetUsedFunctionsLocal(usedVars, True)

        Dim endOfRow As IRange = targetCell.Offset(0, _defaultFirstTimeColumn)
        _formatter.FormatAsCalculation(endOfRow, formulaToAdd)
        formulaToAdd.InitialisePositionInExcel(startOfOpening, flowLocs, endOfRow, elem, mainAxis)
        ' The next free row is the one below the closing row.
        Return targetCell.Offset(1, 0)
    End Function

End Class

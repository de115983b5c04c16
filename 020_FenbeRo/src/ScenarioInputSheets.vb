' Makes one copy of an input sheet per scenario and turns the base sheet's numeric constants into
' formulas that pick a value from the copy chosen by a selector cell. AddScenarioInputSheets
' writes the scenario names under the sheet's used range, names that block ScenarioList, sets the
' selector to 1, then calls createInputSheets for the target sheet or sheets. createInputSheets
' copies the sheet once per scenario before calling wireUpInputs, so the copies keep the real
' numbers and the base cells become CHOOSE formulas. Calculation is set to manual for the whole
' run and restored in Finally. A True _useChooseFunction routes to getIFFunction, which throws,
' and False builds CHOOSE formulas.
Imports SpreadsheetGear
Partial Friend Class ScenarioInputSheets
    Dim _inputSheetLayout As LayoutOption
    Dim _scenarioHeading As String
    Dim _useChooseFunction As Boolean
    Dim _mybook As WorkbookExtended
    Public Sub New(ByVal Book As WorkbookExtended, ByVal InputSheetLayout As LayoutOption, ScenarioHeading As String, UseChooseFunction As Boolean)
        _mybook = Book
        _inputSheetLayout = InputSheetLayout
        _scenarioHeading = ScenarioHeading
        _useChooseFunction = UseChooseFunction
    End Sub

    Sub AddScenarioInputSheets(ByVal scenarioSelectorCellAddress As String, ByVal numberOfInputSheets As Integer, ByVal groups As MMGroups)

        ' Saves the current mode so the Finally block can restore it even if a step throws.
        Dim calcValueBC As Calculation = _mybook.WorkbookSet.Calculation
        _mybook.WorkbookSet.Calculation = Calculation.Manual
        Try

        Dim inputSheet As WorksheetExtended
        Select Case _inputSheetLayout
            Case LayoutOption.OneSheet
                inputSheet = _mybook.WorksheetsExtended(GlobalConstants.SingleInputSheetName)
            Case LayoutOption.OneSheetPerGroup
                inputSheet = _mybook.SheetAssociatedWithGroup(groups.DefaultGroup, MMSheetType.InputSheet, Nothing, groups)
            Case Else
                Throw New NotImplementedException("Not yet implemented FAST options for split by dimension option for calculations")
        End Select

        Dim listOfScenarios(numberOfInputSheets - 1) As String
        ' The heading goes in column B, RowCount + 2 rows from the top; for a used range covering
        ' rows 1 to 10 it lands on row 13.
        Dim scenarioNames As IRange = inputSheet.Cells(inputSheet.UsedRange.RowCount + 2, 1)
        scenarioNames.Value = _scenarioHeading
        scenarioNames.Font.Bold = True

        scenarioNames = scenarioNames.Offset(1)
        Dim scenarioName As String
        Dim scenarioRow As Integer
        ' Writes "Scenario 1" to "Scenario n" down the column below the heading and keeps the same
        ' names in listOfScenarios.
        For scenarionumber As Integer = 1 To numberOfInputSheets
            scenarioName = "Scenario " & CStr(scenarionumber)
            scenarioNames.Offset(rowOffset:=scenarioRow).Value = scenarioName
            listOfScenarios(scenarionumber - 1) = scenarioName
            scenarioRow += 1
        Next
        Dim scenarioList As IRange = scenarioNames.Cells(0, 0, scenarioRow - 1, 0)
        ' A workbook-level name with an absolute, sheet-qualified address, so ScenarioList
        ' resolves from any sheet.
        _mybook.Names.Add("ScenarioList", scenarioList.GetAddress(True, True, ReferenceStyle.A1, True))
        ' Starting the selector at 1 makes each CHOOSE formula return the first scenario's value.
        inputSheet.Range(scenarioSelectorCellAddress).Value = 1

        Select Case _inputSheetLayout
            Case LayoutOption.OneSheet
                createInputSheets(inputSheet, listOfScenarios, scenarioSelectorCellAddress)
            Case LayoutOption.OneSheetPerGroup
                ' In the per-group layout every InputSheet-typed sheet gets its own copies and its
                ' own selector value.
                For Each groupInputSheet As WorksheetExtended In _mybook.WorksheetsExtended
                    If groupInputSheet.Type = MMSheetType.InputSheet Then
                        ' Each group sheet's formulas read the selector on their own sheet.
                        groupInputSheet.Range(scenarioSelectorCellAddress).Value = 1
                        createInputSheets(groupInputSheet, listOfScenarios, scenarioSelectorCellAddress)
                    End If
                Next
            Case Else
                Throw New NotImplementedException
        End Select

        Finally
        ' Restores the calculation mode saved at the start.
        _mybook.WorkbookSet.Calculation = calcValueBC
        End Try
    End Sub

    Private Sub createInputSheets(ByVal baseInputSheet As WorksheetExtended, ByVal listOfScenarios As String(),
                                  ByVal scenarioSelectorCellAddress As String)

        'Add the input sheets
        Dim NoOfScenarios = listOfScenarios.Count
        Dim inputSheetName As String
        Dim scenarioSheets As New Dictionary(Of String, IWorksheet)
        For ScenarioCount = 1 To NoOfScenarios
            ' Each copy is named after the base sheet plus the scenario, e.g. "Inputs-Scenario 2"
            ' for a base sheet named Inputs.
            inputSheetName = baseInputSheet.Name & "-" & listOfScenarios(ScenarioCount - 1)
            ' Every copy goes immediately before the base sheet, so the copies line up in scenario
            ' order ahead of it.
            Dim thisSheet As IWorksheet = baseInputSheet.CopyBefore(baseInputSheet)
            ' Keyed by scenario name so getChooseFormula can look up each copy in list order.
            scenarioSheets.Add(listOfScenarios(ScenarioCount - 1), thisSheet)
            thisSheet.Name = inputSheetName
        Next

        ' Runs after all copies exist, so the copies still hold the constants that the base cells
        ' will now reference.
        wireUpInputs(baseInputSheet, scenarioSelectorCellAddress, listOfScenarios, scenarioSheets, _useChooseFunction)
    End Sub

    Private Sub wireUpInputs(ByVal inputSheet As IWorksheet, ByVal scenarioNumberAddress As String,
                             ByVal scenarioNames As String(), ByVal scenarioSheets As Dictionary(Of String, IWorksheet),
                             ByVal ifFunction As Boolean)

        ' Kept so the selector cell, which holds a plain number, is not turned into a formula.
        Dim selectorAddress = inputSheet.Range(scenarioNumberAddress).Address
        For Each baseCellInRange As IRange In inputSheet.UsedRange
            ' Only non-empty numeric constants are replaced. Formulas, text, blank cells and the
            ' scenario selector itself are left as they are.
            If baseCellInRange.HasFormula = False AndAlso baseCellInRange.Address <> selectorAddress Then
                If baseCellInRange.Text <> "" Then
                    If IsNumeric(baseCellInRange.Value) Then
                        'copy values and formulae into this sheet from all other input sheets to give base values for all cells
                        If ifFunction Then
                            baseCellInRange.Formula = getIFFunction(baseCellInRange, scenarioNumberAddress, scenarioNames, scenarioSheets)
                        Else
                            baseCellInRange.Formula = getChooseFormula(baseCellInRange, scenarioNumberAddress, scenarioNames, scenarioSheets)
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    Private Function getIFFunction(ByVal baseCell As IRange, ByVal scenarioNumberCell As String, ByVal listOfScenarios() As String,
                                      ByVal scenarioSheets As Dictionary(Of String, IWorksheet)) As String
        Throw New NotImplementedException("Scenario sheets not yet implemented for Excel 97 workbooks")
    End Function
    Private Function getChooseFormula(ByVal baseCell As IRange, ByVal scenarioNumberCell As String, ByVal listOfScenarios() As String,
    ByVal scenarioSheets As Dictionary(Of String, IWorksheet)) As String

        'Else use the choose function
        Dim addressOfThisCell As String = baseCell.GetAddress(False, False, ReferenceStyle.A1, False)
        Dim FormulaString As String
        ' The selector address string is used exactly as the caller passed it.
        FormulaString = "=CHOOSE(" & scenarioNumberCell
        Dim SourceOfData As String
        For loopcount1 = 0 To UBound(listOfScenarios)
            ' For cell C5 and three scenarios this builds "=CHOOSE(selector, copy1!C5, copy2!C5,
            ' copy3!C5)", so a selector value of k reads the k-th scenario sheet.
            SourceOfData = scenarioSheets(listOfScenarios(loopcount1)).Range(addressOfThisCell).GetAddress(False, False, ReferenceStyle.A1, True)
            FormulaString = FormulaString & "," & SourceOfData
        Next
        FormulaString = FormulaString & ")"
        Return FormulaString
    End Function

End Class

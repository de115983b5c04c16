Imports SpreadsheetGear
Imports System.Linq

''' <summary>
''' Defines constant,sets up headers and contains methods related to inputs sheets. Includes links from template as well as creating the time columns dimension box
''' </summary>
Friend Class InputSheetCreator
#Region "Fields - Private Constants"
    ''' <summary>
    ''' Case and scenario columns that the template already has. Only counts above these add
    ''' columns; smaller counts leave the template as it is.
    ''' </summary>
    Private Const casesInBaseTemplate As Integer = 3
    Private Const scenariosInBaseTemplate As Integer = 4
#End Region
'=====================================================================================================
    Friend Shared Sub InputSheetLinks(ssBook As SpreadsheetStructureAdder, options As ModelMakerOptions, ByVal noOfInputCases As Integer, ByVal noOfInputScenarios As Integer)
        Dim InputSheet As WorksheetExtended
        Try
            ' The template must contain a sheet named InpS. A missing sheet is reported as a
            ' damaged template.
            InputSheet = ssBook.Worksheets("InpS")
        Catch ex As ArgumentOutOfRangeException
            Throw New CalmetoReportException($"Could not find the main input sheet ({GlobalConstants.SingleInputSheetName}) in the template. It is likely that your template Excel file is damaged")
        End Try
        InputSheet.Type = MMSheetType.InputSheet
        InputSheet.TimeAxis = TimeAxis.Primary
        Select Case ModelMakerOptions.Instance.InputSheetLayout
            Case LayoutOption.OneSheetForConstantsOneForSeries
                ' Only this layout keeps the InpS name and expands the InpC link table. Every
                ' other layout renames the sheet to Inputs and adds no columns.
                GlobalConstants.SingleInputSheetName = "InpS"
                'Now modify linktable InpC OutputRange to cater for possible Case expansion
                expandInpCIfNecessary(ssBook.Worksheets("InpC"), noOfInputCases, noOfInputScenarios)
            Case Else
                GlobalConstants.SingleInputSheetName = "Inputs"
                InputSheet.Name = "Inputs"
        End Select
    End Sub
'-----------------------------------------------------------------------
    Private Shared Sub expandInpCIfNecessary(ByVal worksheetExtended As WorksheetExtended, ByVal noOfInputCases As Integer, ByVal noOfInputScenarios As Integer)
        If worksheetExtended Is Nothing Then
            Throw New ArgumentNullException("worksheetExtended")
        End If
        ' Cases come first. Scenario pointer numbers continue after the case count, and the
        ' scenario step reads its named ranges after the case columns have been inserted.
        expandCasesIfNecessary(worksheetExtended, noOfInputCases)
        expandScenariosIfNecessary(worksheetExtended, noOfInputCases, noOfInputScenarios)

    End Sub
'-----------------------------------------------------------------------
    Private Shared Sub expandScenariosIfNecessary(worksheetExtended As WorksheetExtended, noOfInputCases As Integer, noOfInputScenarios As Integer)
        If Not noOfInputScenarios > scenariosInBaseTemplate Then Exit Sub

        ' Top-left cell of the SensitivityInputs range. New scenario columns go in relative to
        ' this cell.
        Dim rngCasePointer As SpreadsheetGear.IRange = worksheetExtended.Workbook.Names.Item("SensitivityInputs").RefersToRange.Cells(0, 0)
        'insert extra columns for scenarios
        rngCasePointer.Offset(0, 1).Cells(0, 1, 0, noOfInputScenarios - scenariosInBaseTemplate).EntireColumn.Insert(InsertShiftDirection.Down)
        Dim colOffset As Integer = rngCasePointer.Column
        Dim rngScenarioPointer As SpreadsheetGear.IRange = worksheetExtended.Workbook.Names.Item("ScenarioPointer").RefersToRange
        ' Add the names into the first cells (rngCasePointer) using relative positioning
        Dim rng As SpreadsheetGear.IRange = rngCasePointer.Offset(rngScenarioPointer.Row + 1 - rngCasePointer.Row, 0)
        Dim col As Integer
        For col = 0 To noOfInputScenarios - 1
            ' This row takes the label, the next row the pointer number and the row three below a
            ' 1. The row two below is left untouched.
            rng.Offset(0, col).Formula = "Scenario " & col + 1
            'Add numbers for Pointers:
            rng.Offset(1, col).Formula = col + 1 + noOfInputCases
            rng.Offset(3, col).Formula = 1
        Next
    End Sub
'-----------------------------------------------------------------------
    Private Shared Sub expandCasesIfNecessary(ByVal worksheetExtended As WorksheetExtended, ByVal noOfInputCases As Integer)
        If Not noOfInputCases > casesInBaseTemplate Then Exit Sub

        'insert extra columns for cases
        Dim rngCasePointer As SpreadsheetGear.IRange = worksheetExtended.Workbook.Names.Item("ScenarioPointer").RefersToRange
        Dim i As Integer
        ' Inserts noOfInputCases - 3 columns, one at a time, just right of the pointer cell. For
        ' example, 5 cases insert 2 columns.
        For i = 4 To noOfInputCases
            rngCasePointer.Offset(0, 1).EntireColumn.Insert(InsertShiftDirection.Down)
        Next
        'Add numbers for Pointers:
        For i = 0 To noOfInputCases - 1
            ' Each case gets its label one row below the pointer and its number two and four rows
            ' below. The row three below is not written.
            rngCasePointer.Offset(1, i).Formula = "Base case " & i + 1
            rngCasePointer.Offset(2, i).Formula = i + 1
            rngCasePointer.Offset(4, i).Formula = i + 1
        Next
        'copy to other cases
        Dim rng = rngCasePointer.Offset(5, 0)
        ' Fills row 5 of the other case columns from the first case column. For example, with 5
        ' cases the cell is copied into 4 columns.
        rng.Copy(rng.Cells(0, 1, 0, noOfInputCases - 1))
    End Sub


#Region "Column Headings"
    'Note the column dimension box is not necessarily the same size as the column dimension box in the table sheet
    ''' <summary>
    ''' Excel/SpreadsheetGear bookmarks/strategic cell linkages are set up here
    ''' </summary>
    ''' <param name="tSheet"></param>
    Friend Shared Function ColumnHeadingsForTableSheet(ByVal tSheet As WorksheetExtended, ByVal firstInputFunctionRow As Integer, ByVal firstTimeColumn As Integer, ByVal dimensionsAcross As MMDimensions) As SpreadsheetGear.IRange
        ' Insert the column dimension box on the _TableSheet
        Return SheetCreator.InsertDimensionsAcross(tSheet, firstInputFunctionRow - 1, firstTimeColumn - 1, dimensionsAcross)

    End Function
#End Region

End Class

Imports System.Collections.Generic
Imports ExcelManager
Imports FenbeRo
Imports Moq
Imports SpreadsheetGear
Imports Xunit

Public Class SpreadsheetGearTests

    ' A model book made from the shipped template, as a model build makes it.
    Private Shared Function NewModelBook() As IWorkbookExtended
        Dim builder As New SpreadsheetStructureAdder(New SourceModelVariables(), New ModelMakerOptions(),
                                                     New Dictionary(Of TimeAxis, Integer) From {{TimeAxis.Primary, 12}},
                                                     New Dictionary(Of StandardNameEnum, String), New Dictionary(Of TimeAxis, TimePeriod),
                                                     New Mock(Of ISourceModelVariable)().Object, False, 1, 1)
        Return builder.Workbook
    End Function

    <Fact>
    Public Sub UnusedCellsOfModelSheetsAreHidden()
        Dim book = NewModelBook()
        Dim cashflow = book.Worksheet("Calculations")
        cashflow.Type = MMSheetType.Cashflow
        cashflow.Range("B2").Value = "Cash"
        cashflow.Range("E6").Formula = "=1+1"
        ' Formatting alone does not make a cell used.
        cashflow.Range("H3").NumberFormat = "0.00"
        Dim untyped = book.Worksheet("Results")
        untyped.Range("C4").Value = 1

        SGManager.HideUnusedCells(book, True, True, 0)

        ' The last real cell is E6: one row and no column is kept as a spacer beyond it.
        Assert.False(cashflow.Range("A7").EntireRow.Hidden)
        Assert.True(cashflow.Range("A8").EntireRow.Hidden)
        Assert.False(cashflow.Range("E1").EntireColumn.Hidden)
        Assert.True(cashflow.Range("F1").EntireColumn.Hidden)
        ' Sheets that are no model sheets are left as they are.
        Assert.False(untyped.Range("A8").EntireRow.Hidden)
    End Sub

    <Fact>
    Public Sub ReferencesToTheSheetItselfAreStripped()
        Dim book = NewModelBook()
        Dim sheet = book.Worksheet("Calculations")
        sheet.Range("A1").Value = 2
        sheet.Range("B1").Formula = "=Calculations!A1*2+Results!A1"

        SGManager.StripUnnecessarySheetRefs(book)

        Assert.Equal("=A1*2+Results!A1", sheet.Range("B1").Formula)
    End Sub

    <Fact>
    Public Sub ReferencesToALongerSheetNameEndingInTheSheetsNameAreKept()
        Dim book = NewModelBook()
        Dim sheet = book.Worksheet("Calculations")
        book.Worksheet("Results").Name = "MyCalculations"
        sheet.Range("B1").Formula = "=Calculations!A1+MyCalculations!A1"

        SGManager.StripUnnecessarySheetRefs(book)

        Assert.Equal("=A1+MyCalculations!A1", sheet.Range("B1").Formula)
    End Sub

End Class

' Tests of the workbook-side helpers, run against NetOffice Excel objects. Each test builds its
' own workbook with NewSheet or a new Application. It drives one helper: lambda names, sheet-type
' and report tags, #REF! scrubbing, column guessing, VBA insertion, XLS conversion, file
' replacement, sheet deletion or retried calls. It then checks the workbook, the files on disk or
' the application settings. Equation nodes are Moq mocks from Variable, and file-writing tests
' work in a fresh folder from NewFolder.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices
Imports ExcelManager
Imports FenbeRo
Imports Moq
Imports NetOffice.ExcelApi
Imports Xunit

' The stand-in Excel and the OBX parser keep shared state, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ExcelSideTests

    ''' <summary>
    ''' The new workbook is handed back through ByRef so callers can reach the book and its
    ''' Application. The return value is its first worksheet, at index 1 because Excel collections
    ''' start at 1.
    ''' </summary>
    Private Shared Function NewSheet(ByRef book As Workbook) As Worksheet
        book = New Application().Workbooks.Add()
        Return DirectCast(book.Worksheets(1), Worksheet)
    End Function

    ''' <summary>
    ''' Only Name, EquationOBXInternal and Precedents are set up. The precedents list is built once
    ''' here and returned on every call.
    ''' </summary>
    Private Shared Function Variable(name As String, equation As String, ParamArray precedents As IEquationNode()) As IEquationNode
        Dim node As New Mock(Of IEquationNode)
        node.Setup(Function(n) n.Name).Returns(name)
        node.Setup(Function(n) n.EquationOBXInternal).Returns(equation)
        node.Setup(Function(n) n.Precedents).Returns(New List(Of IEquationNode)(precedents))
        Return node.Object
    End Function

    <Fact>
    Public Sub InsertLambdaAddsTheEquationAsAName()
        Dim xlApp As New Application()
        Dim item = Variable("Unit Margin", "MAX([Price]-[Unit Cost],0)", Variable("Price", ""), Variable("Unit Cost", ""))

        ' The expected name comes from these steps: "Unit Margin" becomes the name Unit_Margin.
        ' Each bracketed precedent such as "[Unit Cost]" becomes the parameter Unit_Cost. The
        ' parameters are listed in Precedents order ahead of the body, with the brackets dropped.
        Assert.True(LambdaMaker.InsertLambda(xlApp, item, False))

        ' A workbook is added when none is open, and the name goes into it.
        Assert.Equal("=LAMBDA(Price,Unit_Cost,MAX(Price-Unit_Cost,0))", xlApp.ActiveWorkbook.Names("Unit_Margin").RefersTo)
    End Sub

    <Fact>
    Public Sub SheetTypeAndReportTagsAreWrittenAndReadBack()
        Dim book As Workbook = Nothing
        Dim sheet = NewSheet(book)
        Dim other = DirectCast(book.Worksheets.Add(), Worksheet)
        Dim link As New SheetGroupLink(book)

        ' Assigning SheetTypes tags sheet through the link, while MarkSheetAsReport tags other on
        ' its own. The assertions show a report-marked sheet gets no sheet type (it reads back
        ' Undefined). They also show "Cash/Tax" is split at the slash into two report names, with
        ' no groups recorded.
        link.SheetTypes = New Dictionary(Of String, MMSheetType) From {{sheet.Name, MMSheetType.InputSheet}}
        Assert.True(SheetGroupLink.MarkSheetAsReport(other, "Cash/Tax"))

        Assert.Equal(MMSheetType.InputSheet, link.SheetTypes(sheet.Name))
        Assert.False(link.SheetTypes.ContainsKey(other.Name))
        Assert.Equal(MMSheetType.Undefined, SheetGroupLink.ModelMakerSheetType(other))
        Assert.Equal({"Cash", "Tax"}, link.ReportNamesForSheets(other.Name))
        Assert.Empty(link.GroupNamesForSheets())
    End Sub

    <Fact>
    Public Sub ASheetTypeSetAgainIsReadBack()
        Dim book As Workbook = Nothing
        Dim sheet = NewSheet(book)
        Dim link As New SheetGroupLink(book)

        link.SheetTypes = New Dictionary(Of String, MMSheetType) From {{sheet.Name, MMSheetType.InputSheet}}
        ' The second assignment replaces the first. The new type is read back both through the
        ' link and straight from the sheet.
        link.SheetTypes = New Dictionary(Of String, MMSheetType) From {{sheet.Name, MMSheetType.Cashflow}}

        Assert.Equal(MMSheetType.Cashflow, link.SheetTypes(sheet.Name))
        Assert.Equal(MMSheetType.Cashflow, SheetGroupLink.ModelMakerSheetType(sheet))
    End Sub

    <Fact>
    Public Sub RefErrorsAreScrubbedOnVisibleSheetsOnly()
        Dim book As Workbook = Nothing
        Dim sheet = NewSheet(book)
        sheet.Range("A1").Value = 2
        sheet.Range("B1").Formula = "=A1*3"
        ' A formula without #REF! leaves nothing to scrub, so False comes back.
        Assert.False(ModelHelper.ScrubRefErrors(book))

        sheet.Range("C1").Formula = "=#REF!+1"
        ' Calculation is set to automatic before the scrub so the following check shows it is
        ' restored, not left as the scrub set it.
        book.Application.Calculation = Enums.XlCalculation.xlCalculationAutomatic
        Assert.True(ModelHelper.ScrubRefErrors(book))
        ' The settings the scrub turns off are put back.
        Assert.Equal(Enums.XlCalculation.xlCalculationAutomatic, book.Application.Calculation)
        Assert.True(book.Application.DisplayAlerts)

        ' Once the only sheet is hidden, its #REF! formula is not looked at. A Nothing workbook
        ' also gives False rather than an exception.
        sheet.Visible = Enums.XlSheetVisibility.xlSheetHidden
        Assert.False(ModelHelper.ScrubRefErrors(book))
        Assert.False(ModelHelper.ScrubRefErrors(Nothing))
    End Sub

    <Fact>
    Public Sub ColumnsOfABlockAreGuessed()
        Dim book As Workbook = Nothing
        Dim sheet = NewSheet(book)
        ' Each row holds a label, a unit and three values, matching the label and units columns
        ' the finder should pick.
        Dim rows = {New Object() {"Revenue", "$", 10, 11, 12}, New Object() {"Costs", "$", 5, 6, 7}, New Object() {"Margin", "%", 0.5, 0.45, 0.42}}
        For r = 0 To rows.Length - 1
            For c = 0 To rows(r).Length - 1
                ' The block starts in column B; column A is empty.
                sheet.Cells(r + 3, c + 2).Value = rows(r)(c)
            Next
        Next

        ' The block spans B3:F5, so LabelColumn 2 and UnitsColumn 3 are sheet column numbers (B
        ' and C), not offsets within the range.
        Dim finder As New ColumnFinder(sheet.Range("B3:F5"))
        finder.GuessColumns()

        Assert.Equal(2, finder.LabelColumn)
        Assert.Equal(3, finder.UnitsColumn)

        ' Blank rows below the block, more of them than filled rows, cast no vote.
        Dim withBlankRows As New ColumnFinder(sheet.Range("B3:F10"))
        withBlankRows.GuessColumns()

        Assert.Equal(2, withBlankRows.LabelColumn)
        Assert.Equal(3, withBlankRows.UnitsColumn)
    End Sub

    Private Shared Function NewFolder() As String
        ' The "N" format gives 32 hex digits without hyphens, a unique folder name for each test.
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Public Sub FormatterAddsVBACodeMarksSheetsAndSaves()
        Dim folder = NewFolder()
        Dim book As Workbook = Nothing
        Dim sheet = NewSheet(book)
        book.SaveAs(Path.Combine(folder, "Model.xlsx"))
        Dim vbaModule = Path.Combine(folder, "Optimise.bas")
        ' A minimal module file carrying the VB_Name attribute, which names the imported module.
        File.WriteAllText(vbaModule, "Attribute VB_Name = ""Optimise""" & vbCrLf & "Sub Run()" & vbCrLf & "End Sub" & vbCrLf)
        Dim formatter As IExcelFormatter = New ExcelFormatter(book.Application)
        formatter.Workbook = book

        Assert.True(formatter.AddVBACode(vbaModule))
        ' A book that can't hold macros is saved again as an XLSM beside it.
        Assert.True(File.Exists(Path.Combine(folder, "Model.xlsm")))
        ' A path to a file that does not exist makes AddVBACode return False.
        Assert.False(formatter.AddVBACode(Path.Combine(folder, "missing.bas")))
        ' Marking a range tags its sheet. The tag is read back through SheetGroupLink as
        ' PowerBISheet.
        Assert.True(formatter.MarkSheetAsPowerBISheetType(sheet.Range("A1:B2")))
        Assert.Equal(MMSheetType.PowerBISheet, SheetGroupLink.ModelMakerSheetType(sheet))
        Assert.True(formatter.Save(False, ""))
    End Sub

    <Fact>
    Public Sub OldWorkbooksAreConvertedToXLSM()
        Dim folder = NewFolder()
        ' An Excel 97-2003 file, written with NPOI (the library behind the stand-in Excel).
        Dim oldBook As New NPOI.HSSF.UserModel.HSSFWorkbook()
        oldBook.CreateSheet("Sheet1").CreateRow(0).CreateCell(0).SetCellValue(7.0)
        Using stream = File.Create(Path.Combine(folder, "Old.xls"))
            oldBook.Write(stream)
        End Using

        ' The returned path is the .xlsm written beside the .xls, and the cell value 7 survives
        ' the conversion.
        Assert.Equal(Path.Combine(folder, "Old.xlsm"), XLSOpener.XLSMVersion(Path.Combine(folder, "Old.xls")))
        Dim converted = New Application().Workbooks.Open(Path.Combine(folder, "Old.xlsm"))
        Assert.Equal(7.0, DirectCast(converted.Worksheets(1), Worksheet).Range("A1").Value)
        ' A file named by URL is fetched into a temporary file first.
        Assert.EndsWith(".xlsm", XLSOpener.XLSMVersion(New Uri(Path.Combine(folder, "Old.xls")).AbsoluteUri))
        ' A file that is already .xlsx comes back unchanged. An extension that is not a workbook
        ' extension throws ArgumentException.
        Assert.Equal(Path.Combine(folder, "New.xlsx"), XLSOpener.XLSMVersion(Path.Combine(folder, "New.xlsx")))
        Assert.Throws(Of ArgumentException)(Function() XLSOpener.XLSMVersion(Path.Combine(folder, "notes.txt")))
    End Sub

    <Fact>
    Public Sub TheOriginalIsKeptWhenItsReplacementCannotBeOpened()
        Dim folder = NewFolder()
        Dim book As Workbook = Nothing
        Dim sheet = NewSheet(book)
        sheet.Range("A1").Value = 1
        book.SaveAs(Path.Combine(folder, "Model.xlsx"))
        sheet.Range("A1").Value = 2
        ' The two files differ in A1 (1 and 2), so the checks can tell which content ended up in
        ' Model.xlsx.
        book.SaveAs(Path.Combine(folder, "Other.xlsm"))

        ' When the replacement is missing, False comes back and Model.xlsx is kept.
        Assert.False(XLSOpener.ReplaceOrigFileWithOther(Path.Combine(folder, "Model.xlsx"), Path.Combine(folder, "missing.xlsm")))
        Assert.True(File.Exists(Path.Combine(folder, "Model.xlsx")))
        ' A replacement that opens is still written over the original.
        Assert.True(XLSOpener.ReplaceOrigFileWithOther(Path.Combine(folder, "Model.xlsx"), Path.Combine(folder, "Other.xlsm")))
        Dim replaced = New Application().Workbooks.Open(Path.Combine(folder, "Model.xlsx"))
        ' The value 2 shows Other.xlsm's content now sits under the name Model.xlsx.
        Assert.Equal(2.0, DirectCast(replaced.Worksheets(1), Worksheet).Range("A1").Value)
    End Sub

    <Fact>
    Public Sub OnlyTheListedSheetsAreDeleted()
        Dim book As Workbook = Nothing
        NewSheet(book)
        Dim listed = DirectCast(book.Worksheets.Add(), Worksheet)
        Dim active = DirectCast(book.Worksheets.Add(), Worksheet)
        ' Another sheet is selected so the test shows deletion follows the given list, not the
        ' selection: three sheets minus one leaves two.
        active.Select()

        ExcelTrier.tryDeleteSelectedSheets(book, New List(Of Worksheet) From {listed})

        Dim names = (From s As Worksheet In book.Worksheets Select s.Name).ToList()
        Assert.Equal(2, names.Count)
        Assert.Contains(active.Name, names)
        Assert.DoesNotContain(listed.Name, names)
    End Sub

    <Fact>
    Public Sub DeletingASheetPutsAlertsBack()
        Dim book As Workbook = Nothing
        Dim sheet = NewSheet(book)
        ' A second sheet is added so the workbook still has a sheet after the first is deleted.
        book.Worksheets.Add()

        Assert.True(ExcelTrier.TryDeleteSheet(sheet))
        Assert.Equal(1, book.Worksheets.Count)
        Assert.True(book.Application.DisplayAlerts)
    End Sub

    <Fact>
    Public Sub ExcelCallsAreRetriedWhileExcelIsBusy()
        Dim calls = 0
        ' The action throws a COMException on its first call only. Success on the second call
        ' gives True and a call count of 2.
        Assert.True(ExcelTrier.tryExcelAction(Sub()
                                                  calls += 1
                                                  If calls = 1 Then Throw New COMException("busy")
                                              End Sub, False, True))
        Assert.Equal(2, calls)
        ' A wrapper already released is not retried.
        Assert.False(ExcelTrier.tryExcelAction(Sub() Throw New ObjectDisposedException("book"), False, True))
    End Sub

End Class

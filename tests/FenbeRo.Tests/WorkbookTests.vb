' Checks the workbook side of FenbeRo. Formulas with its custom functions are calculated in a
' SpreadsheetGear workbook set, and a non-public style copy is reached by reflection. A model
' description is written into an .xlsx as a custom XML part, then read back through the Open XML
' SDK or from a workbook opened in Excel. File tests work on a uniquely named temp copy of the
' template found by shippedTemplate and delete it afterwards. Option tests change shared stored
' values and restore them in Finally.
Imports System.IO
Imports FenbeRo
Imports Xunit

' Mono's runtime can crash when test classes load types side by side, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class WorkbookTests

    <Fact>
    Public Sub FormulasMayCallExcelLink()
        Dim book = WorkbookSetWithCustomFunctions.WorkBookSetFactory(True).Workbooks.Add()
        Dim cell = book.Worksheets(0).Cells("A1")
        cell.Formula = "=EXCELLINK(""[Source.xlsx]Inputs!B2"")+2"
        ' Value is read only after the whole set is calculated; the linked reference adds nothing
        ' to the sum, so the cell holds 0 + 2 = 2.
        book.WorkbookSet.Calculate()
        Assert.Equal(2.0, cell.Value)
    End Sub

    <Fact>
    Public Sub WrappingAWrappedValueKeepsOneExcelLink()
        Dim wrapped = FormulaInserter.WrapInNFunction("=IF([Sales] > 0, ""up"", ""down"")")
        ' Wrapping is idempotent: a second wrap of already wrapped text returns it unchanged, so
        ' callers need not check before wrapping.
        Assert.Equal(wrapped, FormulaInserter.WrapInNFunction(wrapped))
    End Sub

    <Fact>
    Public Sub CopyingLeftFormatsOnlyLeavesTheValuesBehind()
        Dim cell = WorkbookSetWithCustomFunctions.WorkBookSetFactory(True).Workbooks.Add().Worksheets(0).Cells("C1")
        cell.Value = 7
        cell.NumberFormat = "0.00"
        ' copyRangeLeft is Private Shared, so it is found by reflection, and the type array picks
        ' the (IRange, Boolean, Boolean) overload. If that signature changes, GetMethod returns
        ' Nothing and Invoke fails. Run on C1 with both flags True, A1 receives C1's number format
        ' but not its value 7.
        GetType(StyleApplier).GetMethod("copyRangeLeft", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static, Nothing,
                                        {GetType(SpreadsheetGear.IRange), GetType(Boolean), GetType(Boolean)}, Nothing).Invoke(Nothing, {cell, True, True})
        Assert.Equal("0.00", cell.Worksheet.Cells("A1").NumberFormat)
        Assert.Null(cell.Worksheet.Cells("A1").Value)
    End Sub

    <Fact>
    Public Sub ModelDescriptionIsStoredInTheFileAndReadBack()
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".xlsx")
        ' Working on a copy leaves the shipped template untouched, and the GUID name keeps
        ' separate runs from sharing a file.
        IO.File.Copy(shippedTemplate(), file)
        Try
            Dim writer As New CustomXMLStorerAndRetriever(file)
            Assert.False(writer.HasCustomXML)
            writer.RawNativeSourceModelDefn = "{""first"":1}"
            ' Writing twice with different values checks that the second write replaces the first
            ' instead of adding another part.
            writer.WriteToCustomXML(New FilePointer(file))
            writer.RawNativeSourceModelDefn = "{""second"":2}"
            writer.WriteToCustomXML(New FilePointer(file))

            Dim reader As New CustomXMLStorerAndRetriever(file)
            Assert.True(reader.HasCustomXML)
            Assert.Equal("{""second"":2}", reader.RawNativeSourceModelDefn)
            Using doc = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(file, False)
                ' The package is opened read-only and must hold exactly one custom XML part after
                ' the two writes.
                Assert.Equal(1, doc.WorkbookPart.CustomXmlParts.Count)
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub OpenWorkbookGivesTheModelMakerPartWritten()
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".xlsx")
        IO.File.Copy(shippedTemplate(), file)
        Dim xl As New NetOffice.ExcelApi.Application()
        Try
            Dim writer As New CustomXMLStorerAndRetriever(file) With {.RawNativeSourceModelDefn = "{""a"":1}"}
            writer.WriteToCustomXML(New FilePointer(file))
            ' The part is read from the workbook as Excel opened it, not from the file, and the
            ' written JSON appears inside the part's XML text.
            Dim part = CustomXMLStorerAndRetriever.GetModelMakerCustomXML(xl.Workbooks.Open(file))
            Assert.NotNull(part)
            Assert.Contains("{""a"":1}", part.XML)
        Finally
            ' Quit runs before Delete so the workbook Excel opened is closed before its file is
            ' removed.
            xl.Quit()
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub ShippedTemplatePassesTheTemplateChecks()
        ' MostRecentTemplateIssue serves as the failure message, so a failing check shows why the
        ' template was rejected; a path that does not exist must be rejected.
        Assert.True(ModelMakerOptions.IsTemplateOK(shippedTemplate()), ModelMakerOptions.MostRecentTemplateIssue)
        Assert.False(ModelMakerOptions.IsTemplateOK(Path.Combine(Path.GetTempPath(), "no such template.xlsx")))
    End Sub

    <Fact>
    Public Sub CheckingTheTemplateAgainKeepsOneScratchWorkbook()
        Dim template = ModelMakerOptions.Instance.TemplateBook
        Assert.True(template.IsOK)
        ' The template and the scratch workbook of the latest style check.
        Assert.Equal(2, template.WorkbookSet.Workbooks.Count)
    End Sub

    Private Shared Function shippedTemplate() As String
        ' CodeBase gives the assembly's original location as a file URI even when the runner
        ' shadow-copies assemblies, so the Templates folder beside the build output is found;
        ' LocalPath turns the URI into a file path.
        Return Path.Combine(Path.GetDirectoryName(New Uri(GetType(ModelMakerOptions).Assembly.CodeBase).LocalPath), "Templates", ModelMakerOptions.DefaultExcelTemplateName)
    End Function

End Class

Public Class OptionsTests

    <Fact>
    Public Sub SavedOptionIsReadBack()
        ' Options are stored values shared across instances and tests, so both the static offset
        ' and the instance layout are saved first and put back in Finally.
        Dim options As New ModelMakerOptions()
        Dim offsetBefore = ModelMakerOptions.ContentsOffset
        Dim layoutBefore = options.ResultSheetLayout
        Try
            ModelMakerOptions.ContentsOffset = offsetBefore + 3
            Assert.Equal(offsetBefore + 3, ModelMakerOptions.ContentsOffset)
            ' Instance options share the stored values.
            options.ResultSheetLayout = LayoutOption.OneSheetPerElementKeyDimension
            Assert.Equal(LayoutOption.OneSheetPerElementKeyDimension, ModelMakerOptions.Instance.ResultSheetLayout)
        Finally
            ModelMakerOptions.ContentsOffset = offsetBefore
            options.ResultSheetLayout = layoutBefore
        End Try
    End Sub

End Class

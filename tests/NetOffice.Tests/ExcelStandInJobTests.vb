Imports System.IO
Imports FenbeRo
Imports NetOffice.ExcelApi

''' <summary>
''' Excel-side jobs of the parts, run on the Excel stand-in (stubs/NetOffice).
''' </summary>
Public Class ExcelStandInJobTests

    ''' <summary>
    ''' 020 writes the model description into the workbook file as a custom XML part, and reads it
    ''' back from the workbook once Excel has opened it.
    ''' </summary>
    <Fact>
    Public Sub ModelXmlWrittenIntoTheFileIsReadBackFromTheOpenWorkbook()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xlsx")
        Dim xl As New Application()
        Try
            Dim book = xl.Workbooks.Add()
            book.SaveAs(path)
            book.Close(False)

            Dim writer As New CustomXMLStorerAndRetriever(path)
            Assert.False(writer.HasCustomXML)
            writer.RawNativeSourceModelDefn = "{""Variables"":[""Revenue""]}"
            writer.WriteToCustomXML(New FilePointer(path))

            Dim reader As New CustomXMLStorerAndRetriever(xl.Workbooks.Open(path))
            Assert.True(reader.HasCustomXML)
            Assert.Equal("{""Variables"":[""Revenue""]}", reader.RawNativeSourceModelDefn)
        Finally
            xl.Quit()
            File.Delete(path)
        End Try
    End Sub

    ''' <summary>
    ''' Range.Value = Range.Value, as 008 and 010 turn formulas into values in Excel.
    ''' </summary>
    <Fact>
    Public Sub ValuesWrittenOverFormulasReplaceThem()
        Dim xl As New Application()
        Try
            Dim sheet = DirectCast(xl.Workbooks.Add().Worksheets(1), Worksheet)
            sheet.Range("A1").Value = 3
            sheet.Range("A2:A3").Formula = "=A1*2"
            Dim formulas = sheet.Range("A2:A3")
            formulas.Value = formulas.Value
            sheet.Range("A1").Value = 4
            Assert.False(CBool(formulas.HasFormula))
            Assert.Equal(12.0, sheet.Range("A3").Value)
        Finally
            xl.Quit()
        End Try
    End Sub

End Class

Imports System.Diagnostics
Imports System.IO
Imports NetOffice.ExcelApi
Imports NetOffice.ExcelApi.Enums
Imports FenbeRo
Imports Excel = NetOffice.ExcelApi

''' <summary>
''' Converts, downloads and replaces workbooks so the rest of the tool can work on an XLSM file.
''' </summary>
Public NotInheritable Class XLSOpener

    ''' <summary>
    ''' Opens the file through its shell association, then attaches to the running Excel instance.
    ''' Any exception gives Nothing.
    ''' </summary>
    Friend Shared Function OpenUsingShell(xlFileName As String) As Workbook

        Try
            Dim xlExcel As Excel.Application
            Dim xlWorkBook As Excel.Workbook
            Dim xlProcess As New Process


            xlProcess.StartInfo.FileName = xlFileName
            xlProcess.Start()
            xlExcel = GetObject(, "Excel.Application")
            xlWorkBook = xlExcel.Workbooks(1)
            Return xlWorkBook
        Catch ex As Exception

            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Given a file name, determines the XLSM version of the file. If the file is an XLSM file already, returns itself.
    ''' If the file is an XLS/B file, converts to XLSM
    ''' </summary>
    ''' <param name="pFileName">Name of the file</param>
    ''' <returns>An XLSM version of the file</returns>
    ''' <remarks>Written to tackle issue where ModelMaker breaks if the Excel file is too big. At that point, have to allow the
    ''' user to choose an XLSB (binary) file instead. These files then can't take VBA or macros, so need some VBA code to convert them
    ''' There is also the option of using an XLSX. The real solution is to allow whatever file in, and convert automatically. This is important
    ''' as users may want to throw in an XLSM (macro enabled) file of any kind. We just treat that special format as a regular type.</remarks>
    Public Shared Function XLSMVersion(pFileName As String) As String
        ' Remote files are downloaded first. A failed download yields "", which the next check
        ' turns into a "" result.
        If Uri.IsWellFormedUriString(pFileName, UriKind.Absolute) Then
            pFileName = GetTempLocalFileFromRemoteFile(pFileName)

        End If

        If pFileName = "" Then Return ""

        Dim ext As String
        Try
            ' Malformed paths raise NotSupportedException. The extension is lower-cased so ".XLSB"
            ' still matches.
            ext = FileIO.FileSystem.GetFileInfo(pFileName).Extension.ToLower
        Catch ex As NotSupportedException
            Telemetry.SubmitIssue("Could not access the file " & pFileName, Nothing)
            Return ""
        End Try

        Select Case ext
            ' Returned unchanged, without opening Excel.
            Case ".xlsm", ".xlsx"
                Return pFileName
            Case ".xls", ".xlsb" ' convert these 2 formats to XLSM
                Return convertToXLSM(pFileName)
            Case Else
                ' Unlisted extensions throw instead of returning "", so callers must be ready for
                ' both outcomes.
                Throw New ArgumentException("Cannot convert a file of type " & ext & " to an XLSM file")
        End Select
    End Function

    ''' <summary>
    ''' Call with a file to convert to XLSM
    ''' Will make the module work only on files it can convert to XLSM - XLSX, XLSM, XLS, XLSB. Not anything else.
    ''' Returns the name of the created XLSM file, or "" if fails
    ''' </summary>
    ''' <param name="pFileName">Name of the file to convert</param>
    ''' <returns>Name of the new XLSM file</returns>
    ''' <remarks></remarks>
    Private Shared Function convertToXLSM(pFileName As String) As String
        ' A separate hidden instance with input turned off, so the user cannot interact with the
        ' conversion.
        Dim xlApp As New Excel.Application
        xlApp.Visible = False
        xlApp.ScreenUpdating = False
        xlApp.Interactive = False

        Dim toReturn As String
        With xlApp
            With .Workbooks
                Try

                    ' Have to tell Excel what file type to save as.
                    ' Below is the enum for file types. Not all of those listed are supported though.
                    ' http://msdn.microsoft.com/en-us/library/microsoft.office.interop.excel.xlfileformat(v=office.11).aspx

                    Dim ws2 = .Open(pFileName)
                    ' The new file goes next to the source with the same name, e.g. Model.xlsb
                    ' becomes Model.xlsm.
                    toReturn = Path.ChangeExtension(pFileName, ".xlsm")
                    ws2.SaveAs(toReturn, XlFileFormat.xlOpenXMLWorkbookMacroEnabled)
                    ' SaveAs has already written the file, so closing without saving avoids a
                    ' second write.
                    ws2.Close(False)
                Catch ex As Exception

                    toReturn = ""
                End Try
            End With
            ' Runs after both success and failure, so the hidden instance is always told to quit.
            .Quit()
        End With
        Return toReturn
    End Function

    ''' <summary>
    ''' Opens the web file in the URL, and downloads to a temp local file
    ''' </summary>
    ''' <param name="pURL">URL to find the file online</param>
    ''' <returns>Name of the temporary file downloaded</returns>
    ''' <remarks></remarks>
    Public Shared Function GetTempLocalFileFromRemoteFile(pURL As String) As String
        If Not Uri.IsWellFormedUriString(pURL, UriKind.Absolute) Then
            Throw New ArgumentException(pURL & " is not a valid URL")
        End If

        ' GetTempFileName creates an empty .tmp file. The download goes to the same name with the
        ' URL's extension, e.g. tmp1A2.xlsb, so callers can still branch on the extension.
        Dim tempLocalFile = Path.GetTempFileName
        Dim tempXLFile = Path.ChangeExtension(tempLocalFile, Path.GetExtension(pURL))


        Using downloader As New Net.WebClient
            Try
                downloader.DownloadFile(pURL, tempXLFile)
            Catch ex As Exception

                ' Any download failure gives "" rather than an exception.
                Return ""
            End Try
        End Using

        Return tempXLFile
    End Function

    Public Shared Function ReplaceOrigFileWithOther(origName As String, xlsmFile As String) As Boolean
        ' The original is not deleted first: SaveAs writes over it only once the other file has
        ' opened, so if a step fails the original is left at origName.
        Dim wb As Excel.Workbook
        Dim xlApp As Excel.Application = Nothing
        Try
            xlApp = New Excel.Application
            ' With alerts off, SaveAs replaces the existing file without asking.
            xlApp.DisplayAlerts = False
            wb = xlApp.Workbooks.Open(xlsmFile)
            Dim origExt As String = Path.GetExtension(origName)
            ' The match is case-sensitive, so ".XLSM" falls into the Else branch.
            Select Case origExt
                Case ".xlsm"
                    wb.SaveAs(origName, XlFileFormat.xlOpenXMLWorkbookMacroEnabled) 'as xlsm
                Case ".xlsx"
                    wb.SaveAs(origName, XlFileFormat.xlWorkbookDefault) 'as xlsx
                Case ".xlsb"
                    wb.SaveAs(origName, XlFileFormat.xlExcel12) 'as xlsb
                Case Else
                    ' Only COMException is caught below, so this exception reaches the caller.
                    Throw New InvalidOperationException("Bad file extension for " & origName)
            End Select

        Catch ex As Runtime.InteropServices.COMException

            Return False
        Finally
            ' Runs after both success and failure, so the hidden instance is always told to quit.
            If wb IsNot Nothing Then wb.Close(False)
            If xlApp IsNot Nothing Then xlApp.Quit()
        End Try

        Return True

    End Function


End Class

Imports NetOffice.ExcelApi
Imports FenbeRo

''' <summary>
''' Excel members that only some Excel versions have, reached late-bound so that a version without
''' them fails here, in one place, and not where they are used.
''' </summary>
Public NotInheritable Class ExcelRiskyFunctions

    ''' <summary>
    ''' AutoSave exists only in Excel for Microsoft 365, for files kept on OneDrive or SharePoint.
    ''' Returns False, and leaves the book as it was, where it can't be set.
    ''' </summary>
    Public Shared Function TrySetAutoSave(pBook As Workbook, autoSaveOn As Boolean) As Boolean
        If pBook Is Nothing Then Return False
        Try
            Dim lateBoundBook As Object = pBook
            lateBoundBook.AutoSaveOn = autoSaveOn
            Return True
        Catch ex As Exception
            Telemetry.SubmitIssue("Could not set AutoSave to " & autoSaveOn.ToString & ": " & ex.Message, Nothing)
            Return False
        End Try
    End Function

End Class

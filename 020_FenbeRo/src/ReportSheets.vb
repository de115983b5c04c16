Imports System.Diagnostics.CodeAnalysis

Public Class ReportSheets
    Inherits Dictionary(Of IReport, Dictionary(Of MMElements, WorksheetExtended))

    ''' <summary>
    ''' A duplicate report raises CalmetoReportException with its title instead of Dictionary's own
    ''' error.
    ''' </summary>
    Friend Overloads Sub Add(key As IReport, elemsAndSheet As Dictionary(Of MMElements, WorksheetExtended))
        If ContainsKey(key) Then Throw New CalmetoReportException(key.Title)
        MyBase.Add(key, elemsAndSheet)
    End Sub
End Class

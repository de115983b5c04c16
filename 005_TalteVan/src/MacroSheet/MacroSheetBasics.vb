' Closes the workbook shown in a workbook view under the view's lock, and does nothing when no
' workbook is open.
Imports TalteVan.Helper

Namespace MacroSheet
Friend NotInheritable Class MacroSheetBasics
    Private Sub New()
    End Sub

    Friend Shared Sub CloseActiveSheet(activeWorkbookView As SpreadsheetGear.Windows.Forms.WorkbookView)
        'Close active workbook
        If activeWorkbookView.ActiveWorkbook IsNot Nothing Then
            activeWorkbookView.GetLock()
            activeWorkbookView.ActiveWorkbook.Close()
            activeWorkbookView.ReleaseLock()
        End If
    End Sub
End Class
End Namespace

' Runs a command named by a macro sheet data row. Only REBUILD is recognized, and it
' force-rebuilds the active model; any other name logs a warning with the row number.
Imports TalteVan.MacroSheet.IO

Namespace MacroSheet
Friend NotInheritable Class MacroSheetCommands

    Private Sub New()
    End Sub

    'Execute a swx command by the value from MS
    Friend Shared Sub ExecuteSwxCommand(data As MacroSheetDataRow)
        ' Upper-casing makes the match case-insensitive, so "rebuild" also triggers it.
        Dim formattedObjectName As String = data.ObjectName.ToUpper()

        If formattedObjectName = "REBUILD" Then
            CType(MacroSheetMain.GetInstance.GetActiveModelDoc(), SolidWorks.Interop.sldworks.IModelDoc2).ForceRebuild3(False)
        Else
            MacroSheetLog.WriteLogMessage(My.Resources.Languages.Language.Warning_SwCommandUnknown, NLog.LogLevel.Warn, data.RowNumber)
        End If
    End Sub
End Class
End Namespace

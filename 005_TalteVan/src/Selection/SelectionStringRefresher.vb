Imports NLog
Imports SpreadsheetGear
Imports TalteVan.MacroSheet
Imports TalteVan.MacroSheet.IO
Imports TalteVan.MacroSheet.IO.Reader

Namespace Selection.Refresher
''' <summary>
''' Checks a sheet's rows against the active model before its values are applied: the rows are read
''' again (which builds each row's component selection string from the current model tree) and
''' every row whose object cannot be found in the model is logged with its row number.
''' </summary>
Public MustInherit Class SelectionStringRefresherBase
    ''' <summary>False when there is no sheet or model, or the rows cannot be read.</summary>
    Public Function Refresh(workbook As IWorkbook) As Boolean
        Dim model = MacroSheetMain.GetInstance().GetActiveModelDoc()
        If workbook Is Nothing OrElse model Is Nothing Then Return False
        Dim rows As IList(Of MacroSheetDataRow)
        Try
            rows = New MacroSheetReader(workbook).ReadExcelDataRows()
        Catch ex As Exception
            MacroSheetLog.WriteLogMessage(My.Resources.Languages.Language.Error_SettingSwxValuesFailed, LogLevel.Error, 0, ex)
            Return False
        End Try
        For Each row In rows
            If Not String.Equals(row.ObjectType, MacroSheetConstants.MsSelectionTypeCommand, StringComparison.OrdinalIgnoreCase) AndAlso Not CanFind(row) Then
                MacroSheetLog.WriteLogMessage(String.Format(My.Resources.Languages.Language.Error_ElementCouldNotBeSelected, row.ObjectName), LogLevel.Warn, row.RowNumber)
            End If
            model.ClearSelection2(True)
        Next
        Return True
    End Function

    Protected MustOverride Function CanFind(row As MacroSheetDataRow) As Boolean
End Class

''' <summary>In an assembly a row is found when its object or its component can be selected.</summary>
Public Class AssemblySelectionStringRefresher
    Inherits SelectionStringRefresherBase

    Protected Overrides Function CanFind(row As MacroSheetDataRow) As Boolean
        Return SwxElemementSelector.GetInstance().SelectInSwx(row) OrElse
            MacroSheetMain.GetInstance().GetActiveModelDoc().Extension.SelectByID2(row.ComponentSelectionString, MacroSheetConstants.SelectByIdComponent, 0, 0, 0, False, 0, Nothing, 0)
    End Function
End Class

''' <summary>In a part a row is found when its object can be selected (or read as a parameter).</summary>
Public Class PartSelectionStringRefresher
    Inherits SelectionStringRefresherBase

    Protected Overrides Function CanFind(row As MacroSheetDataRow) As Boolean
        Return MacroSheetMain.GetInstance().GetActiveModelDoc().Parameter(row.ObjectName) IsNot Nothing OrElse SwxElemementSelector.GetInstance().SelectInSwx(row)
    End Function
End Class
End Namespace

' Reads the variables table on the second worksheet into MacroSheetDataRow objects.
' ReadExcelDataRows finds the table's end under the workbook set lock, then reads each row from 2
' onward and keeps only complete rows. ReadExcelDataRow copies columns A to E and classifies the
' row. For complete rows it also asks for a component selection string, from a builder chosen by
' the active document type.
Imports TalteVan.MacroSheet.IO.Reader
Imports SpreadsheetGear
Imports TalteVan.SwxCommon.ComponentSelectionStrings

Namespace MacroSheet.IO.Reader
Public Class MacroSheetReader
    Implements IMacroSheetReader

    Private ReadOnly _activeWorkbook As IWorkbook
    
    ''' <summary>
    ''' Taken once from the active model's feature tree and reused for every later assembly row this
    ''' reader reads.
    ''' </summary>
    Private _rootNode As SolidWorks.Interop.sldworks.TreeControlItem
    Public Sub New(adminWorkbook As IWorkbook)
        _activeWorkbook = adminWorkbook
    End Sub

    Public Function ReadExcelDataRow(rowNumber As UShort) As MacroSheetDataRow
        Dim selectionStringGetter As IComponentSelectionString
        If MacroSheetMain.GetInstance().ActiveDocumentType = SolidWorks.Interop.swconst.swDocumentTypes_e.swDocASSEMBLY Then
            If _rootNode Is Nothing Then
                _rootNode =
                    MacroSheetMain.GetInstance().GetActiveModelDoc().FeatureManager.GetFeatureTreeRootItem()
            End If

            selectionStringGetter = New AssemblyComponentSelectionString(_rootNode)
        Else
            selectionStringGetter = New PartComponentSelectionString()
        End If


        ' Held through the cell reads and the selection-string call, and released in Finally even
        ' if that call throws.
        _activeWorkbook.WorkbookSet.GetLock()

        Dim dataRow As MacroSheetDataRow = New MacroSheetDataRow()

        ' SpreadsheetGear worksheet indexes are zero-based, so index 1 is the second sheet.
        Dim variables = _activeWorkbook.Worksheets(1)

        dataRow.RowNumber = rowNumber
        dataRow.ObjectName = variables.Range("A" & rowNumber).Value
        dataRow.ObjectType = variables.Range("B" & rowNumber).Value
        dataRow.ObjectValue = variables.Range("C" & rowNumber).Value
        dataRow.ObjectReadOnlyValue = variables.Range("D" & rowNumber).Value
        dataRow.ObjectValueType = variables.Range("E" & rowNumber).Value

        Try
            ' A row with a type but no name matches no branch and keeps the default DataRowType,
            ' Empty.
            If String.IsNullOrEmpty(dataRow.ObjectName) And String.IsNullOrEmpty(dataRow.ObjectType) Then
                dataRow.DataRowType = MacroSheetDataRow.ExcelDataRowType.Empty
            ElseIf Not String.IsNullOrEmpty(dataRow.ObjectName) And String.IsNullOrEmpty(dataRow.ObjectType) Then
                dataRow.DataRowType = MacroSheetDataRow.ExcelDataRowType.Header
            ElseIf Not String.IsNullOrEmpty(dataRow.ObjectName) And Not String.IsNullOrEmpty(dataRow.ObjectType) Then
                dataRow.DataRowType = MacroSheetDataRow.ExcelDataRowType.Complete
                dataRow.ComponentSelectionString = selectionStringGetter.GetComponentSelectionStringFromDataRow(dataRow)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            _activeWorkbook.WorkbookSet.ReleaseLock()
        End Try

        Return dataRow
    End Function

    Public Function ReadExcelDataRows() As IList(Of MacroSheetDataRow) Implements IMacroSheetReader.ReadExcelDataRows
        Dim result As IList(Of MacroSheetDataRow) = New List(Of MacroSheetDataRow)
        ' Die von ExcelTicket übergebene Box ist schon gelocked, wenn man versucht noch einmal zu locken kommt ein 
        ' IllegalState...
        _activeWorkbook.WorkbookSet.GetLock()
        Dim emptyRow = MacroSheetHandlingBasics.GetEmptyRowFromVariablesSheet(_activeWorkbook.Worksheets(1))
        ' Released before the loop because ReadExcelDataRow takes the lock again for each row.
        _activeWorkbook.WorkbookSet.ReleaseLock()

        ' emptyRow is the first empty row, so it is read too but dropped as Empty. For example,
        ' data in rows 2 to 5 gives emptyRow 6.
        For row As UShort = 2 To emptyRow
            Dim currentRow = Me.ReadExcelDataRow(row)
            If currentRow.DataRowType = MacroSheetDataRow.ExcelDataRowType.Complete Then
                result.Add(currentRow)
            End If
        Next

        Return result
    End Function
End Class
End Namespace

' Lets the user pick which cells of the first worksheet count as input cells, keeping the list in
' a list box and persisting it to column A of the sheet at InputCellsSheetIndex. Shown loads the
' addresses from A2 downward until the first empty cell, the add and remove buttons edit the list
' and recolour the cell, and OK rewrites the stored column from the list. Every workbook access
' takes the workbook set lock first and releases it afterwards.
Imports SpreadsheetGear
Imports SpreadsheetGear.Windows.Forms
Imports TalteVan.SwxCommon

Namespace Forms
Public Class WritableCellsDialog

    Private ReadOnly _aWorkbookView As WorkbookView

    Public Sub New(workbookView As WorkbookView)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        Me.Text = My.Resources.Languages.Language.Dlg_WritableCellsDialog_Header

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        _aWorkbookView = workbookView
    End Sub

    Private Sub FieldsToWrite_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Row 1 is skipped; stored addresses start at A2.
        Dim counter = 2
        With _aWorkbookView.ActiveWorkbook
            .WorkbookSet.GetLock()
            Try
                While .Worksheets(SwxCustomProperties.InputCellsSheetIndex).Range("A" & counter).Value <> ""
                    lbxCells.Items.Add(.Worksheets(SwxCustomProperties.InputCellsSheetIndex).Range("A" & counter).Value)
                    counter += 1
                End While
            Catch ex As Exception
                Diagnostics.Debugger.Break()
            End Try

            .WorkbookSet.ReleaseLock()
        End With
    End Sub


    Private Sub EditInputCells(addCell As Boolean)
        _aWorkbookView.ActiveWorkbookSet.GetLock()
        ' Cells can only be marked while the first worksheet is active, since addresses are taken
        ' from the active cell but coloured on Worksheets(0).
        If _aWorkbookView.ActiveSheet.Index = 0 Then
            ' Absolute markers are stripped, so "$B$3" becomes "B3", the form used in the list and
            ' in column A.
            Dim adressString = _aWorkbookView.ActiveCell.Address.Replace("$", "")
            If addCell Then
                'Add Cell
                lbxCells.Items.Add(adressString)
                ' Marks the added cell with a LawnGreen fill on the first worksheet.
                _aWorkbookView.ActiveWorkbook.Worksheets(0).Cells(adressString).Interior.Color = Colors.LawnGreen
            Else
                'Remove Cell
                If lbxCells.SelectedItem IsNot Nothing Then
                    Dim removedAddress = lbxCells.SelectedItem.ToString()
                    lbxCells.Items.Remove(lbxCells.SelectedItem)
                    ' This clears the fill of the removed entry's cell.
                    _aWorkbookView.ActiveWorkbook.Worksheets(0).Cells(removedAddress).Interior.Color = Colors.Transparent
                End If
            End If
        Else
            MessageBox.Show(My.Resources.Languages.Language.Info_SwitchToInputTable,
                            My.Resources.Languages.Language.Info_SwitchToInputTable_Header,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        _aWorkbookView.ActiveWorkbookSet.ReleaseLock()
    End Sub

    Private Sub btnRemoveCell_Click(sender As Object, e As EventArgs) Handles btnRemoveCell.Click
        EditInputCells(False)
    End Sub

    Private Sub btnAddCell_Click(sender As Object, e As EventArgs) Handles btnAddCell.Click
        EditInputCells(True)
    End Sub

    Private Sub lbxCells_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lbxCells.MouseClick
        If lbxCells.SelectedItem IsNot Nothing Then
            _aWorkbookView.ActiveWorkbook.WorkbookSet.GetLock()
            ' Selecting a list entry selects the matching range on the first worksheet.
            _aWorkbookView.ActiveWorkbook.Worksheets(0).Range(lbxCells.SelectedItem.ToString()).Select()
            _aWorkbookView.ActiveWorkbook.WorkbookSet.ReleaseLock()
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim Counter = 2
        With _aWorkbookView.ActiveWorkbook
            .WorkbookSet.GetLock()
            ' Old entries are cleared first so that a shorter list leaves no stale rows: with
            ' three stored and two listed, A4 would otherwise survive.
            While .Worksheets(SwxCustomProperties.InputCellsSheetIndex).Range("A" & Counter).Value <> ""
                .Worksheets(SwxCustomProperties.InputCellsSheetIndex).Range("A" & Counter).Value = ""
                Counter += 1
            End While

            For i = 0 To lbxCells.Items.Count - 1
                ' Item i goes to row i + 2, so items "B3" and "C5" land in A2 and A3.
                .Worksheets(SwxCustomProperties.InputCellsSheetIndex).Range("A" & i + 2).Value = lbxCells.Items(i)
            Next

            .WorkbookSet.ReleaseLock()
        End With

        Me.Close()
    End Sub

End Class
End Namespace

Imports SpreadsheetGear

Namespace MacroSheet.IO
Friend NotInheritable Class MacroSheetHandlingBasics

    Private Sub New()
        ' This class cannot be instantiated.
    End Sub

    ''' <summary>
    ''' The Variables enclose a condition to find the first empty row: If within three consecutive rows no variable name and no variable type is
    ''' yielded, the first empty row is found. The three rows are neccessary since most of the time there are two
    ''' non-adjacent single deleted rows which are followed by the two empty rows to discover in total.
    ''' </summary>
    ''' <param name="variablesTable">The according worksheet.</param>
    ''' <returns>The row where the variables table starts is determined by the first empty row in the variables table.</returns>
    Friend Shared Function GetEmptyRowFromVariablesSheet(ByVal variablesTable As IWorksheet) As Integer
        ' Row 1 is the header, so scanning starts at row 2.
        Dim rowCounter = 2
        Dim numberOfConsecutiveEmptyRows As Integer = 3
        Do While numberOfConsecutiveEmptyRows <> 0
            Dim varName As String = variablesTable.Range("A" & rowCounter).Value
            Dim varType As String = variablesTable.Range("B" & rowCounter).Value

            ' Blank means both name and type are empty. One or two blank rows reset the count when
            ' a filled row follows.
            If String.IsNullOrEmpty(varName) And String.IsNullOrEmpty(varType) Then
                numberOfConsecutiveEmptyRows -= 1
            Else
                numberOfConsecutiveEmptyRows = 3
            End If
            rowCounter += 1
        Loop
        ' The result is the first of the three blank rows. For example, if rows 2 to 5 are filled
        ' and rows 6 to 8 are blank, the loop ends at 9 and returns 6. A sheet with no variables
        ' returns 2.
        _emptyRowNumber = rowCounter - 3
        Return _emptyRowNumber
    End Function

    ''' <summary>
    ''' Overwritten by every call to GetEmptyRowFromVariablesSheet. It holds the result for
    ''' whichever sheet was scanned last.
    ''' </summary>
    Private Shared _emptyRowNumber As Integer
    ''' <summary>
    ''' This property represents the first empty row within the variables table. It should not be confused with the
    ''' method <seealso cref="GetEmptyRowFromVariablesSheet"/> which may return different values depending on its parameter.
    ''' </summary>
    ''' <value>
    ''' The first empty row within the variables table.
    ''' </value>
    ''' <returns>
    ''' <see cref="Integer"/> - The first empty row within the variables table.
    ''' </returns>
    Friend Shared ReadOnly Property EmptyRowNumber As Integer
        Get
            Return _emptyRowNumber
        End Get
    End Property
End Class
End Namespace

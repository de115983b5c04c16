Imports NetOffice.ExcelApi
Imports NetOffice.ExcelApi.Enums

Partial Public Class ColumnFinder
  ''' <summary>
  ''' The units of a row stand in the first filled cell right of its label, and are text where the
  ''' periods hold numbers. The column found most often wins; 0 when no row has units.
  ''' </summary>
  Private Shared Function findUnitsColumn(rangeToScan As Range, labelColumn As Integer) As Integer
    If labelColumn < 1 Then Return 0
    Dim columnCounters As New Dictionary(Of Integer, Integer)
    For row = 0 To rangeToScan.Rows.Count - 1
      If rangeToScan.Cells(row + 1, labelColumn).Value Is Nothing Then Continue For
      Dim candidate As Range = rangeToScan.Cells(row + 1, labelColumn + 1)
      If candidate.Value Is Nothing Then candidate = candidate.End(XlDirection.xlToRight)
      If TypeOf candidate.Value Is String Then
        Dim currentCol As Integer = candidate.Column
        If columnCounters.ContainsKey(currentCol) Then
          columnCounters(currentCol) += 1
        Else
          columnCounters.Add(currentCol, 1)
        End If
      End If
    Next
    If columnCounters.Count = 0 Then Return 0
    Return columnCounters.OrderByDescending(Function(kvp) kvp.Value).First().Key
  End Function
End Class

Imports NetOffice.ExcelApi
Imports NetOffice.ExcelApi.Enums

Partial Public Class ColumnFinder
  Private _rangeToScan As Range
  Private _labelColumn As Integer
  Private _firstTimeColumn As Integer
  Private _constantsColumn As Integer
  Private _unitsColumn As Integer
  Sub New(RangeToScan As Range)
    If RangeToScan Is Nothing Then Throw New ArgumentNullException("RangeToScan")
    ' EntireRow makes column 1 below mean sheet column A, whatever columns the caller passed.
    _rangeToScan = RangeToScan.EntireRow
  End Sub
  Sub GuessColumns()
    _labelColumn = findLabelColumn(_rangeToScan)
    ' Takes _labelColumn, so must run after findLabelColumn.
    _unitsColumn = findUnitsColumn(_rangeToScan, _labelColumn)
  End Sub

  Private Shared Function findLabelColumn(rangeToScan As Range) As Integer
    Dim columnCounters As New Dictionary(Of Integer, Integer)
    Dim currentCol As Integer
    For row = 0 To rangeToScan.Rows.Count - 1
      ' From an empty column A this lands on the row's first filled cell; a fully empty row lands
      ' on the sheet's last column and is skipped.
      currentCol = rangeToScan.Cells(row + 1, 1).End(XlDirection.xlToRight).Column
      If rangeToScan.Cells(row + 1, currentCol).Value Is Nothing AndAlso rangeToScan.Cells(row + 1, 1).Value Is Nothing Then Continue For
      If columnCounters.ContainsKey(currentCol) Then
        columnCounters(currentCol) += 1
      Else
        columnCounters.Add(currentCol, 1)
      End If
    Next
    'then we find whichever one is found the most: that's going to be our guess.
    Dim highestColumnFound As Integer = 0
    Dim highestColumnCounter As Integer = 0
    For Each kvp In columnCounters
      ' Strict greater-than keeps the first column enumerated on ties; with no rows, 0 is
      ' returned.
      If kvp.Value > highestColumnCounter Then
        highestColumnCounter = kvp.Value
        highestColumnFound = kvp.Key
      End If
    Next
    Return highestColumnFound
  End Function

  Public ReadOnly Property LabelColumn As Integer
    Get
      Return _labelColumn
    End Get
  End Property

  Public ReadOnly Property FirstTimeColumn As Integer
    Get
      Return _firstTimeColumn
    End Get
  End Property

  Public ReadOnly Property UnitsColumn As Integer
    Get
      Return _unitsColumn
    End Get
  End Property

  Public ReadOnly Property ConstantsColumn As Integer
    Get
      Return _constantsColumn
    End Get
  End Property
End Class

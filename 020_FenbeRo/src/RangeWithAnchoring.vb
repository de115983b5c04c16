' Pairs a range with a destination sheet name and absolute-reference flags so it can render its
' address text through ExcelLocationHelper. Multiple-area ranges render as comma-joined area
' addresses, and Offset returns a shifted copy that keeps the same sheet and anchoring.
Imports System.Text
Imports SpreadsheetGear

Friend Class RangeWithAnchoring
    Public ReadOnly Property Range As IRange
    Public ReadOnly Property DestinationSheet As String
    Public ReadOnly Property RowAbsolute As Boolean
    Public ReadOnly Property ColumnAbsolute As Boolean
    Public ReadOnly Property SameCellWithColon As Boolean
    
    ''' <summary>
    ''' Passing Nothing for columnAbsolute turns on SameCellWithColon and leaves ColumnAbsolute
    ''' False. Passing any value turns that mode off.
    ''' </summary>
    Public Sub New(range As IRange, destinationSheet As String, rowAbsolute As Boolean, columnAbsolute? As Boolean)
        Me.Range = range
        Me.DestinationSheet = destinationSheet
        Me.RowAbsolute = rowAbsolute
        If (columnAbsolute.HasValue) Then
            Me.ColumnAbsolute = columnAbsolute.Value
            Me.SameCellWithColon = False
        Else
            Me.SameCellWithColon = True
        End If
    End Sub

    ''' <summary>
    ''' Each area is rendered separately with the same sheet and flags, and the results are joined
    ''' with commas and no spaces.
    ''' </summary>
    Public Function Address() As String
        Dim result As New StringBuilder
        If Me.Range.AreaCount = 1 Then
            result.Append(ExcelLocationHelper.ExcelAddressOf(Me.Range, Me.DestinationSheet, Me.RowAbsolute, Me.ColumnAbsolute, Me.SameCellWithColon))
        Else
            For i = 0 To Me.Range.AreaCount - 1
                If i = 0 Then
                    result.Append(ExcelLocationHelper.ExcelAddressOf(Me.Range.Areas(0), Me.DestinationSheet, Me.RowAbsolute, Me.ColumnAbsolute, Me.SameCellWithColon))
                Else
                    result.Append(",").Append(ExcelLocationHelper.ExcelAddressOf(Me.Range.Areas(i), Me.DestinationSheet, Me.RowAbsolute, Me.ColumnAbsolute, Me.SameCellWithColon))
                End If
            Next
        End If
        Return result.ToString
    End Function

    Friend Function Offset(rowOffset As Integer, columnOffset As Integer) As RangeWithAnchoring
        ' Passes Nothing back when SameCellWithColon is set, so the shifted copy keeps that mode
        ' instead of fixing ColumnAbsolute.
        Return New RangeWithAnchoring(Me.Range.Offset(rowOffset, columnOffset), Me.DestinationSheet, Me.RowAbsolute, If(Me.SameCellWithColon, New Boolean?, Me.ColumnAbsolute))
    End Function
End Class

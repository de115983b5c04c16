' Provides a list of ranges, each flagged as constant or not, for building sums of the rows above.
' SumToLastHeader limits the list to ranges below the last header row. AllConstant is True when
' every entry is constant, including when the list is empty.
Imports SpreadsheetGear

Friend Class SumOfAboveRanges
    Inherits List(Of RangeAndIsConstant)
    Public ReadOnly Property AllConstant As Boolean
        Get
            Return Me.All(Function(r) r.IsConstant)
        End Get
    End Property

    Public Property LastHeader As RangeAndIsConstant
    Public Function SumToLastHeader() As SumOfAboveRanges
        Dim ret As New SumOfAboveRanges
        If LastHeader Is Nothing Then
            ' Returns this same list, not a copy, when no header is set.
            Return Me
        Else
            Dim maxRow = LastHeader.Range.Row
            For i = 0 To Me.Count - 1
                Dim thisR = Me(i)
                ' Only rows strictly below the header are kept. For example, with the header on
                ' row 12, ranges on rows 5, 13 and 20 give 13 and 20.
                If thisR.Range.Row > maxRow Then
                    ret.Add(thisR)
                End If
            Next
            Return ret
        End If
    End Function

End Class

Friend Class RangeAndIsConstant
    Public Sub New(range As IRange, isConstant As Boolean)
        If range Is Nothing Then
            Throw New ArgumentNullException(NameOf(range))
        End If
        _Range = range
        _IsConstant = isConstant
    End Sub

    Public ReadOnly Property Range As IRange
    Public ReadOnly Property IsConstant As Boolean
End Class

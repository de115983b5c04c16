' Pairs a SpreadsheetGear range with a positive integer compression factor that defaults to 1; the
' range is stored as given, while the factor is checked when set.
Option Strict On
Imports SpreadsheetGear
Public Class PeriodNumber
    Private _whereInExcel As IRange
    Private _compressionComparedToMostGranular As Integer = 1
    Public Property CompressionComparedToMostGranular As Integer
        Get
            Return _compressionComparedToMostGranular
        End Get
        Set(value As Integer)
            ' Zero or negative values throw before the stored factor changes, so the factor stays
            ' at least 1.
            If value < 1 Then Throw New ArgumentOutOfRangeException
            _compressionComparedToMostGranular = value
        End Set
    End Property
    Public Property WhereInExcel As IRange
        Get
            Return _whereInExcel
        End Get
        Set(value As IRange)
            _whereInExcel = value
        End Set
    End Property
End Class

''' <summary>
''' One time step of a report together with the basis on which its periods end (for example a
''' year ending at the financial year end). A report can be shown at several such pairs.
''' </summary>
Public Class TimeStepPeriodEndBasisPair
    Public ReadOnly Property TimeStep As timeStep
    Public ReadOnly Property YearEnd As PeriodEndBasis

    Public Sub New(timeStep As timeStep, yearEnd As PeriodEndBasis)
        Me.TimeStep = timeStep
        Me.YearEnd = yearEnd
    End Sub
End Class

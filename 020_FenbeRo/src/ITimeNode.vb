''' <summary>
''' Declares a time-axis node holding the start date, period count, time step and year-end settings
''' for one TimeAxis; EndDate is read-only, and EndOfPeriodX and StartOfPeriodX map an Integer
''' period to a Date.
''' </summary>
Public Interface ITimeNode
    Inherits INode

    Sub RestoreLinks()
    Function EndOfPeriodX(period As Integer) As Date
    Function StartOfPeriodX(period As Integer) As Date
    Function CompressionFactor(timeStep As timeStep) As Integer

#Region "Properties"
    Property NumberOfPeriods() As Integer
    Property StartDate() As Date
    ReadOnly Property EndDate() As Date

    Property TimeStep() As timeStep
    Property YearEndBasis() As PeriodEndBasis
    Property YearEndMonth() As Integer

    Property Axis() As TimeAxis
    ReadOnly Property MonthsPerPeriod As Integer
    Property ForceUpdate As Long

    ReadOnly Property IsMoreGranularThanMonthly As Boolean
#End Region

End Interface

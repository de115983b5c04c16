''' <summary>
''' Converts time steps into months per period, display labels and period counts between dates.
''' NumberOfPeriods extends the end date by one day and then relies on Diffs. MonthsPerPeriodForStep
''' and PeriodFromMonths each map a step to a fixed number of months. Every method throws for steps
''' it does not handle.
''' </summary>
Public Class TimeIntervalHelper

    ''' <summary>
    ''' Day-scale and Custom steps have no fixed length in months, so they return 0 instead of
    ''' throwing. Minute, Unknown and the hybrid steps fall to Case Else and throw.
    ''' </summary>
    Public Shared Function MonthsPerPeriodForStep(tStep As timeStep) As Integer
        Select Case tStep
            Case timeStep.Hour, timeStep.Day, timeStep.Week, timeStep.Custom
                Return 0
            Case timeStep.Month
                Return 1
            Case timeStep.Quarter
                Return 3
            Case timeStep.SemiAnnual
                Return 6
            Case timeStep.Year
                Return 12
            Case Else
                Throw (New NotImplementedException)
        End Select
    End Function
    ''' <summary>
    ''' When ly is True, the method returns adverb labels such as "Mthly" instead of plain nouns.
    ''' The quarterly, semi-annual and annual labels come from the ModelMakerOptions report
    ''' suffixes.
    ''' </summary>
    Shared Function AsString([step] As timeStep, ly As Boolean) As String
        If ly Then
            Return asStringLy([step])
        Else
            Return asStringNormal([step])
        End If
    End Function

    ''' <summary>
    ''' Custom has no case here, so it throws ArgumentOutOfRangeException, as any other unlisted
    ''' step does.
    ''' </summary>
    Private Shared Function asStringNormal([step] As timeStep)
        Select Case [step]
            Case timeStep.Day
                Return "Day"
            Case timeStep.Hour
                Return "Hour"
            Case timeStep.Minute
                Return "Minute"
            Case timeStep.Month
                Return "Month"
            Case timeStep.Quarter
                Return "Quarter"
            Case timeStep.SemiAnnual
                Return "SemiAnnual"
            Case timeStep.Week
                Return "Week"
            Case timeStep.Unknown
                Return "Unknown"
            Case timeStep.Year
                Return "Year"
            Case timeStep.MonthQuarterHybrid
                Return "Month then quarter"
            Case timeStep.MonthSemiAnnualHybrid
                Return "Month then half year"
            Case timeStep.MonthYearHybrid
                Return "Month then year"
            Case timeStep.QuarterYearHybrid
                Return "Quarter then year"
            Case timeStep.QuarterSemiAnnualHybrid
                Return "Quarter then half year"
            Case timeStep.SemiAnnualYearHybrid
                Return "Half year then year"
            Case Else
                Throw New ArgumentOutOfRangeException
        End Select
    End Function
    ''' <summary>
    ''' Covers the same steps as asStringNormal, so Custom throws here too.
    ''' </summary>
    Private Shared Function asStringLy([step] As timeStep) As String
        Select Case [step]
            Case timeStep.Day
                Return "Dly"
            Case timeStep.Hour
                Return "Hrly"
            Case timeStep.Minute
                Return "By Minute"
            Case timeStep.Month
                Return "Mthly"
            Case timeStep.Quarter
                Return ModelMakerOptions.ReportSuffixQuarterly
            Case timeStep.SemiAnnual
                Return ModelMakerOptions.ReportSuffixSemiAnnual
            Case timeStep.Week
                Return "Wkly"
            Case timeStep.Unknown
                Return "Unknown"
            Case timeStep.Year
                Return ModelMakerOptions.ReportSuffixAnnual
            Case timeStep.MonthQuarterHybrid
                Return "Monthly then quarterly"
            Case timeStep.MonthSemiAnnualHybrid
                Return "Monthly then half yearly"
            Case timeStep.MonthYearHybrid
                Return "Monthly then yearly"
            Case timeStep.QuarterYearHybrid
                Return "Quarterly then yearly"
            Case timeStep.QuarterSemiAnnualHybrid
                Return "Quarterly then half yearly"
            Case timeStep.SemiAnnualYearHybrid
                Return "Half yearly then yearly"
            Case Else
                Throw New ArgumentOutOfRangeException
        End Select
    End Function
    ''' <summary>
    ''' For every step, the end date is moved one day later so that an inclusive end date
    ''' completes its last period. For example, 1 Jan to 31 Dec with Year becomes 1 Jan to 1 Jan of
    ''' the next year, which gives 1 rather than 0, and 1 Jan to 10 Jan with Day gives 10. Hour and
    ''' Minute throw.
    ''' </summary>
    Shared Function NumberOfPeriods(startDate As Date, endDate As Date, timeUnit As timeStep) As Integer
        Select Case timeUnit
            Case timeStep.Day, timeStep.Week, timeStep.Quarter, timeStep.Month, timeStep.Year, timeStep.SemiAnnual
                ' The Long from Diffs is narrowed to Integer. For example, 1 Jan to 31 Mar with
                ' Quarter becomes 1 Jan to 1 Apr, which crosses one quarter boundary and gives 1.
                ' Custom and the hybrid steps throw.
                Return Diffs(startDate, DateAdd(DateInterval.Day, 1, endDate), timeUnit)
            Case Else
                Throw New NotImplementedException(timeUnit.ToString & " is not a valid time step")
        End Select
    End Function
    ''' <summary>
    ''' DateDiff counts calendar boundaries crossed, not time elapsed. Month from 31 Jan to 1 Feb
    ''' gives 1, and Year from 31 Dec to 1 Jan gives 1.
    ''' </summary>
    Shared Function Diffs(FirstDate As Date, SecondDate As Date, [step] As timeStep) As Long
        Select Case [step]
            Case timeStep.Day
                Return DateDiff(DateInterval.Day, FirstDate, SecondDate)
            Case timeStep.Hour
                Return DateDiff(DateInterval.Hour, FirstDate, SecondDate)
            Case timeStep.Minute
                Return DateDiff(DateInterval.Minute, FirstDate, SecondDate)
            Case timeStep.Month
                Return DateDiff(DateInterval.Month, FirstDate, SecondDate)
            Case timeStep.Quarter
                Return DateDiff(DateInterval.Quarter, FirstDate, SecondDate)
            Case timeStep.SemiAnnual
                ' Integer division counts whole half-years only. So 3 quarters gives 1 half-year,
                ' and 1 quarter gives 0.
                Return DateDiff(DateInterval.Quarter, FirstDate, SecondDate) \ 2
            Case timeStep.Week
                ' Uses / rather than \, so the result is rounded when converted to Long instead of
                ' truncated. 10 days gives about 1.43 and so 1, while 11 days gives about 1.57 and
                ' so 2.
                Return DateDiff(DateInterval.Day, FirstDate, SecondDate) / 7
            Case timeStep.Year
                Return DateDiff(DateInterval.Year, FirstDate, SecondDate)
            Case Else
                Throw New ArgumentOutOfRangeException
        End Select
    End Function
    ''' <summary>
    ''' Rounds up to whole periods. 7 months as Quarter gives 7 / 3, about 2.33, which rounds up to
    ''' 3, and 0 months gives 0. Only Month, Quarter, SemiAnnual and Year are accepted.
    ''' </summary>
    Public Shared Function PeriodFromMonths(noOfMonths As Long, periodChosen As timeStep) As Integer
        Dim monthsPerPeriod As Integer
        Select Case periodChosen
            Case timeStep.Month
                monthsPerPeriod = 1
            Case timeStep.Quarter
                monthsPerPeriod = 3
            Case timeStep.SemiAnnual
                monthsPerPeriod = 6
            Case timeStep.Year
                monthsPerPeriod = 12
            Case Else
                Throw New InvalidOperationException("Cannot process time period " & periodChosen.ToString)
        End Select
        Return Math.Ceiling(noOfMonths / monthsPerPeriod)
    End Function
End Class

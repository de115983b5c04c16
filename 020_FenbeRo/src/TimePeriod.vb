' Describes a model timeline by start date, end date, step unit and year-end basis, steps dates
' forward one period at a time, and ranks step units by coarseness. HybridTimePeriod switches from
' a finer step to a coarser one at a boundary date. It overrides stepping and period counting to
' use each part's own step, while the base step field holds a combined hybrid value. Shared
' helpers build spreadsheet period-start formulas and recognise built-in time variables. A shared
' registry maps compression pairs to alternate start-date variable names and falls back to the
' primary start date; its entries last until ResetAlternateStartDates is called.
Option Strict On
Imports System.Globalization

''' <summary>
''' A timeline whose first part, up to _endDateFirstpart, steps by a finer unit and whose remainder
''' steps by a coarser one; base members that read the step field see the combined hybrid value.
''' </summary>
Public Class HybridTimePeriod
    Inherits TimePeriod
    ''' <summary>
    ''' Boundary date: NextPeriod uses the first-part step only for dates strictly before it, and
    ''' the second part is counted from the day after it.
    ''' </summary>
    Private _endDateFirstpart As Date
    Private _timeStepFirstPart As timeStep
    Private _timeStepSecondPart As timeStep

    Public Overrides ReadOnly Property IsHybrid As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Equal only when the base fields match (start, end, combined step, basis), the other object
    ''' is also hybrid, and the boundaries coincide; each accepted pair of parts maps to its own
    ''' combined step, so the part steps need no separate check.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If MyBase.Equals(obj) Then
            Dim tp As HybridTimePeriod = TryCast(obj, HybridTimePeriod)
            If tp Is Nothing Then
                Return False
            End If

            If Not _endDateFirstpart = tp._endDateFirstpart Then
                Return False
            End If
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub New(StartDate As Date, TimeStepFirstPart As timeStep, EndDateFirstPart As Date, TimeStepSecondPart As timeStep,
                            EndDate As Date)

        ' The base records the first-part step, which is never Year for an accepted pair, so the
        ' year-end basis always becomes Unknown here.
        MyBase.New(StartDate, TimeStepFirstPart, EndDate)
        _endDateFirstpart = EndDateFirstPart
        _timeStepFirstPart = TimeStepFirstPart
        _timeStepSecondPart = TimeStepSecondPart
        ' Replaces the first-part step set by the base constructor; this must come after
        ' MyBase.New, or initMe would leave the first-part step in place.
        _timeStepUnit = hybridTimeStep(TimeStepFirstPart, TimeStepSecondPart)
    End Sub
    ''' <summary>
    ''' Maps a finer/coarser pair to its combined step; only Month with Quarter, SemiAnnual or Year,
    ''' Quarter with SemiAnnual or Year, and SemiAnnual with Year are accepted. Any other pair,
    ''' including an equal or reversed one, throws InvalidOperationException, which makes
    ''' construction fail.
    ''' </summary>
    Private Shared Function hybridTimeStep(firstPart As timeStep, secondPart As timeStep) As timeStep
        Select Case firstPart
            Case timeStep.Month
                Select Case secondPart
                    Case timeStep.Quarter
                        Return timeStep.MonthQuarterHybrid
                    Case timeStep.SemiAnnual
                        Return timeStep.MonthSemiAnnualHybrid
                    Case timeStep.Year
                        Return timeStep.MonthYearHybrid
                    Case Else
                        Throw New InvalidOperationException
                End Select
            Case timeStep.Quarter
                Select Case secondPart
                    Case timeStep.SemiAnnual
                        Return timeStep.QuarterSemiAnnualHybrid
                    Case timeStep.Year
                        Return timeStep.QuarterYearHybrid
                    Case Else
                        Throw New InvalidOperationException
                End Select
            Case timeStep.SemiAnnual
                Select Case secondPart
                    Case timeStep.Year
                        Return timeStep.SemiAnnualYearHybrid
                    Case Else
                        Throw New InvalidOperationException
                End Select
            Case Else
                Throw New InvalidOperationException
        End Select
    End Function
    ''' <summary>
    ''' Rebuilding through the constructor recomputes the combined step from the stored parts
    ''' instead of copying it.
    ''' </summary>
    Public Overrides Function Clone() As TimePeriod
        Return New HybridTimePeriod(_startDate, _timeStepFirstPart, _endDateFirstpart, _timeStepSecondPart, _endTimeValue)
    End Function
    ''' <summary>
    ''' pNextPeriod cannot step a hybrid value, so each date is stepped by the part it falls in.
    ''' With Month then Quarter, a date one day before the boundary advances one month, and the
    ''' boundary date itself advances three months.
    ''' </summary>
    Public Overrides Function NextPeriod(thisPeriod As Date) As Date
        If thisPeriod < _endDateFirstpart Then
            Return pNextPeriod(thisPeriod, _timeStepFirstPart)
        Else
            Return pNextPeriod(thisPeriod, _timeStepSecondPart)
        End If
    End Function
    ''' <summary>
    ''' Counts the first part from the start to the boundary, then counts the second part from the
    ''' day after the boundary to the end, and adds the two.
    ''' </summary>
    Public Overrides ReadOnly Property NumberOfPeriods As Integer
        Get
            Return TimeIntervalHelper.NumberOfPeriods(_startDate, _endDateFirstpart, _timeStepFirstPart) +
                TimeIntervalHelper.NumberOfPeriods(_endDateFirstpart.AddDays(1), _endTimeValue, _timeStepSecondPart)
        End Get
    End Property
End Class
''' <summary>
''' Start, end, step unit and year-end basis of a timeline; the basis is kept only for yearly steps.
''' </summary>
Public Class TimePeriod
    Protected _startDate As Date
    Protected _endTimeValue As Date
    Protected _timeStepUnit As timeStep
    Protected _yearEndBasis As PeriodEndBasis
    ''' <summary>
    ''' Shared by all instances and callers: maps a compression pair to the name of its start-date
    ''' variable until ResetAlternateStartDates replaces it.
    ''' </summary>
    Private Shared _alternateStartDates As New Dictionary(Of TimeCompressionFactorPair, String)
    ''' <summary>
    ''' Builds a formula in which period 1 takes the start date and each later period applies EDATE
    ''' to the previous value. For example, P, S and M give IF(P = 1,S,EDATE(PREVIOUSVALUE(), M));
    ''' the hybrid form passes PREVIOUSVALUE(M) as the month count instead.
    ''' </summary>
    Public Shared Function ModelPeriodStartFormula(useHybridTimeline As Boolean, periodNumberEqnFormat As String,
            startDateEqnFormat As String, monthsPerPeriodEqnFormat As String) As String
        If useHybridTimeline Then
            Return "IF(" & periodNumberEqnFormat & " = 1," & startDateEqnFormat & "," _
                        & "EDATE(PREVIOUSVALUE(), PREVIOUSVALUE(" & monthsPerPeriodEqnFormat & ")))"
        Else
            Return "IF(" & periodNumberEqnFormat & " = 1," & startDateEqnFormat & "," _
                        & "EDATE(PREVIOUSVALUE(), " & monthsPerPeriodEqnFormat & "))"
        End If
    End Function
    Public Overridable ReadOnly Property IsHybrid As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Null throws ArgumentNullException; otherwise the standard-name overload decides.
    ''' </summary>
    Public Shared Function IsBuiltInTimeVariable(var As IEquationNode) As Boolean
        If var Is Nothing Then
            Throw New ArgumentNullException("var")
        End If
        Return IsBuiltInTimeVariable(var.StandardName)
    End Function
    ''' <summary>
    ''' True only for StartDate, ModelPeriodStart, ModelPeriodEnd, LastActualsDate and
    ''' LastSecondaryAxisDate.
    ''' </summary>
    Public Shared Function IsBuiltInTimeVariable(var As StandardNameEnum) As Boolean
        Select Case var
            Case StandardNameEnum.StartDate, StandardNameEnum.ModelPeriodStart, StandardNameEnum.ModelPeriodEnd,
                StandardNameEnum.LastActualsDate
                Return True
            Case StandardNameEnum.LastSecondaryAxisDate
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Same null check as the node overload; the decision comes from the standard name alone.
    ''' </summary>
    Public Shared Function IsBuiltInTimeVariable(var As ISourceModelVariable) As Boolean
        If var Is Nothing Then
            Throw New ArgumentNullException("var")
        End If
        Return IsBuiltInTimeVariable(var.StandardName)
    End Function
    Public ReadOnly Property StartDateUndefined As Boolean
        Get
            ' A Date that was never assigned keeps its default, whose ToBinary is 0; an explicitly
            ' passed Date.MinValue of unspecified kind also reads as undefined.
            If _startDate.ToBinary = 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property StartDate As Date
        Get
            Return _startDate
        End Get
    End Property


    ''' <summary>
    ''' Compares all four fields; HybridTimePeriod calls this first and then adds its boundary
    ''' check.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim tp As TimePeriod = TryCast(obj, TimePeriod)
        If tp Is Nothing Then
            Return False
        End If

        If Not _startDate = tp._startDate Then
            Return False
        End If
        If Not _endTimeValue = tp._endTimeValue Then
            Return False
        End If
        If Not _timeStepUnit = tp._timeStepUnit Then
            Return False
        End If
        If Not _yearEndBasis = tp._yearEndBasis Then
            Return False
        End If
        Return True
    End Function
    Public Overrides Function GetHashCode() As Integer
        ' Mixes only start date, step and basis, all of which Equals also compares, so equal
        ' periods hash alike; HybridTimePeriod inherits this and stays consistent. The sum is
        ' built in Long and reduced Mod 1000000, keeping it between -999999 and 999999, so CInt
        ' cannot overflow. For example, a date hash of 2147483647 reduces to 483647 plus the two
        ' small terms.
        Return CInt((CLng(_startDate.GetHashCode) + CLng(7 * _timeStepUnit) + 13 * _yearEndBasis) Mod 1000000)
    End Function
    Public ReadOnly Property YearEndBasis As PeriodEndBasis
        Get
            Return _yearEndBasis
        End Get
    End Property
    Public Overridable ReadOnly Property TimeStep As timeStep
        Get
            Return _timeStepUnit
        End Get
    End Property
    ''' <summary>
    ''' HybridTimePeriod overrides this because its combined step is not one interval the helper can
    ''' count.
    ''' </summary>
    Public Overridable ReadOnly Property NumberOfPeriods As Integer
        Get
            Return TimeIntervalHelper.NumberOfPeriods(_startDate, _endTimeValue, _timeStepUnit)
        End Get
    End Property
    ''' <summary>
    ''' Defaults the basis to ModelYearEnd, which initMe keeps only when the step is Year.
    ''' </summary>
    Public Sub New(StartDate As Date, TimeStep As timeStep, EndTime As Date)
        initMe(StartDate, TimeStep, PeriodEndBasis.ModelYearEnd, EndTime)
    End Sub
    Public Sub New(StartDate As Date, TimeStep As timeStep, yrEndBasis As PeriodEndBasis, EndTime As Date)
        initMe(StartDate, TimeStep, yrEndBasis, EndTime)
    End Sub
    ''' <summary>
    ''' Any non-Year step stores Unknown, whatever basis is passed; as a result Description adds a
    ''' suffix only for yearly periods, and Equals treats such periods alike whatever basis was
    ''' requested.
    ''' </summary>
    Private Sub initMe(StartDate As Date, stepUnit As timeStep, yrEndBasis As PeriodEndBasis, EndTime As Date)
        _startDate = StartDate
        If stepUnit = timeStep.Year Then
            _yearEndBasis = yrEndBasis
        Else
            _yearEndBasis = PeriodEndBasis.Unknown
        End If
        _endTimeValue = EndTime
        _timeStepUnit = stepUnit
    End Sub
    ''' <summary>
    ''' Starts from the step's text. A calendar or financial basis appends a qualifier, ModelYearEnd
    ''' and Unknown leave the text bare, and any other basis value throws InvalidOperationException.
    ''' </summary>
    Public Overridable ReadOnly Property Description As String
        Get
            Dim s As String = TimeIntervalHelper.AsString(TimeStep, False)
            Select Case _yearEndBasis
                Case PeriodEndBasis.CalendarYearEnd
                    s = s & " (calendar year)"
                Case PeriodEndBasis.FinancialYearEnd
                    s = s & " (financial year)"
                Case PeriodEndBasis.ModelYearEnd, PeriodEndBasis.Unknown
                    Return s
                Case Else
                    Throw New InvalidOperationException
            End Select
            Return s
        End Get
    End Property

    Public ReadOnly Property EndTimeValue As Date
        Get
            Return _endTimeValue
        End Get
    End Property
    Public ReadOnly Property IsMoreGranularThanMonthly As Boolean
        Get
            ' Depends on enum order: any step whose value is below Month counts as finer than
            ' monthly, and Custom is added explicitly.
            Return _timeStepUnit < timeStep.Month OrElse _timeStepUnit = timeStep.Custom
        End Get
    End Property

    Public Overridable Function NextPeriod(thisPeriod As Date) As Date
        Return pNextPeriod(thisPeriod, _timeStepUnit)
    End Function
    ''' <summary>
    ''' Adds exactly one unit of the given step. Month-based steps use DateAdd, which clamps to the
    ''' last valid day, so stepping the 31st by one month can land on the 30th or earlier, and later
    ''' steps continue from that earlier day. Custom, hybrid and other values throw
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Protected Shared Function pNextPeriod(thisPeriod As Date, timeStepUnit As timeStep) As Date
        Select Case timeStepUnit
            Case timeStep.Minute
                Return DateAdd(DateInterval.Minute, 1, thisPeriod)
            Case timeStep.Hour
                Return DateAdd(DateInterval.Hour, 1, thisPeriod)
            Case timeStep.Day
                Return DateAdd(DateInterval.Day, 1, thisPeriod)
            Case timeStep.Week
                Return DateAdd(DateInterval.Day, 7, thisPeriod)

            Case timeStep.Month
                Return DateAdd(DateInterval.Month, 1, thisPeriod)
            Case timeStep.Quarter
                Return DateAdd(DateInterval.Month, 3, thisPeriod)
            Case timeStep.SemiAnnual
                Return DateAdd(DateInterval.Month, 6, thisPeriod)
            Case timeStep.Year
                Return DateAdd(DateInterval.Year, 1, thisPeriod)
            Case Else
                Throw New ArgumentOutOfRangeException
        End Select
    End Function
    ''' <summary>
    ''' Is this time period more compressed than the time period passed in (IE less detailed AKA less granular)
    ''' </summary>
    Public Overridable Function IsMoreCompressedThan(timePeriod As TimePeriod) As Boolean
        Return pIsMoreCompressedThan(timePeriod, True)
    End Function
    ''' <summary>
    ''' Answers from a fixed table for each own step rather than from enum order. strict changes
    ''' only Quarter against MonthQuarterHybrid and SemiAnnual against MonthSemiAnnualHybrid or
    ''' QuarterSemiAnnualHybrid; with strict False those count as more compressed. Minute outranks
    ''' nothing, and an own step not listed, such as Custom, throws InvalidOperationException.
    ''' </summary>
    Private Function pIsMoreCompressedThan(timePeriod As TimePeriod, strict As Boolean) As Boolean
        Dim otherTimeStep As timeStep = timePeriod.TimeStep
        Select Case _timeStepUnit
            Case timeStep.Minute
                Return False
            Case timeStep.Hour
                Return (otherTimeStep = timeStep.Minute)

            Case timeStep.Day
                Select Case otherTimeStep
                    Case timeStep.Hour, timeStep.Minute
                        Return True
                    Case Else
                        Return False
                End Select
            Case timeStep.Week
                Select Case otherTimeStep
                    Case timeStep.Hour, timeStep.Day, timeStep.Minute
                        Return True
                    Case Else
                        Return False
                End Select

            Case timeStep.Month
                Select Case otherTimeStep
                    Case timeStep.Minute, timeStep.Hour, timeStep.Day, timeStep.Week
                        Return True
                    Case Else
                        Return False
                End Select

            Case timeStep.Quarter
                Select Case otherTimeStep
                    Case timeStep.Minute, timeStep.Hour, timeStep.Day, timeStep.Week, timeStep.Month
                        Return True
                    Case timeStep.MonthQuarterHybrid
                        Return Not strict
                    Case Else
                        Return False
                End Select

            Case timeStep.SemiAnnual
                Select Case otherTimeStep
                    Case timeStep.Minute, timeStep.Hour, timeStep.Day, timeStep.Week
                        Return True
                    Case timeStep.Month, timeStep.Quarter, timeStep.MonthQuarterHybrid
                        Return True
                    Case timeStep.MonthSemiAnnualHybrid, timeStep.QuarterSemiAnnualHybrid
                        Return Not strict
                    Case Else
                        Return False
                End Select

            Case timeStep.Year
                ' Year outranks every other value, including all hybrids and Custom.
                Return (otherTimeStep <> timeStep.Year)

            Case timeStep.MonthQuarterHybrid
                Select Case otherTimeStep
                    Case timeStep.Minute, timeStep.Hour, timeStep.Day, timeStep.Week, timeStep.Month
                        Return True
                    Case Else
                        Return False
                End Select

            Case timeStep.MonthSemiAnnualHybrid
                Select Case otherTimeStep
                    Case timeStep.Minute, timeStep.Hour, timeStep.Day, timeStep.Week
                        Return True
                    Case timeStep.Month, timeStep.MonthQuarterHybrid
                        Return True
                    Case Else
                        Return False
                End Select
            Case timeStep.MonthYearHybrid
                Select Case otherTimeStep
                    Case timeStep.Minute, timeStep.Hour, timeStep.Day, timeStep.Week
                        Return True
                    Case timeStep.Month
                        Return True
                    Case Else
                        Return False
                End Select
            Case timeStep.QuarterSemiAnnualHybrid
                Select Case otherTimeStep
                    Case timeStep.Minute, timeStep.Hour, timeStep.Day, timeStep.Week
                        Return True
                    Case timeStep.Month, timeStep.Quarter, timeStep.MonthQuarterHybrid
                        Return True
                    Case Else
                        Return False
                End Select
            Case timeStep.QuarterYearHybrid
                Select Case otherTimeStep
                    Case timeStep.Minute, timeStep.Hour, timeStep.Day, timeStep.Week
                        Return True
                    Case timeStep.Month, timeStep.Quarter, timeStep.MonthQuarterHybrid, timeStep.QuarterSemiAnnualHybrid
                        Return True
                    Case Else
                        Return False
                End Select
            ' Outranks every plain and hybrid step that ends at or below SemiAnnual, but not Year,
            ' the Year-ending hybrids or Custom.
            Case timeStep.SemiAnnualYearHybrid
                Select Case otherTimeStep
                    Case timeStep.Minute, timeStep.Hour, timeStep.Day, timeStep.Week
                        Return True
                    Case timeStep.Month, timeStep.Quarter, timeStep.SemiAnnual,
                            timeStep.MonthQuarterHybrid, timeStep.MonthSemiAnnualHybrid, timeStep.QuarterSemiAnnualHybrid
                        Return True
                    Case Else
                        Return False
                End Select
            Case Else
                Throw New InvalidOperationException
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Copies all four fields; HybridTimePeriod overrides this so its boundary and part steps carry
    ''' over.
    ''' </summary>
    Public Overridable Function Clone() As TimePeriod
        Return New TimePeriod(_startDate, _timeStepUnit, _yearEndBasis, _endTimeValue)
    End Function

    ''' <summary>
    ''' Works on a clone, so this period is left unchanged. Only the step unit is replaced; start,
    ''' end and basis carry over, so a non-yearly period compressed to Year keeps an Unknown basis.
    ''' </summary>
    Friend Overridable Function Compress(alternateTimeStep As timeStep, alternateSizeOfTimeStep As Integer) As TimePeriod
        Dim tpAlt As TimePeriod = Clone()
        tpAlt._timeStepUnit = alternateTimeStep
        Return tpAlt
    End Function
    ''' <summary>
    ''' The first registration for a pair wins, and later calls for that pair are ignored. Only the
    ''' variable's name is stored, so each lookup resolves it again against the tree passed to
    ''' GetAlternateStartDate.
    ''' </summary>
    Public Shared Sub SetAlternateStartDate(timeCompress As TimeCompressionFactorPair, tPairVar As ISourceModelVariable)
        If Not _alternateStartDates.ContainsKey(timeCompress) Then
            _alternateStartDates.Add(timeCompress, tPairVar.Name)
        End If
    End Sub
    ''' <summary>
    ''' Reports to telemetry and falls back to the primary-axis StartDate variable in two cases:
    ''' when no name is registered for the pair, and when the registered name does not resolve in
    ''' functionTree.
    ''' </summary>
    Public Shared Function GetAlternateStartDate(timeCompress As TimeCompressionFactorPair, functionTree As SourceModelVariables) As ISourceModelVariable
        If functionTree Is Nothing Then
            Throw New ArgumentNullException("functionTree")
        End If
        If timeCompress Is Nothing Then
            Throw New ArgumentNullException("timeCompress")
        End If
        If Not _alternateStartDates.ContainsKey(timeCompress) Then
            Telemetry.SubmitIssue("Can't find the start date for " & timeCompress.ToString, Nothing)
            Return startDateMain(functionTree)
        End If
        Dim var As ISourceModelVariable = functionTree.ItemByName(_alternateStartDates(timeCompress), False)
        If var Is Nothing Then
            Telemetry.SubmitIssue("Can't find the start date for " & timeCompress.ToString, Nothing)
            Return startDateMain(functionTree)
        End If
        Return var
    End Function
    Private Shared Function startDateMain(functionTree As SourceModelVariables) As ISourceModelVariable

        Return functionTree.StandardTimeVariables(TimeAxis.Primary)(StandardNameEnum.StartDate)
    End Function
    ''' <summary>
    ''' Replaces the dictionary instead of editing it; because the registry is shared, old entries
    ''' would otherwise keep answering every later lookup.
    ''' </summary>
    Public Shared Sub ResetAlternateStartDates()
        _alternateStartDates = New Dictionary(Of TimeCompressionFactorPair, String)
    End Sub
End Class

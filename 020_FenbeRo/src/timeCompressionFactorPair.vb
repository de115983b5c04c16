''' <summary>
''' combination of time period from, time period to, as balance true/false
''' understands how to create time compression factor variable
''' AND understands what needs to be done with timeline lines
''' </summary>
Public Class TimeCompressionFactorPair


    ''' <summary>
    ''' Builds formula text for a variable that maps periods of a finer timeline (ConvertFrom) onto
    ''' a coarser one (ConvertTo), plus a formula for the date that comes before the first coarse
    ''' period. In balance mode the formula is a period-end flag: the coarse period number on the
    ''' last fine period of each coarse period, 0 elsewhere; in flow mode it is a running
    ''' coarse-period counter. TimeCompressionFormula first checks whether the start dates match,
    ''' then branches on hybrid source, the from/to step pair and the target's year-end basis. Every
    ''' formula refers to time variables by the bracketed names taken from the dictionary passed to
    ''' the constructor. Equality depends only on AsBalance and the two periods.
    ''' </summary>
    Private _ConvertFrom As TimePeriod
    Public ReadOnly Property ConvertFrom As TimePeriod
        Get
            Return _ConvertFrom
        End Get
    End Property
    Private _ConvertTo As TimePeriod
    Public ReadOnly Property ConvertTo As TimePeriod
        Get
            Return _ConvertTo
        End Get
    End Property
    Private _AsBalance As Boolean
    Public ReadOnly Property AsBalance As Boolean
        Get
            Return _AsBalance
        End Get
    End Property
    Public Function TimeCompressionFormula() As String
        ' The names are read only on the hybrid non-annual path; every other path ignores them, so
        ' this overload suits those.
        Return TimeCompressionFormula("", "")
    End Function
    Public Function TimeCompressionFormula(monthsSince1stReportDateName As String, flowFormulaName As String) As String
        ' Either start date being undefined counts as a match, so only two known, differing dates
        ' take the different-start path.
        Dim startDateIsSame As Boolean = (ConvertFrom.StartDate = ConvertTo.StartDate) OrElse ConvertFrom.StartDateUndefined OrElse ConvertTo.StartDateUndefined
        Return timeCompFormula(startDateIsSame, monthsSince1stReportDateName, flowFormulaName)

    End Function
    Private Function timeCompFormula(startDateIsSame As Boolean, monthsSince1stReportDate As String, flowFormulaName As String) As String

        If startDateIsSame Then
            Return timeCompFormulaSameStartDate(monthsSince1stReportDate, flowFormulaName)
        End If
        ' Only the flow counter has a form for differing start dates; asking for a balance flag
        ' throws.
        If AsBalance Then
            Throw New NotImplementedException("cannot deal with start dates that are not the same")
        End If

        ' addresses weird case where start dates are different
        ' used in cashflow charts
        Dim s As String = "IFNA(INDEX(ALLVALUES([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]), 1, MATCH(SECONDARYAXIS([" & namesOfTimeVars(StandardNameEnum.ModelPeriodStart) & "]), [" & namesOfTimeVars(StandardNameEnum.ModelPeriodStart) & "], 1)),0)"
        Return s


    End Function
    ''' <summary>
    ''' Handles hybrid sources separately, then accepts only the six coarsening step pairs; a target
    ''' that is the same or finer throws InvalidOperationException, and an unlisted source step
    ''' throws NotImplementedException.
    ''' </summary>
    Private Function timeCompFormulaSameStartDate(monthsSinceFirstReportDateName As String, flowFormulaName As String) As String
        Dim s As String

        If ConvertFrom.IsHybrid Then
            ' Hybrid sources are switched on the target step alone: yearly targets use
            ' year-fraction tests, others count months since the first report date.
            If ConvertTo.TimeStep = timeStep.Year Then s = timeCompFormulaHybridYear() Else s = timeCompFormulaHybrid(monthsSinceFirstReportDateName, flowFormulaName)
            Return s
        End If

        Select Case ConvertFrom.TimeStep
            Case timeStep.Month
                Select Case ConvertTo.TimeStep
                    Case timeStep.Year
                        s = singleTimeCompressionVarFromMonthToYear()
                    Case timeStep.SemiAnnual
                        s = singleTimeCompressionVarFromMonthToSemiAnnual()
                    Case timeStep.Quarter
                        s = singleTimeCompressionVarFromMonthToQuarter()
                    Case Else
                        Throw New InvalidOperationException
                End Select
            Case timeStep.Quarter
                Select Case ConvertTo.TimeStep
                    Case timeStep.Year
                        s = singleTimeCompressionVarFromQuarterToAnnual()
                    Case timeStep.SemiAnnual
                        s = singleTimeCompressionVarFromQuarterToSemiAnnual()
                    Case Else
                        Throw New InvalidOperationException
                End Select
            Case timeStep.SemiAnnual
                Select Case ConvertTo.TimeStep
                    Case timeStep.Year
                        s = singleTimeCompressionVarFromSemiAnnualToAnnual()
                    Case Else
                        Throw New InvalidOperationException
                End Select
            Case Else
                Throw New NotImplementedException
        End Select
        Return s
    End Function
    ''' <summary>
    ''' toAnnual counts years since the start: a start on the first day of a year puts start−1 in
    ''' the previous year, so a period ending within the start year gives 1. toAnnual1 is true when
    ''' the span from start to period end+1 is a whole number of years, that is, when the period
    ''' completes a model year.
    ''' </summary>
    Private Function timeCompFormulaHybridYear() As String
        Dim y As PeriodEndBasis = ConvertTo.YearEndBasis
        Dim toAnnual As String = "YEAR([" & namesOfTimeVars(StandardNameEnum.ModelPeriodEnd) & "]) - YEAR([" & namesOfTimeVars(StandardNameEnum.StartDate) & "] - 1)"
        Dim toAnnual1 As String = "YEARFRAC([" & namesOfTimeVars(StandardNameEnum.StartDate) & "], [" & namesOfTimeVars(StandardNameEnum.ModelPeriodEnd) & "] +1) =" &
                                      "INT(YEARFRAC([" & namesOfTimeVars(StandardNameEnum.StartDate) & "], [" & namesOfTimeVars(StandardNameEnum.ModelPeriodEnd) & "] +1))"
        Select Case y
            ' Here the counter steps up on the period that itself completes a model year; the
            ' financial and calendar branches below instead step up on the period after one whose
            ' end month is the year-end month.
            Case PeriodEndBasis.Unknown, PeriodEndBasis.ModelYearEnd
                If AsBalance Then
                    Return "IF( " & toAnnual1 & ", " & toAnnual & " ,0)"
                Else
                    Return "IF([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]=1,1,PREVIOUSVALUE()+IF(" & toAnnual1 & " ,1,0))"
                End If
            Case PeriodEndBasis.FinancialYearEnd
                If AsBalance Then
                    ' The flag is the years-since-start count on periods ending in the financial
                    ' year-end month, which is read from the FinancialYearFunction variable.
                    Return "IF(MONTH([" & namesOfTimeVars(StandardNameEnum.ModelPeriodEnd) & "]) = [" & namesOfTimeVars(StandardNameEnum.FinancialYearFunction) & "], " & toAnnual & ",0)"
                Else
                    Return "IF([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]=1,1,PREVIOUSVALUE()+IF(MONTH(PREVIOUSVALUE([" & namesOfTimeVars(StandardNameEnum.ModelPeriodEnd) & "]))=[" & namesOfTimeVars(StandardNameEnum.FinancialYearFunction) & "],1,0))"
                End If
            Case PeriodEndBasis.CalendarYearEnd
                If AsBalance Then
                    Return "IF(MONTH([" & namesOfTimeVars(StandardNameEnum.ModelPeriodEnd) & "]) = 12, " & toAnnual & " ,0)"
                Else
                    Return "IF([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]=1,1,PREVIOUSVALUE()+IF(MONTH(PREVIOUSVALUE([" & namesOfTimeVars(StandardNameEnum.ModelPeriodEnd) & "]))=12,1,0))"
                End If
            Case Else
                Throw New InvalidOperationException("yearEndBasis")
        End Select
    End Function
    ''' <summary>
    ''' Balance: the flag takes the named counter's value on the last fine period before that
    ''' counter changes, and 0 elsewhere. Flow: the counter rises by 1 on a period whose previous
    ''' months-since-first-report value is a multiple of monthsPerPeriod; with 3 for quarters, a
    ''' previous value of 3 or 6 adds 1.
    ''' </summary>
    Private Function timeCompFormulaHybrid(monthsSinceFirstReportDateName As String, flowFormulaName As String) As String
        Dim monthsPerPeriod As String = TimeIntervalHelper.MonthsPerPeriodForStep(ConvertTo.TimeStep).ToString
        If AsBalance Then
            Return "IF(NEXTVALUE([" & flowFormulaName & "]) = [" & flowFormulaName &
                            "], 0, [" & flowFormulaName & "])"
        Else
            Return "PREVIOUSVALUE() + IF(Mod(PREVIOUSVALUE([" & monthsSinceFirstReportDateName & "]), " & monthsPerPeriod & " ) = 0, 1, 0)"
        End If
    End Function
    Private Function timeCompFormulaHybridAnnual(monthsSinceFirstReportDateName As String, flowFormulaName As String) As String
        Dim y As PeriodEndBasis = ConvertTo.YearEndBasis

        Select Case y
            Case PeriodEndBasis.CalendarYearEnd, PeriodEndBasis.FinancialYearEnd, PeriodEndBasis.ModelYearEnd
                Dim monthsPerPeriod As String = TimeIntervalHelper.MonthsPerPeriodForStep(ConvertTo.TimeStep).ToString
                If AsBalance Then
                    Return "IF(NEXTVALUE([" & flowFormulaName & "]) = [" & flowFormulaName &
                            "], 0, [" & flowFormulaName & "])"
                Else
                    Return "PREVIOUSVALUE() + IF(MOD(PREVIOUSVALUE([" & monthsSinceFirstReportDateName & "]), " & monthsPerPeriod & " ) = 0, 1, 0)"
                End If
            Case Else
                Throw New InvalidOperationException("Can't process a year end of " & ConvertTo.YearEndBasis.ToString)
        End Select

    End Function
    Private Function singleTimeCompressionVarFromQuarterToSemiAnnual() As String
        If AsBalance Then
            ' Two quarters to a half-year: period 4 gives 4/2 = 2 and period 3 gives 0; the
            ' counter rises on odd periods after the first, so periods 1–2 count 1 and 3–4 count
            ' 2.
            Return "IF(MOD([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "],2)=0,([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]/2),0)"
        Else
            Return "IF([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]=1,1,PREVIOUSVALUE()+IF(MOD([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "],2)=1,1,0))"
        End If

    End Function
    Private Function singleTimeCompressionVarFromQuarterToAnnual() As String
        Select Case ConvertTo.YearEndBasis
            Case PeriodEndBasis.Unknown, PeriodEndBasis.ModelYearEnd
                If AsBalance Then
                    ' Four quarters to a model year: period 8 gives 8/4 = 2 and period 7 gives 0;
                    ' the counter rises on periods 5, 9 and so on.
                    Return "IF(MOD([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "],4)=0,([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]/4),0)"
                Else
                    Return "IF([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]=1,1,PREVIOUSVALUE()+IF(MOD([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "],4)=1,1,0))"
                End If
            Case PeriodEndBasis.FinancialYearEnd
                If AsBalance Then
                    ' ROUNDUP allows a first financial year shorter than four quarters: a year end
                    ' at period 6 gives ROUNDUP(6/4) = 2.
                    Return "IF(MONTH([" & namesOfTimeVars(StandardNameEnum.ModelPeriodEnd) & "]) = [" & namesOfTimeVars(StandardNameEnum.FinancialYearFunction) & "],ROUNDUP([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]/4,0),0)"
                Else
                    Return "IF([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]=1,1,PREVIOUSVALUE()+IF(MONTH(PREVIOUSVALUE([" & namesOfTimeVars(StandardNameEnum.ModelPeriodEnd) & "]))=[" & namesOfTimeVars(StandardNameEnum.FinancialYearFunction) & "],1,0))"
                End If
            Case PeriodEndBasis.CalendarYearEnd
                If AsBalance Then
                    Return "IF(MONTH([" & namesOfTimeVars(StandardNameEnum.ModelPeriodEnd) & "]) = 12,ROUNDUP([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]/4,0),0)"
                Else
                    Return "IF([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]=1,1,PREVIOUSVALUE()+IF(MONTH(PREVIOUSVALUE([" & namesOfTimeVars(StandardNameEnum.ModelPeriodEnd) & "]))=12,1,0))"
                End If
            Case Else
                Throw New InvalidOperationException("yearEndBasis")
        End Select

    End Function
    ''' <summary>
    ''' Same scheme as quarter to annual with a factor of 2: on a model-year basis period 4 flags 2,
    ''' and on a financial or calendar basis a year end at period 3 flags ROUNDUP(3/2) = 2.
    ''' </summary>
    Private Function singleTimeCompressionVarFromSemiAnnualToAnnual() As String
        Select Case ConvertTo.YearEndBasis
            Case PeriodEndBasis.Unknown, PeriodEndBasis.ModelYearEnd
                If AsBalance Then
                    Return "IF(MOD([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "],2)=0,([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]/2),0)"
                Else
                    Return "IF([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]=1,1,PREVIOUSVALUE()+IF(MOD([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "],2)=1,1,0))"
                End If
            Case PeriodEndBasis.FinancialYearEnd
                If AsBalance Then
                    Return "IF(MONTH([" & namesOfTimeVars(StandardNameEnum.ModelPeriodEnd) & "]) = [" & namesOfTimeVars(StandardNameEnum.FinancialYearFunction) & "],ROUNDUP([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]/2,0),0)"
                Else
                    Return "IF([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]=1,1,PREVIOUSVALUE()+IF(MONTH(PREVIOUSVALUE([" & namesOfTimeVars(StandardNameEnum.ModelPeriodEnd) & "]))=[" & namesOfTimeVars(StandardNameEnum.FinancialYearFunction) & "],1,0))"
                End If
            Case PeriodEndBasis.CalendarYearEnd
                If AsBalance Then
                    Return "IF(MONTH([" & namesOfTimeVars(StandardNameEnum.ModelPeriodEnd) & "]) = 12,ROUNDUP([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]/2,0),0)"
                Else
                    Return "IF([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]=1,1,PREVIOUSVALUE()+IF(MONTH(PREVIOUSVALUE([" & namesOfTimeVars(StandardNameEnum.ModelPeriodEnd) & "]))=12,1,0))"
                End If
            Case Else
                Throw New InvalidOperationException("yearEndBasis")
        End Select

    End Function
    Private Function singleTimeCompressionVarFromMonthToQuarter() As String
        If AsBalance Then
            ' Month to quarter: month 6 gives MOD(6,3)=0 and flags 6/3 = 2, month 5 gives 0; the
            ' counter stays 1 for months 1–3 and becomes 2 at month 4, where MOD(4,3)=1.
            Return "IF(MOD([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "],3)=0,([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]/3),0)"
        Else
            Return "IF([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]=1,1,PREVIOUSVALUE()+IF(MOD([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "],3)=1,1,0))"
        End If
    End Function
    Private Function singleTimeCompressionVarFromMonthToSemiAnnual() As String
        If AsBalance Then
            ' Month to half-year uses the same test with 6: month 12 flags 2, and the counter
            ' rises at months 7, 13 and so on.
            Return "IF(MOD([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "],6)=0,([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]/6),0)"
        Else
            Return "IF([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]=1,1,PREVIOUSVALUE()+IF(MOD([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "],6)=1,1,0))"
        End If
    End Function
    Private Function singleTimeCompressionVarFromMonthToYear() As String
        Select Case ConvertTo.YearEndBasis
            Case PeriodEndBasis.Unknown, PeriodEndBasis.ModelYearEnd
                If AsBalance Then
                    ' Model-year basis counts whole 12-month blocks from the first period: month
                    ' 24 flags 2, and the counter rises at months 13, 25 and so on.
                    Return "IF(MOD([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "],12)=0,([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]/12),0)"
                Else
                    Return "IF([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]=1,1,PREVIOUSVALUE()+IF(MOD([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "],12)=1,1,0))"
                End If
            Case PeriodEndBasis.FinancialYearEnd
                If AsBalance Then
                    ' Flags the months whose end month equals the financial year-end month;
                    ' ROUNDUP counts a short first year as year 1, so a year end at month 9 flags
                    ' 1 and the next at month 21 flags 2.
                    Return "IF(MONTH([" & namesOfTimeVars(StandardNameEnum.ModelPeriodEnd) & "]) = [" & namesOfTimeVars(StandardNameEnum.FinancialYearFunction) & "],ROUNDUP([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]/12,0),0)"
                Else
                    Return "IF([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]=1,1,PREVIOUSVALUE()+IF(MONTH(PREVIOUSVALUE([" & namesOfTimeVars(StandardNameEnum.ModelPeriodEnd) & "]))=[" & namesOfTimeVars(StandardNameEnum.FinancialYearFunction) & "],1,0))"
                End If
            Case PeriodEndBasis.CalendarYearEnd
                If AsBalance Then
                    Return "IF(MONTH([" & namesOfTimeVars(StandardNameEnum.ModelPeriodEnd) & "]) = 12,ROUNDUP([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]/12,0),0)"
                Else
                    ' The increment tests the previous period's end month, so the counter rises on
                    ' the first month after each December.
                    Return "IF([" & namesOfTimeVars(StandardNameEnum.PeriodNumber) & "]=1,1,PREVIOUSVALUE()+IF(MONTH(PREVIOUSVALUE([" & namesOfTimeVars(StandardNameEnum.ModelPeriodEnd) & "]))=12,1,0))"
                End If
            Case Else
                Throw New InvalidOperationException("yearEndBasis")
        End Select
    End Function


    Public ReadOnly Property Description As String
        Get
            ' Names the variable by mode: a flag in balance mode, a counter in flow mode.
            If AsBalance Then
                Return ConvertFrom.Description & " to " & ConvertTo.Description & " : period end flag"
            Else
                Return ConvertFrom.Description & " to " & ConvertTo.Description & " period number counter"
            End If
        End Get
    End Property
    ''' <summary>
    ''' formula for firstdate that will compress time by this factor
    ''' </summary>
    Public Function FirstDateTimeLineFormula() As String
        ' Hybrid sources have no first-date formula and return an empty string; other sources use
        ' the same step-pair dispatch as the compression formula, ignoring start dates and
        ' AsBalance.
        If ConvertFrom.IsHybrid Then
                Return ""
            Else
                Select Case ConvertFrom.TimeStep
                    Case timeStep.Month
                        Select Case ConvertTo.TimeStep
                            Case timeStep.Year
                                Return SingleFirstDateVarFromMonthToYear()
                            Case timeStep.SemiAnnual
                                Return SingleFirstDateVarFromMonthToSemiAnnual()
                            Case timeStep.Quarter
                                Return SingleFirstDateVarFromMonthToQuarter()
                            Case Else
                                Throw New InvalidOperationException
                        End Select
                    Case timeStep.Quarter
                        Select Case ConvertTo.TimeStep
                            Case timeStep.Year
                                Return SingleFirstDateVarFromQuarterToAnnual()
                            Case timeStep.SemiAnnual
                                Return SingleFirstDateVarFromQuarterToSemiAnnual()
                            Case Else
                                Throw New InvalidOperationException
                        End Select
                    Case timeStep.SemiAnnual
                        Select Case ConvertTo.TimeStep
                            Case timeStep.Year
                                Return SingleFirstDateVarFromSemiAnnualToAnnual()
                            Case Else
                                Throw New InvalidOperationException
                        End Select
                    Case Else
                        Throw New NotImplementedException("unknown time step " & ConvertFrom.TimeStep.ToString)
                End Select
            End If

    End Function
    Private Function SingleFirstDateVarFromQuarterToSemiAnnual() As String

        ' The day before the start date, so the timeline's first date is an end date just before
        ' the first period.
        Return "[" & namesOfTimeVars(StandardNameEnum.StartDate) & "]-1"
    End Function

    Private Function SingleFirstDateVarFromQuarterToAnnual() As String
        Return "[" & namesOfTimeVars(StandardNameEnum.StartDate) & "]-1"
    End Function

    Private Function SingleFirstDateVarFromSemiAnnualToAnnual() As String

        Return "[" & namesOfTimeVars(StandardNameEnum.StartDate) & "]-1"
    End Function
    Private Function SingleFirstDateVarFromMonthToQuarter() As String
        Return "[" & namesOfTimeVars(StandardNameEnum.StartDate) & "]-1"
    End Function

    Private Function SingleFirstDateVarFromMonthToSemiAnnual() As String
        Return "[" & namesOfTimeVars(StandardNameEnum.StartDate) & "]-1"
    End Function

    Private Function SingleFirstDateVarFromMonthToYear() As String
        ' Calendar and financial bases give the end of the most recent year-end month before the
        ' start month: with start month 3 and year-end month 6, MONTH 3 > 6 is false, so it is the
        ' end of month 6 in the previous year; with start month 8 it is the end of month 6 in the
        ' same year.
        Dim toAnnual As String = "[" & namesOfTimeVars(StandardNameEnum.StartDate) & "]"

        Dim monthString As String
        Dim y As PeriodEndBasis = ConvertTo.YearEndBasis
            ' With a calendar basis the year-end month is 12, which no start month exceeds, so the
            ' result is always the previous year's last day.
            If y = PeriodEndBasis.CalendarYearEnd Then
                monthString = "12"
            Else
                monthString = "[" & namesOfTimeVars(StandardNameEnum.FinancialYearFunction) & "]"
            End If
            Select Case y
            Case PeriodEndBasis.CalendarYearEnd
                Return "EOMONTH( DATE(YEAR(" & toAnnual & ")+If(MONTH(" & toAnnual & ")>" & monthString & ",0,-1), " & monthString & ", 1), 0)"
            Case PeriodEndBasis.FinancialYearEnd
                Return "EOMONTH( DATE(YEAR(" & toAnnual & ")+If(MONTH(" & toAnnual & ")>" & monthString & ",0,-1), " & monthString & ", 1), 0)"
            Case Else
                ' Unknown and model-year bases fall back to the day before the start date.
                Return toAnnual & "-1"
        End Select

    End Function

    Public ReadOnly Property FirstDateTimeLineFormulaName As String
        Get

            ' Unlike Description, this name leaves out AsBalance, so a balance pair and a flow
            ' pair over the same periods share it.
            Return ConvertFrom.Description & " to " & ConvertTo.Description & " : first timeline date"
        End Get
    End Property


    ''' <summary>
    ''' All three arguments must be non-null. The dictionary reference itself is kept, so later
    ''' changes to it by the caller show up in formulas built afterwards.
    ''' </summary>
    Public Sub New(TimeFrom As TimePeriod, TimeTo As TimePeriod, ForBalance As Boolean, namesOfTimeVars As Dictionary(Of StandardNameEnum, String))
        If TimeFrom Is Nothing Then Throw New ArgumentNullException("TimeFrom")
        If TimeTo Is Nothing Then Throw New ArgumentNullException("TimeTo")
        If namesOfTimeVars Is Nothing Then Throw New ArgumentNullException("namesOfTimeVars")
        _ConvertFrom = TimeFrom
        _ConvertTo = TimeTo
        _AsBalance = ForBalance
        Me.namesOfTimeVars = namesOfTimeVars
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As TimeCompressionFactorPair = TryCast(obj, TimeCompressionFactorPair)
        If other Is Nothing Then
            Return False
        End If
        ' AsBalance is compared first as the cheapest test; the periods are then compared with
        ' their own Equals.
        If Not other.AsBalance = Me.AsBalance Then Return False
        If Not other.ConvertFrom.Equals(Me.ConvertFrom) Then Return False
        If Not other.ConvertTo.Equals(Me.ConvertTo) Then Return False
        Return True
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' AsBalance is left out, so balance and flow pairs over the same periods share a hash and
        ' Equals tells them apart; XOR also gives a pair and its reverse the same hash.
        Return ConvertFrom.GetHashCode Xor Me.ConvertTo.GetHashCode
        ' other value is effectively always the same
        ' it is a quarter to annual etc... according to the factor between periods

    End Function
    ''' <summary>
    ''' Maps each standard time variable to its model name; a formula whose key is absent makes the
    ''' Dictionary indexer throw KeyNotFoundException when that formula is built.
    ''' </summary>
    Private ReadOnly namesOfTimeVars As Dictionary(Of StandardNameEnum, String)
End Class

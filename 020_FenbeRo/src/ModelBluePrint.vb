''' <summary>
''' Contains all the support information needed to create a model from scratch
''' </summary>
Public Class ModelBluePrint
    Implements IModelBlueprint

    Private _modules As List(Of String)
    Private _startDate As Date
    Private _timeStep As String
    Private _constructionTimeStep As String
    ''' <summary>
    ''' Stays Unknown until the timeStep setter runs. While it is Unknown, NumberOfPrimaryPeriods
    ''' and NumberOfOperationsPeriods fall to Case Else and return their month counts undivided.
    ''' </summary>
    Private _primaryTimeStep As FenbeRo.timeStep = FenbeRo.timeStep.Unknown
    ''' <summary>
    ''' Only the constructionTimeStep setter sets this, by the same trim-and-parse path as the
    ''' primary step.
    ''' </summary>
    Private _secondaryTimeStep As FenbeRo.timeStep = FenbeRo.timeStep.Unknown
    Private _localCurrency As String
    Private _internationalCurrency As String
    Private _modelType As String
    Private _desiredAction As ModelBlueprintAction = ModelBlueprintAction.SendToExcel
    Private _financialCloseDate As Date
    ''' <summary>
    ''' #12:00:00 AM# is the same value as Date's default (Nothing), so the financialYearEnd getter
    ''' treats this initial value as unset and derives a year end from startDate on first read.
    ''' </summary>
    Private _financialYearEnd As Date = #12:00:00 AM#
    Private _constructionDuration As Integer
    ''' <summary>
    ''' Because this default is assigned directly, it skips the setter's minimum-of-2 check. It
    ''' gives 8 operations periods for a Quarter step and 2 for YearsOfOperations.
    ''' </summary>
    Private _operationsDuration As Integer = 24
    Private _NumberOfSecondaryPeriods As Integer
    Private _ActualsDate As Date?
    ''' <summary>
    ''' Read as a count of months. With the default of 0, NumberOfPrimaryPeriods returns 0 for every
    ''' time step until Duration is set.
    ''' </summary>
    Private _duration As Integer = 0

    Property modules() As List(Of String) Implements IModelBlueprint.modules
        Get
            Return _modules
        End Get
        Set(ByVal value As List(Of String))
            _modules = value
        End Set
    End Property

    Property startDate() As Date Implements IModelBlueprint.startDate
        Get
            Return _startDate
        End Get
        Set(ByVal value As Date)
            _startDate = value
        End Set
    End Property

    ''' <summary>
    ''' Convert the text readable version into the enum definition
    ''' </summary>
    Private Shared Function convertToTimeStepEnum(ByVal stepString As String) As FenbeRo.timeStep
        Dim returnStep As FenbeRo.timeStep
        Dim tempTimeResult As FenbeRo.timeStep
        ' Parsing ignores case, so "month" and "MONTH" both map to the same enum value.
        Dim canCast As Boolean = [Enum].TryParse(Of FenbeRo.timeStep)(stepString, True, tempTimeResult)

        If canCast Then
            returnStep = tempTimeResult
        Else
            ' Text that matches no timeStep name stops the setter here, so an unrecognised step
            ' never reaches the enum fields.
            Throw New InvalidOperationException("Couldn't understand a timestep of " & stepString)
        End If

        Return returnStep
    End Function


    Property timeStep() As String Implements IModelBlueprint.timeStep
        Get
            Return _timeStep
        End Get
        Set(value As String)
            ' The trimmed text is stored, so after setting "Monthly" the getter returns "Month".
            ' _timeStep is assigned before the conversion, so if the conversion throws, the string
            ' already holds the new text while _primaryTimeStep keeps its previous value.
            _timeStep = trimLY(value)
            _primaryTimeStep = convertToTimeStepEnum(_timeStep)
        End Set
    End Property

    ''' <summary>
    ''' Turns adjective forms into enum names: "Monthly" becomes "Month", "Quarterly" becomes
    ''' "Quarter", and "Annual" or "Annually" becomes "year".
    ''' </summary>
    Private Shared Function trimLY(val As String) As String
        ' EndsWith here is case-sensitive, so only a lowercase "ly" is removed. "MONTHLY" passes
        ' through unchanged.
        If val.EndsWith("ly") Then
            val = val.Substring(0, val.Length - 2)
        End If
        ' This runs after the suffix trim, so "Annually" first loses "ly" and then matches. The
        ' upper-casing makes this comparison ignore case.
        If val.ToUpperInvariant = "ANNUAL" Then
            val = "year"
        End If
        Return val
    End Function

    Property constructionTimeStep() As String Implements IModelBlueprint.constructionTimeStep
        Get
            Return _constructionTimeStep
        End Get
        Set(value As String)
            ' The secondary step is normalised exactly as in the timeStep setter, with the same
            ' ordering of string and enum assignment.
            _constructionTimeStep = trimLY(value)
            _secondaryTimeStep = convertToTimeStepEnum(_constructionTimeStep)
        End Set
    End Property

    Property localCurrency() As String Implements IModelBlueprint.localCurrency
        Get
            Return _localCurrency
        End Get
        Set(ByVal value As String)
            _localCurrency = value
        End Set
    End Property

    Property internationalCurrency() As String Implements IModelBlueprint.internationalCurrency
        Get
            Return _internationalCurrency
        End Get
        Set(ByVal value As String)
            _internationalCurrency = value
        End Set
    End Property

    Property modelType() As String Implements IModelBlueprint.modelType
        Get
            Return _modelType
        End Get
        Set(ByVal value As String)
            _modelType = value
        End Set
    End Property

    Property DesiredAction() As ModelBlueprintAction Implements IModelBlueprint.DesiredAction
        Get
            Return _desiredAction
        End Get
        Set(ByVal value As ModelBlueprintAction)
            _desiredAction = value
        End Set
    End Property

    Property financialCloseDate() As Date Implements IModelBlueprint.financialCloseDate
        Get
            Return _financialCloseDate
        End Get
        Set(ByVal value As Date)
            _financialCloseDate = value
        End Set
    End Property

    Public Property financialYearEnd() As Date Implements IModelBlueprint.financialYearEnd
        Get
            ' The derived value is cached in the field. For example, a startDate on the 1st of a
            ' month gives the last day of the previous month, one year later. Once computed, it no
            ' longer follows later changes to startDate; only the setter changes it again.
            If _financialYearEnd = Nothing Then
                _financialYearEnd = startDate.AddMonths(12).AddDays(-1)
            End If
            Return _financialYearEnd
        End Get
        Set(ByVal value As Date)
            _financialYearEnd = value
        End Set
    End Property

    Property constructionDuration() As Integer Implements IModelBlueprint.constructionDuration
        Get
            Return _constructionDuration
        End Get
        Set(ByVal value As Integer)
            _constructionDuration = value
        End Set
    End Property

    Property operationsDuration() As Integer Implements IModelBlueprint.operationsDuration
        Get
            Return _operationsDuration
        End Get
        Set(value As Integer)
            ' Values of 0, 1 or below are rejected with ArgumentOutOfRangeException, and the field
            ' keeps its previous value.
            If value >= 2 Then
                _operationsDuration = value
            Else
                Throw New ArgumentOutOfRangeException("operationsDuration", "Operations duration must be at least 2")
            End If
        End Set
    End Property

    Public Property SuppressMessages As Boolean Implements IModelBlueprint.SuppressMessages
        Get
            ' The getter always reports True, and the setter discards whatever is assigned.
            Return True
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public ReadOnly Property NumberOfPrimaryPeriods As Integer Implements IModelBlueprint.NumberOfPrimaryPeriods
        Get
            ' Duration is divided by the months per primary step, using CInt's round-half-to-even.
            ' For example, Duration 60 gives 20 quarters, 10 half-years or 5 years. Duration 30
            ' with Year gives 2.5, which rounds to 2, while 42 gives 3.5, which rounds to 4.
            Select Case PrimaryTimeStep ' convert the number of months to the number of primary periods
                Case FenbeRo.timeStep.Month                     ' do nothing as there is one period per month
                    Return Duration
                Case FenbeRo.timeStep.Quarter
                    Return CInt(Duration / 3)
                ' Each of the two hybrids listed here is divided by its longer step: 6 months for
                ' QuarterSemiAnnualHybrid and 12 for SemiAnnualYearHybrid.
                Case FenbeRo.timeStep.QuarterSemiAnnualHybrid
                    Return CInt(Duration / 6)
                Case FenbeRo.timeStep.SemiAnnualYearHybrid
                    Return CInt(Duration / 12)
                Case FenbeRo.timeStep.SemiAnnual
                    Return CInt(Duration / 6)
                Case FenbeRo.timeStep.Year
                    Return CInt(Duration / 12)
                Case FenbeRo.timeStep.MonthQuarterHybrid
                Case FenbeRo.timeStep.MonthSemiAnnualHybrid
                Case FenbeRo.timeStep.MonthYearHybrid
                Case FenbeRo.timeStep.QuarterYearHybrid
                ' Case Else, which includes Unknown when no time step was set, returns the month
                ' count as it stands.
                Case Else
                    Return Duration
            End Select
        End Get
    End Property

    Public ReadOnly Property NumberOfSecondaryPeriods As Integer Implements IModelBlueprint.NumberOfSecondaryPeriods
        Get
            Return _NumberOfSecondaryPeriods
        End Get
    End Property

    Public ReadOnly Property PrimaryTimeStep As FenbeRo.timeStep Implements IModelBlueprint.PrimaryTimeStep
        Get
            Return _primaryTimeStep
        End Get
    End Property

    Public ReadOnly Property SecondaryTimeStep As FenbeRo.timeStep Implements IModelBlueprint.SecondaryTimeStep
        Get
            Return _secondaryTimeStep
        End Get
    End Property

    Public ReadOnly Property NumberOfOperationsPeriods As Integer Implements IModelBlueprint.NumberOfOperationsPeriods
        Get
            ' The same month-to-period mapping and rounding as NumberOfPrimaryPeriods, applied to
            ' operationsDuration. For example, 24 months gives 8 quarters.
            Select Case PrimaryTimeStep ' convert the number of months to the number of primary periods
                Case FenbeRo.timeStep.Month                     ' do nothing as there is one period per month
                    Return operationsDuration
                Case FenbeRo.timeStep.Quarter
                    Return CInt(operationsDuration / 3)
                Case FenbeRo.timeStep.QuarterSemiAnnualHybrid
                    Return CInt(operationsDuration / 6)
                Case FenbeRo.timeStep.SemiAnnualYearHybrid
                    Return CInt(operationsDuration / 12)
                Case FenbeRo.timeStep.SemiAnnual
                    Return CInt(operationsDuration / 6)
                Case FenbeRo.timeStep.Year
                    Return CInt(operationsDuration / 12)
                Case FenbeRo.timeStep.MonthQuarterHybrid
                Case FenbeRo.timeStep.MonthSemiAnnualHybrid
                Case FenbeRo.timeStep.MonthYearHybrid
                Case FenbeRo.timeStep.QuarterYearHybrid
                Case Else
                    Return operationsDuration
            End Select
        End Get
    End Property

    Public ReadOnly Property YearsOfOperations As Integer Implements IModelBlueprint.YearsOfOperations
        Get
            ' Ignores the time step and always divides months by 12 with half-to-even rounding, so
            ' 18 months gives 2 and 30 months gives 2.
            Return CInt(operationsDuration / 12)
        End Get
    End Property

    Public Property ActualsDate() As Date? Implements IModelBlueprint.ActualsDate
        Get
            Return _ActualsDate
        End Get
        Set(ByVal value As Date?)
            _ActualsDate = value
        End Set
    End Property

    ''' <summary>
    ''' No validation is done, so zero or negative values are stored as given and flow into
    ''' NumberOfPrimaryPeriods.
    ''' </summary>
    Property Duration() As Integer Implements IModelBlueprint.Duration
        Get
            Return _duration
        End Get
        Set(ByVal value As Integer)
            _duration = value
        End Set
    End Property

End Class

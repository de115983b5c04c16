''' <summary>
''' Top level object defining general model setup parameters. Contains custom setup class
''' </summary>
<Serializable()>
Public Class SetupParameters
    Implements ISetupParameters

    Property Currency As String Implements ISetupParameters.Currency
    Property CustomSetup As CustomSetup Implements ISetupParameters.CustomSetup
    Property ModelStartDate As Date Implements ISetupParameters.ModelStartDate
    Property Name As String Implements ISetupParameters.Name
    Property NumberOfTimePeriods As Integer Implements ISetupParameters.NumberOfTimePeriods
    Property StandardMonetaryScale As String Implements ISetupParameters.StandardMonetaryScale
    ''' <summary>
    ''' TimePeriod, BaseModelFile and FormatTemplate are not mapped to ISetupParameters, so only
    ''' code holding a SetupParameters reference can read them.
    ''' </summary>
    Property TimePeriod As timeStep

    Property BaseModelFile As String
    Property FormatTemplate As String
    ''' <summary>
    ''' No constructor argument sets this flag; the constructor derives it from the scenario list,
    ''' but it stays writable, so a later assignment can make it disagree with ScenarioList.
    ''' </summary>
    Property ApplyScenariosToAllInputsExceptActualsAndDates As Boolean Implements ISetupParameters.ApplyScenariosToAllInputsExceptActualsAndDates
    ''' <summary>
    ''' Passing an empty list leaves this Nothing rather than empty, so readers must test for
    ''' Nothing before enumerating it.
    ''' </summary>
    Property ScenarioList As List(Of String) Implements ISetupParameters.ScenarioList

    ''' <summary>
    ''' Every argument is stored without validation; a negative period count or a Nothing custom
    ''' setup is kept as given.
    ''' </summary>
    Public Sub New(ByVal currency As String,
                   ByVal customSetup As CustomSetup,
                   ByVal modelStartDate As Date,
                   ByVal name As String,
                   ByVal numberOfTimePeriods As Integer,
                   ByVal standardMonetaryScale As String,
                   ByVal timePeriod As timeStep,
                   ByVal baseModelFile As String,
                   ByVal formatTemplate As String,
                   ByVal scenarioList As List(Of String))
        Me.Currency = currency
        Me.CustomSetup = customSetup
        Me.ModelStartDate = modelStartDate
        Me.Name = name
        Me.NumberOfTimePeriods = numberOfTimePeriods
        Me.StandardMonetaryScale = standardMonetaryScale
        Me.TimePeriod = timePeriod
        Me.BaseModelFile = baseModelFile
        Me.FormatTemplate = formatTemplate
        ' The scenario list and the apply flag are set only for a non-empty list. Otherwise
        ' ScenarioList stays Nothing and the flag stays False.
        If scenarioList IsNot Nothing AndAlso scenarioList.Any Then
            ' The caller's list reference is kept, not copied, so later changes to that list
            ' appear here.
            Me.ScenarioList = scenarioList
            Me.ApplyScenariosToAllInputsExceptActualsAndDates = True
        End If
    End Sub
End Class

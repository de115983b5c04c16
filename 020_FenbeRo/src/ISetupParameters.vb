''' <summary>
''' General model setup parameters, as SetupParameters holds them.
''' </summary>
Public Interface ISetupParameters
    Property Currency As String
    Property CustomSetup As CustomSetup
    Property ModelStartDate As Date
    Property Name As String
    Property NumberOfTimePeriods As Integer
    Property StandardMonetaryScale As String
    Property ApplyScenariosToAllInputsExceptActualsAndDates As Boolean
    Property ScenarioList As List(Of String)
End Interface

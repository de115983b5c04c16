''' <summary>
''' Interface for ModelBlueprint classes - these are classes that are used to store information for
''' generating models without the benefit of having a model in memory.  They still require either
''' ModelMaker.ModelBlueprint (the original model generater) or ModelMaker.ModelBlueprintv2 (Doesn't require the presence of
''' ModelMaker.ModelBlueprint file in the current directory).
''' Also, model blueprints are designed not to be destructive, so they do not directly affect models or the diagram.
''' </summary>
Public Interface IModelBlueprint


    ''' <summary>
    ''' Nullable, so a blueprint can have no actuals date at all; check HasValue before use.
    ''' </summary>
    Property ActualsDate() As Date?
    Property modules() As List(Of String)
    Property startDate() As DateTime
    ''' <summary>
    ''' Time steps are stored as strings here. PrimaryTimeStep and SecondaryTimeStep expose them as
    ''' the timeStep enum.
    ''' </summary>
    Property timeStep() As String
    Property constructionTimeStep() As String
    ReadOnly Property PrimaryTimeStep() As timeStep
    ReadOnly Property SecondaryTimeStep() As timeStep
    Property localCurrency() As String
    Property internationalCurrency() As String
    Property modelType() As String

    Property Duration() As Integer
    Property DesiredAction() As ModelBlueprintAction

    'Date that the model will be marked financially complete (for periods before that, Forecast = Actual)
    Property financialCloseDate() As DateTime
    Property financialYearEnd() As DateTime

    Property constructionDuration() As Integer
    Property operationsDuration() As Integer

    Property SuppressMessages() As Boolean


    ReadOnly Property NumberOfPrimaryPeriods() As Integer
    ReadOnly Property NumberOfSecondaryPeriods() As Integer
    ReadOnly Property NumberOfOperationsPeriods() As Integer
    ReadOnly Property YearsOfOperations() As Integer

End Interface

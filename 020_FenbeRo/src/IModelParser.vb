''' <summary>
''' Describes how exteral systems communicate with model parser to get information about a model file.
''' </summary>    
Public Interface IModelParser

    ReadOnly Property ModelAppearsToBeCircular() As Boolean

    Sub SetPrecedents(ByVal variable As ISourceModelVariable, ByVal allVars As SourceModelVariables)

    ''' <summary>
    ''' When this is True, the details are in ParseErrors as IProblem items with severity and
    ''' location.
    ''' </summary>
    ReadOnly Property HadErrorsDuringParsing() As Boolean
    ReadOnly Property ParseErrors() As List(Of IProblem)

    ReadOnly Property FormulasWithConstants() As SourceModelVariables

    ReadOnly Property InvalidSubscriptFormulas As SourceModelVariables


    ' create or attach a variable to the node
    Function CreateOrModifyVariableFromEquationNode(ByVal pNode As IEquationNode, explicitSumOfAbove As Boolean) As ISourceModelVariable


    ReadOnly Property IsSourceFileValid() As Boolean
    ' the object model
    ReadOnly Property SourceModel() As Object

    'Returns details of the groups that are contained in the file.
    ReadOnly Property Groups() As MMGroups

    ''' <summary>
    ''' Keyed by TimeAxis, so each axis has at most one period. TimePeriodByAxis below returns
    ''' Nothing for an axis that is missing.
    ''' </summary>
    Function TimePeriods() As Dictionary(Of TimeAxis, TimePeriod)
    ' if that axis does not exist in the model, returns nothing
    Function TimePeriodByAxis(ByVal axis As TimeAxis) As TimePeriod

    ' the user functions
    ReadOnly Property Functions() As SourceModelVariables

    ReadOnly Property PrimaryInputEquivalents() As List(Of ISourceModelVariable)

    Function ParseFile(ByVal UseExplicitSumOfAboveFormulas As Boolean) As Boolean

    ' the blank or potentially incomplete dimensions
    ReadOnly Property Dimensions() As MMDimensions

    ReadOnly Property TimeCompressionFactorVariables() As Dictionary(Of TimeCompressionFactorPair, ISourceModelVariable)
End Interface

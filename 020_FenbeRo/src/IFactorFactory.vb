''' <summary>
''' Builds Factor Nodes.
''' </summary>
Public Interface IFactorFactory
    ''' <summary>
    ''' Creates 4 or 5 actuals and forecast flags
    ''' Then separately sets initialisation values on each
    ''' </summary>
    ''' <param name="diagToCopyTo"></param>
    Sub LoadActualsFlags(diagToCopyTo As IProject, LastActualsDateInput As IEquationNode, FirstForecastDate As IEquationNode)

    ''' <summary>
    ''' Keyed by StandardNameEnum, so there is at most one flag group per standard name.
    ''' </summary>
    ReadOnly Property ActualsFlags() As Dictionary(Of StandardNameEnum, IGroupNode)

    ReadOnly Property ActualsPeriodFlagNode() As IEquationNode

    ReadOnly Property LastActualsPeriodFlagNode() As IEquationNode

    ''' <summary>
    ''' Each loader builds from the description into diagToCopyTo. Discounts and escalations come
    ''' back as groups; flags come back as a single equation node.
    ''' </summary>
    Function LoadDiscountOfType(ByVal type As IDiscountDescription, ByVal diagToCopyTo As IProject) As IGroupNode
    Function LoadEscalationOfType(ByVal type As IEscalationDescription, ByVal diagToCopyTo As IProject) As IGroupNode
    Function LoadFlagOfType(ByVal type As IFlagDescription, ByVal diagToCopyTo As IProject) As IEquationNode

    Function AppendFlagAsNecessary(ByVal testName As String) As String

End Interface

''' <summary>
''' Factory mostly
''' </summary>
Public Interface IFlagDescription
    Inherits IFactorDescription

    ''' <summary>
    ''' The overload fixes the flag's shape: a typed flag from one date, a repeating flag with a
    ''' periodicity, or a span from Date1 to date2.
    ''' </summary>
    Function Create(ByVal Name As String, ByVal type As FlagType,
                    ByVal Date1 As Date, ByVal FlagNodeID As String, diag As IProject) As IFlagDescription

    Function Create(ByVal Name As String, ByVal Date1 As Date, ByVal periodicity As Integer, ByVal FlagNodeID As String, diag As IProject) As IFlagDescription

    Function Create(ByVal Name As String, ByVal Date1 As Date, ByVal date2 As Date,
                    ByVal FlagNodeID As String, diag As IProject) As IFlagDescription

    'Tag that the user gives to the flags. Assumes False unless defined otherwise.
    Property EveryX() As Integer
    'Date at which the change takes place
    Property FirstDate() As Date

    'Date at which the change ends takes place (for BETWEEN or OVERCOMING
    Property SecondDate() As Date

    'What type of flag is this?
    Property Type() As FlagType

    'Returns where this is specified in the diagram.
    ReadOnly Property FirstInputDate() As IEquationNode
    ReadOnly Property SecondInputDate() As IEquationNode

End Interface

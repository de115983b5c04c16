''' <summary>
''' Declares a balance node: an IEquationNode extended with opening-balance naming and equation,
''' inflow and outflow node lists, an initial opening variable, constant-flow, actuals and
''' applied-flag nodes, and a group move with an option to move the opening as well.
''' </summary>
Public Interface IStockNode
    Inherits IEquationNode

    ReadOnly Property NonStandardBalanceFormula As Boolean
    Sub MoveOpeningAbove()
    Function StandardOpeningName() As String

    ReadOnly Property OpeningEquation As String

    Property InitialOpeningVariable() As IEquationNode
    Property InFlows() As List(Of IEquationNode)

    Property OutFlows() As List(Of IEquationNode)

    ReadOnly Property ConstantFlow() As IEquationNode
    Property ActualsFlag() As IEquationNode
    Property FlagApplied() As IEquationNode

    ReadOnly Property HasDefaultEquation() As Boolean
    Sub MoveToGroup(destGroup As IGroupNode, moveOpeningToo As Boolean)

End Interface

''' <summary>
''' Declares operations that add actuals and their links for everything, one report, one line or
''' many lines, or from given input and flag groups. Per-node and per-balance variants return an
''' equation node, and properties hold the flag node, date node, auto-add switch and target group.
''' </summary>
Public Interface IActualsHelper

#Region "Methods"
    Sub AddActualsAndLinks()
    Sub AddActualsAndLinks(pReport As IReport)
    Sub AddActualsAndLinks(pLine As IReportLine)
    Sub AddActualsAndLinks(pLines As IEnumerable(Of IReportLine))

    Sub AddActuals(InputsGroup As IGroupNode, FlagsGroup As IGroupNode, AddActualsForExisting As Boolean)

    Function AddActualsForOneEquationNode(nodeToAddFor As IEquationNode) As IEquationNode
    Function AddActualsForOneBalance(balanceToAddFor As IStockNode) As IEquationNode

    Function CheckActualsNodesOK() As Boolean
#End Region

#Region "Properties"
    Property ActualsFlagNode As IEquationNode
    Property LastActualsDate As IEquationNode
    Property AutoAddActuals As Boolean
    Property ActualsGroup As IGroupNode
#End Region

End Interface

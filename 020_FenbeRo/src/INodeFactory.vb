'USed as the central authority for the creation of diagram objects.  
Public Interface INodeFactory


    ''' <summary>
    ''' Each group factory takes the owning project; HistoricsGroup instead takes the optimisation
    ''' group it is built for.
    ''' </summary>
    Function GroupNode(ByVal parent As IProject) As IGroupNode


    Function UnallocatedGroupNode(ByVal parent As FenbeRo.IProject) As IGroupNode
    Function InputGroupNode(ByVal parent As IProject) As IGroupNode
    Function StockNode(ByVal parent As FenbeRo.IProject) As FenbeRo.IStockNode
    Function VariableNode(ByVal parent As FenbeRo.IProject) As FenbeRo.IEquationNode
    ''' <summary>
    ''' subHeader chooses between a header and a sub-header node; both come back as equation nodes.
    ''' </summary>
    Function HeaderNode(ByVal parent As FenbeRo.IProject, subHeader As Boolean) As FenbeRo.IEquationNode


    ''' <summary>
    ''' Builds a link between two equation nodes, given as origin then destination.
    ''' </summary>
    Function MMLink(ByVal fromNode As IEquationNode, ByVal toNode As IEquationNode) As IMMLink


    Function Importer() As IImporter

    ''' <summary>
    ''' Builds a unit from its internal string form.
    ''' </summary>
    Function Unit(ByVal Internal As String) As IUnit

    Function varNameInternalFormat(ByVal name As String) As String

    Function ReportLine(ByVal selectedEquationNode As IEquationNode, activeReport As IReport) As IReportLine

    Function FactorsGroupNode(ByVal parent As IProject) As IGroupNode


    Function OptimisationGroup(parent As IProject) As IGroupNode

    Function HistoricsGroup(optimisationGroup As IGroupNode) As IGroupNode

    Function Report(model As IProject) As IReport

    Function Dashboard(model As IProject) As IDashboard

    Function ChecksGroupNode(parent As IProject) As IGroupNode

    Function AlertsGroupNode(parent As IProject) As IGroupNode

    Function ChecksAndAlertsGroupNode(parent As IProject) As IGroupNode

    ''' <summary>
    ''' Takes no project, unlike the other node factories here.
    ''' </summary>
    Function TimeNode() As ITimeNode

    ''' <summary>
    ''' position is nullable and may be left empty; headingLevel sets the header's level in the
    ''' report.
    ''' </summary>
    Function ReportHeader(report As IReport, headingLevel As Integer, position As Integer?) As IReportLine
End Interface

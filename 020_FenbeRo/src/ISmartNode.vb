''' <summary>
''' Declares a read-only tree node with name, formula and group strings, a Children list of
''' ISmartNode, and constant and terminal-value flags.
''' </summary>
Public Interface ISmartNode
    ReadOnly Property Name() As String
    ReadOnly Property Formula() As String
    ReadOnly Property Group() As String
    ReadOnly Property Children() As List(Of ISmartNode)
    ReadOnly Property IsConstant As Boolean
    ReadOnly Property IsTerminalValue As Boolean
End Interface

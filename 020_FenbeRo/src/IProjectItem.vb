''' <summary>
''' Items in a project implement this interface
''' </summary>
Public Interface IProjectItem
    ''' <summary>
    ''' Parent is read-write here, whereas IReport.Parent is read-only and IReport exposes
    ''' ForceParent instead.
    ''' </summary>
    Property Parent As IProject

End Interface

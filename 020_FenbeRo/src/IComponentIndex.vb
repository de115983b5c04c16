''' <summary>
''' This needs to be implemented by ModelMaker to facilitate indexing.
''' </summary>
Public Interface IComponentIndex

    ReadOnly Property FullPath As String

    ''' <summary>
    ''' Gets the list of DLLs for the current ComponentLibrary and loads them into memory
    ''' </summary>
    ''' <returns></returns>
    Function UpdateWithCurrentLibrary(componentLibrary As IComponentLibrary, project As IProject) As Boolean

    Function Suggest(phrase As String) As List(Of IComponentLibraryItem)

    ''' <summary>
    ''' The list overload takes several phrases, and matchAll states whether all of them must match.
    ''' </summary>
    Function Suggest(phrases As IList(Of String), matchAll As Boolean) As List(Of IComponentLibraryItem)
End Interface

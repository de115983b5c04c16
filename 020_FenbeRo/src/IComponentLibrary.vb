''' <summary>
''' Interface to represent a plugin class inside a dll
''' </summary>
Public Interface IComponentLibrary

    ''' <summary>
    ''' Returns the single root item; folders and files are reached through its Children.
    ''' </summary>
    Function ComponentLibraryStructure() As IComponentLibraryItem

End Interface

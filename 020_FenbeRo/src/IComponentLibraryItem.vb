Imports System.Windows.Input

''' <summary>
''' Represents all items from componentLibrary - folders, files and actions
''' </summary>
Public Interface IComponentLibraryItem

#Region "Properties"
    ReadOnly Property FriendlyName As String 'display name
    ReadOnly Property FullPath As String

    Property Description As String

    ReadOnly Property IsFile As Boolean

    ReadOnly Property Children As IList(Of IComponentLibraryItem)

    ReadOnly Property HasChildren As Boolean

    ReadOnly Property LastUpdated As DateTime

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns an ICommand rather than acting directly, so the caller decides when to execute it
    ''' for the given project.
    ''' </summary>
    Function RunOnClick(project As IProject) As ICommand

#End Region

End Interface

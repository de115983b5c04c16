''' <summary>
''' Interface for objects that can be displayed in a checkable Menu.
''' </summary>
Public Interface ICheckable
    ''' <summary>
    ''' Name is read-only; only the checked and enabled states change.
    ''' </summary>
    ReadOnly Property Name As String

    Property IsChecked As Boolean
    Property IsEnabled As Boolean

End Interface

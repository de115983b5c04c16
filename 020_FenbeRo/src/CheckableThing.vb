''' <summary>
''' A named item with checked and enabled flags, exposed through ICheckable. A new item starts
''' unchecked and enabled.
''' </summary>
Public Class CheckableThing
    Implements ICheckable
    ''' <summary>
    ''' Only _name stays fixed after construction; the two flags change freely through their public
    ''' setters.
    ''' </summary>
    Private _name As String
    Private _IsChecked As Boolean
    Private _IsEnabled As Boolean
    Public Sub New(ByVal nme As String)
        _name = nme
        Me.IsChecked = False
        Me.IsEnabled = True
    End Sub

    Public ReadOnly Property Name As String Implements ICheckable.Name
        Get
            Return _name
        End Get
    End Property

    Public Property IsChecked As Boolean Implements ICheckable.IsChecked
        Get
            Return _IsChecked
        End Get
        Set(value As Boolean)
            _IsChecked = value
        End Set
    End Property

    Public Property IsEnabled As Boolean Implements ICheckable.IsEnabled
        Get
            Return _IsEnabled
        End Get
        Set(value As Boolean)
            _IsEnabled = value
        End Set
    End Property
End Class

Namespace Helper
''' <summary>
''' Wraps a native window handle so Windows Forms can use it as an owner window.
''' </summary>
Friend NotInheritable Class Win32Window
    Implements IWin32Window

    Private ReadOnly _handle As IntPtr

    Friend Sub New(ByVal handlePtr As IntPtr)
        _handle = handlePtr
    End Sub

    Public ReadOnly Property Handle() As IntPtr Implements IWin32Window.Handle
        Get
            Return _handle
        End Get
    End Property
End Class
End Namespace

' Wraps a raw window handle as an IWin32Window, taken either directly or from the main SolidWorks
' frame.
Namespace Helper
Friend NotInheritable Class Win32Window
    Implements IWin32Window

    Private ReadOnly _handle As IntPtr

    Friend Sub New(ByVal handlePtr As IntPtr)
        _handle = handlePtr
    End Sub

    ''' <summary>
    ''' The main window of SOLIDWORKS.
    ''' </summary>
    Friend Sub New(ByVal swApp As SolidWorks.Interop.sldworks.SldWorks)
        ' Frame() returns an untyped object, so it is cast to Frame before GetHWnd.
        _handle = New IntPtr(CType(swApp.Frame(), SolidWorks.Interop.sldworks.Frame).GetHWnd())
    End Sub

    Public ReadOnly Property Handle() As IntPtr Implements IWin32Window.Handle
        Get
            Return _handle
        End Get
    End Property
End Class
End Namespace

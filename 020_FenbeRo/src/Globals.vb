''' <summary>
''' Settings that the whole program shares.
''' </summary>
Public NotInheritable Class Globals
    ''' <summary>
    ''' Whether the screen is redrawn while a model is written. True unless the host turns it off.
    ''' </summary>
    Public Shared Property ScreenUpdating As Boolean = True
End Class

''' <summary>
''' CriticalError is 0, so an unset Severity reads as critical.
''' </summary>
Public Enum Severity
    CriticalError 'can't continue running the engine
    RegularError 'can't Generate or run a model, but can still run the models thru another module
    Warning
    Info 'shown to the user only: it never stops a build and cannot be hidden
End Enum

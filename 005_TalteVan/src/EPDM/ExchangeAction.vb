Namespace EPDM
''' <summary>
''' What the part exchange does with one file. The save-as actions are flags, so the actions a row
''' allows (ActionPossible) are their sum.
''' </summary>
<Flags>
Public Enum ExchangeAction
    NoChanges = 0
    Exchange = 1
    SaveAsGenerateNumber = 2
    SaveAsName = 4
    SaveAsDirectory = 8
    SaveAsSerialNumber = 16
    SaveDrawingAsModelName = 32
    NoUiid = 64
    Locked = 128
End Enum
End Namespace

''' <summary>
''' Kinds of date-based flag, with unknown first as the default value.
''' </summary>
Public Enum FlagType
    unknown

    OnDate
    UntilDate
    AfterDate
    BetweenDate
    Periodic
End Enum

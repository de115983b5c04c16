''' <summary>
''' Tags which part of a model something belongs to, with None as 0.
''' </summary>
Public Enum ModelPart
    None = 0
    Input = 1
    Calculation = 2
    Result = 3
End Enum

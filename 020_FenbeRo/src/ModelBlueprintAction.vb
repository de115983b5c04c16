''' <summary>
''' Actions for a model blueprint, numbered implicitly with None as 0.
''' </summary>
Public Enum ModelBlueprintAction
    None
    ShowInWindow
    ShowInPreview
    Validate
    SendToExcel
End Enum

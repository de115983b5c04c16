Namespace Forms
''' <summary>The choices of the add-in's dialogs.</summary>
Public NotInheritable Class DialogEnums
    Private Sub New()
    End Sub

    ''' <summary>Whether a captured dimension is driven by the sheet or only read back into it.</summary>
    Public Enum DimensionOptionsEnum
        ControlDimension
        ReadDimension
    End Enum

    ''' <summary>What a captured component row controls.</summary>
    Public Enum ComponentOptionsEnum
        ControlComponentSuppression
        ControlComponentVisibility
        ControlComponentConfiguration
        ReplaceComponent
    End Enum

    Public Enum FeatureFolderOptionsEnum
        ControlFeatureFolderSuppression
    End Enum

    ''' <summary>How the part exchange names a drawing it saves along with its model.</summary>
    Public Enum DrawingSaveModeEnum
        ModelName
        OwnName
    End Enum
End Class
End Namespace

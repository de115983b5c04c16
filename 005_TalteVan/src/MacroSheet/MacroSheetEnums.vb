Namespace MacroSheet.Enums
''' <summary>What GetMacroSheetLoadInfo finds for the active model.</summary>
Public Enum MacroSheetLoadInfo
    CanLoadMacroSheet
    HasToCreateNewMacroSheet
    NoMatchingMacroSheetFound
    MacroSheetDoesntExist
    NoSwxFileOpen
End Enum

''' <summary>How a sheet was loaded: not at all, as the master of its model, or for another model.</summary>
Public Enum MacroSheetLoadState
    NotLoaded
    LoadedCentralMasterSheet
    LoadedDerivedSheet
End Enum

''' <summary>What has to happen to the admin's sheet when it is saved or closed.</summary>
Public Enum MacroSheetSaveInfo
    HasToSaveAsNewMasterSheet
    SaveMacroSheetCentral
    DontSaveBeforeClosing
    MacroSheetWasModified
End Enum
End Namespace

' Holds shared string constants: folder and config file names, custom property names on documents,
' UI identifiers, selection-type keywords, select-by-id keywords and a library position marker.
' The private constructor means the class is never instantiated, and every member is read as a
' constant through the class name.
Namespace MacroSheet
Public NotInheritable Class MacroSheetConstants
    'constants for paths and file names
    Public Const MacroSheetsDirectoryName As String = "MacroSheets"
    Public Const ConfigFileNameAddin As String = "TalteVanAddin.dll.config"
    Public Const ConfigFileNameMacroSheet As String = "TalteVan.dll.config"

    'constants which should be used as IDs for SolidWorks documents
    Public Const PropertySolrotiaMsVal As String = "DPSMS_VAL_"
    Public Const PropertySolrotiaMsType As String = "DPSMS_TYPE"
    Public Const PropertySolrotiaMsCompname As String = "DPSMS_COMPNAME"

    'constants which should be used as IDs for UI components
    Public Const UiAdminWorkbookDesigner As String = "Workbook Designer"
    Public Const UiAdminWorkbookInfo As String = "Info"

    'Constant which can be used fo selection types
    Public Const MsSelectionTypeDimension As String = "SWSELDIMENSIONS"
    Public Const MsSelectionTypeReadOnlyDimension As String = "SWREADDIMENSIONS"
    Public Const MsSelectionTypeProperty As String = "SWSELPROPERTY"
    Public Const MsSelectionTypeComponent As String = "SWSELCOMPONENTS"
    Public Const MsSelectionTypeSketch As String = "SWSELSKETCH"
    ''' <summary>
    ''' Singular and plural forms such as SWSELSKETCH and SWSELSKETCHES are separate keywords, so
    ''' only whole-string comparison tells them apart; a prefix match on the singular would also
    ''' accept the plural.
    ''' </summary>
    Public Const MsSelectionTypeSketches As String = "SWSELSKETCHES"
    Public Const MsSelectionTypeBodyFeature As String = "SWSELBODYFEATURE"
    Public Const MsSelectionTypeBodyFeatures As String = "SWSELBODYFEATURES"
    Public Const MsSelectionTypeConfiguration As String = "SWSELCONFIGURATIONS"
    Public Const MsSelectionTypeFeatureFolder As String = "FTRFOLDER"
    Public Const MsSelectionTypeSelFeatureFolder As String = "SWSELFTRFOLDER"
    Public Const MsSelectionTypeCommand As String = "SWCOMMAND"
    Public Const MsSelectionTypeLibPosFolder As String = "SWLIBPOSFOLDER"
    Public Const MsSelectionTypeHideComponent As String = "SWHIDECOMPONENT"
    Public Const MsSelectionTypeCompPattern As String = "SWSELCOMPPATTERN"
    Public Const MsSelectionTypeMates As String = "SWSELMATES"
    Public Const MsSelectionReplace As String = "SWREPLACE"

    'constans which can be used to select items by id
    Public Const SelectByIdFeatureFolder As String = "FTRFOLDER"
    Public Const SelectByIdComponent As String = "COMPONENT"
    Public Const SelectByIdSketch As String = "SKETCH"
    Public Const SelectByIdBodyFeature As String = "BODYFEATURE"
    Public Const SelectByIdDimension As String = "DIMENSION"
    Public Const SelectByIdComponentPattern As String = "COMPPATTERN"
    Public Const SelectByIdMate As String = "MATE"

    'constants for library positions
    Public Const PosSelectionLetter As String = "*"

    Private Sub New()
    End Sub

End Class
End Namespace

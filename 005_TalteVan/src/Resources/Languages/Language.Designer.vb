' The strongly typed access to Language.resx (as Visual Studio's resource generator writes it).
Namespace My.Resources.Languages
    Friend Class Language
        Private Shared _resourceMan As Global.System.Resources.ResourceManager
        Private Shared _resourceCulture As Global.System.Globalization.CultureInfo

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If _resourceMan Is Nothing Then
                    _resourceMan = New Global.System.Resources.ResourceManager("TalteVan.Language", GetType(Language).Assembly)
                End If
                Return _resourceMan
            End Get
        End Property

        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return _resourceCulture
            End Get
            Set(value As Global.System.Globalization.CultureInfo)
                _resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property Action_DifferentFiletypes() As String
            Get
                Return ResourceManager.GetString("Action_DifferentFiletypes", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Action_Exchange() As String
            Get
                Return ResourceManager.GetString("Action_Exchange", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Action_ExchangeOlderVersion() As String
            Get
                Return ResourceManager.GetString("Action_ExchangeOlderVersion", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Action_FileHasNoUiid() As String
            Get
                Return ResourceManager.GetString("Action_FileHasNoUiid", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Action_FileHasSameUiid() As String
            Get
                Return ResourceManager.GetString("Action_FileHasSameUiid", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Action_NoChanges_Assembly() As String
            Get
                Return ResourceManager.GetString("Action_NoChanges_Assembly", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Action_SaveAs() As String
            Get
                Return ResourceManager.GetString("Action_SaveAs", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Action_SaveAs_Assembly() As String
            Get
                Return ResourceManager.GetString("Action_SaveAs_Assembly", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Action_SaveAs_Drawing() As String
            Get
                Return ResourceManager.GetString("Action_SaveAs_Drawing", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Dlg_ExcelUser_btnRefresh() As String
            Get
                Return ResourceManager.GetString("Dlg_ExcelUser_btnRefresh", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Dlg_WritableCellsDialog_Header() As String
            Get
                Return ResourceManager.GetString("Dlg_WritableCellsDialog_Header", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_CantExchangeMasterParts() As String
            Get
                Return ResourceManager.GetString("Error_CantExchangeMasterParts", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_CantExchangeMasterParts_Header() As String
            Get
                Return ResourceManager.GetString("Error_CantExchangeMasterParts_Header", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_CantGetReadOnlyDimensionValue() As String
            Get
                Return ResourceManager.GetString("Error_CantGetReadOnlyDimensionValue", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_CouldNotActivateEditMode() As String
            Get
                Return ResourceManager.GetString("Error_CouldNotActivateEditMode", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_CouldNotOpenDocument() As String
            Get
                Return ResourceManager.GetString("Error_CouldNotOpenDocument", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_CouldNotOpenDocument_Header() As String
            Get
                Return ResourceManager.GetString("Error_CouldNotOpenDocument_Header", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_CouldNotReplaceReferencedDocument() As String
            Get
                Return ResourceManager.GetString("Error_CouldNotReplaceReferencedDocument", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_CouldNotReplaceReferencedDocument_Header() As String
            Get
                Return ResourceManager.GetString("Error_CouldNotReplaceReferencedDocument_Header", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_CouldNotSaveComponentToPath() As String
            Get
                Return ResourceManager.GetString("Error_CouldNotSaveComponentToPath", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_CouldNotSaveComponentToPath_Header() As String
            Get
                Return ResourceManager.GetString("Error_CouldNotSaveComponentToPath_Header", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_DrivenDimensionCouldNotBeWritten() As String
            Get
                Return ResourceManager.GetString("Error_DrivenDimensionCouldNotBeWritten", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_ElementCouldNotBeSelected() As String
            Get
                Return ResourceManager.GetString("Error_ElementCouldNotBeSelected", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_EpdmLoginFailed() As String
            Get
                Return ResourceManager.GetString("Error_EpdmLoginFailed", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_EpdmLoginFailed_Header() As String
            Get
                Return ResourceManager.GetString("Error_EpdmLoginFailed_Header", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_FeatureFolderCouldNotBeSelected() As String
            Get
                Return ResourceManager.GetString("Error_FeatureFolderCouldNotBeSelected", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_ObjectCouldNotBeSelectedToChangeSuppression() As String
            Get
                Return ResourceManager.GetString("Error_ObjectCouldNotBeSelectedToChangeSuppression", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_PropertyCouldNotBeWritten() As String
            Get
                Return ResourceManager.GetString("Error_PropertyCouldNotBeWritten", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_SelectedObjectIsNotAFeature() As String
            Get
                Return ResourceManager.GetString("Error_SelectedObjectIsNotAFeature", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_SettingSwxValuesFailed() As String
            Get
                Return ResourceManager.GetString("Error_SettingSwxValuesFailed", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExchangeName_UseModelName() As String
            Get
                Return ResourceManager.GetString("ExchangeName_UseModelName", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Info_ComponentIsSuppressedAndWillBeSkipped() As String
            Get
                Return ResourceManager.GetString("Info_ComponentIsSuppressedAndWillBeSkipped", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Info_CurrentAssyAlreadyDriven() As String
            Get
                Return ResourceManager.GetString("Info_CurrentAssyAlreadyDriven", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Info_CurrentAssyAlreadyDriven_Header() As String
            Get
                Return ResourceManager.GetString("Info_CurrentAssyAlreadyDriven_Header", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Info_NoMatchingMacroSheetForThisFile() As String
            Get
                Return ResourceManager.GetString("Info_NoMatchingMacroSheetForThisFile", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Info_NoMatchingMacroSheetForThisFile_Header() As String
            Get
                Return ResourceManager.GetString("Info_NoMatchingMacroSheetForThisFile_Header", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Info_MacroSheetWasModified() As String
            Get
                Return ResourceManager.GetString("Info_MacroSheetWasModified", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Info_MacroSheetWasModified_Header() As String
            Get
                Return ResourceManager.GetString("Info_MacroSheetWasModified_Header", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Info_SelectionNotSupported() As String
            Get
                Return ResourceManager.GetString("Info_SelectionNotSupported", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Info_SupressValueWrong() As String
            Get
                Return ResourceManager.GetString("Info_SupressValueWrong", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Info_SwitchToInputTable() As String
            Get
                Return ResourceManager.GetString("Info_SwitchToInputTable", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Info_SwitchToInputTable_Header() As String
            Get
                Return ResourceManager.GetString("Info_SwitchToInputTable_Header", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Info_WorksOnlyInAssemblies() As String
            Get
                Return ResourceManager.GetString("Info_WorksOnlyInAssemblies", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Info_WorksOnlyInAssemblies_Header() As String
            Get
                Return ResourceManager.GetString("Info_WorksOnlyInAssemblies_Header", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property License_TestVersionRestrictionInformation() As String
            Get
                Return ResourceManager.GetString("License_TestVersionRestrictionInformation", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MenuHint() As String
            Get
                Return ResourceManager.GetString("MenuHint", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NlogViewer_ClearList() As String
            Get
                Return ResourceManager.GetString("NlogViewer_ClearList", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NlogViewer_CopyToClipboard() As String
            Get
                Return ResourceManager.GetString("NlogViewer_CopyToClipboard", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NlogViewer_Exception() As String
            Get
                Return ResourceManager.GetString("NlogViewer_Exception", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NlogViewer_Level() As String
            Get
                Return ResourceManager.GetString("NlogViewer_Level", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NlogViewer_Message() As String
            Get
                Return ResourceManager.GetString("NlogViewer_Message", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NlogViewer_Row() As String
            Get
                Return ResourceManager.GetString("NlogViewer_Row", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NlogViewer_Timestamp() As String
            Get
                Return ResourceManager.GetString("NlogViewer_Timestamp", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ObjectValueTypeDegree() As String
            Get
                Return ResourceManager.GetString("ObjectValueTypeDegree", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ObjectValueTypeMillimeter() As String
            Get
                Return ResourceManager.GetString("ObjectValueTypeMillimeter", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ObjectValueTypeQuantity() As String
            Get
                Return ResourceManager.GetString("ObjectValueTypeQuantity", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TextFileAlreadyExists() As String
            Get
                Return ResourceManager.GetString("TextFileAlreadyExists", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TextFileAlreadyExists_Header() As String
            Get
                Return ResourceManager.GetString("TextFileAlreadyExists_Header", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TextMacroSheetNotExisting() As String
            Get
                Return ResourceManager.GetString("TextMacroSheetNotExisting", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TextMacroSheetNotExisting_Header() As String
            Get
                Return ResourceManager.GetString("TextMacroSheetNotExisting_Header", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Text_Row() As String
            Get
                Return ResourceManager.GetString("Text_Row", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TextnputExcelFileName() As String
            Get
                Return ResourceManager.GetString("TextnputExcelFileName", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Warning_MasterAssemblyCouldntBeCopied() As String
            Get
                Return ResourceManager.GetString("Warning_MasterAssemblyCouldntBeCopied", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Warning_NoUsableSwxFileOpen() As String
            Get
                Return ResourceManager.GetString("Warning_NoUsableSwxFileOpen", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Warning_NoUsableSwxFileOpen_Header() As String
            Get
                Return ResourceManager.GetString("Warning_NoUsableSwxFileOpen_Header", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Warning_NotAnMacroSheetAssembly() As String
            Get
                Return ResourceManager.GetString("Warning_NotAnMacroSheetAssembly", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Warning_NotAnMacroSheetAssembly_Header() As String
            Get
                Return ResourceManager.GetString("Warning_NotAnMacroSheetAssembly_Header", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Warning_SwCommandUnknown() As String
            Get
                Return ResourceManager.GetString("Warning_SwCommandUnknown", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Warning_UnsupportedObjectType() As String
            Get
                Return ResourceManager.GetString("Warning_UnsupportedObjectType", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Dlg_DimensionOption() As String
            Get
                Return ResourceManager.GetString("Dlg_DimensionOption", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Dlg_ComponentOption() As String
            Get
                Return ResourceManager.GetString("Dlg_ComponentOption", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Dlg_ComponentOption_Suppression() As String
            Get
                Return ResourceManager.GetString("Dlg_ComponentOption_Suppression", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Dlg_ComponentOption_Visibility() As String
            Get
                Return ResourceManager.GetString("Dlg_ComponentOption_Visibility", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Dlg_ComponentOption_Configuration() As String
            Get
                Return ResourceManager.GetString("Dlg_ComponentOption_Configuration", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Dlg_ComponentOption_Replace() As String
            Get
                Return ResourceManager.GetString("Dlg_ComponentOption_Replace", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Dlg_Register_Header() As String
            Get
                Return ResourceManager.GetString("Dlg_Register_Header", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Dlg_Register_Text() As String
            Get
                Return ResourceManager.GetString("Dlg_Register_Text", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Dlg_Register_Serial() As String
            Get
                Return ResourceManager.GetString("Dlg_Register_Serial", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Dlg_Register_Register() As String
            Get
                Return ResourceManager.GetString("Dlg_Register_Register", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Dlg_Register_Continue() As String
            Get
                Return ResourceManager.GetString("Dlg_Register_Continue", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Dlg_Register_Invalid() As String
            Get
                Return ResourceManager.GetString("Dlg_Register_Invalid", _resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Dlg_Cancel() As String
            Get
                Return ResourceManager.GetString("Dlg_Cancel", _resourceCulture)
            End Get
        End Property
    End Class
End Namespace

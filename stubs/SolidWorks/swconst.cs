// Stand-in for SolidWorks.Interop.swconst (the SolidWorks constants): only the enums the
// add-in (005_TalteVan) uses.
namespace SolidWorks.Interop.swconst
{
    /// <summary>
    /// Each enum holds only some of the members SolidWorks defines, so the library's other document
    /// types, selection types and options cannot be named here.
    /// </summary>
    public enum swDocumentTypes_e { swDocNONE = 0, swDocPART = 1, swDocASSEMBLY = 2, swDocDRAWING = 3 }

    public enum swFileSaveError_e { swGenericSaveError = 1, swFileNameEmpty = 8 }

    public enum swFileSaveWarning_e { swFileSaveWarning_RebuildError = 1 }

    public enum swSaveAsVersion_e { swSaveAsCurrentVersion = 0 }

    [System.Flags]
    public enum swSaveAsOptions_e { swSaveAsOptions_Silent = 1, swSaveAsOptions_Copy = 2 }

    public enum swOpenDocOptions_e { swOpenDocOptions_Silent = 1 }

    public enum swSelectType_e
    {
        swSelNOTHING = 0, swSelSKETCHES = 9, swSelDIMENSIONS = 14, swSelCOMPONENTS = 20,
        swSelMATES = 21, swSelBODYFEATURES = 22, swSelCOMPPATTERN = 37, swSelFTRFOLDER = 94
    }

    public enum swTreeControlItemType_e { swFeatureManagerItem_Feature = 1, swFeatureManagerItem_Component = 2 }

    public enum swInConfigurationOpts_e { swThisConfiguration = 1, swAllConfiguration = 2, swSpecifyConfiguration = 3 }

    public enum swSetValueInConfiguration_e { swSetValue_InThisConfiguration = 1, swSetValue_InAllConfigurations = 2 }

    public enum swCustomInfoType_e { swCustomInfoUnknown = 0, swCustomInfoText = 30 }

    public enum swFeatureSuppressionAction_e { swSuppressFeature = 0, swUnSuppressFeature = 1 }

    public enum swEditPartCommandStatus_e { swEditPartSuccessful = 0, swEditPartFailure = 1 }

    public enum swDimensionParamType_e { swDimensionParamTypeUnknown = 0, swDimensionParamTypeDoubleLinear = 2, swDimensionParamTypeDoubleAngular = 3 }
}

' Each of the thirteen members takes a single MacroSheetDataRow and returns nothing, so the caller
' chooses the member by the row's kind and gets no result back from the call.
Imports TalteVan.MacroSheet.IO

Namespace SwxObjectDataSetters
''' <summary>Applies one sheet row of each kind to the active model (a part or an assembly).</summary>
Public Interface ISwxObjectDataSetter
    Sub SetDimensionData(data As MacroSheetDataRow)
    Sub SetReadOnlyDimensionData(data As MacroSheetDataRow)
    Sub SetComponentSuppressionData(data As MacroSheetDataRow)
    Sub SetPropertyData(data As MacroSheetDataRow)
    Sub SetComponentPatternSuppressionData(data As MacroSheetDataRow)
    ''' <summary>
    ''' An implementation can pass the row to SwxLibraryFeature.InsertLibraryFeature, which acts
    ''' only when the active model is a part.
    ''' </summary>
    Sub SetLibraryFeatureData(data As MacroSheetDataRow)
    Sub ReplaceComponent(data As MacroSheetDataRow)
    Sub SetSketchSuppressionData(data As MacroSheetDataRow)
    Sub SetBodySuppressionData(data As MacroSheetDataRow)
    Sub SetConfigurationData(data As MacroSheetDataRow)
    Sub SetFeatureFolderSuppressionData(data As MacroSheetDataRow)
    Sub SetComponentVisibiltyData(data As MacroSheetDataRow)
    Sub SetMateSuppressionData(data As MacroSheetDataRow)
End Interface
End Namespace

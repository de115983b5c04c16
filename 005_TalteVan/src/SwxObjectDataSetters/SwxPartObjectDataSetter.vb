Imports TalteVan.MacroSheet
Imports TalteVan.MacroSheet.IO
Imports TalteVan.Selection

Namespace SwxObjectDataSetters

    ''' <summary>
    ''' Row handler for an active part. Component visibility, component pattern and replace rows do
    ''' nothing here. Library feature rows insert a library feature instead.
    ''' </summary>
    Public Class SwxPartObjectDataSetter
        Implements ISwxObjectDataSetter
        Private ReadOnly _swModel As SolidWorks.Interop.sldworks.ModelDoc2
        Private ReadOnly _swSelectionMan As SolidWorks.Interop.sldworks.SelectionMgr
        Private _selected As Boolean

        Public Sub New()

            ' The selection manager is taken once from the document active at construction and
            ' reused for every row.
            _swModel = MacroSheetMain.GetInstance.GetActiveModelDoc()
            _swSelectionMan = _swModel.SelectionManager
        End Sub

        ''' <summary>
        '''     Setzt den Wert einer Dimension (Makro Rubrik: Bemaßung)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetDimensionData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetDimensionData
            SwxObjectDataSetterHelper.SetSwxDimensionData(data)
        End Sub

        ''' <summary>
        '''     Schreibt den aktuellen Wert einer Dimension (Makro Rubrik: Schreibgeschützte Bemaßung)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetReadOnlyDimensionData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetReadOnlyDimensionData
            SwxObjectDataSetterHelper.SetSwxReadOnlyDimensionData(data)
        End Sub

        ''' <summary>
        '''     Setzt den Wert der Komponentenunterdrückung (Makro Rubrik: Komponentenunterdrückung)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetComponentSuppressionData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetComponentSuppressionData
            SwxObjectDataSetterHelper.SetSwxComponentSuppressionData(data)
        End Sub

        ''' <summary>
        '''     Setzt eine Eigenschaft (Makro Rubrik: Eigenschaften)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetPropertyData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetPropertyData
            ' Properties gehen auch an Parts und Baugruppen
            SwxObjectDataSetterHelper.SetSwxPropertyData(data)
        End Sub

        ''' <summary>
        '''     Setzt den Wert einer Sketch-Unterdrückung (Makro Rubrik: Dialog von Skizzenunterdrückung)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetSketchSuppressionData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetSketchSuppressionData
            SwxObjectDataSetterHelper.SetSwxFeatureData(data)
        End Sub

        ''' <summary>
        '''     Setzt den Wert einer Body Unterdrückung (Makro Rubrik: Unterdrückung von Bodies)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetBodySuppressionData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetBodySuppressionData
            ' Exceptions from the helper are not caught here and reach the caller.
            SwxObjectDataSetterHelper.SetSwxFeatureData(data)
        End Sub


        ''' <summary>
        '''     Setzt die angegebene Konfiguration (Makro Rubrik: Konfiguration aktivieren)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetConfigurationData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetConfigurationData
            _selected = SwxElemementSelector.GetInstance.SelectInSwx(data)
            If _selected = True Then
                Dim swComp As SolidWorks.Interop.sldworks.Component2
                ' The first selection (1-based index) is treated as a component.
                ' ShowConfiguration2 then activates the configuration named in ObjectValue in that
                ' component's document.
                swComp = _swSelectionMan.GetSelectedObject5(1)
                'aktive(r) Konfiguration/Zustand setzten
                CType(swComp.GetModelDoc2, SolidWorks.Interop.sldworks.ModelDoc2).ShowConfiguration2(data.ObjectValue)
            Else
                MacroSheetLog.WriteLogMessage(
                    String.Format(My.Resources.Languages.Language.Error_ObjectCouldNotBeSelectedToChangeSuppression,
                                  data.ObjectName), NLog.LogLevel.Error, data.RowNumber)
            End If
        End Sub

        ''' <summary>
        '''     Setzt Wert einer Frontier Unterdrückung (Makro Rubrik: Frontier Feature Folder-Unterdrückung)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetFeatureFolderSuppressionData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetFeatureFolderSuppressionData
            ' No edit mode switch is done here, unlike the assembly setter. The folder is
            ' suppressed in the part directly.
            SwxObjectDataSetterHelper.SetSwxFeatureData(data)
        End Sub

        ''' <summary>
        '''     Setzt Wert einer Komponentsichtbarkeit (Makro Rubrik: Komponentsichtbarkeit)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetComponentVisibiltyData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetComponentVisibiltyData

            'Wird für Teile nicht unterstützt
            'Unterschied zu "Suppression": Suppression ist für "Änderungsreferenzen"
        End Sub

        ''' <summary>
        '''     Setzt den Wert des Suppression für ein Muster(Makro Rubrik: Unterdrückung von Komponentenmustern)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetComponentPatternSuppressionData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetComponentPatternSuppressionData
            'Wird für Teile nicht unterstützt
        End Sub

        ''' <summary>
        '''     Setzt die Unterdrückung einer Bibliotheksfunktion (Makro Rubrik: Bibliothek-Features)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetLibraryFeatureData(data As MacroSheetDataRow) _
            Implements ISwxObjectDataSetter.SetLibraryFeatureData
            ' For parts this row inserts a library feature rather than changing a suppression
            ' state.
            SwxLibraryFeature.InsertLibraryFeature(data)
        End Sub

        ''' <summary>
        ''' Ersetzt die ausgewählte Komponente durch eine andere Komponente.
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub ReplaceComponent(data As MacroSheetDataRow) Implements ISwxObjectDataSetter.ReplaceComponent
        End Sub

        ''' <summary>
        '''     Setzt den Wert einer Mate-Unterdrückung (Makro Rubrik: Unterdrückung von Mates)
        ''' </summary>
        ''' <param name="data">Datenobjekt (Zeile) aus Makro-Übersicht</param>
        Public Sub SetMateSuppressionData(data As MacroSheetDataRow) Implements ISwxObjectDataSetter.SetMateSuppressionData
            SwxObjectDataSetterHelper.SetSwxFeatureData(data)
        End Sub
    End Class

End Namespace
